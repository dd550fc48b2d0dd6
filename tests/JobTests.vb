Imports System.IO

''' <summary>
''' Each job through the real program (see Session). The texts are the ones each form shows.
''' </summary>
Public Module JobTests
    ' The first argument that starts each form; "" starts Form1.
    Private ReadOnly Languages As String() = {"", "cn", "en", "fr", "ge", "ja", "ko", "PL"}

    ' Job 1-7 in each form: start, connect, read the version (full banner), confirm, download the
    ' main image, back to step 0, the second pass downloads the sensor image, "updated" and the end.
    Private Sub UpdatesBothBoards(ByVal language As String, ByVal version As String, ByVal confirm As String, ByVal updated As String)
        Dim run As Session = New Session(language).Run("yes", "Yes", "yes", "Yes", "OK")
        Expect(run, run.Shown.Contains("text: 3G Updater Opened. | "), "the port was not opened")
        Expect(run, run.Shown.Contains("label: " & version & "V2.1.4"), "the version was not shown")
        Expect(run, run.Dialogs().SequenceEqual({confirm, confirm, updated}), "the dialogs differ")
        Expect(run, run.Ended, "the program did not end")
        Dim record As String() = run.Unit()
        Expect(run, record.Length = 2 AndAlso record(0).StartsWith("main: ") AndAlso record(0).EndsWith(": yes") AndAlso
               record(1).StartsWith("sensor: ") AndAlso record(1).EndsWith(": yes"), "a board did not get its image")
    End Sub

    Public Sub Form1UpdatesBothBoards()
        UpdatesBothBoards("", "操作正確，現在版本：", "您的3G版本可更新至V2，是否要更新?", "3G更新至V2完成!")
    End Sub

    Public Sub FormCnUpdatesBothBoards()
        UpdatesBothBoards("cn", "操作正确，现在版本：", "您的3G版本可更新至V2，是否要更新?", "3G更新至V2完成!")
    End Sub

    Public Sub FormEnUpdatesBothBoards()
        UpdatesBothBoards("en", "OK，Current Ver.：", "Your 3G can update to V2, are you sure?", "Your 3G updated to V2 successfully!")
    End Sub

    Public Sub FormFrUpdatesBothBoards()
        UpdatesBothBoards("fr", "OK, Version actuelle :", "Votre 3G peut être mis à jour en V2–Etes vous sur ?", "3G FL 760 mise à jour en V2!!")
    End Sub

    Public Sub FormGeUpdatesBothBoards()
        UpdatesBothBoards("ge", "OK, Aktuelle Version:", "Ihre 3G kann auf die Version V2 aktualisiert werden - sind Sie sicher?", "3G-FL 760 V2 Aktualisierung erfolgreich!")
    End Sub

    Public Sub FormJaUpdatesBothBoards()
        UpdatesBothBoards("ja", "はい、正しいバージョン：", "3G FL760を最新版の V2 にバージョンアップして、宜しいですか。", "3G FL760　V2 に更新成功！")
    End Sub

    Public Sub FormKoUpdatesBothBoards()
        UpdatesBothBoards("ko", "완료, 현재 버전은 :", "3G 시스템이 V2 로 업데이트 됩니다. – 업데이트 하시겠습니까?", "3G FL760이 V2 로 업데이트 되었습니다.")
    End Sub

    Public Sub FormPLUpdatesBothBoards()
        UpdatesBothBoards("PL", "OK, Bieżąca wersja:", "Twój system 3G zostanie zaktualizowany do wersji 2 – czy jesteś pewny?", "3G FL 760 został zaktualizowany do wersji 2 !!")
    End Sub

    ' Job 2: the log file holding 0 runs the installer once and is rewritten to 1; then it does not run.
    Public Sub FirstStartRunsTheInstallerOnce()
        Dim run As New Session("ko", log:="0", unit:=Nothing)
        run.Run("no", "Yes")
        Expect(run, run.Ended AndAlso run.Installs() = 1 AndAlso File.ReadAllText(run.LogPath) = "1", "the first start did not install once")
        run.Run("no", "Yes")
        Expect(run, run.Ended AndAlso run.Installs() = 1, "the installer ran again")
    End Sub

    ' Job 3: no adapter attached gives the form's own message, and the program ends.
    Public Sub NoUnitEndsTheProgram()
        Dim run As Session = New Session("ge", unit:=Nothing).Run("yes", "OK")
        Expect(run, run.Dialogs().SequenceEqual({"3G Aktualisierung fehlgeschlagen. Nochmals versuchen"}), "no not-connected message")
        Expect(run, run.Ended, "the program did not end")
    End Sub

    ' Job 3 in each form: a COM entry that cannot be opened as a serial line gives the error, and the
    ' program ends.
    Public Sub UnopenablePortEndsTheProgram()
        For Each language As String In Languages
            Dim run As New Session(language, unit:=Nothing)
            File.WriteAllText(Path.Combine(run.Folder, "COM5"), "")
            Expect(run.Run("yes", "OK"), run.Dialogs().Count = 1 AndAlso run.Ended, "the program did not end in form " & language)
        Next
    End Sub

    ' Job 4 in each form: a whole banner without a "V" gives the error, the port closes and the
    ' program ends, with nothing sent.
    Public Sub BannerWithoutVersionEndsTheProgram()
        For Each language As String In Languages
            Dim run As Session = New Session(language, unit:="--bad-version").Run("yes", "OK")
            Expect(run, run.Dialogs().Count = 1 AndAlso run.Ended AndAlso run.Unit().Length = 0, "the program did not end in form " & language)
        Next
    End Sub

    ' Job 4: a banner in two parts gives the 4-character version, and the download goes on.
    Public Sub TwoPartBannerGivesTheShortVersion()
        Dim run As Session = New Session("cn", unit:="--two-part").Run("yes", "Yes", "no", "Yes")
        Expect(run, run.Shown.Contains("label: 操作正确，现在版本：V2.1"), "the short version was not shown")
        Expect(run, run.Ended AndAlso run.Unit().Length = 1 AndAlso run.Unit()(0).EndsWith("main image: yes"), "the main board did not get its image")
    End Sub

    ' Job 4: a second part of another length asks to try again, and the wizard keeps waiting.
    Public Sub WrongRemainderAsksToTryAgain()
        Dim run As Session = New Session("ja", unit:="--bad-remainder").Run("yes", "label", "pause", "stop")
        Expect(run, run.Shown.Where(Function(line) line.StartsWith("label: ")).SequenceEqual({"label: もう一回試してください。"}), "no try-again text")
        Expect(run, run.Dialogs().Count = 0 AndAlso Not run.Ended AndAlso run.Unit().Length = 0, "the wizard went on")
    End Sub

    ' Job 4 in each form: closing the window while the wizard waits for the version ends the program.
    Public Sub ClosingTheWindowWhileWaitingEndsTheProgram()
        For Each language As String In Languages
            Dim run As Session = New Session(language, unit:="--bad-remainder").Run("yes", "label", "close")
            Expect(run, run.Ended, "the program did not end in form " & language)
        Next
    End Sub

    ' Job 5: No at the confirm ends the program with nothing sent.
    Public Sub NoAtTheConfirmEndsTheProgram()
        Dim run As Session = New Session("en").Run("yes", "No")
        Expect(run, run.Dialogs().SequenceEqual({"Your 3G can update to V2, are you sure?"}) AndAlso run.Ended, "the program did not end at No")
        Expect(run, run.Unit().Length = 0, "something was sent to the unit")
    End Sub

    ' Job 6: a header the unit rejects closes the port with "G code Error!", nothing sent past it.
    Public Sub RejectedHeaderGivesGCodeError()
        Dim run As Session = New Session("PL", unit:="--reject").Run("yes", "Yes", "OK", "no", "Yes")
        Expect(run, run.Dialogs()(1) = "G code Error!", "no G code error")
        Expect(run, run.Ended AndAlso run.Unit().Length = 0, "something was sent past the header")
    End Sub

    ' Job 6: a block that is not answered gives "Timeout!!" and "Try Again.".
    Public Sub UnansweredBlockTimesOut()
        Dim run As Session = New Session("fr", unit:="--no-ack").Run("yes", "Yes", "OK", "no", "Yes")
        Expect(run, run.Dialogs()(1).StartsWith("Timeout!! "), "no timeout dialog")
        Expect(run, run.Shown.Contains("text: Try Again. | "), "no try-again text")
        Expect(run, run.Ended AndAlso run.Unit().Length = 1 AndAlso run.Unit()(0).EndsWith("main image: no"), "the download did not stop")
    End Sub

    ' Job 8: No asks to leave; No stays at step 0, Yes ends the program.
    Public Sub NoButtonAsksBeforeLeaving()
        Dim run As Session = New Session("").Run("no", "No", "no", "Yes")
        Expect(run, run.Dialogs().SequenceEqual({"您確定要離開更新程式！", "您確定要離開更新程式！"}), "the leave question differs")
        Expect(run, run.Ended, "the program did not end")
    End Sub

    Private Sub Expect(ByVal run As Session, ByVal condition As Boolean, ByVal failure As String)
        If Not condition Then Throw New Exception(failure & vbLf & "    shown: " & String.Join(vbLf & "    shown: ", run.Shown) &
                                                  vbLf & "    unit: " & String.Join(" / ", run.Unit()))
    End Sub
End Module

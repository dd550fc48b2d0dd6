' Stand-in for D2XX_mod, the USB-serial adapter maker's driver module (its DLL is Windows-only).
' An adapter counts as attached when an entry named COM<n> exists in the working folder, which is
' the name that SerialPort then opens there under Mono. Device k is the k-th lowest n, and its
' handle is that n.
Public Module D2XX_mod

    Public Enum FT_STATUS
        FT_OK = 0
        FT_DEVICE_NOT_FOUND = 2
    End Enum

    Public Function FT_Open(ByVal deviceNumber As Integer, ByRef handle As Integer) As FT_STATUS
        Dim numbers As New List(Of Integer)
        For Each entry As String In IO.Directory.GetFileSystemEntries(".", "COM*")
            Dim n As Integer
            If Integer.TryParse(IO.Path.GetFileName(entry).Substring(3), n) Then numbers.Add(n)
        Next
        numbers.Sort()
        If deviceNumber >= numbers.Count Then Return FT_STATUS.FT_DEVICE_NOT_FOUND
        handle = numbers(deviceNumber)
        Return FT_STATUS.FT_OK
    End Function

    Public Function FT_GetComPortNumber(ByVal handle As Integer, ByRef comPortNumber As Short) As FT_STATUS
        comPortNumber = CShort(handle)
        Return FT_STATUS.FT_OK
    End Function

    Public Function FT_Close(ByVal handle As Integer) As FT_STATUS
        Return FT_STATUS.FT_OK
    End Function

End Module

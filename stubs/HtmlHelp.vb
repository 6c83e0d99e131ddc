' Stand-in for the Windows HTML Help API (hhctrl.ocx), which is not to be had here. It hands the
' help file on to Debian's CHM viewer, xchm.
Friend Module HtmlHelpApi
    ' Returns the viewer's process id, or 0 when the file is missing or no viewer could start.
    Public Function HtmlHelp(ByVal hwndCaller As Integer, ByVal pszFile As String, ByVal uCommand As Object, ByVal dwData As Integer) As Integer
        If Not File.Exists(pszFile) Then Return 0
        Try
            Return Process.Start("xchm", """" & Path.GetFullPath(pszFile) & """").Id
        Catch ex As ComponentModel.Win32Exception
            Return 0
        End Try
    End Function
End Module

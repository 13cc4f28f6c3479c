' Stand-in for the maker's updater, started by EternalWeb's CheckVersion as
' Updater.exe WIN1Applications "<app path>" <app URL>:
' downloads the new program from <app URL>, then puts it in place of <app path>.

Module Updater
    Sub Main(ByVal strArgs() As String)
        Dim strNewPath As String = strArgs(1) & ".new"
        Dim wc As New WebClient
        wc.DownloadFile(strArgs(2), strNewPath)
        File.Copy(strNewPath, strArgs(1), True)
        File.Delete(strNewPath)
    End Sub
End Module

' Stand-in for the suite's helper program download_mp3.exe, which can't be had here. Its one argument is
' URL@@@@id@@@@title@@@@destination@@@@time stamp@@@@size@@@@size; it downloads the URL to the destination
' (through http_proxy where that is set) and exits non-zero, saving nothing, when the download fails.
Module download_mp3
    Function Main() As Integer
        Dim parts = Split(Command(), "@@@@")
        Try
            Dim data = New Net.WebClient().DownloadData(parts(0))
            IO.File.WriteAllBytes(parts(3), data)
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function
End Module

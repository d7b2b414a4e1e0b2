' Stand-in for the music source's server, which can't be had here. Started as MusicSource.exe <tracks folder> <port>,
' it answers GET /ara/arama.asp?id=<id> with <id>.mp3 from the tracks folder, and 404 where there is none.
' Player reaches it through the standard http_proxy setting, so requests arrive with the music source's own Host.
Module MusicSource
    Sub Main(ByVal args As String())
        Dim listener As New Net.HttpListener
        listener.Prefixes.Add("http://*:" & args(1) & "/")
        listener.Start()
        Console.WriteLine("Listening on port " & args(1))
        Do
            Dim context = listener.GetContext()
            Dim track = IO.Path.Combine(args(0), context.Request.QueryString("id") & ".mp3")
            If context.Request.Url.AbsolutePath = "/ara/arama.asp" AndAlso IO.File.Exists(track) Then
                Dim data = IO.File.ReadAllBytes(track)
                context.Response.ContentType = "audio/mpeg"
                context.Response.ContentLength64 = data.Length
                context.Response.OutputStream.Write(data, 0, data.Length)
            Else
                context.Response.StatusCode = 404
            End If
            context.Response.Close()
        Loop
    End Sub
End Module

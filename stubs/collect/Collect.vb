' Stand-in for the analytics collect endpoint, a service that can't be reached here: it listens on
' the port given on its command line, prints each hit it receives, one a line, and answers 200.
' Send hits to it as a proxy: http_proxy=http://127.0.0.1:PORT
Imports System.IO
Imports System.Net

Module Collect
    Sub Main(args As String())
        Dim listener As New HttpListener
        ' A proxied request names the collect host, so the prefix takes any host name.
        listener.Prefixes.Add("http://+:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("collect: listening on port " & args(0))
        Do
            Dim context = listener.GetContext()
            Using reader As New StreamReader(context.Request.InputStream)
                Console.WriteLine(context.Request.HttpMethod & " " & context.Request.RawUrl & " " & reader.ReadToEnd())
            End Using
            context.Response.StatusCode = 200
            context.Response.Close()
        Loop
    End Sub
End Module

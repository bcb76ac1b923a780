' Stand-in for the content server, which can't be had here. Started as "ContentServer.exe PORT", it is reached as
' the program's HTTP proxy (http_proxy=http://127.0.0.1:PORT): it answers owp35d.asp with a small page that names
' the channel asked for, and 404 for any other path. Mono's HttpListener takes a proxied request (an absolute URL
' with another host) only on a wildcard prefix, so it listens on every address of PORT.
Imports System.Net
Imports System.Text

Module ContentServer

    Sub Main(ByVal args As String())
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://*:" & args(0) & "/")
        listener.Start()
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim response As HttpListenerResponse = context.Response
            If context.Request.Url.AbsolutePath = "/owp/owp35d.asp" Then
                Dim page As Byte() = Encoding.UTF8.GetBytes("<html><body>Wallpaper for channel " &
                    WebUtility.HtmlEncode(context.Request.QueryString("channel")) & "</body></html>")
                response.ContentType = "text/html; charset=utf-8"
                response.OutputStream.Write(page, 0, page.Length)
            Else
                response.StatusCode = 404
            End If
            response.Close()
        Loop
    End Sub

End Module

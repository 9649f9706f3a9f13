''' <summary>
''' Stand-in for the host that ipPostIt.Postit posts to, which cannot be had here. It listens on
''' 127.0.0.1 at the port given on its command line, decrypts the posted value with the library's
''' own Encrypt and answers that text back encrypted, so the caller gets what it sent.
''' </summary>
Public Module PostHost
    Sub Main(ByVal args As String())
        Dim listener As HttpListener = Start(CInt(args(0)))
        Console.WriteLine("PostHost listening on " & listener.Prefixes(0))
        Do
            Serve(listener.GetContext())
        Loop
    End Sub

    Public Function Start(ByVal port As Integer) As HttpListener
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port.ToString & "/")
        listener.Start()
        Return listener
    End Function

    ''' <summary>
    ''' Answers one post of the form key=value; a value that does not decrypt gets status 400.
    ''' </summary>
    Public Sub Serve(ByVal context As HttpListenerContext)
        Dim body As String = New StreamReader(context.Request.InputStream, Text.Encoding.ASCII).ReadToEnd()
        Try
            Dim answer As Byte() = Text.Encoding.ASCII.GetBytes(idxMemObj.Encrypt.EncryptString(idxMemObj.Encrypt.DecryptString(body.Substring(body.IndexOf("="c) + 1))))
            context.Response.ContentLength64 = answer.Length
            context.Response.OutputStream.Write(answer, 0, answer.Length)
        Catch ex As Exception
            context.Response.StatusCode = 400
        End Try
        context.Response.Close()
    End Sub
End Module

' Stand-in for the date server that GetDate and GetServerDate ask (ServerURL). It answers every GET
' with a date yyyyMMdd, encrypted as ServerDecrypt decrypts it: today's date, computed for each
' request, or the date given as the second argument.
' Usage: DateServer.exe [prefix, default http://127.0.0.1:8080/bws/ver/getdateex2.ashx/] [yyyyMMdd]
Public Module DateServer

    Public Sub Main(args As String())
        Start(If(args.Length > 0, args(0), "http://127.0.0.1:8080/bws/ver/getdateex2.ashx/"), If(args.Length > 1, args(1), Nothing))
        Console.WriteLine("Date server listening")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Function Start(prefix As String, Optional answerDate As String = Nothing) As HttpListener
        Dim listener As New HttpListener()
        listener.Prefixes.Add(prefix)
        listener.Start()
        Dim worker As New Thread(Sub() Serve(listener, answerDate)) With {.IsBackground = True}
        worker.Start()
        Return listener
    End Function

    Private Sub Serve(listener As HttpListener, answerDate As String)
        Try
            Do
                Dim context = listener.GetContext()
                Dim body = Encoding.UTF8.GetBytes(Encrypt(If(answerDate, Date.Now.ToString("yyyyMMdd"))))
                context.Response.OutputStream.Write(body, 0, body.Length)
                context.Response.Close()
            Loop
        Catch ex As Exception When Not listener.IsListening
        End Try
    End Sub

    Private Function Encrypt(plainText As String) As String
        Dim keyBytes = New PasswordDeriveBytes("YOUR_SERVER_PASSPHRASE", Encoding.ASCII.GetBytes("mySaltValue"), "SHA1", 2).GetBytes(32)
        Dim encryptor = New RijndaelManaged With {.Mode = CipherMode.CBC}.CreateEncryptor(keyBytes, Encoding.ASCII.GetBytes("@1B2c3D4e5F6g7H8"))
        Dim plainTextBytes = Encoding.UTF8.GetBytes(plainText)
        Return Convert.ToBase64String(encryptor.TransformFinalBlock(plainTextBytes, 0, plainTextBytes.Length))
    End Function
End Module

' Stand-in for the server's TS service, which IndustryMain's ClsServiceMgr talks to. "TsService.exe <port>"
' listens on 127.0.0.1:<port>, serves each connection on its own thread and runs until killed. Messages are
' BinaryWriter strings "sender>text": AcceptMe is answered "Server><session>"; SetClientID is followed by one
' "IP=[..] Name=[..]" line; ServerInfo is answered "Server>TransferStarted", "Server><size>" and the bytes of
' "instance<TAB>user<TAB>password" (App.config appSettings) encrypted by ClsSecurity.funEncryptTextFile;
' Terminate or a closed connection ends the session.
Module Program
    Private intSessions As Integer

    Sub Main(args As String())
        If args.Length = 0 Then Console.Error.WriteLine("usage: TsService <port>") : Environment.Exit(1)
        Dim lsn As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        lsn.Start()
        Console.WriteLine("TsService listening on 127.0.0.1:" & args(0))
        Do
            Dim cln As TcpClient = lsn.AcceptTcpClient()
            Dim thr As New Thread(Sub() subServe(cln)) With {.IsBackground = True}
            thr.Start()
        Loop
    End Sub

    Sub subServe(cln As TcpClient)
        Dim strSession As String = "Session" & Interlocked.Increment(intSessions)
        Try
            Using cln
                Dim rdr As New BinaryReader(cln.GetStream()), wrt As New BinaryWriter(cln.GetStream())
                Do
                    Dim strMsg As String = rdr.ReadString()
                    Dim strReq As String = If(strMsg.Contains(">"), strMsg.Split(">"c)(1), strMsg)
                    Console.WriteLine(strSession & ": " & strMsg)
                    Select Case strReq.ToLower()
                        Case "acceptme" : wrt.Write("Server>" & strSession)
                        Case "setclientid" : Console.WriteLine(strSession & ": " & rdr.ReadString())
                        Case "serverinfo" : subSendServerInfo(wrt)
                        Case "terminate" : Exit Do
                    End Select
                Loop
            End Using
        Catch ex As EndOfStreamException
        Catch ex As IOException
        End Try
        Console.WriteLine(strSession & ": closed")
    End Sub

    Sub subSendServerInfo(wrt As BinaryWriter)
        Dim strPlain As String = Path.GetTempFileName(), strEnc As String = Path.GetTempFileName()
        Try
            File.WriteAllText(strPlain, String.Join(vbTab, {"Instance", "User", "Password"}.Select(Function(k) ConfigurationManager.AppSettings(k))))
            IndustryMain.ClsSecurity.funEncryptTextFile(strPlain, strEnc)
            Dim bytData As Byte() = File.ReadAllBytes(strEnc)
            wrt.Write("Server>TransferStarted")
            wrt.Write("Server>" & bytData.Length)
            wrt.Write(bytData)
            wrt.Flush()
        Finally
            File.Delete(strPlain) : File.Delete(strEnc)
        End Try
    End Sub
End Module

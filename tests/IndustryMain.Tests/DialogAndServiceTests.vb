''' <summary>The action dialogs, and the TS service client against its stand-in.</summary>
<Collection("Servers")>
Public Class DialogAndServiceTests
    ''' <summary>
    ''' Both dialogs are modal, so ShowDialog blocks until the form closes. Each form is therefore
    ''' driven from a Shown handler, which runs once the form is up inside that modal loop. The
    ''' handler picks one radio button and clicks OK.
    ''' </summary>
    <Fact>
    Public Sub EachDialogReturnsTheChosenAction()
        Using frmClient As New FrmGetActionClient, frmServer As New FrmGetActionServer
            AddHandler frmClient.Shown, Sub()
                                            frmClient.rdbUpdateClientLocal.Checked = True
                                            frmClient.btnOK.PerformClick()
                                        End Sub
            Assert.Equal(Windows.Forms.DialogResult.OK, frmClient.ShowDialog())
            ' getAction is read after the form has closed, so the chosen action must still be
            ' available once the dialog is gone.
            Assert.Equal(EnmUpdateAction.UpdateClientLocal, frmClient.getAction)
            AddHandler frmServer.Shown, Sub()
                                            frmServer.rdbUpdateServerAllFiscalYearDBs.Checked = True
                                            frmServer.btnOK.PerformClick()
                                        End Sub
            Assert.Equal(Windows.Forms.DialogResult.OK, frmServer.ShowDialog())
            Assert.Equal(EnmUpdateAction.UpdateServerAllFiscalYearDBs, frmServer.getAction)
        End Using
    End Sub

    <Fact>
    Public Sub ServerInfoComesFromTheTsService()
        Dim Info As StcServerInfo = New ClsServiceMgr().funGetServerInfo("localhost", 7700)
        Assert.Equal("localhost", Info.SqlInstance)
        Assert.Equal("sa", Info.SqlUserName)
        Assert.Equal("pw", Info.SqlPassword)
    End Sub

    <Fact>
    Public Sub ServerInfoCutShortByTheServerFailsInsteadOfHanging()
        ' Port 0 lets the system pick a free port; the client task reads it back from
        ' LocalEndpoint, so it dials the same one.
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        Dim taskServer As Task = Task.Run(Sub()
                                              ' This task plays the server's side of the exchange.
                                              ' BinaryReader.ReadString and
                                              ' BinaryWriter.Write(String) share one
                                              ' length-prefixed string format, so each string
                                              ' written here arrives as one string on the client.
                                              Using Client As Net.Sockets.TcpClient = Listener.AcceptTcpClient(), Reader As New BinaryReader(Client.GetStream), Writer As New BinaryWriter(Client.GetStream)
                                                  Reader.ReadString()                     'AcceptMe
                                                  Writer.Write("TS>PC1")
                                                  Reader.ReadString() : Reader.ReadString() : Reader.ReadString()   'SetClientID, its line, ServerInfo
                                                  Writer.Write("PC1>TransferStarted")
                                                  Writer.Write("TS>100")
                                                  ' The announced size is 100, but only 10 bytes
                                                  ' follow. Leaving the Using block closes the socket,
                                                  ' so the client meets end of stream partway through
                                                  ' the data.
                                                  Writer.Write(New Byte(9) {})            '10 of the 100 bytes, then the connection closes
                                              End Using
                                          End Sub)
        Dim taskClient As Task = Task.Run(Sub() Call New ClsServiceMgr().funGetServerInfo("127.0.0.1", CType(Listener.LocalEndpoint, Net.IPEndPoint).Port))
        ' WaitAny returns 0 when the client task ends within 20 seconds and -1 on timeout. The
        ' assertion therefore fails if the client keeps waiting for the missing 90 bytes.
        Assert.Equal(0, Task.WaitAny({taskClient}, 20000))
        ' Ending is not enough: the client must throw rather than return server info built from
        ' the partial data.
        Assert.True(taskClient.IsFaulted)
        Listener.Stop()
    End Sub
End Class

''' <summary>The action dialogs, and the TS service client against its stand-in.</summary>
<Collection("Servers")>
Public Class DialogAndServiceTests
    <Fact>
    Public Sub EachDialogReturnsTheChosenAction()
        Using frmClient As New FrmGetActionClient, frmServer As New FrmGetActionServer
            AddHandler frmClient.Shown, Sub()
                                            frmClient.rdbUpdateClientLocal.Checked = True
                                            frmClient.btnOK.PerformClick()
                                        End Sub
            Assert.Equal(Windows.Forms.DialogResult.OK, frmClient.ShowDialog())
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
End Class

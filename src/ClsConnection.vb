''' <summary>
''' The SQL login and the databases of the company: TS_0_0_1300 is the fiscal-year database
''' (TS_Company_Branch_Year) and TS_0_0 the company's year-less one (TS_Company_Branch_0000).
''' </summary>
Public Class ClsConnection
    Public Shared ServerName As String = ""
    Public Shared UserName As String = ""
    Public Shared Password As String = ""
    Public Shared TS_0_0_1300 As String = ""
    Public Shared TS_0_0 As String = ""

    Public Shared Sub Init(ByVal strServerName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal strFiscalYearDB As String)
        ServerName = strServerName
        UserName = strUserName
        Password = strPassword
        TS_0_0_1300 = strFiscalYearDB
        Dim strParts() As String = strFiscalYearDB.Split("_"c)
        strParts(strParts.Length - 1) = "0000"
        TS_0_0 = String.Join("_", strParts)
    End Sub

    ''' <summary>
    ''' Reads the saved connection from the config file and asks the server's TS service for the
    ''' SQL login, which then becomes ServerName, UserName and Password.
    ''' </summary>
    Public Shared Function funLoadConnectionInfo() As StcConnectionInfo
        Dim ConInfo As New StcConnectionInfo
        Dim Settings As System.Collections.Specialized.NameValueCollection = System.Configuration.ConfigurationManager.AppSettings
        ConInfo.ServerName = Settings("ServerName")
        ConInfo.PortNumber = CLng(Settings("PortNumber"))
        ConInfo.CompanyName = Settings("CompanyName")
        ConInfo.BranchID = Settings("BranchID")

        Dim ServerInfo As StcServerInfo = New ClsServiceMgr().funGetServerInfo(ConInfo.ServerName, CInt(ConInfo.PortNumber))
        ConInfo.SqlInstance = ServerInfo.SqlInstance
        ConInfo.SqlUserName = ServerInfo.SqlUserName
        ConInfo.SqlPassword = ServerInfo.SqlPassword

        ServerName = ConInfo.SqlInstance
        UserName = ConInfo.SqlUserName
        Password = ConInfo.SqlPassword
        Return ConInfo
    End Function

    Public Shared Sub subOpenCnn(ByVal Cnn As SqlConnection)
        Try
            If Cnn.State = ConnectionState.Closed Then Cnn.Open()
        Catch ex As Exception
            Throw New Exception(" خطا در اتصال به پايگاه داده : " & Cnn.Database, ex)
        End Try
    End Sub
End Class

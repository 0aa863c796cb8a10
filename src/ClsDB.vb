''' <summary>
''' Reaches the company's databases on ClsConnection's server. Schema.sql holds the tables read here.
''' </summary>
Public Class ClsDB
    ''' <summary>
    ''' Builds a connection string for strDatabase from the server and SQL login that ClsConnection
    ''' holds. ClsConnection.Init or funLoadConnectionInfo must run first, or its fields still hold
    ''' their initial values.
    ''' </summary>
    Public Shared Function funGetConnectionString(ByVal strDatabase As String) As String
        Return funGetConnectionString(ClsConnection.ServerName, strDatabase, ClsConnection.UserName, ClsConnection.Password)
    End Function

    ''' <summary>
    ''' This overload takes all four parts from the caller, so funGetFiscalYear can connect with a
    ''' login other than ClsConnection's.
    ''' </summary>
    Private Shared Function funGetConnectionString(ByVal strServer As String, ByVal strDatabase As String, ByVal strUser As String, ByVal strPassword As String) As String
        Dim Builder As New SqlConnectionStringBuilder
        Builder.DataSource = strServer
        Builder.InitialCatalog = strDatabase
        Builder.UserID = strUser
        Builder.Password = strPassword
        Return Builder.ConnectionString
    End Function

    ''' <summary>
    ''' The current fiscal year (for example 1399), read from the company's year-less database.
    ''' </summary>
    Public Shared Function funGetFiscalYear(ByVal strServer As String, ByVal strDatabase As String, ByVal strUser As String, ByVal strPassword As String) As String
        Using Cnn As New SqlConnection(funGetConnectionString(strServer, strDatabase, strUser, strPassword))
            ClsConnection.subOpenCnn(Cnn)
            ' TOP 1 with ORDER BY FiscalYear DESC means that if several rows are marked current,
            ' the latest year wins.
            Dim Cmd As New SqlCommand("SELECT TOP 1 FiscalYear FROM pub.tblFiscalYears WHERE IsCurrent = @IsCurrent ORDER BY FiscalYear DESC", Cnn)
            Cmd.Parameters.AddWithValue("@IsCurrent", 1)
            Dim objResult As Object = Cmd.ExecuteScalar
            ' ExecuteScalar gives Nothing when no row has IsCurrent = 1, so a database with no
            ' current year fails here with an error naming the database.
            If objResult Is Nothing Then Throw New Exception(" سال مالي جاري در پايگاه داده پيدا نشد : " & strDatabase)
            Return Convert.ToString(objResult)
        End Using
    End Function
End Class

Imports System.Drawing
#Region " Connection Info Structure "
''' <summary>
''' Holds what is needed to reach the main database server, plus the company and branch the
''' connection belongs to.
''' </summary>
Public Structure StcConnectionInfo
    Public ServerName As String
    Public SqlInstance As String
    Public SqlUserName As String
    Public SqlPassword As String
    Public CompanyName As String       'company part of the database names
    Public BranchID As String          'branch part of the database names
    Public PortNumber As Long
End Structure
#End Region

#Region " Server Info Structure "
''' <summary>
''' Unlike StcConnectionInfo, it has no server name or port, only the instance and its login.
''' </summary>
Public Structure StcServerInfo
    Public SqlInstance As String
    Public SqlUserName As String
    Public SqlPassword As String
End Structure
#End Region

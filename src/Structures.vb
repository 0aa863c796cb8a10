Imports System.Drawing
#Region " 核心数据库连接结构 "
''' <summary>
''' Holds what is needed to reach the main database server, plus the company and branch the
''' connection belongs to.
''' </summary>
Public Structure StcConnectionInfo
    Public ServerName As String
    Public SqlInstance As String
    Public SqlUserName As String
    Public SqlPassword As String
    Public CompanyName As String       '公司全称
    Public BranchID As String          '分店全称
    Public PortNumber As Long
End Structure
#End Region

#Region " 备份数据库信息结构 "
''' <summary>
''' Unlike StcConnectionInfo, it has no server name or port, only the instance and its login.
''' </summary>
Public Structure StcServerInfo
    Public SqlInstance As String
    Public SqlUserName As String
    Public SqlPassword As String
End Structure
#End Region

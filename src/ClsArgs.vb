''' <summary>
''' The start's parameters: from Industry.exe's argument string, or from the dialog when the
''' program is started with no argument.
''' </summary>
Public Class ClsArgs
    Public Shared Action As EnmUpdateAction
    Public Shared AppVersion As String = ""
    Public Shared AppEdition As String = "DontCare"
    Public Shared CompanyID As String = "0"
    Public Shared FullUpdate As Boolean = True
    Public Shared UpdateFilePath As String = ""
End Class

''' <summary>
''' Reads the program's settings from its config file (appSettings), each under the name of its
''' EnmSettings value.
''' </summary>
Public Class ClsSetting
    Public Function getIntegerValue(ByVal Setting As EnmSettings, ByVal intDefault As Integer) As Integer
        Dim intResult As Integer
        If Integer.TryParse(System.Configuration.ConfigurationManager.AppSettings(Setting.ToString), intResult) Then Return intResult
        Return intDefault
    End Function
End Class

''' <summary>
''' Turns the dialog's choice into an update action: a local client update when its button is
''' checked, otherwise a remote one.
''' </summary>
Public Class FrmGetActionClient

    Public Function getAction() As EnmUpdateAction
        If rdbUpdateClientLocal.Checked Then Return EnmUpdateAction.UpdateClientLocal
        Return EnmUpdateAction.UpdateClientRemote
    End Function

End Class

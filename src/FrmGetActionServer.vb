''' <summary>
''' Turns the dialog's radio choice into a server update action. The buttons are tested in this
''' order, and when none of the three named ones is checked, the current fiscal year is updated.
''' </summary>
Public Class FrmGetActionServer

    Public Function getAction() As EnmUpdateAction
        If rdbUpdateServerJustFiscalYearDB.Checked Then Return EnmUpdateAction.UpdateServerJustFiscalYearDB
        If rdbUpdateServerAllFiscalYearDBs.Checked Then Return EnmUpdateAction.UpdateServerAllFiscalYearDBs
        If rdbUpdateServerAllDBs.Checked Then Return EnmUpdateAction.UpdateServerAllDBs
        Return EnmUpdateAction.UpdateServerCurrentFiscalYear
    End Function

End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmGetActionServer
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.rdbUpdateServerCurrentFiscalYear = New System.Windows.Forms.RadioButton()
        Me.rdbUpdateServerJustFiscalYearDB = New System.Windows.Forms.RadioButton()
        Me.rdbUpdateServerAllFiscalYearDBs = New System.Windows.Forms.RadioButton()
        Me.rdbUpdateServerAllDBs = New System.Windows.Forms.RadioButton()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'rdbUpdateServerCurrentFiscalYear
        '
        Me.rdbUpdateServerCurrentFiscalYear.Checked = True
        Me.rdbUpdateServerCurrentFiscalYear.Location = New System.Drawing.Point(12, 12)
        Me.rdbUpdateServerCurrentFiscalYear.Name = "rdbUpdateServerCurrentFiscalYear"
        Me.rdbUpdateServerCurrentFiscalYear.Size = New System.Drawing.Size(400, 32)
        Me.rdbUpdateServerCurrentFiscalYear.TabIndex = 0
        Me.rdbUpdateServerCurrentFiscalYear.Text = "بروزرسانی سال مالی جاری"
        '
        'rdbUpdateServerJustFiscalYearDB
        '
        Me.rdbUpdateServerJustFiscalYearDB.Location = New System.Drawing.Point(12, 50)
        Me.rdbUpdateServerJustFiscalYearDB.Name = "rdbUpdateServerJustFiscalYearDB"
        Me.rdbUpdateServerJustFiscalYearDB.Size = New System.Drawing.Size(400, 32)
        Me.rdbUpdateServerJustFiscalYearDB.TabIndex = 1
        Me.rdbUpdateServerJustFiscalYearDB.Text = "فقط پایگاه داده سال مالی"
        '
        'rdbUpdateServerAllFiscalYearDBs
        '
        Me.rdbUpdateServerAllFiscalYearDBs.Location = New System.Drawing.Point(12, 88)
        Me.rdbUpdateServerAllFiscalYearDBs.Name = "rdbUpdateServerAllFiscalYearDBs"
        Me.rdbUpdateServerAllFiscalYearDBs.Size = New System.Drawing.Size(400, 32)
        Me.rdbUpdateServerAllFiscalYearDBs.TabIndex = 2
        Me.rdbUpdateServerAllFiscalYearDBs.Text = "همه پایگاه های داده سال های مالی"
        '
        'rdbUpdateServerAllDBs
        '
        Me.rdbUpdateServerAllDBs.Location = New System.Drawing.Point(12, 126)
        Me.rdbUpdateServerAllDBs.Name = "rdbUpdateServerAllDBs"
        Me.rdbUpdateServerAllDBs.Size = New System.Drawing.Size(400, 32)
        Me.rdbUpdateServerAllDBs.TabIndex = 3
        Me.rdbUpdateServerAllDBs.Text = "همه پایگاه های داده"
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(12, 174)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(110, 38)
        Me.btnOK.TabIndex = 4
        Me.btnOK.Text = "تایید"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(130, 174)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(110, 38)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "انصراف"
        '
        'FrmGetActionServer
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(424, 224)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.rdbUpdateServerCurrentFiscalYear)
        Me.Controls.Add(Me.rdbUpdateServerJustFiscalYearDB)
        Me.Controls.Add(Me.rdbUpdateServerAllFiscalYearDBs)
        Me.Controls.Add(Me.rdbUpdateServerAllDBs)
        Me.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmGetActionServer"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "انتخاب محدوده بروزرسانی سرور"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents rdbUpdateServerCurrentFiscalYear As System.Windows.Forms.RadioButton
    Public WithEvents rdbUpdateServerJustFiscalYearDB As System.Windows.Forms.RadioButton
    Public WithEvents rdbUpdateServerAllFiscalYearDBs As System.Windows.Forms.RadioButton
    Public WithEvents rdbUpdateServerAllDBs As System.Windows.Forms.RadioButton
    Public WithEvents btnOK As System.Windows.Forms.Button
    Public WithEvents btnCancel As System.Windows.Forms.Button
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmGetActionClient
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
        Me.rdbUpdateClientRemote = New System.Windows.Forms.RadioButton()
        Me.rdbUpdateClientLocal = New System.Windows.Forms.RadioButton()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'rdbUpdateClientRemote
        '
        Me.rdbUpdateClientRemote.Checked = True
        Me.rdbUpdateClientRemote.Location = New System.Drawing.Point(12, 12)
        Me.rdbUpdateClientRemote.Name = "rdbUpdateClientRemote"
        Me.rdbUpdateClientRemote.Size = New System.Drawing.Size(400, 32)
        Me.rdbUpdateClientRemote.TabIndex = 0
        Me.rdbUpdateClientRemote.Text = "بروزرسانی کلاینت از سرور"
        '
        'rdbUpdateClientLocal
        '
        Me.rdbUpdateClientLocal.Location = New System.Drawing.Point(12, 50)
        Me.rdbUpdateClientLocal.Name = "rdbUpdateClientLocal"
        Me.rdbUpdateClientLocal.Size = New System.Drawing.Size(400, 32)
        Me.rdbUpdateClientLocal.TabIndex = 1
        Me.rdbUpdateClientLocal.Text = "بروزرسانی کلاینت از فایل"
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(12, 98)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(110, 38)
        Me.btnOK.TabIndex = 2
        Me.btnOK.Text = "تایید"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(130, 98)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(110, 38)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "انصراف"
        '
        'FrmGetActionClient
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(424, 148)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.rdbUpdateClientRemote)
        Me.Controls.Add(Me.rdbUpdateClientLocal)
        Me.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmGetActionClient"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "انتخاب نوع بروزرسانی"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents rdbUpdateClientRemote As System.Windows.Forms.RadioButton
    Public WithEvents rdbUpdateClientLocal As System.Windows.Forms.RadioButton
    Public WithEvents btnOK As System.Windows.Forms.Button
    Public WithEvents btnCancel As System.Windows.Forms.Button
End Class

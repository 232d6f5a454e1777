<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Explorer
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.explorerBrowser = New Microsoft.WindowsAPICodePack.Controls.WindowsForms.ExplorerBrowser()
        Me.SuspendLayout()
        '
        'explorerBrowser
        '
        Me.explorerBrowser.AutoValidate = System.Windows.Forms.AutoValidate.EnableAllowFocusChange
        Me.explorerBrowser.Dock = System.Windows.Forms.DockStyle.Fill
        Me.explorerBrowser.Location = New System.Drawing.Point(0, 0)
        Me.explorerBrowser.Name = "explorerBrowser"
        Me.explorerBrowser.PropertyBagName = "Microsoft.WindowsAPICodePack.Controls.WindowsForms.ExplorerBrowser"
        Me.explorerBrowser.Size = New System.Drawing.Size(726, 574)
        Me.explorerBrowser.TabIndex = 1
        '
        'Explorer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoValidate = System.Windows.Forms.AutoValidate.EnableAllowFocusChange
        Me.CausesValidation = False
        Me.Controls.Add(Me.explorerBrowser)
        Me.Name = "Explorer"
        Me.Size = New System.Drawing.Size(726, 574)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents explorerBrowser As Microsoft.WindowsAPICodePack.Controls.WindowsForms.ExplorerBrowser

End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ModemDialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ModemDialog))
        Me.TeleGroup = New System.Windows.Forms.GroupBox
        Me.TeleBox = New System.Windows.Forms.MaskedTextBox
        Me.PreGroup = New System.Windows.Forms.GroupBox
        Me.PreText = New System.Windows.Forms.TextBox
        Me.PostGroup = New System.Windows.Forms.GroupBox
        Me.PostText = New System.Windows.Forms.TextBox
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel
        Me.OK_Button = New System.Windows.Forms.Button
        Me.Cancel_Button = New System.Windows.Forms.Button
        Me.TeleGroup.SuspendLayout()
        Me.PreGroup.SuspendLayout()
        Me.PostGroup.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TeleGroup
        '
        Me.TeleGroup.Controls.Add(Me.TeleBox)
        resources.ApplyResources(Me.TeleGroup, "TeleGroup")
        Me.TeleGroup.Name = "TeleGroup"
        Me.TeleGroup.TabStop = False
        '
        'TeleBox
        '
        resources.ApplyResources(Me.TeleBox, "TeleBox")
        Me.TeleBox.Name = "TeleBox"
        Me.TeleBox.TextMaskFormat = System.Windows.Forms.MaskFormat.ExcludePromptAndLiterals
        '
        'PreGroup
        '
        Me.PreGroup.Controls.Add(Me.PreText)
        resources.ApplyResources(Me.PreGroup, "PreGroup")
        Me.PreGroup.Name = "PreGroup"
        Me.PreGroup.TabStop = False
        '
        'PreText
        '
        resources.ApplyResources(Me.PreText, "PreText")
        Me.PreText.Name = "PreText"
        '
        'PostGroup
        '
        Me.PostGroup.Controls.Add(Me.PostText)
        resources.ApplyResources(Me.PostGroup, "PostGroup")
        Me.PostGroup.Name = "PostGroup"
        Me.PostGroup.TabStop = False
        '
        'PostText
        '
        resources.ApplyResources(Me.PostText, "PostText")
        Me.PostText.Name = "PostText"
        '
        'TableLayoutPanel1
        '
        resources.ApplyResources(Me.TableLayoutPanel1, "TableLayoutPanel1")
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        '
        'OK_Button
        '
        resources.ApplyResources(Me.OK_Button, "OK_Button")
        Me.OK_Button.Name = "OK_Button"
        '
        'Cancel_Button
        '
        resources.ApplyResources(Me.Cancel_Button, "Cancel_Button")
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Name = "Cancel_Button"
        '
        'ModemDialog
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.TeleGroup)
        Me.Controls.Add(Me.PreGroup)
        Me.Controls.Add(Me.PostGroup)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ModemDialog"
        Me.ShowInTaskbar = False
        Me.TeleGroup.ResumeLayout(False)
        Me.TeleGroup.PerformLayout()
        Me.PreGroup.ResumeLayout(False)
        Me.PreGroup.PerformLayout()
        Me.PostGroup.ResumeLayout(False)
        Me.PostGroup.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TeleGroup As System.Windows.Forms.GroupBox
    Friend WithEvents PreGroup As System.Windows.Forms.GroupBox
    Friend WithEvents PostGroup As System.Windows.Forms.GroupBox
    Friend WithEvents TeleBox As System.Windows.Forms.MaskedTextBox
    Friend WithEvents PreText As System.Windows.Forms.TextBox
    Friend WithEvents PostText As System.Windows.Forms.TextBox
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button

End Class

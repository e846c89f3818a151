<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ContInfos
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TextBoxInformations = New System.Windows.Forms.TextBox
        Me.Btn_OK = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'TextBoxInformations
        '
        Me.TextBoxInformations.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBoxInformations.Location = New System.Drawing.Point(0, 0)
        Me.TextBoxInformations.Multiline = True
        Me.TextBoxInformations.Name = "TextBoxInformations"
        Me.TextBoxInformations.ReadOnly = True
        Me.TextBoxInformations.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TextBoxInformations.Size = New System.Drawing.Size(434, 338)
        Me.TextBoxInformations.TabIndex = 1
        Me.TextBoxInformations.WordWrap = False
        '
        'Btn_OK
        '
        Me.Btn_OK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Btn_OK.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Btn_OK.Location = New System.Drawing.Point(0, 338)
        Me.Btn_OK.Name = "Btn_OK"
        Me.Btn_OK.Size = New System.Drawing.Size(434, 23)
        Me.Btn_OK.TabIndex = 0
        Me.Btn_OK.Text = "OK"
        Me.Btn_OK.UseVisualStyleBackColor = True
        '
        'ContInfos
        '
        Me.AcceptButton = Me.Btn_OK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Btn_OK
        Me.ClientSize = New System.Drawing.Size(434, 361)
        Me.Controls.Add(Me.TextBoxInformations)
        Me.Controls.Add(Me.Btn_OK)
        Me.MinimizeBox = False
        Me.Name = "ContInfos"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "ContInfos"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TextBoxInformations As System.Windows.Forms.TextBox
    Friend WithEvents Btn_OK As System.Windows.Forms.Button
End Class

Namespace DrawUserTexts
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WS2D_FormTableDihedral
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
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

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.PictureBoxDihedral = New System.Windows.Forms.PictureBox()
        CType(Me.PictureBoxDihedral, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PictureBoxDihedral
        '
        Me.PictureBoxDihedral.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.PictureBoxDihedral.BackgroundImage = Global.My.Resources.Resources.Table_Dihedral
        Me.PictureBoxDihedral.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.PictureBoxDihedral.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.PictureBoxDihedral.Location = New System.Drawing.Point(0, 0)
        Me.PictureBoxDihedral.Name = "PictureBoxDihedral"
        Me.PictureBoxDihedral.Size = New System.Drawing.Size(327, 197)
        Me.PictureBoxDihedral.TabIndex = 0
        Me.PictureBoxDihedral.TabStop = False
        '
        'WS2D_FormTableDihedral
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(327, 197)
        Me.Controls.Add(Me.PictureBoxDihedral)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "WS2D_FormTableDihedral"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "WS2D - Dihedral table"
        Me.TopMost = True
        CType(Me.PictureBoxDihedral, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents PictureBoxDihedral As PictureBox
End Class
End Namespace

Imports Rhino

Namespace DrawUserTexts
Public Class WS2D_FormTableDihedral

    Public Property Doc As RhinoDoc
    Public Property X As Integer
    Public Property Y As Integer

    Public Sub New(RhDoc As RhinoDoc)
        Doc = RhDoc
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub


    Private Sub PictureBoxDihedral_MouseClick(sender As Object, e As MouseEventArgs) Handles PictureBoxDihedral.MouseClick
        X = e.X
        Y = e.Y
        Me.Close()

    End Sub


End Class
End Namespace

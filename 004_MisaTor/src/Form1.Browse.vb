Option Compare Text

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub SearchWorkspacesCursor()
        Throw New NotImplementedException()
    End Sub

    Private Sub TreeDoubleClick(node As TreeNode)
        Throw New NotImplementedException()
    End Sub

End Class

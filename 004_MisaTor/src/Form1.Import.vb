Option Compare Text

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub ImportHere(folderid As String, foldername As String, bolTest As Boolean, imagekey As String, importtype As String)
        Throw New NotImplementedException()
    End Sub

    Private Sub ImportFolder(path As String, folderid As String, foldertype As String, foldername As String)
        Throw New NotImplementedException()
    End Sub

    Private Function CreateOrFindFolder(parentid As String, foldername As String, foldertype As String, bolCSV As Boolean, bolPST As Boolean) As Object
        Throw New NotImplementedException()
    End Function

    Private Function GetDocType(extension As String, ByRef doctype As String) As Boolean
        Throw New NotImplementedException()
    End Function

    Private Function IsDuplicate(docname As String, folderid As String, filepath As String, ByRef duplicateobj As Object) As Boolean
        Throw New NotImplementedException()
    End Function

    Private Function IsZipDuplicate(docname As String, folderid As String, filepath As String, ByRef duplicateobj As Object) As Boolean
        Throw New NotImplementedException()
    End Function

End Class

Option Compare Text

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Function ExportDoc(document As Object, location As String, ByRef isDuplicate As Boolean, ByRef retry As Boolean, Optional ByRef writtenPath As String = "") As Boolean
        Throw New NotImplementedException()
    End Function

    Private Function GetweldaVoPath(document As Object) As String
        Throw New NotImplementedException()
    End Function

    Private Sub UpdateFileTimeStamps(filename As String, created As Object, edited As Object, accessed As Object)
        Throw New NotImplementedException()
    End Sub

    Private Function GetCSVString(value As String, row() As String, ByRef hasCSV As Boolean) As String
        Throw New NotImplementedException()
    End Function

End Class

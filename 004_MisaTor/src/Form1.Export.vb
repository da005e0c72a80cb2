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

    ''' <summary>
    ''' Puts a CSV row's values into the %csv1..%csv4 placeholders of value; hasCSV is set when one
    ''' was found.
    ''' </summary>
    Private Function GetCSVString(value As String, row() As String, ByRef hasCSV As Boolean) As String
        For i As Integer = 4 To 1 Step -1
            If value.Contains("%csv" & i) Then
                hasCSV = True
                value = value.Replace("%csv" & i, If(i <= row.Length, row(i - 1), ""))
            End If
        Next
        Return value
    End Function

End Class

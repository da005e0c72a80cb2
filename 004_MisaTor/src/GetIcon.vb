' Stand-in for the shell's icon API, which is not here: each file type gets one plain image of
' the requested size.
''' <summary>
''' Icons for the ZIP tree.
''' </summary>
Public Class GetIcon
    Public Enum IconSize
        SHGFI_LARGEICON = 0
        SHGFI_SMALLICON = 1
    End Enum

    Public Shared Function GetFileIcon(extension As String, size As IconSize) As Image
        Return PlainIcon(If(size = IconSize.SHGFI_LARGEICON, 32, 16), Color.WhiteSmoke)
    End Function

    Public Shared Function GetFolderIcon(folderPath As String, open As Boolean) As Image
        Return PlainIcon(16, Color.Khaki)
    End Function

    Private Shared Function PlainIcon(pixels As Integer, fill As Color) As Image
        Dim icon As New Bitmap(pixels, pixels)
        Using g As Graphics = Graphics.FromImage(icon)
            g.Clear(fill)
            g.DrawRectangle(Pens.Gray, 0, 0, pixels - 1, pixels - 1)
        End Using
        Return icon
    End Function
End Class

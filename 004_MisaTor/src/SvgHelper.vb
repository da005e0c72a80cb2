Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Inlines an SVG logo into the report's HTML.
''' </summary>
Public Class SvgHelper
    ''' <summary>
    ''' Returns the SVG markup of svgPath, without its XML prolog, inside a DIV with the given size.
    ''' A height of "0px" keeps the logo's own proportions.
    ''' </summary>
    Public Shared Function AddSvgToHtml(svgPath As String, width As String, height As String, cssClass As String, altText As String) As String
        Dim svg As String = File.ReadAllText(svgPath)
        svg = Regex.Replace(svg, "<\?xml[^>]*\?>|<!DOCTYPE[^>]*>", "", RegexOptions.IgnoreCase).Trim()
        Dim style As String = "width:" & width & ";"
        If height <> "0px" And height <> "" Then style &= "height:" & height & ";"
        Return "<div class=""" & cssClass & """ title=""" & Net.WebUtility.HtmlEncode(altText) & """ style=""" & style & """>" &
            Regex.Replace(svg, "<svg\b", "<svg width=""100%""", RegexOptions.IgnoreCase) & "</div>"
    End Function
End Class

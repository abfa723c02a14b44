Option Compare Text

Imports System.Xml
Namespace pelleno.DraraRel
Partial Public Class Converter
    ' PLACEHOLDER (issue 4) - to be replaced
    Private Function ConvertAttributes(ByRef oNode As XmlElement, ByVal sNodeType As String) As Boolean
        Return True
    End Function
    Private Sub ConvertFieldDate(ByRef oField As XmlElement)
    End Sub
    Private Sub ConvertFieldHtmlTag(ByRef oField As XmlElement)
    End Sub
    Private Sub ConvertFieldUploadPath(ByRef oField As XmlElement)
    End Sub
End Class
End Namespace

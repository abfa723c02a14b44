Option Compare Text

Imports System.Xml
Namespace pelleno.DraraRel
Partial Public Class Converter
    ' PLACEHOLDER (issue 5) - to be replaced
    Private Function ResolveLinkDbId(oDoc As XmlDocument, oLinkDbNode As XmlNode) As String
        Return ""
    End Function
    Private Sub ResolveMenuItem(oDoc As XmlDocument, sOldTblName As String, sNewTblName As String)
    End Sub
    Private Sub RenameRelatedNodes(oDoc As XmlDocument, sOldTblName As String, sNewTblName As String)
    End Sub
    Private Sub CleanMenuItem(oDoc As XmlDocument, sTblName As String)
    End Sub
End Class
End Namespace

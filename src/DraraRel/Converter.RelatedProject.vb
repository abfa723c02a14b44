Option Compare Text

Imports System.Xml
Namespace pelleno.DraraRel
Partial Public Class Converter

#Region "Related project"

    ''' <summary>
    ''' Returns the DBID under which a lookup database of the related project is imported. A
    ''' lookup database of the main project with the same DBID and connection is the same one, so
    ''' "" is returned and nothing is imported; a DBID used by another one gets a number appended,
    ''' e.g. "Lookup" becomes "Lookup2".
    ''' </summary>
    Private Function ResolveLinkDbId(oDoc As XmlDocument, oLinkDbNode As XmlNode) As String
        Dim oLinkDb = CType(oLinkDbNode, XmlElement)
        Dim sRelatedDBid = oLinkDb.GetAttribute("DBID")
        Dim sDBid = sRelatedDBid
        Dim iIndex As Integer = 1
        Dim oNode = CType(oDoc.SelectSingleNode("/Project/LinkDatabase[@DBID=" & XPathLiteral(sDBid) & "]"), XmlElement)
        While oNode IsNot Nothing
            Dim bSame = True
            For Each sAttr In {"DBType", "DBHost", "DBPort", "DBName", "DBPath", "DBConnstr"}
                If oNode.GetAttribute(sAttr) <> oLinkDb.GetAttribute(sAttr) Then bSame = False
            Next
            If bSame Then Return String.Empty
            iIndex += 1
            sDBid = sRelatedDBid & iIndex
            oNode = CType(oDoc.SelectSingleNode("/Project/LinkDatabase[@DBID=" & XPathLiteral(sDBid) & "]"), XmlElement)
        End While
        Return sDBid
    End Function

    ''' <summary>
    ''' Points the menu items that follow a table at its new name. A table copied within the
    ''' document being converted (a summary report made from it) takes the document's own items
    ''' (no MenuSource); a table imported from the related project takes the items that came from
    ''' that project (MenuSource set), which then belong to this document.
    ''' </summary>
    Private Sub ResolveMenuItem(oDoc As XmlDocument, sOldTblName As String, sNewTblName As String)
        Dim bImport = oDoc IsNot currentXmlDoc
        For Each oMenuNode As XmlElement In oDoc.SelectNodes("/Project/Menu[@MenuUrl=" & XPathLiteral(sOldTblName) & "]")
            If bImport = (oMenuNode.GetAttribute("MenuSource") <> "") Then
                oMenuNode.SetAttribute("MenuUrl", sNewTblName)
                oMenuNode.RemoveAttribute("MenuSource")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rewrites every attribute that holds a table name (report source, master table, lookup
    ''' table, chart source and drill table, dashboard source, script key) from the old name to
    ''' the new one. The TblName of the table itself is left alone.
    ''' </summary>
    Private Sub RenameRelatedNodes(oDoc As XmlDocument, sOldTblName As String, sNewTblName As String)
        For Each sAttr In {"TblRptSrc", "TblMasterTbl", "FldTagLnkTbl", "ChartSourceTable", "ChartDrillTable", "SourceTable", "ScriptL1Key"}
            For Each oAttr As XmlNode In oDoc.SelectNodes("//@" & sAttr & "[.=" & XPathLiteral(sOldTblName) & "]")
                oAttr.Value = sNewTblName
            Next
        Next
    End Sub

    ''' <summary>
    ''' Hides, as SyncRelatedProject does, the menu items pointing at sTblName (at any table when
    ''' it is "") that the document does not generate. Custom URLs and items without a URL stay.
    ''' </summary>
    Private Sub CleanMenuItem(oDoc As XmlDocument, sTblName As String)
        For Each oMenuNode As XmlElement In oDoc.SelectNodes("/Project/Menu")
            Dim sMenuUrl = oMenuNode.GetAttribute("MenuUrl")
            If sMenuUrl <> "" And (sTblName = "" Or sMenuUrl = sTblName) And oMenuNode.GetAttribute("MenuCustomUrl") <> "1" Then
                If oDoc.SelectSingleNode("/Project/Database/Table[@TblName=" & XPathLiteral(sMenuUrl) & " and @TblGen='1']") Is Nothing Then
                    oMenuNode.SetAttribute("MenuShow", "0")
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The value as an XPath string literal for this class's attribute tests: in apostrophes, or in
    ''' quotes when it holds an apostrophe, so a name such as O'Hara still makes a valid query.
    ''' </summary>
    Private Function XPathLiteral(sValue As String) As String
        If sValue.Contains("'") Then Return """" & sValue & """"
        Return "'" & sValue & "'"
    End Function

#End Region

End Class
End Namespace

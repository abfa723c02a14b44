Option Compare Text

Imports System
Imports System.IO
Imports System.Text.Encoding
Imports System.Xml
Imports System.Windows.Forms

Namespace pelleno.DraraRel
Partial Public Class Converter

    ''' <summary>
    ''' Lower-cases first, so both the matches and the whole result are lower case, e.g. "ChangePwd"
    ''' becomes "changepassword" and "ForgotPwd_x" becomes "resetpassword_x"; the Replace calls
    ''' match anywhere in the string, not only the whole value.
    ''' </summary>
    Private Function ConvertCtrlID(ByVal Value As String) As String
        Return Value.ToLowerInvariant().Replace("changepwd", "changepassword").Replace("forgotpwd", "resetpassword")
    End Function

    ''' <summary>
    ''' SetAttribute adds the attribute if it is absent and overwrites it otherwise.
    ''' </summary>
    Private Sub SaveAttribute(ByRef Node As XmlElement, ByVal Name As String, ByVal Value As String)
        Node.SetAttribute(Name, Value)
    End Sub

    Private Sub SaveCData(ByRef Node As XmlElement, ByVal Value As String)
        ' The CDATA node is created from currentXmlDoc, so this needs currentXmlDoc to be set and
        ' to own Node; the section is appended after any existing children rather than replacing
        ' them.
        Dim newcdata As XmlCDataSection = currentXmlDoc.CreateCDataSection(Value)
        Node.AppendChild(newcdata)
    End Sub

    Private Function RemoveQuote(ByVal val As String) As String
        ' A lone quote character starts and ends with a quote but has length 1, so the length
        ' check returns it unchanged; "\"abc\"" becomes abc and "\"\"" becomes an empty string.
        If val.StartsWith("""") AndAlso val.EndsWith("""") Then
            If val.Length >= 2 Then
                Return val.Substring(1, val.Length - 2)
            End If
        End If
        Return val
    End Function

    Private Sub ProcessUserLevels(ByRef ProjNode As XmlElement)
        ' Returns early unless an allowed upgrade goes from below version 5 to 5 or later for
        ' product type 1; every change below depends on that.
        If Not m_UpgradeRequired OrElse Not m_AllowUpgrade OrElse Not m_SourceIntVer < 5 OrElse Not m_TargetIntVer >= 5 OrElse Not m_TargetPrdType = TargetProductType.Web Then
            Return
        End If
        Dim noUserLevelCompat As String = ProjNode.GetAttribute("NoUserLevelCompat")
        ' An absent attribute reads as an empty string, so both missing and blank values become
        ' "0", while any existing value is kept.
        If String.IsNullOrEmpty(noUserLevelCompat) Then
            ProjNode.SetAttribute("NoUserLevelCompat", "0")
        End If
        For Each dbnode As XmlNode In ProjNode.ChildNodes
            If dbnode.Name.ToLower() = "database" Then
                For Each tblNode As XmlNode In dbnode.ChildNodes
                    If tblNode.Name.ToLower() = "table" Then
                        Dim loaded As String = CType(tblNode, XmlElement).GetAttribute("TblLoaded")
                        ' Only tables with TblLoaded "1" are rewritten; under Option Compare Text
                        ' this is a case-insensitive string comparison.
                        If loaded = "1" Then
                            Dim anonymous As String = CType(tblNode, XmlElement).GetAttribute("TblAnonymous")
                            Dim intAnonymous As Integer
                            If Integer.TryParse(anonymous, intAnonymous) Then
                                ' Bit 0x8 of the anonymous permission mask selects tables that
                                ' gets the extra 0x20 and 0x40 bits, e.g. 8 becomes 104 and 12
                                ' becomes 108, while 3 is left alone; non-numeric values are left
                                ' unchanged.
                                Dim usingAnonymous As Boolean = (intAnonymous And &H8) = &H8
                                If usingAnonymous Then
                                    anonymous = (intAnonymous Or &H20 Or &H40).ToString()
                                    CType(tblNode, XmlElement).SetAttribute("TblAnonymous", anonymous)
                                End If
                            End If
                            Dim security As String = CType(tblNode, XmlElement).GetAttribute("TblSecurity")
                            Dim newsecurity As String = ""
                            If Not String.IsNullOrEmpty(security) Then
                                ' TblSecurity holds semicolon-separated entries of the form
                                ' id,name,privileges, rebuilt one by one into newsecurity.
                                Dim levels As String() = security.Split(";"c)
                                For iLevel As Integer = 0 To levels.GetUpperBound(0)
                                    Dim fields As String() = levels(iLevel).Split(","c)
                                    ' An entry with three or more comma-separated parts is rebuilt
                                    ' from its first three parts only, so any further parts are
                                    ' dropped; if its privilege part is not an integer, the entry
                                    ' is copied through verbatim.
                                    If fields.GetUpperBound(0) >= 2 Then
                                        Dim lvlid As String = fields(0)
                                        Dim lvlname As String = fields(1)
                                        Dim lvlpriv As String = fields(2)
                                        Dim intLvlPriv As Integer
                                        If Integer.TryParse(lvlpriv, intLvlPriv) Then
                                            Dim usingAnonymousPriv As Boolean = (intLvlPriv And &H8) = &H8
                                            ' The same bit rule as TblAnonymous, e.g.
                                            ' "1,Admin,8;2,User,3" becomes "1,Admin,104;2,User,3".
                                            If usingAnonymousPriv Then
                                                lvlpriv = (intLvlPriv Or &H20 Or &H40).ToString()
                                            End If
                                            If Not String.IsNullOrEmpty(newsecurity) Then
                                                newsecurity += ";"
                                            End If
                                            newsecurity += lvlid + "," + lvlname + "," + lvlpriv
                                        Else
                                            If Not String.IsNullOrEmpty(newsecurity) Then
                                                newsecurity += ";"
                                            End If
                                            newsecurity += levels(iLevel)
                                        End If
                                    Else
                                        ' Entries with fewer than three parts are copied through
                                        ' verbatim, with a separator added only after the first
                                        ' kept entry.
                                        If Not String.IsNullOrEmpty(newsecurity) Then
                                            newsecurity += ";"
                                        End If
                                        newsecurity += levels(iLevel)
                                    End If
                                Next
                            End If
                            ' Always written for loaded tables, so an absent TblSecurity becomes
                            ' an empty attribute.
                            CType(tblNode, XmlElement).SetAttribute("TblSecurity", newsecurity)
                        End If
                    End If
                Next
            End If
        Next
    End Sub

    Private Sub ProcessProjectID(ByRef ProjNode As XmlElement)
        Dim projId As String = ProjNode.GetAttribute("ProjID")
        ' Missing or blank IDs get a new GUID in "B" format, i.e. wrapped in braces.
        If String.IsNullOrEmpty(projId) Then
            ProjNode.SetAttribute("ProjID", Guid.NewGuid().ToString("B"))
        End If
        ' AppRelatedProject is read as a file path and loaded directly, so a relative path
        ' resolves against the process's current directory.
        Dim relatedProjectFile As String = ProjNode.GetAttribute("AppRelatedProject")
        If Not String.IsNullOrEmpty(relatedProjectFile) Then
            Try
                Dim xmlDoc As XmlDocument = New XmlDocument()
                xmlDoc.Load(relatedProjectFile)
                Dim projNode2 As XmlElement = xmlDoc.DocumentElement
                ' ToLower makes the root-name check case-insensitive; a file with any other root
                ' is left untouched and its menus are not relinked.
                If projNode2.Name.ToLower() = "project" Then
                    projId = projNode2.GetAttribute("ProjID")
                    If String.IsNullOrEmpty(projId) Then
                        projId = Guid.NewGuid().ToString("B")
                        projNode2.SetAttribute("ProjID", projId)
                        ' The related file is overwritten as UTF-8 only when it lacked an ID, so
                        ' that the ID written into this project's menus stays stable across later
                        ' runs.
                        Using projectWriter As StreamWriter = New StreamWriter(relatedProjectFile, False, UTF8)
                            xmlDoc.Save(projectWriter)
                        End Using
                    End If
                    If Not String.IsNullOrEmpty(projId) Then
                        ' find reportmaker main menu
                        Dim menuNodes As XmlNodeList = ProjNode.SelectNodes("Menu")
                        For Each menuNode As XmlNode In menuNodes
                            Dim menuSource As String = CType(menuNode, XmlElement).GetAttribute("MenuSource")
                            ' String.EndsWith is case-sensitive regardless of Option Compare Text;
                            ' matching menus have their MenuSource replaced by the related
                            ' project's ID.
                            If Not String.IsNullOrEmpty(menuSource) AndAlso menuSource.EndsWith("ReportMaker") Then
                                CType(menuNode, XmlElement).SetAttribute("MenuSource", projId)
                            End If
                        Next
                    End If
                End If
                projNode2 = Nothing
                xmlDoc = Nothing
            Catch ex As Exception
                ' Any failure while loading, parsing or saving the related file ends the method
                ' silently; the ProjID already set on ProjNode and any menus changed before the
                ' failure remain.
                Return
            End Try
        End If
    End Sub

    Private Sub ProcessTableSetting(ByRef ProjNode As XmlElement)
        ' SecTbl names the table whose TblVar is later used to rewrite RegisterReturnPage after
        ' the table loop.
        Dim mastertbl As String = ProjNode.GetAttribute("SecTbl")
        Dim mastertblvar As String = ""
        ' Project-wide values that the version 9 step copies into tables that use global settings.
        Dim InlineDelete As String = ProjNode.GetAttribute("InlineDelete")
        Dim ModalSearch As String = ProjNode.GetAttribute("ModalSearch")

        For Each dbnode As XmlNode In ProjNode.ChildNodes
            If dbnode.Name.ToLower() = "database" Then
                For Each tblNode As XmlNode In dbnode.ChildNodes
                    If tblNode.Name.ToLower() = "table" Then
                        ' Cleared for every table on every run, whatever the versions.
                        CType(tblNode, XmlElement).SetAttribute("TblGenList", String.Empty)
                        If m_UpgradeRequired AndAlso m_AllowUpgrade AndAlso m_TargetIntVer >= 3 AndAlso m_TargetProduct = "DBAPP" Then
                            ' set local setting
                            CType(tblNode, XmlElement).SetAttribute("TblUseGlobal", "0")
                        End If
                        If m_UpgradeRequired AndAlso m_AllowUpgrade AndAlso m_SourceIntVer < 5 AndAlso m_TargetIntVer >= 5 AndAlso m_TargetProduct = "PHP" Then
                            ' update return page if it uses variable
                            Dim tblName As String = CType(tblNode, XmlElement).GetAttribute("TblName")
                            Dim tblVar As String = CType(tblNode, XmlElement).GetAttribute("TblVar")
                            If String.IsNullOrEmpty(tblVar) Then
                                ' This skips all remaining steps for this table, not just the
                                ' return-page rewrite, whenever this PHP block applies and TblVar
                                ' is blank.
                                Continue For
                            End If
                            If tblName = mastertbl Then
                                mastertblvar = tblVar
                            End If
                            Dim tblproptext As String = CType(tblNode, XmlElement).GetAttribute("TblAddReturnPage")
                            If Not String.IsNullOrEmpty(tblproptext) Then
                                ' References through the table's own variable become $this, e.g.
                                ' with TblVar orders, "$orders->getUrl()" becomes
                                ' "$this->getUrl()".
                                tblproptext = tblproptext.Replace("$" + tblVar + "->", "$this->")
                                CType(tblNode, XmlElement).SetAttribute("TblAddReturnPage", tblproptext)
                            End If
                            tblproptext = CType(tblNode, XmlElement).GetAttribute("TblEditReturnPage")
                            If Not String.IsNullOrEmpty(tblproptext) Then
                                tblproptext = tblproptext.Replace("$" + tblVar + "->", "$this->")
                                CType(tblNode, XmlElement).SetAttribute("TblEditReturnPage", tblproptext)
                            End If
                            Dim loaded As String = CType(tblNode, XmlElement).GetAttribute("TblLoaded")
                            ' Field tag prefixes and suffixes are rewritten only for loaded
                            ' tables, whereas the return pages above are rewritten for every
                            ' table.
                            If loaded = "1" Then
                                For Each fldnode As XmlNode In tblNode.ChildNodes
                                    If fldnode.Name.ToLower() = "field" Then
                                        tblproptext = CType(fldnode, XmlElement).GetAttribute("FldTagAPrefix")
                                        If Not String.IsNullOrEmpty(tblproptext) Then
                                            tblproptext = tblproptext.Replace("$" + tblVar + "->", "$this->")
                                            CType(fldnode, XmlElement).SetAttribute("FldTagAPrefix", tblproptext)
                                        End If
                                        tblproptext = CType(fldnode, XmlElement).GetAttribute("FldTagASuffix")
                                        If Not String.IsNullOrEmpty(tblproptext) Then
                                            tblproptext = tblproptext.Replace("$" + tblVar + "->", "$this->")
                                            CType(fldnode, XmlElement).SetAttribute("FldTagASuffix", tblproptext)
                                        End If
                                    End If
                                Next
                            End If
                        End If
                        If m_UpgradeRequired AndAlso m_AllowUpgrade AndAlso m_SourceIntVer < 5 AndAlso m_TargetIntVer >= 5 AndAlso (m_TargetProduct = "PHR" Or m_TargetProduct = "ASR") Then
                            ' show details is available for report
                            Dim tblType As String = CType(tblNode, XmlElement).GetAttribute("TblType")
                            Dim showDetails As String = CType(tblNode, XmlElement).GetAttribute("TblRptShowDetails")
                            ' Non-report tables get TblRptShowDetails turned on only when it is
                            ' exactly "0"; an absent value stays absent.
                            If tblType <> "REPORT" And showDetails = "0" Then
                                CType(tblNode, XmlElement).SetAttribute("TblRptShowDetails", "1")
                            End If
                        End If
                        If m_UpgradeRequired AndAlso m_AllowUpgrade AndAlso m_SourceIntVer < 9 AndAlso m_TargetIntVer >= 9 AndAlso m_TargetPrdType = TargetProductType.Report Then
                            ' show compact footer available for mobile report
                            CType(tblNode, XmlElement).SetAttribute("ShowCompactSummaryFooter", "1")
                        End If
                        If m_UpgradeRequired AndAlso m_AllowUpgrade AndAlso m_SourceIntVer < 7 AndAlso m_TargetIntVer >= 7 AndAlso m_TargetProduct = "PHP" Then
                            ' report type for html5 report
                            Dim tblType As String = CType(tblNode, XmlElement).GetAttribute("TblType")
                            ' Report tables get an empty TblReportType here; if the version 12
                            ' step below also applies, that empty value is then replaced by
                            ' "summary" in the same pass.
                            If tblType = "REPORT" Then
                                CType(tblNode, XmlElement).SetAttribute("TblReportType", "")
                            End If
                        End If
                        If m_UpgradeRequired AndAlso m_AllowUpgrade AndAlso ((m_SourceIntVer < 7 AndAlso m_TargetIntVer >= 7 AndAlso m_TargetProduct = "ASPX") OrElse _
                           (m_SourceIntVer < 8 AndAlso m_TargetIntVer >= 8 AndAlso m_TargetProduct = "PHP")) Then
                            ' remove default template for file upload in html5
                            For Each fldnode As XmlNode In tblNode.ChildNodes
                                If fldnode.Name.ToLower() = "field" Then
                                    Dim viewtemplate As String = CType(fldnode, XmlElement).GetAttribute("FldViewTemplate")
                                    If Not String.IsNullOrEmpty(viewtemplate) Then
                                        ' Only templates containing the JSON fragment
                                        ' "id":"FlashFiles" are cleared; other templates are kept.
                                        If viewtemplate.IndexOf("""id"":""FlashFiles""") >= 0 Then
                                            CType(fldnode, XmlElement).SetAttribute("FldViewTemplate", "")
                                        End If
                                    End If
                                End If
                            Next
                        End If
                        If m_UpgradeRequired AndAlso m_AllowUpgrade AndAlso m_SourceIntVer < 8 AndAlso m_TargetIntVer >= 8 AndAlso m_TargetProduct = "ASPX" Then
                            For Each fldnode As XmlNode In tblNode.ChildNodes
                                If fldnode.Name.ToLower() = "field" Then
                                    Dim tmpStr As String = CType(fldnode, XmlElement).GetAttribute("FldTagAPrefix")
                                    If Not String.IsNullOrEmpty(tmpStr) Then
                                        ' Inline expressions become brace placeholders, e.g.
                                        ' "<%=Url%>" becomes "{Url}"; a block starting with "<%"
                                        ' but without "=" keeps its opening and only its "%>"
                                        ' changes to "}".
                                        If tmpStr.IndexOf("<%") >= 0 Then
                                            tmpStr = tmpStr.Replace("<%=", "{")
                                            tmpStr = tmpStr.Replace("%>", "}")
                                            CType(fldnode, XmlElement).SetAttribute("FldTagAPrefix", tmpStr)
                                        End If
                                    End If
                                    tmpStr = CType(fldnode, XmlElement).GetAttribute("FldTagASuffix")
                                    If Not String.IsNullOrEmpty(tmpStr) Then
                                        If tmpStr.IndexOf("<%") >= 0 Then
                                            tmpStr = tmpStr.Replace("<%=", "{")
                                            tmpStr = tmpStr.Replace("%>", "}")
                                            CType(fldnode, XmlElement).SetAttribute("FldTagASuffix", tmpStr)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                        If m_UpgradeRequired AndAlso m_AllowUpgrade AndAlso m_SourceIntVer < 9 AndAlso m_TargetIntVer >= 9 AndAlso (m_TargetPrdType = TargetProductType.Web Or m_TargetPrdType = TargetProductType.Report) Then
                            'inline delete & modal search setting are set to local
                            Dim tblUseGlobal As String = CType(tblNode, XmlElement).GetAttribute("TblUseGlobal")
                            Dim tblType As String = CType(tblNode, XmlElement).GetAttribute("TblType")
                            ' Only non-report tables that use global settings get local copies;
                            ' any project value other than "1" becomes "0".
                            If tblType <> "REPORT" And tblUseGlobal = "1" Then
                                ' IIf returns Object, so ToString turns it back into the string
                                ' that SetAttribute needs.
                                CType(tblNode, XmlElement).SetAttribute("TblInlineDelete", IIf(InlineDelete = "1", "1", "0").ToString())
                                CType(tblNode, XmlElement).SetAttribute("TblModalSearch", IIf(ModalSearch = "1", "1", "0").ToString())
                            End If
                        End If
                        If m_UpgradeRequired AndAlso m_AllowUpgrade AndAlso m_SourceIntVer < 12 AndAlso m_TargetIntVer >= 12 AndAlso m_TargetPrdType = TargetProductType.Web Then
                            'set default report type
                            Dim reportType As String = CType(tblNode, XmlElement).GetAttribute("TblReportType")
                            Dim tblType As String = CType(tblNode, XmlElement).GetAttribute("TblType")
                            ' A blank or absent report type on report tables defaults to
                            ' "summary"; existing types are kept.
                            If tblType = "REPORT" And String.IsNullOrEmpty(reportType) Then
                                CType(tblNode, XmlElement).SetAttribute("TblReportType", "summary")
                            End If
                        End If
                    End If
                Next
            End If
        Next

        ' Runs after the loop because mastertblvar is only known once the SecTbl table has been
        ' visited; if no table matched or the loop skipped it, mastertblvar stays empty and the
        ' pattern becomes "$->".
        If m_UpgradeRequired AndAlso m_AllowUpgrade AndAlso m_SourceIntVer < 5 AndAlso m_TargetIntVer >= 5 AndAlso m_TargetProduct = "PHP" Then
            ' update return page if it uses variable
            Dim regReturnPage As String = ProjNode.GetAttribute("RegisterReturnPage")
            If Not String.IsNullOrEmpty(regReturnPage) Then
                regReturnPage = regReturnPage.Replace("$" + mastertblvar + "->", "$this->")
                ProjNode.SetAttribute("RegisterReturnPage", regReturnPage)
            End If
        End If
    End Sub

    Private Sub ProcessDetailAddEditView(ByRef ProjNode As XmlElement)
        ' Detail add and edit mirror the grid add and edit settings, normalized so that anything
        ' but "1" becomes "0", e.g. a blank TblGridAdd gives TblDetailAdd "0"; unlike
        ' ProcessUserLevels, this applies to every table, not only loaded ones.
        If m_UpgradeRequired AndAlso m_AllowUpgrade AndAlso m_SourceIntVer < 5 AndAlso m_TargetIntVer >= 5 AndAlso m_TargetPrdType = TargetProductType.Web Then
            For Each dbnode As XmlNode In ProjNode.ChildNodes
                If dbnode.Name.ToLower() = "database" Then
                    For Each tblNode As XmlNode In dbnode.ChildNodes
                        If tblNode.Name.ToLower() = "table" Then
                            Dim detailAdd As String = CType(tblNode, XmlElement).GetAttribute("TblGridAdd")
                            If detailAdd <> "1" Then
                                detailAdd = "0"
                            End If
                            Dim detailEdit As String = CType(tblNode, XmlElement).GetAttribute("TblGridEdit")
                            If detailEdit <> "1" Then
                                detailEdit = "0"
                            End If
                            CType(tblNode, XmlElement).SetAttribute("TblDetailAdd", detailAdd)
                            CType(tblNode, XmlElement).SetAttribute("TblDetailEdit", detailEdit)
                        End If
                    Next
                End If
            Next
        End If
        ' A separate check, so an upgrade from below 5 to 6 or later runs both blocks, and every
        ' table ends up with TblDetailView "1".
        If m_UpgradeRequired AndAlso m_AllowUpgrade AndAlso m_SourceIntVer < 6 AndAlso m_TargetIntVer >= 6 AndAlso m_TargetPrdType = TargetProductType.Web Then
            For Each dbnode As XmlNode In ProjNode.ChildNodes
                If dbnode.Name.ToLower() = "database" Then
                    For Each tblNode As XmlNode In dbnode.ChildNodes
                        If tblNode.Name.ToLower() = "table" Then
                            CType(tblNode, XmlElement).SetAttribute("TblDetailView", "1")
                        End If
                    Next
                End If
            Next
        End If
    End Sub
    Private Sub ProcessCrosstab(ByRef ProjNode As XmlElement)
        If m_UpgradeRequired AndAlso m_AllowUpgrade AndAlso m_SourceIntVer < 8 AndAlso m_TargetIntVer >= 8 AndAlso m_TargetPrdType = TargetProductType.Report Then
            For Each dbnode As XmlNode In ProjNode.ChildNodes
                If dbnode.Name.ToLower() = "database" Then
                    For Each tblNode As XmlNode In dbnode.ChildNodes
                        If tblNode.Name.ToLower() = "table" Then
                            Dim reportType As String = CType(tblNode, XmlElement).GetAttribute("TblReportType")
                            ' Only crosstab reports are rewritten, and under Option Compare Text
                            ' the type comparison ignores case.
                            If reportType = "crosstab" Then
                                Dim summaryFields As String = ""
                                Dim summaryTypes As String = ""
                                For Each fldnode As XmlNode In tblNode.ChildNodes
                                    If fldnode.Name.ToLower() = "field" Then
                                        Dim summaryId As String = CType(fldnode, XmlElement).GetAttribute("FldSummaryID")
                                        Dim summaryType As String = CType(fldnode, XmlElement).GetAttribute("FldSummaryType")
                                        ' The first field with FldSummaryID "1" supplies both the
                                        ' summary field name and its type; later matches are
                                        ' ignored because of Exit For.
                                        If summaryId = "1" Then
                                            summaryFields = CType(fldnode, XmlElement).GetAttribute("FldName")
                                            summaryTypes = summaryType
                                            Exit For
                                        End If
                                    End If
                                Next
                                ' With no matching field, both crosstab attributes are still
                                ' written as empty strings.
                                CType(tblNode, XmlElement).SetAttribute("CrosstabSummaryFields", summaryFields)
                                CType(tblNode, XmlElement).SetAttribute("CrosstabSummaryTypes", summaryTypes)
                            End If
                        End If
                    Next
                End If
            Next
        End If
    End Sub
End Class

End Namespace

Option Compare Text

Imports System.Text.RegularExpressions
Imports System.Xml
Imports Newtonsoft.Json

Namespace pelleno.DraraRel
    Partial Public Class Converter

        ''' <summary>
        ''' Reports whether a setting exists either as an attribute or in any JSON property list.
        ''' Unlike GetProjectProperty, it tells a missing setting apart from one whose value is
        ''' empty.
        ''' </summary>
        Private Function ProjectHasProperty(ByRef ProjNode As XmlElement, Name As String) As Boolean
            ' The attribute is checked first, so the JSON list is not parsed when the attribute is
            ' present.
            If ProjNode.HasAttribute(Name) Then
                Return True
            End If
            Dim xi As IEnumerator
            xi = ProjNode.ChildNodes.GetEnumerator
            ' Every child is scanned, so if several Properties children exist, each one's list is
            ' searched until a match is found.
            While xi.MoveNext
                Dim xn As XmlNode = CType(xi.Current, XmlNode)
                If xn.Name.ToLower = "properties" Then
                    ' The Properties element's first child must be a CDATA section. Any other
                    ' first child makes DirectCast throw InvalidCastException.
                    Dim strProperties As String = DirectCast(xn.FirstChild, XmlCDataSection).Data
                    Dim list As List(Of AGProperty) = JsonConvert.DeserializeObject(Of List(Of AGProperty))(strProperties)
                    ' Under Option Compare Text, the lambda's = ignores case, so Name "themecolor"
                    ' finds an entry with Id "ThemeColor".
                    Dim prop As AGProperty = list.Find(Function(p) p.Id = Name)
                    If prop IsNot Nothing Then
                        Return True
                    End If
                End If
            End While
            Return False
        End Function

        ''' <summary>
        ''' Deletes a setting from the JSON list only, leaving any attribute of that name in place.
        ''' The scan stops after the first list that contains the Id.
        ''' </summary>
        Private Sub RemoveProjectProperty(ByRef ProjNode As XmlElement, Name As String)
            Dim xi As IEnumerator
            xi = ProjNode.ChildNodes.GetEnumerator
            While xi.MoveNext
                Dim xn As XmlNode = CType(xi.Current, XmlNode)
                If xn.Name.ToLower = "properties" Then
                    Dim strProperties As String = DirectCast(xn.FirstChild, XmlCDataSection).Data
                    Dim list As List(Of AGProperty) = JsonConvert.DeserializeObject(Of List(Of AGProperty))(strProperties)
                    Dim prop As AGProperty = list.Find(Function(p) p.Id = Name)
                    If prop IsNot Nothing Then
                        list.Remove(prop)
                        ' The list is a deserialized copy of the CDATA text, so the removal is
                        ' lost unless it is serialized back. When no entry matches, the CDATA text
                        ' is never rewritten.
                        DirectCast(xn.FirstChild, XmlCDataSection).Data = JsonConvert.SerializeObject(list)
                        Exit Sub
                    End If
                End If
            End While
        End Sub

        ''' <summary>
        ''' Drops JSON properties whose Id begins with "Theme" when neither theme document defines a
        ''' style with that Id. All other properties are left alone.
        ''' </summary>
        Private Sub CleanThemeProperties(ByRef ProjNode As XmlElement, ThemeNode As XmlElement, ThemeNode2 As XmlElement)
            ' Remove themes properties that don't exist
            Const PROPERTIES As String = "Properties"
            ' This XPath child name is case-sensitive, unlike the other helpers, which lowercase
            ' the name. A child called "properties" is therefore skipped here.
            Dim propertiesNode As XmlNode = ProjNode.SelectSingleNode(PROPERTIES)
            If propertiesNode IsNot Nothing Then
                Dim strProperties As String = DirectCast(propertiesNode.FirstChild, XmlCDataSection).Data
                Dim propertyList As List(Of AGProperty) = JsonConvert.DeserializeObject(Of List(Of AGProperty))(strProperties)
                Dim removeProperties As New List(Of String)
                For Each p In propertyList
                    ' String.StartsWith is case-sensitive, so an Id such as "themeColor" is never
                    ' considered for removal.
                    If p.Id.StartsWith("Theme") Then
                        ' The leading slash evaluates the path from the root of the document that
                        ' owns each theme node. Either node therefore stands for its whole
                        ' document, whose root element must be theme.
                        Dim styleNode As XmlNode = ThemeNode.SelectSingleNode("/theme/style[@id='" & p.Id & "']")
                        Dim styleNode2 As XmlNode = ThemeNode2.SelectSingleNode("/theme/style[@id='" & p.Id & "']")
                        ' A property is kept if at least one of the two themes has the style. For
                        ' example, "ThemeColor" is removed only when both lookups return Nothing.
                        If styleNode Is Nothing AndAlso styleNode2 Is Nothing Then
                            removeProperties.Add(p.Id)
                        End If
                    End If
                Next
                ' The Ids are gathered first and removed afterwards. Removing from propertyList
                ' inside the For Each over it would throw InvalidOperationException.
                For Each s In removeProperties
                    propertyList.Remove(propertyList.Find(Function(x) x.Id = s))
                Next
                ' The list is written back even when nothing was removed, which can normalize the
                ' JSON text.
                DirectCast(propertiesNode.FirstChild, XmlCDataSection).Data = JsonConvert.SerializeObject(propertyList)
            End If
        End Sub

        ''' <summary>
        ''' Reads a setting by name. An attribute of that name takes precedence over the JSON list,
        ''' so with both present the attribute's value is returned.
        ''' </summary>
        Private Function GetProjectProperty(ByRef ProjNode As XmlElement, Name As String) As String
            If ProjNode.HasAttribute(Name) Then
                Return ProjNode.GetAttribute(Name)
            End If
            Dim xi As IEnumerator
            xi = ProjNode.ChildNodes.GetEnumerator
            While xi.MoveNext
                Dim xn As XmlNode = CType(xi.Current, XmlNode)
                If xn.Name.ToLower = "properties" Then
                    Dim strProperties As String = DirectCast(xn.FirstChild, XmlCDataSection).Data
                    Dim list As List(Of AGProperty) = JsonConvert.DeserializeObject(Of List(Of AGProperty))(strProperties)
                    Dim prop As AGProperty = list.Find(Function(p) p.Id = Name)
                    If prop IsNot Nothing Then
                        ' Convert.ToString turns the stored value into text whatever its JSON
                        ' type.
                        Return Convert.ToString(prop.Value)
                    End If
                End If
            End While
            ' A missing setting and an empty one both give an empty string. ProjectHasProperty is
            ' the way to tell them apart.
            Return String.Empty
        End Function

        ''' <summary>
        ''' Writes a setting into the JSON list, creating the Properties element and entry when
        ''' needed.
        ''' </summary>
        Private Function SetProjectProperty(ByRef ProjNode As XmlElement, Name As String, Value As String) As Boolean
            If ProjNode.HasAttribute(Name) Then
                ' The attribute must go because GetProjectProperty reads attributes first. A
                ' leftover attribute would hide the value written below.
                ProjNode.RemoveAttribute(Name)
            End If
            ' Only the first Properties child, matched case-sensitively, is used for writing.
            Dim propertiesNode As XmlNode = ProjNode.SelectSingleNode("Properties")
            If propertiesNode Is Nothing Then
                propertiesNode = ProjNode.OwnerDocument.CreateNode(XmlNodeType.Element, "Properties", "")
                ' The new element is seeded with a CDATA section holding the serialized empty
                ' list. This guarantees the read below finds a CDATA first child.
                Dim cData As XmlCDataSection = ProjNode.OwnerDocument.CreateCDataSection(JsonConvert.SerializeObject(New List(Of AGProperty)))
                propertiesNode.AppendChild(cData)
                ProjNode.AppendChild(propertiesNode)
            End If
            Dim strProperties As String = DirectCast(propertiesNode.FirstChild, XmlCDataSection).Data
            Dim list As List(Of AGProperty) = JsonConvert.DeserializeObject(Of List(Of AGProperty))(strProperties)
            Dim prop As AGProperty = list.Find(Function(p) p.Id = Name)
            If prop IsNot Nothing Then
                ' An existing entry keeps its stored Type and only has its Value replaced.
                prop.Value = Value
            Else
                prop = New AGProperty
                prop.Id = Name
                ' A new entry is always typed "String", whatever the value looks like.
                prop.Type = "String"
                prop.Value = Value
                list.Add(prop)
            End If
            DirectCast(propertiesNode.FirstChild, XmlCDataSection).Data = JsonConvert.SerializeObject(list)

            ' The result is always True, so callers learn nothing from it.
            Return True
        End Function

        Private Function ConvertBootstrap3(ByRef att As String) As String
            Dim varsFrom As String = "@grayDarker,@grayDark,@grayLight,@grayLighter,@bodyBackground,@textColor,@linkColor,@linkColorHover,@sansFontFamily,@serifFontFamily,@monoFontFamily,@baseFontSize,@baseFontFamily,@baseLineHeight,@altFontFamily,@headingsFontFamily,@headingsFontWeight,@headingsColor,@fontSizeLarge,@fontSizeSmall,@fontSizeMini,@paddingLarge,@paddingSmall,@paddingMini,@baseBorderRadius,@borderRadiusLarge,@borderRadiusSmall,@btnPrimaryBackground,@navbarBackground,@navbarBackgroundHighlight,@navbarLinkColor,@navbarCollapseWidth"
            Dim varsTo As String = "@gray-darker,@gray-dark,@gray-light,@gray-lighter,@body-bg,@text-color,@link-color,@link-hover-color,@font-family-sans-serif,@font-family-serif,@font-family-monospace,@font-size-base,@font-family-base,@line-height-computed,@font-family-serif,@headings-font-family,@headings-font-weight,@headings-color,@font-size-large,@font-size-small,@font-size-small,@padding-large-vertical,@padding-small-vertical,@padding-small-vertical,@border-radius-base,@border-radius-large,@border-radius-small,@btn-primary-bg,@navbar-Default-bg,@navbar-Default-bg,@navbar-Default-link-color,979"
            ' A Nothing argument is treated as empty text and returns an empty string. The ByRef
            ' argument itself is never changed.
            Dim content As String = If(att, "")
            Dim contentFrom() As String = varsFrom.Split(","c)
            Dim contentTo() As String = varsTo.Split(","c)
            ' The loop bound comes from varsFrom, so varsTo needs at least as many entries or the
            ' lookup throws IndexOutOfRangeException.
            For i As Integer = 0 To contentFrom.GetUpperBound(0)
                ' Escaping makes "@" and the name match literally, and \b keeps a name from
                ' matching the start of a longer one. "@grayDark" leaves "@grayDarker" alone
                ' because the next character "e" is a word character, while "@linkColorHover;"
                ' becomes "@link-hover-color;". Regex matching here is case-sensitive despite
                ' Option Compare Text.
                content = Regex.Replace(content, Regex.Escape(contentFrom(i)) & "\b", contentTo(i))
            Next
            Return content
        End Function

        ''' <summary>
        ''' Returns the valueName attribute of the first tagName element whose idName attribute
        ''' equals id. It returns an empty string when no element matches or the attribute is
        ''' absent.
        ''' </summary>
        Private Function GetAttByTag(Node As XmlElement, tagName As String, idName As String, id As String, valueName As String) As String
            Dim result As String = ""
            For Each xNode As XmlNode In Node.SelectNodes(tagName)
                ' Option Compare Text makes this = ignore case. The cast requires tagName to
                ' select only elements.
                If DirectCast(xNode, XmlElement).GetAttribute(idName) = id Then
                    result = DirectCast(xNode, XmlElement).GetAttribute(valueName)
                    ' The first match wins, and later elements with the same id are ignored.
                    Exit For
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Builds top-level menus from loaded tables for very old files. It also switches menu icon
        ''' classes from glyphicon to fa for targets at version 11 or later.
        ''' </summary>
        Private Sub ProcessMenu(ByRef ProjNode As XmlElement)
            Dim xmlMenu As XmlElement
            ' Every Process block uses And, which evaluates all operands, so every field is read
            ' each time. The block runs only for sources below 2 and product types 1 or 2.
            If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 2 And (m_TargetPrdType = TargetProductType.Web Or m_TargetPrdType = TargetProductType.Report) Then
                Dim iMenuCount As Integer = 0
                Dim xi As IEnumerator
                xi = ProjNode.ChildNodes.GetEnumerator
                While xi.MoveNext
                    Dim xn As XmlNode = CType(xi.Current, XmlNode)
                    If xn.Name.ToLower = "database" Then
                        Dim xj As IEnumerator
                        xj = xn.ChildNodes.GetEnumerator
                        While xj.MoveNext
                            Dim xm As XmlNode = CType(xj.Current, XmlNode)
                            If xm.Name.ToLower = "table" Then
                                Dim sTblLoaded As String = DirectCast(xm, XmlElement).GetAttribute("TblLoaded")
                                ' Only tables marked TblLoaded "1" get a menu. Other tables, and a
                                ' table with a missing attribute, are skipped.
                                If sTblLoaded = "1" Then
                                    Dim strTblName As String = DirectCast(xm, XmlElement).GetAttribute("TblName")
                                    Dim strTblCaption As String = DirectCast(xm, XmlElement).GetAttribute("TblCaption")
                                    Dim strTblList As String = DirectCast(xm, XmlElement).GetAttribute("TblList")
                                    Dim strTblGen As String = DirectCast(xm, XmlElement).GetAttribute("TblGen")
                                    ' Create menus for each table
                                    xmlMenu = currentXmlDoc.CreateElement("Menu")
                                    ProjNode.AppendChild(xmlMenu)
                                    ' IDs count from 1 across all Database elements in document
                                    ' order. With three loaded tables, the menus get IDs 1, 2 and
                                    ' 3.
                                    xmlMenu.SetAttribute("MenuID", Convert.ToString(iMenuCount + 1))
                                    xmlMenu.SetAttribute("MenuText", strTblCaption)
                                    ' A parent ID of -1 and level 0 make each menu a root entry.
                                    ' The URL is the bare table name, not a custom link.
                                    xmlMenu.SetAttribute("MenuParentID", "-1")
                                    xmlMenu.SetAttribute("MenuUrl", strTblName)
                                    xmlMenu.SetAttribute("MenuCustomUrl", "0")
                                    xmlMenu.SetAttribute("MenuLevel", "0")
                                    ' Product type 1 takes visibility from the table's TblList
                                    ' flag, and type 2 takes it from TblGen.
                                    If m_TargetPrdType = TargetProductType.Web Then
                                        xmlMenu.SetAttribute("MenuShow", strTblList)
                                    Else
                                        xmlMenu.SetAttribute("MenuShow", strTblGen)
                                    End If
                                    xmlMenu.SetAttribute("MenuDisplayOrder", "-1")
                                    iMenuCount += 1
                                End If
                            End If
                        End While
                    End If
                End While
            End If

            ' Runs after menu creation in the same call. Menus just created have no MenuIconClass,
            ' so the empty check skips them.
            If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 11 And m_TargetIntVer >= 11 And (m_TargetPrdType = TargetProductType.Web Or m_TargetPrdType = TargetProductType.Report) Then
                Dim xi As IEnumerator
                xi = ProjNode.ChildNodes.GetEnumerator
                While xi.MoveNext
                    Dim xn As XmlNode = CType(xi.Current, XmlNode)
                    If xn.Name.ToLower = "menu" Then
                        Dim menuIconClass As String = DirectCast(xn, XmlElement).GetAttribute("MenuIconClass")
                        If Not String.IsNullOrEmpty(menuIconClass) Then
                            ' Only the whole word is replaced, and hyphens count as boundaries.
                            ' "glyphicon glyphicon-user" becomes "fa fa-user", while "myglyphicon"
                            ' and the differently cased "Glyphicon" stay unchanged.
                            menuIconClass = Regex.Replace(menuIconClass, "\bglyphicon\b", "fa")
                            DirectCast(xn, XmlElement).SetAttribute("MenuIconClass", menuIconClass)
                        End If
                    End If
                End While
            End If
        End Sub

        ''' <summary>
        ''' Moves export and printer options in three version-gated steps. The first two apply to
        ''' product type 1 and the third to type 2, so one call never runs both the type-1 and
        ''' type-2 steps.
        ''' </summary>
        Private Sub ProcessExport(ByRef ProjNode As XmlElement)
            ' Convert ExportHtml to table properties for v1
            If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 2 And m_TargetPrdType = TargetProductType.Web Then
                ' This step has no target-version check. ExportHtml is copied to PrinterFriendly
                ' only when it is non-empty, since GetAttribute returns an empty string for a
                ' missing attribute. ExportHtml itself is left in place.
                Dim sHTML As String = ProjNode.GetAttribute("ExportHtml")
                If Not String.IsNullOrEmpty(sHTML) Then
                    ProjNode.SetAttribute("PrinterFriendly", sHTML)
                End If
                Dim xi As IEnumerator
                xi = ProjNode.ChildNodes.GetEnumerator
                While xi.MoveNext
                    Dim xn As XmlNode = CType(xi.Current, XmlNode)
                    If xn.Name.ToLower = "database" Then
                        Dim xj As IEnumerator
                        xj = xn.ChildNodes.GetEnumerator
                        While xj.MoveNext
                            Dim xm As XmlNode = CType(xj.Current, XmlNode)
                            If xm.Name.ToLower = "table" Then
                                Dim sTblLoaded As String = DirectCast(xm, XmlElement).GetAttribute("TblLoaded")
                                If sTblLoaded = "1" Then
                                    ' The per-table copy follows the same non-empty rule, so a
                                    ' table without TblExportHtml keeps whatever
                                    ' TblPrinterFriendly it had.
                                    sHTML = DirectCast(xm, XmlElement).GetAttribute("TblExportHtml")
                                    If Not String.IsNullOrEmpty(sHTML) Then
                                        DirectCast(xm, XmlElement).SetAttribute("TblPrinterFriendly", sHTML)
                                    End If
                                End If
                            End If
                        End While
                    End If
                End While
            End If
            ' Enable list export for v4
            If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 4 And m_TargetIntVer >= 4 And m_TargetPrdType = TargetProductType.Web Then
                ' These four project settings are overwritten unconditionally. Any value the file
                ' already had is replaced.
                ProjNode.SetAttribute("ListExport", "1")
                ProjNode.SetAttribute("ExportMasterRecord", "1")
                ProjNode.SetAttribute("ExportMasterRecordForCsv", "0")
                ProjNode.SetAttribute("ShowVerticalMasterRecord", "1")

                Dim xi As IEnumerator
                xi = ProjNode.ChildNodes.GetEnumerator
                While xi.MoveNext
                    Dim xn As XmlNode = CType(xi.Current, XmlNode)
                    If xn.Name.ToLower = "database" Then
                        Dim xj As IEnumerator
                        xj = xn.ChildNodes.GetEnumerator
                        While xj.MoveNext
                            Dim xm As XmlNode = CType(xj.Current, XmlNode)
                            If xm.Name.ToLower = "table" Then
                                Dim sTblLoaded As String = DirectCast(xm, XmlElement).GetAttribute("TblLoaded")
                                If sTblLoaded = "1" Then
                                    ' Every loaded table gets list export turned on. Unloaded
                                    ' tables keep their existing TblListExport.
                                    DirectCast(xm, XmlElement).SetAttribute("TblListExport", "1")
                                End If
                            End If
                        End While
                    End If
                End While
            End If
            ' Disable ExportHtml for v9
            If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 9 And m_TargetIntVer >= 9 And m_TargetPrdType = TargetProductType.Report Then
                ' Turns HTML export off for the project and for each loaded table, whatever it was
                ' before.
                ProjNode.SetAttribute("ExportHtml", "0")
                Dim xi As IEnumerator
                xi = ProjNode.ChildNodes.GetEnumerator
                While xi.MoveNext
                    Dim xn As XmlNode = CType(xi.Current, XmlNode)
                    If xn.Name.ToLower = "database" Then
                        Dim xj As IEnumerator
                        xj = xn.ChildNodes.GetEnumerator
                        While xj.MoveNext
                            Dim xm As XmlNode = CType(xj.Current, XmlNode)
                            If xm.Name.ToLower = "table" Then
                                Dim sTblLoaded As String = DirectCast(xm, XmlElement).GetAttribute("TblLoaded")
                                If sTblLoaded = "1" Then
                                    DirectCast(xm, XmlElement).SetAttribute("TblExportHtml", "0")
                                End If
                            End If
                        End While
                    End If
                End While
            End If
        End Sub

        ''' <summary>
        ''' For source versions below 2, fills a missing link field on text inputs that look values
        ''' up in a table. The display field is used as the link field.
        ''' </summary>
        Private Sub ProcessAutoSuggest(ByRef ProjNode As XmlElement)
            If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 2 And m_TargetPrdType = TargetProductType.Web Then
                Dim xi As IEnumerator
                Dim sTblLoaded As String
                Dim sHtmlTag As String, sSelectType As String, sTagLnkTbl As String, sTagLnkFld As String, sDisplayFld As String, sParentSelect As String
                xi = ProjNode.ChildNodes.GetEnumerator
                While xi.MoveNext
                    Dim xn As XmlNode = CType(xi.Current, XmlNode)
                    If xn.Name.ToLower = "database" Then
                        Dim xj As IEnumerator
                        xj = xn.ChildNodes.GetEnumerator
                        While xj.MoveNext
                            Dim xm As XmlNode = CType(xj.Current, XmlNode)
                            If xm.Name.ToLower = "table" Then
                                sTblLoaded = DirectCast(xm, XmlElement).GetAttribute("TblLoaded")
                                If sTblLoaded = "1" Then

                                    Dim xk As IEnumerator
                                    xk = xm.ChildNodes.GetEnumerator
                                    While xk.MoveNext
                                        Dim xl As XmlNode = CType(xk.Current, XmlNode)
                                        If xl.Name.ToLower = "field" Then
                                            sHtmlTag = DirectCast(xl, XmlElement).GetAttribute("FldHtmlTag")
                                            sSelectType = DirectCast(xl, XmlElement).GetAttribute("FldSelectType")
                                            sTagLnkTbl = DirectCast(xl, XmlElement).GetAttribute("FldTagLnkTbl")
                                            sTagLnkFld = DirectCast(xl, XmlElement).GetAttribute("FldTagLnkFld")
                                            sDisplayFld = DirectCast(xl, XmlElement).GetAttribute("FldTagLnkDisplay")
                                            sParentSelect = DirectCast(xl, XmlElement).GetAttribute("FldParentSelect")

                                            ' The field must have HtmlTag TEXT and SelectType
                                            ' Table, compared case-insensitively under Option
                                            ' Compare Text. It must also name both a link table
                                            ' and a display field.
                                            If sHtmlTag = "TEXT" And sSelectType = "Table" And Not String.IsNullOrEmpty(sTagLnkTbl) And Not String.IsNullOrEmpty(sDisplayFld) Then
                                                ' Only fields with neither a link field nor a parent
                                                ' select are changed, so existing links are never
                                                ' overwritten. A field with a parent select is
                                                ' handled by ProcessAutoFill instead. Example:
                                                ' FldTagLnkDisplay "CustName" with empty
                                                ' FldTagLnkFld gets FldTagLnkFld "CustName".
                                                If String.IsNullOrEmpty(sTagLnkFld) And String.IsNullOrEmpty(sParentSelect) Then
                                                    DirectCast(xl, XmlElement).SetAttribute("FldTagLnkFld", sDisplayFld)
                                                End If
                                            End If
                                        End If
                                    End While
                                End If
                            End If
                        End While
                    End If
                End While
            End If
        End Sub

        ''' <summary>
        ''' Turns parent-select links into auto-fill settings. The first block marks the field a
        ''' lookup depends on; the second gives each marked field the lists of fields it fills.
        ''' </summary>
        Private Sub ProcessAutoFill(ByRef ProjNode As XmlElement)
            Dim xi As IEnumerator
            Dim sTblLoaded As String

            Dim sHtmlTag As String, sSelectType As String, sTagLnkTbl As String, sTagLnkFld As String, sDisplayFld As String, sParentSelect As String
            Dim sFldName As String, sAutoFill As String
            ' Selects the same kind of lookup fields as ProcessAutoSuggest, but only those that
            ' name a parent field.
            If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 2 And m_TargetPrdType = TargetProductType.Web Then
                xi = ProjNode.ChildNodes.GetEnumerator
                While xi.MoveNext
                    Dim xn As XmlNode = CType(xi.Current, XmlNode)
                    If xn.Name.ToLower = "database" Then
                        Dim xj As IEnumerator
                        xj = xn.ChildNodes.GetEnumerator
                        While xj.MoveNext
                            Dim xm As XmlNode = CType(xj.Current, XmlNode)
                            If xm.Name.ToLower = "table" Then
                                sTblLoaded = DirectCast(xm, XmlElement).GetAttribute("TblLoaded")
                                If sTblLoaded = "1" Then

                                    Dim xk As IEnumerator
                                    xk = xm.ChildNodes.GetEnumerator
                                    While xk.MoveNext
                                        Dim xl As XmlNode = CType(xk.Current, XmlNode)
                                        If xl.Name.ToLower = "field" Then
                                            sHtmlTag = DirectCast(xl, XmlElement).GetAttribute("FldHtmlTag")
                                            sSelectType = DirectCast(xl, XmlElement).GetAttribute("FldSelectType")
                                            sTagLnkTbl = DirectCast(xl, XmlElement).GetAttribute("FldTagLnkTbl")
                                            sTagLnkFld = DirectCast(xl, XmlElement).GetAttribute("FldTagLnkFld")
                                            sDisplayFld = DirectCast(xl, XmlElement).GetAttribute("FldTagLnkDisplay")
                                            sParentSelect = DirectCast(xl, XmlElement).GetAttribute("FldParentSelect")

                                            If sHtmlTag = "TEXT" And sSelectType = "Table" And Not String.IsNullOrEmpty(sTagLnkTbl) And Not String.IsNullOrEmpty(sDisplayFld) Then
                                                If Not String.IsNullOrEmpty(sParentSelect) Then
                                                    'Set the autofill for the source field
                                                    Dim yk As IEnumerator
                                                    ' The parent is searched among the fields of the
                                                    ' same table only. Several lookups naming one parent
                                                    ' all mark that same field.
                                                    yk = xm.ChildNodes.GetEnumerator
                                                    While yk.MoveNext
                                                        Dim yl As XmlNode = CType(yk.Current, XmlNode)
                                                        If yl.Name.ToLower = "field" Then
                                                            sFldName = DirectCast(yl, XmlElement).GetAttribute("FldName")
                                                            If sFldName = sParentSelect Then
                                                                DirectCast(yl, XmlElement).SetAttribute("FldAutoFill", "1")
                                                                ' Exit While leaves only the innermost loop, so the
                                                                ' first field with that name wins and the outer scan
                                                                ' over fields continues. If no field has that name,
                                                                ' nothing is marked.
                                                                Exit While
                                                            End If
                                                        End If
                                                    End While
                                                End If
                                            End If
                                        End If
                                    End While
                                End If
                            End If
                        End While
                    End If
                End While
            End If
            ' When the source is below 2 and the target is 5 or higher, this block also sees the
            ' FldAutoFill flags set just above.
            If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 5 And m_TargetIntVer >= 5 And m_TargetPrdType = TargetProductType.Web Then
                xi = ProjNode.ChildNodes.GetEnumerator
                While xi.MoveNext
                    Dim xn As XmlNode = CType(xi.Current, XmlNode)
                    If xn.Name.ToLower = "database" Then
                        Dim xj As IEnumerator
                        xj = xn.ChildNodes.GetEnumerator
                        While xj.MoveNext
                            Dim xm As XmlNode = CType(xj.Current, XmlNode)
                            If xm.Name.ToLower = "table" Then
                                sTblLoaded = DirectCast(xm, XmlElement).GetAttribute("TblLoaded")
                                If sTblLoaded = "1" Then
                                    Dim xk As IEnumerator
                                    xk = xm.ChildNodes.GetEnumerator
                                    While xk.MoveNext
                                        Dim xl As XmlNode = CType(xk.Current, XmlNode)
                                        If xl.Name.ToLower = "field" Then
                                            sFldName = DirectCast(xl, XmlElement).GetAttribute("FldName")
                                            sAutoFill = DirectCast(xl, XmlElement).GetAttribute("FldAutoFill")
                                            'set new values
                                            If sAutoFill = "1" Then
                                                Dim sSourceFields As String = ""
                                                Dim sTargetFields As String = ""
                                                Dim sSrcFld As String
                                                'Find targets
                                                Dim yk As IEnumerator
                                                yk = xm.ChildNodes.GetEnumerator
                                                ' Dependents are collected in document order, and
                                                ' the two lists stay aligned by position.
                                                While yk.MoveNext
                                                    Dim yl As XmlNode = CType(yk.Current, XmlNode)
                                                    If yl.Name.ToLower = "field" Then
                                                        sSrcFld = DirectCast(yl, XmlElement).GetAttribute("FldName")
                                                        sParentSelect = DirectCast(yl, XmlElement).GetAttribute("FldParentSelect")
                                                        sDisplayFld = DirectCast(yl, XmlElement).GetAttribute("FldTagLnkDisplay")
                                                        ' A dependent is any field of this table whose
                                                        ' FldParentSelect names the marked field.
                                                        If sFldName = sParentSelect Then
                                                            If Not String.IsNullOrEmpty(sSourceFields) Then
                                                                sSourceFields = sSourceFields & "||"
                                                            End If
                                                            ' Example: marked field CustomerID with dependents
                                                            ' City (display CustCity) and Phone (display
                                                            ' CustPhone). The source list becomes
                                                            ' "CustCity||CustPhone" and the target list becomes
                                                            ' "City||Phone".
                                                            sSourceFields = sSourceFields & sDisplayFld
                                                            If Not String.IsNullOrEmpty(sTargetFields) Then
                                                                sTargetFields = sTargetFields & "||"
                                                            End If
                                                            sTargetFields = sTargetFields & sSrcFld
                                                            ' The parent link is cleared only when the dependent
                                                            ' has no select filter field, so filtered lookups
                                                            ' keep their parent.
                                                            If String.IsNullOrEmpty(DirectCast(yl, XmlElement).GetAttribute("FldSelectFilterFld")) Then
                                                                DirectCast(yl, XmlElement).SetAttribute("FldParentSelect", "")
                                                            End If
                                                            ' The display field was read before this clear, so
                                                            ' it still enters the source list. Only link
                                                            ' settings without a link field are dropped.
                                                            If String.IsNullOrEmpty(DirectCast(yl, XmlElement).GetAttribute("FldTagLnkFld")) Then
                                                                DirectCast(yl, XmlElement).SetAttribute("FldTagLnkTbl", "")
                                                                DirectCast(yl, XmlElement).SetAttribute("FldTagLnkDisplay", "")
                                                            End If
                                                        End If
                                                    End If
                                                End While
                                                ' A marked field with no dependents still gets both
                                                ' attributes, set to empty strings.
                                                DirectCast(xl, XmlElement).SetAttribute("FldAutoFillSourceFields", sSourceFields)
                                                DirectCast(xl, XmlElement).SetAttribute("FldAutoFillTargetFields", sTargetFields)
                                            End If
                                        End If
                                    End While
                                End If
                            End If
                        End While
                    End If
                End While
            End If
        End Sub

    End Class
End Namespace

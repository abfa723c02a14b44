Option Compare Text
Imports System.IO
Imports System.Xml
Imports Microsoft.Win32
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace pelleno.DraraRel
Partial Public Class Converter

    ''' <summary>
    ''' Rewrites the project element in place for the upgrade from m_SourceIntVer to m_TargetIntVer.
    ''' Project-level attributes come first, then table-level attributes for each Database/Table
    ''' with TblLoaded "1", then each Field child through a fixed sequence of version-gated steps.
    ''' Steps run oldest to newest per field, so a later step sees attributes that an earlier one
    ''' already changed. Element names are matched case-insensitively through ToLower; attribute
    ''' names are matched exactly. currentXmlDoc must be the document that owns ProjNode, because
    ''' new CustomScript elements are created from it and appended to ProjNode.
    ''' </summary>
    Private Sub ProcessFieldSettings(ByRef ProjNode As XmlElement)
        Dim TblLoaded As String
        Dim FldName As String
        Dim DefValue As String
        Dim FldTagValues As String
        Dim TblName As String
        Dim FldTagValue As String
        Dim FldTagCaption As String
        Dim TagArray As String()
        Dim TagParts As String()
        Dim i As Integer
        Dim VirtualLookup As String
        Dim sFilter As String
        Dim sSort As String
        Dim sDateFormat As String
        Dim sValidate As String
        Dim sViewTemplate As String
        Dim sEditTemplate As String

        Dim currentJsonViewTemplate As Newtonsoft.Json.Linq.JObject
        Dim myerr As Exception
        ' Filled only by the version 14 view template step.
        Dim extName As String = Nothing
        Dim customScriptsNodeList As XmlNodeList
        ' Holds the project's old default date format only when the version 9 step below runs;
        ' otherwise it stays empty. The field-level date mapping has the identical gate, so it
        ' never works from an empty value left here by a skipped step.
        Dim DateSettings As String = String.Empty


        'Upgrade to version 9
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 9 And m_TargetIntVer >= 9 _
                    And (m_TargetPrdType = TargetProductType.Web Or m_TargetPrdType = TargetProductType.Report) Then
            ' Read before removal so the field loop can compare each FldDtFormat against it. XML
            ' attribute names are case-sensitive, so "defaultDateFormat" and "DefaultDateFormat"
            ' are different attributes: the old one is dropped, and the new one is set to "0"
            ' along with an empty DateSeparator. A missing old attribute gives "" from
            ' GetAttribute.
            DateSettings = ProjNode.GetAttribute("defaultDateFormat")
            ProjNode.RemoveAttribute("defaultDateFormat")
            ProjNode.SetAttribute("DefaultDateFormat", "0")
            ProjNode.SetAttribute("DateSeparator", "")
        End If
        Dim projectSettingReturnPage As String
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 10 And _
                 m_TargetIntVer >= 10 And m_TargetProduct = "ASPX" Then
            ' The project-level register return page is converted only for the ASPX target and
            ' only when it is non-empty.
            projectSettingReturnPage = ProjNode.GetAttribute("RegisterReturnPage")
            If Not String.IsNullOrEmpty(projectSettingReturnPage) Then
                projectSettingReturnPage = ConvertAspNetServerFn(projectSettingReturnPage, m_TargetProduct)
                ProjNode.SetAttribute("RegisterReturnPage", projectSettingReturnPage)
            End If
        End If

        ' Only Database children of the project element are walked, and within them only Table
        ' elements and their Field children. Other project children, such as CustomScript, are not
        ' visited by these loops.
        For Each ChildNode As XmlNode In ProjNode.ChildNodes
            If (ChildNode.Name.ToLower = "database") Then
                For Each DbChildNode As XmlNode In ChildNode.ChildNodes
                    If (DbChildNode.Name.ToLower = "table") Then
                        ' TblName later serves as the table key when CustomScript entries are
                        ' built or matched. Tables without TblLoaded "1" are skipped entirely,
                        ' fields included.
                        TblLoaded = CType(DbChildNode, XmlElement).GetAttribute("TblLoaded")
                        TblName = CType(DbChildNode, XmlElement).GetAttribute("TblName")
                        'if table is opted for code gen then convert the field settings
                        If (TblLoaded = "1") Then
                            ' Table-level version 10 step. TblFilter is converted for both ASPX
                            ' and ASRX targets, while the two return page attributes are converted
                            ' for ASPX only. Empty attributes are left untouched, so missing ones
                            ' are never created.
                            If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 10 And m_TargetIntVer >= 10 Then
                                Dim tableFilterSettings As String = CType(DbChildNode, XmlElement).GetAttribute("TblFilter")
                                If Not String.IsNullOrEmpty(tableFilterSettings) And (m_TargetProduct = "ASPX" Or m_TargetProduct = "ASRX") Then
                                    tableFilterSettings = ConvertAspNetServerFn(tableFilterSettings, m_TargetProduct)
                                    CType(DbChildNode, XmlElement).SetAttribute("TblFilter", tableFilterSettings)
                                End If
                                tableFilterSettings = CType(DbChildNode, XmlElement).GetAttribute("TblAddReturnPage")
                                If Not String.IsNullOrEmpty(tableFilterSettings) And m_TargetProduct = "ASPX" Then
                                    tableFilterSettings = ConvertAspNetServerFn(tableFilterSettings, m_TargetProduct)
                                    CType(DbChildNode, XmlElement).SetAttribute("TblAddReturnPage", tableFilterSettings)
                                End If
                                tableFilterSettings = CType(DbChildNode, XmlElement).GetAttribute("TblEditReturnPage")
                                If Not String.IsNullOrEmpty(tableFilterSettings) And m_TargetProduct = "ASPX" Then
                                    tableFilterSettings = ConvertAspNetServerFn(tableFilterSettings, m_TargetProduct)
                                    CType(DbChildNode, XmlElement).SetAttribute("TblEditReturnPage", tableFilterSettings)
                                End If
                            End If
                            For Each FldChildNode As XmlNode In DbChildNode.ChildNodes
                                If (FldChildNode.Name.ToLower = "field") Then
                                    ' Field name, used as the second key for the CustomScript
                                    ' entries created or removed below.
                                    FldName = CType(FldChildNode, XmlElement).GetAttribute("FldName")
                                    ' Copies rather than moves the default: FldDefault keeps its
                                    ' value and FldDbDefault gets the same text. This step does
                                    ' not check the target version.
                                    If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 3 And m_TargetPrdType = TargetProductType.Web Then
                                        DefValue = CType(FldChildNode, XmlElement).GetAttribute("FldDefault")
                                        If Not String.IsNullOrEmpty(DefValue) Then
                                            CType(FldChildNode, XmlElement).SetAttribute("FldDbDefault", DefValue)
                                        End If
                                    End If

                                    ' Splits the old single FldTagValues string into numbered
                                    ' value/caption pairs. A trailing "|" is trimmed first so it
                                    ' does not produce an empty last entry. Each entry is split on
                                    ' "," and only its first two parts are used; with one part,
                                    ' the value doubles as its caption. For "A|B,Bee|",
                                    ' FldTagValue0 and FldTagCaption0 both come from A,
                                    ' FldTagValue1 comes from B and FldTagCaption1 from Bee, each
                                    ' passed through RemoveQuote.
                                    If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 4 And m_TargetIntVer >= 4 And m_TargetPrdType = TargetProductType.Web Then
                                        FldTagValues = CType(FldChildNode, XmlElement).GetAttribute("FldTagValues")
                                        If Not String.IsNullOrEmpty(FldTagValues) Then
                                            If FldTagValues.EndsWith("|") Then FldTagValues = FldTagValues.Substring(0, FldTagValues.Length - 1)
                                            TagArray = FldTagValues.Split(CType("|", Char))
                                            For i = 0 To TagArray.GetUpperBound(0)
                                                TagParts = TagArray(i).Split(CType(",", Char))
                                                FldTagValue = RemoveQuote(TagParts(0))
                                                If TagParts.GetUpperBound(0) >= 1 Then
                                                    FldTagCaption = RemoveQuote(TagParts(1))
                                                Else
                                                    FldTagCaption = FldTagValue
                                                End If
                                                ' An entry whose value or caption comes back empty
                                                ' is skipped but still uses up its index. Numbering
                                                ' can therefore have gaps, such as entries 0 and 2
                                                ' with no 1.
                                                If Not String.IsNullOrEmpty(FldTagValue) And Not String.IsNullOrEmpty(FldTagCaption) Then
                                                    CType(FldChildNode, XmlElement).SetAttribute("FldTagValue" & i, FldTagValue)
                                                    CType(FldChildNode, XmlElement).SetAttribute("FldTagCaption" & i, FldTagCaption)
                                                End If
                                            Next
                                        End If
                                        ' Virtual lookup fields also get lookup search switched
                                        ' on.
                                        VirtualLookup = CType(FldChildNode, XmlElement).GetAttribute("FldVirtualLookup")
                                        If VirtualLookup = "1" Then
                                            CType(FldChildNode, XmlElement).SetAttribute("FldVirtualLookupSearch", "1")
                                        End If

                                    End If

                                    ' Strips page-object qualifiers from the select filter:
                                    ' "CurrentPage." anywhere, and "Page." when it follows "(" or
                                    ' a space. For "x = (Page.A) And Page.B", the result is "x =
                                    ' (A) And B". A "Page." at the very start of the string
                                    ' follows neither, so it stays. The ASPX version 10 step
                                    ' further down works on the result of this one.
                                    If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 5 And m_TargetIntVer >= 5 _
                                                And m_TargetProduct = "ASPX" Then
                                        sFilter = CType(FldChildNode, XmlElement).GetAttribute("FldSelectFilter")
                                        If Not String.IsNullOrEmpty(sFilter) Then
                                            sFilter = Replace(sFilter, "CurrentPage.", "")
                                            sFilter = Replace(sFilter, "(Page.", "(")
                                            sFilter = Replace(sFilter, " Page.", " ")
                                            CType(FldChildNode, XmlElement).SetAttribute("FldSelectFilter", sFilter)
                                        End If
                                    End If

                                    If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 9 And m_TargetIntVer >= 9 _
                                                And (m_TargetPrdType = TargetProductType.Web Or m_TargetPrdType = TargetProductType.Report) Then
                                        ' A missing or empty FldSort counts as unset and becomes
                                        ' "1". Any existing value, including "0", is kept.
                                        sSort = CType(FldChildNode, XmlElement).GetAttribute("FldSort")
                                        If String.IsNullOrEmpty(sSort) Then
                                            CType(FldChildNode, XmlElement).SetAttribute("FldSort", "1")
                                        End If
                                    End If

                                    If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 9 And m_TargetIntVer >= 9 _
                                        And (m_TargetPrdType = TargetProductType.Web Or m_TargetPrdType = TargetProductType.Report) Then
                                        ' Maps each field's explicit date format onto the new
                                        ' scheme using the project default read above. A format
                                        ' equal to the old default becomes "0"; the six listed
                                        ' pairs (5 with 9, 6 with 10, 7 with 11, 12 with 15, 13
                                        ' with 16, 14 with 17) become "1"; anything else is kept.
                                        ' With a project default of "6", a field format of "6"
                                        ' becomes "0", "10" becomes "1" and "9" is unchanged. A
                                        ' field without FldDtFormat matches an empty project
                                        ' default and gets "0".
                                        sDateFormat = CType(FldChildNode, XmlElement).GetAttribute("FldDtFormat")
                                        If sDateFormat = DateSettings Then
                                            CType(FldChildNode, XmlElement).SetAttribute("FldDtFormat", "0")
                                        ElseIf (DateSettings = "5" And sDateFormat = "9") Or (DateSettings = "6" And sDateFormat = "10") Or _
                                                    (DateSettings = "7" And sDateFormat = "11") Or (DateSettings = "12" And sDateFormat = "15") Or _
                                                    (DateSettings = "13" And sDateFormat = "16") Or (DateSettings = "14" And sDateFormat = "17") Then

                                            CType(FldChildNode, XmlElement).SetAttribute("FldDtFormat", "1")
                                        End If
                                        ' USDATE and EURODATE validators collapse into DATE. Under
                                        ' Option Compare Text this match is case-insensitive.
                                        sValidate = CType(FldChildNode, XmlElement).GetAttribute("FldValidate")
                                        If sValidate = "USDATE" Or sValidate = "EURODATE" Then CType(FldChildNode, XmlElement).SetAttribute("FldValidate", "DATE")
                                    End If

                                    ' When the source is below 9, the version 9 step above has
                                    ' already rewritten these validators, so this block finds them
                                    ' only when the source is exactly 9. In that case it also
                                    ' resets FldDtFormat to "0", which the version 9 path does not
                                    ' do.
                                    If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 10 And m_TargetIntVer >= 10 _
                                         And (m_TargetPrdType = TargetProductType.Web Or m_TargetPrdType = TargetProductType.Report) Then
                                        sValidate = CType(FldChildNode, XmlElement).GetAttribute("FldValidate")
                                        If sValidate = "USDATE" Or sValidate = "EURODATE" Then
                                            CType(FldChildNode, XmlElement).SetAttribute("FldValidate", "DATE")
                                            CType(FldChildNode, XmlElement).SetAttribute("FldDtFormat", "0")
                                        End If
                                    End If

                                    ' Read once. The version 10 and 11 steps parse this string; the
                                    ' version 14 step parses the attribute as the earlier steps left
                                    ' it. An empty template skips all three steps.
                                    sViewTemplate = CType(FldChildNode, XmlElement).GetAttribute("FldViewTemplate")
                                    If Not String.IsNullOrEmpty(sViewTemplate) Then
                                        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 10 And m_TargetIntVer >= 10 _
                                                    And (m_TargetPrdType = TargetProductType.Web Or m_TargetPrdType = TargetProductType.Report) Then
                                            ' Text that is not a JSON object is replaced in the
                                            ' attribute by "{}". The original text is kept as a
                                            ' field-level CustomScript named ViewTemplate, keyed
                                            ' by table name and field name and appended to the
                                            ' project element. Valid JSON passes through this step
                                            ' unchanged.
                                            Try
                                                currentJsonViewTemplate = JObject.Parse(sViewTemplate)
                                            Catch myerr
                                                ' Set to empty
                                                CType(FldChildNode, XmlElement).SetAttribute("FldViewTemplate", "{}")
                                                Dim ewsci As XmlElement = currentXmlDoc.CreateElement("CustomScript")
                                                SaveAttribute(ewsci, "ScriptType", "Template")
                                                SaveAttribute(ewsci, "ScriptCodeType", "Field")
                                                SaveAttribute(ewsci, "ScriptName", "ViewTemplate")
                                                SaveAttribute(ewsci, "ScriptCtrlID", "")
                                                SaveAttribute(ewsci, "ScriptL1Key", TblName)
                                                SaveAttribute(ewsci, "ScriptL2Key", FldName)
                                                ' The raw template text goes in through SaveCData,
                                                ' and the ScriptL1Key and ScriptL2Key attributes tie
                                                ' it back to this table and field.
                                                SaveCData(ewsci, sViewTemplate)
                                                ProjNode.AppendChild(ewsci)
                                            End Try
                                        End If
                                        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 11 And m_TargetIntVer >= 11 _
                                            And (m_TargetPrdType = TargetProductType.Web Or m_TargetPrdType = TargetProductType.Report) Then
                                            ' Clears the apikey of a template whose id is
                                            ' "GoogleMaps" when it still holds the placeholder
                                            ' value; other ids and other keys are left as they
                                            ' are. A template lacking "id", or a GoogleMaps one
                                            ' lacking "apikey", makes ToString run on Nothing and
                                            ' throw. The empty Catch then leaves the field
                                            ' unchanged, as it does for unparsable text.
                                            Try
                                                currentJsonViewTemplate = JObject.Parse(sViewTemplate)
                                                If (currentJsonViewTemplate("id").ToString = "GoogleMaps" _
                                                        AndAlso currentJsonViewTemplate("apikey").ToString = "YOUR_GOOGLE_MAPS_API_KEY") Then
                                                    currentJsonViewTemplate("apikey") = ""
                                                    ' Formatting.None serializes the JSON without
                                                    ' indentation or line breaks.
                                                    CType(FldChildNode, XmlElement).SetAttribute("FldViewTemplate", currentJsonViewTemplate.ToString(Newtonsoft.Json.Formatting.None))
                                                End If
                                            Catch myerr
                                            End Try
                                        End If
                                        '
                                        ' Prefix all standard extension names with @aspnetmaker or @phpmaker for version 14
                                        '
                                        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 14 And m_TargetIntVer >= 14 _
                                            And (m_TargetPrdType = TargetProductType.Web) Then
                                            ' Rewrites a standard view extension id into a scoped,
                                            ' lowercased name and copies it into "name". For id
                                            ' "Barcode" with an ASPX target, the id becomes "@",
                                            ' then the ASPX scope, then "/barcode"; any other
                                            ' target gets the other scope. An empty id, or
                                            ' "Custom" in any case, is left alone. Only product
                                            ' type 1 is affected.
                                            Try
                                                currentJsonViewTemplate = JObject.Parse(CType(FldChildNode, XmlElement).GetAttribute("FldViewTemplate"))
                                                extName = currentJsonViewTemplate("id").ToString
                                                If Not String.IsNullOrEmpty(extName) AndAlso Not extName.Equals("Custom", StringComparison.OrdinalIgnoreCase) Then
                                                    currentJsonViewTemplate("id") = "@" & If(m_TargetProduct = "ASPX", "aspnetmaker", "phpmaker") & "/" & currentJsonViewTemplate("id").ToString.ToLowerInvariant
                                                    currentJsonViewTemplate("name") = currentJsonViewTemplate("id")
                                                    CType(FldChildNode, XmlElement).SetAttribute("FldViewTemplate", currentJsonViewTemplate.ToString(Newtonsoft.Json.Formatting.None))
                                                End If
                                            Catch myerr
                                            End Try
                                        End If
                                    End If

                                    ' For ASPX, the five server-side expression attributes go
                                    ' through ConvertAspNetServerFn: the default, both search
                                    ' defaults, the auto-update value and the select filter. Empty
                                    ' ones are skipped, so a missing attribute is never created.
                                    If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 10 And m_TargetIntVer >= 10 _
                                        And (m_TargetProduct = "ASPX") Then
                                        DefValue = CType(FldChildNode, XmlElement).GetAttribute("FldDefault")
                                        If Not String.IsNullOrEmpty(DefValue) Then
                                            DefValue = ConvertAspNetServerFn(DefValue, m_TargetProduct)
                                            CType(FldChildNode, XmlElement).SetAttribute("FldDefault", DefValue)
                                        End If
                                        DefValue = CType(FldChildNode, XmlElement).GetAttribute("FldSearchDefault")
                                        If Not String.IsNullOrEmpty(DefValue) Then
                                            DefValue = ConvertAspNetServerFn(DefValue, m_TargetProduct)
                                            CType(FldChildNode, XmlElement).SetAttribute("FldSearchDefault", DefValue)
                                        End If
                                        DefValue = CType(FldChildNode, XmlElement).GetAttribute("FldSearchDefault2")
                                        If Not String.IsNullOrEmpty(DefValue) Then
                                            DefValue = ConvertAspNetServerFn(DefValue, m_TargetProduct)
                                            CType(FldChildNode, XmlElement).SetAttribute("FldSearchDefault2", DefValue)
                                        End If
                                        DefValue = CType(FldChildNode, XmlElement).GetAttribute("FldAutoUpdateValue")
                                        If Not String.IsNullOrEmpty(DefValue) Then
                                            DefValue = ConvertAspNetServerFn(DefValue, m_TargetProduct)
                                            CType(FldChildNode, XmlElement).SetAttribute("FldAutoUpdateValue", DefValue)
                                        End If
                                        DefValue = CType(FldChildNode, XmlElement).GetAttribute("FldSelectFilter")
                                        If Not String.IsNullOrEmpty(DefValue) Then
                                            DefValue = ConvertAspNetServerFn(DefValue, m_TargetProduct)
                                            CType(FldChildNode, XmlElement).SetAttribute("FldSelectFilter", DefValue)
                                        End If
                                    End If

                                    ' The same five attributes are converted for a PHP target at
                                    ' version 11, through ConvertPhpServerFn instead.
                                    If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 11 And m_TargetIntVer >= 11 _
                                        And (m_TargetProduct = "PHP") Then
                                        DefValue = CType(FldChildNode, XmlElement).GetAttribute("FldDefault")
                                        If Not String.IsNullOrEmpty(DefValue) Then
                                            DefValue = ConvertPhpServerFn(DefValue, m_TargetProduct)
                                            CType(FldChildNode, XmlElement).SetAttribute("FldDefault", DefValue)
                                        End If
                                        DefValue = CType(FldChildNode, XmlElement).GetAttribute("FldSearchDefault")
                                        If Not String.IsNullOrEmpty(DefValue) Then
                                            DefValue = ConvertPhpServerFn(DefValue, m_TargetProduct)
                                            CType(FldChildNode, XmlElement).SetAttribute("FldSearchDefault", DefValue)
                                        End If
                                        DefValue = CType(FldChildNode, XmlElement).GetAttribute("FldSearchDefault2")
                                        If Not String.IsNullOrEmpty(DefValue) Then
                                            DefValue = ConvertPhpServerFn(DefValue, m_TargetProduct)
                                            CType(FldChildNode, XmlElement).SetAttribute("FldSearchDefault2", DefValue)
                                        End If
                                        DefValue = CType(FldChildNode, XmlElement).GetAttribute("FldAutoUpdateValue")
                                        If Not String.IsNullOrEmpty(DefValue) Then
                                            DefValue = ConvertPhpServerFn(DefValue, m_TargetProduct)
                                            CType(FldChildNode, XmlElement).SetAttribute("FldAutoUpdateValue", DefValue)
                                        End If
                                        DefValue = CType(FldChildNode, XmlElement).GetAttribute("FldSelectFilter")
                                        If Not String.IsNullOrEmpty(DefValue) Then
                                            DefValue = ConvertPhpServerFn(DefValue, m_TargetProduct)
                                            CType(FldChildNode, XmlElement).SetAttribute("FldSelectFilter", DefValue)
                                        End If
                                    End If

                                    '
                                    ' Convert the color picker edit template to the prefixed extension with its default options
                                    '
                                    If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 14 And m_TargetIntVer >= 14 _
                                        And (m_TargetPrdType = TargetProductType.Web) Then
                                        ' Replaces a colorpicker edit template with the scoped
                                        ' extension form. The id test uses "=" under Option
                                        ' Compare Text, so "ColorPicker" also matches, and the id
                                        ' is lowercased when rewritten. Parse failures, a missing
                                        ' id and any registry or file error all land in the empty
                                        ' Catch. Any attribute changes made before the failure
                                        ' stay in place.
                                        sEditTemplate = CType(FldChildNode, XmlElement).GetAttribute("FldEditTemplate")
                                        If Not String.IsNullOrEmpty(sEditTemplate) Then
                                            Try
                                                Dim installedExtJsonObject = JObject.Parse(sEditTemplate)
                                                Dim installedExtName As String = "colorpicker"
                                                If installedExtJsonObject("id").ToString = installedExtName Then
                                                    'Getting the extensions folder from Registry
                                                    Dim ewRoot = "HKCU"
                                                    Dim extKeyName = "Software\" & p_prodname & "\" & p_ver & "\Extensions"
                                                    Dim extValueName = "ExtensionsFolder"
                                                    ' The extensions folder comes from the current
                                                    ' user's registry, under a key built from p_prodname
                                                    ' and p_ver. The extension's own XML is then looked
                                                    ' for at that folder, subfolder colorpicker, file
                                                    ' colorpicker.xml.
                                                    Dim extensionsFolder = LoadRegValue(ewRoot, extKeyName, extValueName)

                                                    Dim extPath = Path.Combine(extensionsFolder, installedExtName, installedExtName & ".xml")

                                                    'Getting the default settings options value from the extension XML
                                                    If File.Exists(extPath) Then
                                                        Dim extDoc = New XmlDocument()
                                                        extDoc.Load(extPath)
                                                        ' Each Project/Attribute element under the
                                                        ' extension's root that has both a name and a
                                                        ' default contributes one key. A key already in the
                                                        ' template is overwritten by the default rather than
                                                        ' kept, and every value is stored as a JSON string.
                                                        ' For example, name "format" with default "hex" sets
                                                        ' "format":"hex".
                                                        Dim defaultOptions = extDoc.DocumentElement.SelectNodes("Project/Attribute")
                                                        For Each defaultOption As XmlNode In defaultOptions
                                                            Dim name As String = CType(defaultOption, XmlElement).GetAttribute("name")
                                                            Dim defaultVal As String = CType(defaultOption, XmlElement).GetAttribute("default")
                                                            If Not String.IsNullOrEmpty(name) And Not String.IsNullOrEmpty(defaultVal) Then
                                                                If installedExtJsonObject.ContainsKey(name) Then
                                                                    installedExtJsonObject(name) = defaultVal
                                                                Else
                                                                    installedExtJsonObject.Add(name, defaultVal)
                                                                End If
                                                            End If
                                                        Next
                                                    End If

                                                    ' The id is scoped and lowercased the same way as
                                                    ' view extension ids, and "name" gets the same
                                                    ' value.
                                                    installedExtJsonObject("id") = "@" & If(m_TargetProduct = "ASPX", "aspnetmaker", "phpmaker") & "/" & installedExtJsonObject("id").ToString.ToLowerInvariant
                                                    installedExtJsonObject("name") = installedExtJsonObject("id")
                                                    CType(FldChildNode, XmlElement).SetAttribute("FldEditTemplate", installedExtJsonObject.ToString(Newtonsoft.Json.Formatting.None))

                                                    '
                                                    ' Remove the extension's JS/CSS files
                                                    '
                                                    Dim javascripts = ProjNode.GetAttribute("JavaScripts")
                                                    If Not String.IsNullOrEmpty(javascripts) Then
                                                        ' JavaScripts is a "|"-separated list, and every
                                                        ' entry that begins with "colorpicker" is dropped,
                                                        ' so "colorpicker.js|app.js" becomes "app.js".
                                                        ' StartsWith is case-sensitive here. Running this
                                                        ' again for another colorpicker field finds nothing
                                                        ' left to remove.
                                                        Dim jsScripts = javascripts.Split("|"c).ToList
                                                        jsScripts = jsScripts.Where(Function(js) Not js.StartsWith(installedExtName)).ToList
                                                        ProjNode.SetAttribute("JavaScripts", String.Join("|", jsScripts.ToArray))
                                                    End If

                                                    ' Applies the same prefix filtering to the
                                                    ' StyleSheets list.
                                                    Dim stylesheets = ProjNode.GetAttribute("StyleSheets")
                                                    If Not String.IsNullOrEmpty(stylesheets) Then
                                                        Dim cssScripts = stylesheets.Split("|"c).ToList
                                                        cssScripts = cssScripts.Where(Function(css) Not css.StartsWith(installedExtName)).ToList
                                                        ProjNode.SetAttribute("StyleSheets", String.Join("|", cssScripts.ToArray))
                                                    End If

                                                    '
                                                    ' Remove custom script entry for the edit template
                                                    '
                                                    customScriptsNodeList = ProjNode.SelectNodes("CustomScript")
                                                    ' Removes the project's custom EditTemplate script
                                                    ' for this exact table and field. All five
                                                    ' attributes are matched with "=", which is
                                                    ' case-insensitive under Option Compare Text.
                                                    ' Scripts for other fields stay.
                                                    For Each customScriptNode As XmlNode In customScriptsNodeList
                                                        Dim scriptType As String = CType(customScriptNode, XmlElement).GetAttribute("ScriptType")
                                                        Dim scriptCodeType As String = CType(customScriptNode, XmlElement).GetAttribute("ScriptCodeType")
                                                        Dim scriptName As String = CType(customScriptNode, XmlElement).GetAttribute("ScriptName")
                                                        Dim scriptL1Key As String = CType(customScriptNode, XmlElement).GetAttribute("ScriptL1Key")
                                                        Dim scriptL2Key As String = CType(customScriptNode, XmlElement).GetAttribute("ScriptL2Key")

                                                        If scriptType = "Template" And scriptCodeType = "Field" And scriptName = "EditTemplate" _
                                                            And scriptL1Key = TblName And scriptL2Key = FldName Then
                                                            ProjNode.RemoveChild(customScriptNode)
                                                        End If
                                                    Next
                                                End If
                                            Catch myerr
                                            End Try
                                        End If
                                    End If

                                    ' For a DBAPP target from a source below version 2, sorting is
                                    ' switched off and the select filter cleared.
                                    If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 2 And m_TargetIntVer >= 2 _
                                        And m_TargetProduct = "DBAPP" Then
                                        CType(FldChildNode, XmlElement).SetAttribute("FldSort", "0")
                                        CType(FldChildNode, XmlElement).SetAttribute("FldSelectFilter", "")
                                    End If

                                    'remove options that the target does not support.  set them to blank.
                                    If m_UpgradeRequired And m_AllowUpgrade And m_TargetIntVer >= 3 And m_TargetProduct = "DBAPP" Then
                                        ' Runs for every DBAPP target at version 3 or later,
                                        ' whatever the source version, so converting an already
                                        ' converted project clears these settings again. The date
                                        ' format and FldHrefFld are kept only when the source
                                        ' product is PHP.
                                        CType(FldChildNode, XmlElement).SetAttribute("FldOptionTemplate", "")
                                        If m_SourceProduct <> "PHP" Then CType(FldChildNode, XmlElement).SetAttribute("FldDtFormat", "0")
                                        sFilter = CType(FldChildNode, XmlElement).GetAttribute("FldStrFunc")
                                        If Not String.IsNullOrEmpty(sFilter) Then
                                            ' Maps the string function to a pipe: "strtoupper" or
                                            ' ".ToUpper()" gives "uppercase", and "strtolower" or
                                            ' ".ToLower()" gives "lowercase". Any other function
                                            ' leaves FldPipe unset, and FldStrFunc itself is kept.
                                            If sFilter = "strtoupper" Or sFilter = ".ToUpper()" Then
                                                CType(FldChildNode, XmlElement).SetAttribute("FldPipe", "uppercase")
                                            ElseIf sFilter = "strtolower" Or sFilter = ".ToLower()" Then
                                                CType(FldChildNode, XmlElement).SetAttribute("FldPipe", "lowercase")
                                            End If
                                        End If
                                        CType(FldChildNode, XmlElement).SetAttribute("FldViewCustomAttributes", "")
                                        CType(FldChildNode, XmlElement).SetAttribute("FldTagACustomAttributes", "")
                                        CType(FldChildNode, XmlElement).SetAttribute("FldEditCustomAttributes", "")
                                        If m_SourceProduct <> "PHP" Then CType(FldChildNode, XmlElement).SetAttribute("FldHrefFld", "")
                                        CType(FldChildNode, XmlElement).SetAttribute("FldTagAPrefix", "")
                                        CType(FldChildNode, XmlElement).SetAttribute("FldTagASuffix", "")
                                        sFilter = CType(FldChildNode, XmlElement).GetAttribute("FldTagATarget")
                                        ' List.Contains uses case-sensitive matching, so "_blank"
                                        ' is kept while "_BLANK" or "_top" is cleared. An empty
                                        ' target stays empty.
                                        Dim validVals As New List(Of String) From {"_target", "_self", "_blank", "system"}
                                        If Not String.IsNullOrEmpty(sFilter) AndAlso Not validVals.Contains(sFilter) Then
                                            CType(FldChildNode, XmlElement).SetAttribute("FldTagATarget", "")
                                        End If
                                        sFilter = CType(FldChildNode, XmlElement).GetAttribute("FldAutoUpdateValue")
                                        ' Keeps the auto-update value only if it is exactly one of
                                        ' these calls, case-sensitive, or begins with "date(". For
                                        ' example, "CurrentDate()" stays, while "currentdate()"
                                        ' and "Now()" are cleared.
                                        Dim validFuncs As New List(Of String) From {"CurrentUserName()", "CurrentUserID()", "CurrentParentUserID()", "CurrentUserLevel()", "CurrentUserIP()", "CurrentDate()", "CurrentTime()", "CurrentDateTime()"}
                                        If Not String.IsNullOrEmpty(sFilter) AndAlso Not validFuncs.Contains(sFilter) AndAlso Not sFilter.StartsWith("date(") Then
                                            CType(FldChildNode, XmlElement).SetAttribute("FldAutoUpdateValue", "")
                                        End If
                                        sFilter = CType(FldChildNode, XmlElement).GetAttribute("FldDefault")
                                        ' And binds tighter than Or, so the quote test means
                                        ' wrapped in double quotes or wrapped in single quotes.
                                        ' "42" passes IsNumeric and stays, "'abc'" stays, and
                                        ' "Now()" is cleared. A lone quote character both starts
                                        ' and ends with itself, so it also stays.
                                        If Not String.IsNullOrEmpty(sFilter) AndAlso Not IsNumeric(sFilter) AndAlso Not (sFilter.StartsWith("""") And sFilter.EndsWith("""") Or sFilter.StartsWith("'") And sFilter.EndsWith("'")) Then
                                            CType(FldChildNode, XmlElement).SetAttribute("FldDefault", "")
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            End If
        Next

    End Sub

    ''' <summary>
    ''' Matches the MatchEvaluator signature and returns "Config." followed by groups 1 and 2 of the
    ''' match, each title-cased. "datatype" and "rowtype", in any case, are spelled out as
    ''' "DataType" and "RowType" because TitleCase would lower their inner capital. For example,
    ''' groups "ROWTYPE" and "edit" give "Config.RowTypeEdit", and "pager" and "SIZE" give
    ''' "Config.PagerSize". Both groups must be non-empty, since TitleCase throws on an empty
    ''' string.
    ''' </summary>
    Private Function ConvertConfig(m As Match) As String
        Dim propertyName As String
        Dim alterPropertyName As String

        propertyName = m.Groups(1).Value
        If propertyName.ToLowerInvariant = "datatype" Then
            propertyName = "DataType"
        ElseIf propertyName.ToLowerInvariant = "rowtype" Then
            propertyName = "RowType"
        Else
            propertyName = TitleCase(propertyName)
        End If
        alterPropertyName = TitleCase(m.Groups(2).Value)
        Return "Config." & propertyName & alterPropertyName
    End Function

    ''' <summary>
    ''' Upper-cases the first character and lower-cases the rest with the invariant culture, so
    ''' "dataType" becomes "Datatype". Substring(0, 1) throws ArgumentOutOfRangeException for an
    ''' empty string, and a Nothing argument throws NullReferenceException.
    ''' </summary>
    Private Function TitleCase(sVal As String) As String
        Return sVal.Substring(0, 1).ToUpperInvariant & sVal.Substring(1).ToLowerInvariant
    End Function

End Class
End Namespace

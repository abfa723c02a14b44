Option Compare Text

Imports System.Collections.Generic
Imports System.Xml
Imports System.IO
Imports System.Text.RegularExpressions
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Microsoft.Win32

Namespace pelleno.DraraRel

    Partial Public Class Converter

        ''' <summary>
        ''' Set to True only after the code base XML has loaded without error, so LoadCodeBase reads
        ''' the registry and parses the file once and then reuses the cached document. A failed load
        ''' leaves it False, so the next call tries again.
        ''' </summary>
        Private bCodeBaseLoaded As Boolean
        ''' <summary>
        ''' Source and target versions come in pairs: major version numbers compared against 12, and
        ''' product types, where 1 and 2 are the only values that change attributes.
        ''' </summary>
        Private m_SourceIntVer As Integer
        Private m_SourcePrdType As Integer
        Private m_TargetIntVer As Integer
        Private m_TargetPrdType As Integer
        ''' <summary>
        ''' Language type of the target: 2 and 3 get slash comments in CommentCodes, any other value
        ''' gets apostrophe comments, and 3 also limits code-base snippets to C#.
        ''' </summary>
        Private m_TargetLangType As Integer
        ''' <summary>
        ''' Every version-upgrade step in ProcessProductType needs both this flag and
        ''' m_UpgradeRequired to be True; if either is False, only the product-type changes apply.
        ''' </summary>
        Private m_AllowUpgrade As Boolean
        Private m_UpgradeRequired As Boolean
        ''' <summary>
        ''' p_prodname and p_ver form every registry path used here, as
        ''' Software\&lt;prodname&gt;\&lt;ver&gt;\..., under the current user hive.
        ''' </summary>
        Private p_prodname As String
        Private p_ver As String


        ''' <summary>
        ''' Always returns True. It returns early when the product types match, and in that case
        ''' registry defaults and extension pruning are skipped too. Otherwise it runs optional
        ''' gantt removal and project-level attributes, then a table pass over Database, then a menu
        ''' pass, then LoadDefault and RemoveUnusedExtensions. Under Option Compare Text, every =
        ''' and &lt;&gt; between strings in this class ignores case, but String.Compare without its
        ''' ignoreCase argument and XPath attribute tests still compare case-sensitively.
        ''' </summary>
        Private Function ProcessProductType(ByRef oNode As XmlElement) As Boolean
            ' These working strings are reassigned for each Table element and hold the values read
            ' before any attribute on that table is changed.
            Dim sNodeName As String = String.Empty
            Dim sTblLoaded As String = String.Empty
            Dim sTblName As String = String.Empty
            Dim sTblType As String = String.Empty
            Dim sTblReportType As String = String.Empty
            Dim sTblRptSrc As String = String.Empty
            Dim sTblGen As String = String.Empty

            '05-11-2012 version 10.5 convert only with same product version
            If m_SourcePrdType = m_TargetPrdType Then
                ' Nothing is changed here, not even the registry defaults.
                Return True
            End If

            '12-1-2014 option in 11.3 to remove gantt charts when convert to 12.1 project
            If Me.m_UpgradeRequired And Me.m_AllowUpgrade And Me.m_SourceIntVer < 12 And Me.m_TargetIntVer >= 12 And Me.m_SourcePrdType = TargetProductType.Report And Me.m_TargetPrdType = TargetProductType.Web Then
                Dim RemoveGanttNodes As XmlNodeList
                ' The path is absolute, so oNode.ParentNode only provides the document to search.
                ' Gantt tables removed here never reach the gantt-to-summary step later in the
                ' table pass.
                RemoveGanttNodes = oNode.ParentNode.SelectNodes("/Project/Database/Table[@TblReportType='gantt']")
                If RemoveGanttNodes.Count > 0 Then
                    If RemoveGanttCharts = "1" Then
                        Dim gnode As XmlNode
                        For Each gnode In RemoveGanttNodes
                            gnode.ParentNode.RemoveChild(gnode)
                        Next
                    End If
                End If
            End If

            ' A fresh ProjID is written only when the upgrade targets a version below 12.
            If Me.m_UpgradeRequired And Me.m_AllowUpgrade And Me.m_TargetIntVer < 12 Then
                '09-29-2016 reassign new guid after upgrade
                oNode.SetAttribute("ProjID", Me.NewGuid())
            End If
            ' OtherGenList is cleared on every conversion between product types, just as
            ' TblGenList is cleared for each table below.
            oNode.SetAttribute("OtherGenList", String.Empty)
            If Me.m_UpgradeRequired And Me.m_AllowUpgrade And Me.m_SourceIntVer < 12 And Me.m_TargetIntVer >= 12 And Me.m_TargetPrdType = TargetProductType.Web Then
                '01-07-2014 set new version 12.1 list and chart export to desktop flag to 1
                oNode.SetAttribute("ListExport", "1")
            End If
            ' First pass over the project element: only the Database child is processed, and each
            ' of its Table children is handled in one of three branches.
            For Each oChildNode As XmlNode In oNode.ChildNodes
                sNodeName = oChildNode.Name.ToLower()
                If sNodeName = "database" Then
                    For Each oTblNode As XmlNode In oChildNode.ChildNodes
                        If LCase(oTblNode.Name) = "table" Then
                            ' Cleared for every table, whichever branch it then takes.
                            CType(oTblNode, XmlElement).SetAttribute("TblGenList", String.Empty)
                            sTblLoaded = CType(oTblNode, XmlElement).GetAttribute("TblLoaded")
                            sTblName = CType(oTblNode, XmlElement).GetAttribute("TblName")
                            sTblType = CType(oTblNode, XmlElement).GetAttribute("TblType")
                            sTblReportType = CType(oTblNode, XmlElement).GetAttribute("TblReportType")
                            sTblRptSrc = CType(oTblNode, XmlElement).GetAttribute("TblRptSrc")
                            sTblGen = CType(oTblNode, XmlElement).GetAttribute("TblGen")
                            ' This is the upgrade branch (into version 12 or later, to product
                            ' type 1). When it applies, the REPORT and other-table branches below
                            ' are not reached, so their TblReportType resets do not happen.
                            If Me.m_UpgradeRequired And Me.m_AllowUpgrade And Me.m_SourceIntVer < 12 And Me.m_TargetIntVer >= 12 And Me.m_TargetPrdType = TargetProductType.Web Then
                                '01-07-2014 set new version 12.1 list and chart export to desktop flag to 1
                                CType(oTblNode, XmlElement).SetAttribute("TblListExport", "1")

                                ' Case-insensitive under Option Compare Text. A non-report table
                                ' loses a "rpt" report type and any report source, while a gantt
                                ' type survives this step.
                                If sTblType <> "REPORT" Then
                                    'gantt charts preserved
                                    If String.Compare(sTblReportType, "rpt", True) = 0 Then
                                        CType(oTblNode, XmlElement).SetAttribute("TblReportType", "")
                                    End If

                                    If Not (String.IsNullOrEmpty(sTblRptSrc)) Then
                                        CType(oTblNode, XmlElement).SetAttribute("TblRptSrc", "")
                                    End If
                                End If
                                If sTblReportType = "gantt" Then
                                    CType(oTblNode, XmlElement).SetAttribute("TblReportType", "summary")
                                End If

                                ' Field migration runs only when the source product type is 2.
                                If m_SourcePrdType = TargetProductType.Report Then
                                    For Each oFieldNode As XmlNode In oTblNode.ChildNodes
                                        If LCase(oFieldNode.Name) = "field" Then
                                            '11-06-2011 moved from ConvertTable to ProcessProductType
                                            Dim sFldDefaultSearch, sFldName, sFldHtmlTag, sFldSelectType, sFldDateSearch, sFldFilterName, sGroupByType, sFldTypeName As String
                                            Dim DisplayAsSearchList As Boolean

                                            ' The value moves to FldSearchDefault unless the field
                                            ' is DOUBLE and the value is non-numeric or zero. For
                                            ' example, "0.0" passes IsNumeric, converts to 0 and
                                            ' is dropped, while "5" is written as
                                            ' FldSearchDefault="5".
                                            sFldDefaultSearch = CType(oFieldNode, XmlElement).GetAttribute("FldDefaultSearch")

                                            ' "DOUBLE" matches in any case because of Option
                                            ' Compare Text.
                                            sFldTypeName = CType(oFieldNode, XmlElement).GetAttribute("FldTypeName")
                                            If sFldTypeName = "DOUBLE" Then
                                                If IsNumeric(sFldDefaultSearch) Then
                                                    If Convert.ToDouble(sFldDefaultSearch) = 0 Then
                                                        sFldDefaultSearch = ""
                                                    End If
                                                Else
                                                    sFldDefaultSearch = ""
                                                End If
                                            End If
                                            If Not String.IsNullOrEmpty(sFldDefaultSearch) Then
                                                CType(oFieldNode, XmlElement).SetAttribute("FldSearchDefault", sFldDefaultSearch)
                                            End If

                                            'numeric zero value convert to blank 5-3-2012
                                            sFldDefaultSearch = CType(oFieldNode, XmlElement).GetAttribute("FldDefault")
                                            If sFldTypeName = "DOUBLE" Then
                                                If IsNumeric(sFldDefaultSearch) Then
                                                    If Convert.ToDouble(sFldDefaultSearch) = 0 Then
                                                        sFldDefaultSearch = ""
                                                        CType(oFieldNode, XmlElement).SetAttribute("FldDefault", sFldDefaultSearch)
                                                    End If
                                                Else
                                                    sFldDefaultSearch = ""
                                                End If
                                            End If

                                            If Not String.IsNullOrEmpty(sFldDefaultSearch) Then
                                                CType(oFieldNode, XmlElement).SetAttribute("FldSearchDefault", sFldDefaultSearch)
                                            End If

                                            '11-12-2013 add FldDefault2 to FldSearchDefault2
                                            sFldDefaultSearch = CType(oFieldNode, XmlElement).GetAttribute("FldDefault2")
                                            If Not String.IsNullOrEmpty(sFldDefaultSearch) Then
                                                CType(oFieldNode, XmlElement).SetAttribute("FldSearchDefault2", sFldDefaultSearch)
                                            End If

                                            sFldName = CType(oFieldNode, XmlElement).GetAttribute("FldName")
                                            sFldHtmlTag = CType(oFieldNode, XmlElement).GetAttribute("FldHtmlTag")
                                            sFldSelectType = CType(oFieldNode, XmlElement).GetAttribute("FldSelectType")
                                            sFldDateSearch = CType(oFieldNode, XmlElement).GetAttribute("FldDateSearch")
                                            sFldFilterName = CType(oFieldNode, XmlElement).GetAttribute("FldFilterName")
                                            sGroupByType = CType(oFieldNode, XmlElement).GetAttribute("FldGroupByType")
                                            '12-17-2013 if default search by contatins or has value is checked, auto change to display as search option
                                            DisplayAsSearchList = (Not String.IsNullOrEmpty(sFldDateSearch) Or Not String.IsNullOrEmpty(sFldFilterName) Or (Not String.IsNullOrEmpty(sGroupByType) AndAlso (sGroupByType <> "n")))
                                            '07-18-2012 if HTML tag used, use text field to link to the right table later based on lnk field and disp fields
                                            If String.Compare(sFldHtmlTag, "SELECT", True) = 0 Or String.Compare(sFldHtmlTag, "RADIO", True) = 0 Or String.Compare(sFldHtmlTag, "CHECKBOX", True) = 0 _
                                                Or ((String.Compare(sFldHtmlTag, "TEXT", True) = 0) And String.Compare(sFldSelectType, "Table") = 0) Or DisplayAsSearchList Then
                                                '11-15-2013 add display as search field for filter and group by options

                                                Dim sFldTagLnkTbl, sFldTagLnkFld, sFldTagLnkDisplay As String
                                                ' This block runs for SELECT, RADIO or CHECKBOX tags
                                                ' in any case, for TEXT when FldSelectType is
                                                ' exactly "Table", or for any search-list field.
                                                sFldTagLnkTbl = CType(oFieldNode, XmlElement).GetAttribute("FldTagLnkTbl")
                                                sFldTagLnkFld = CType(oFieldNode, XmlElement).GetAttribute("FldTagLnkFld")
                                                sFldTagLnkDisplay = CType(oFieldNode, XmlElement).GetAttribute("FldTagLnkDisplay")

                                                ' sFldDefaultSearch is reused as scratch space here.
                                                ' A table named Orders with an empty TblRptSrc gets
                                                ' FldTagLnkTbl="Orders"; with TblRptSrc="Sales" it
                                                ' gets "Sales".
                                                If String.IsNullOrEmpty(sFldTagLnkTbl) Then
                                                    '06-25-2015 auto populated related table if not defined
                                                    sFldDefaultSearch = Convert.ToString(IIf(String.IsNullOrEmpty(sTblRptSrc), sTblName, sTblRptSrc))
                                                    CType(oFieldNode, XmlElement).SetAttribute("FldTagLnkTbl", sFldDefaultSearch)
                                                End If

                                                ' This runs only when both the link field and the
                                                ' display field are empty. It makes the field look
                                                ' up its own distinct values, sorted ascending, and
                                                ' forces the SELECT tag only for search-list fields,
                                                ' so RADIO and CHECKBOX fields keep their tags.
                                                If String.IsNullOrEmpty(sFldTagLnkFld) And String.IsNullOrEmpty(sFldTagLnkDisplay) Then
                                                    '09-17-2013 update the selection field to either drop downlist or autocomplete
                                                    If DisplayAsSearchList Then
                                                        CType(oFieldNode, XmlElement).SetAttribute("FldHtmlTag", "SELECT")
                                                    End If
                                                    CType(oFieldNode, XmlElement).SetAttribute("FldSelectType", "Table")
                                                    CType(oFieldNode, XmlElement).SetAttribute("FldTagLnkFld", sFldName)
                                                    CType(oFieldNode, XmlElement).SetAttribute("FldTagLnkDisplay", sFldName)
                                                    CType(oFieldNode, XmlElement).SetAttribute("FldTagLnkDistinct", "1")
                                                    CType(oFieldNode, XmlElement).SetAttribute("FldTagLnkOrderBy", sFldName)
                                                    CType(oFieldNode, XmlElement).SetAttribute("FldTagLnkOrderType", "ASC")
                                                End If
                                            End If

                                        End If
                                    Next
                                End If

                                ' The candidate name is used only if ConvertToReport returns True.
                                Dim NewTblName As String = ResolveTblName(oChildNode.OwnerDocument, sTblName)
                                Dim convertresult As Boolean
                                ' Only loaded, generated, non-report tables are checked. Any other
                                ' table skips the conversion, even during an upgrade.
                                If sTblLoaded = "1" AndAlso sTblGen = "1" AndAlso sTblType <> "REPORT" Then
                                    convertresult = Me.ConvertToReport(oChildNode.OwnerDocument, sTblName, NewTblName)
                                Else
                                    convertresult = False
                                End If
                                ' On conversion the whole table is copied into a new summary
                                ' REPORT whose TblRptSrc names the original. The original's TblGen
                                ' is set to 0. Because ChildNodes is walked live, this same loop
                                ' reaches the appended copy later, and its REPORT type keeps it
                                ' from being converted again.
                                If convertresult Then
                                    ResolveMenuItem(oChildNode.OwnerDocument, sTblName, NewTblName)
                                    ' The copy is made before the drill-parameter reset below, so
                                    ' drill parameters stay set on the new report and are cleared
                                    ' only on the original.
                                    Dim newNode As XmlNode = oTblNode.Clone()
                                    CType(newNode, XmlElement).SetAttribute("TblName", NewTblName)
                                    '06-09-2016 update tabular prompt that affects manual related field list
                                    RenameRelatedNodes(oChildNode.OwnerDocument, sTblName, NewTblName)
                                    CType(newNode, XmlElement).SetAttribute("TblType", "REPORT")

                                    CType(newNode, XmlElement).SetAttribute("TblReportType", "summary")
                                    CType(newNode, XmlElement).SetAttribute("TblRptSrc", sTblName)
                                    oChildNode.AppendChild(newNode)

                                    CType(oTblNode, XmlElement).SetAttribute("TblGen", "0")
                                    'remove redundant field defintion for universal tables look like upgrade issue
                                    For Each fldnode As XmlElement In oTblNode.SelectNodes("Field[@FldDrillParameter='1']")
                                        fldnode.SetAttribute("FldDrillParameter", "0")
                                    Next
                                End If
                            ElseIf sTblType = "REPORT" Then
                                ' Outside the upgrade branch, custom reports keep their type.
                                ' Other reports get an empty type for product 1 or "summary" for
                                ' product 2.
                                If sTblReportType <> "custom" Then
                                    If m_TargetPrdType = TargetProductType.Web Then
                                        CType(oTblNode, XmlElement).SetAttribute("TblReportType", String.Empty)
                                    ElseIf m_TargetPrdType = TargetProductType.Report Then
                                        CType(oTblNode, XmlElement).SetAttribute("TblReportType", "summary")
                                    End If
                                End If

                            Else
                                ' Non-report tables get an empty report type for product 1 or
                                ' "rpt" for product 2. Any other target product type leaves the
                                ' attribute unchanged.
                                If m_TargetPrdType = TargetProductType.Web Then
                                    CType(oTblNode, XmlElement).SetAttribute("TblReportType", String.Empty)
                                ElseIf m_TargetPrdType = TargetProductType.Report Then
                                    CType(oTblNode, XmlElement).SetAttribute("TblReportType", "rpt")
                                End If
                            End If

                        End If
                    Next
                End If
            Next

            For Each oChildNode As XmlNode In oNode.ChildNodes
                sNodeName = oChildNode.Name.ToLower()
                Select Case sNodeName
                    Case "menu"
                        ' Second pass: each Menu child of the project gets MenuType set from the
                        ' target product type, with the same 1 and 2 rule as the tables.
                        If m_TargetPrdType = TargetProductType.Web Then
                            CType(oChildNode, XmlElement).SetAttribute("MenuType", String.Empty)
                        ElseIf m_TargetPrdType = TargetProductType.Report Then
                            CType(oChildNode, XmlElement).SetAttribute("MenuType", "Table")
                        End If
                End Select
            Next

            ' Defaults are applied after all structural changes, so they fill only attributes
            ' still missing on the converted nodes, including new report copies.
            LoadDefault(oNode)
            RemoveUnusedExtensions(oNode)

            Return True
        End Function

        ''' <summary>
        ''' Fills missing attributes from per-user registry keys under Settings: Project values go
        ''' on the project element, and Database, Table, Chart and Field values go on matching
        ''' descendants. A key that does not exist gives Nothing from OpenSubKey and is skipped.
        ''' Always returns True.
        ''' </summary>
        Private Function LoadDefault(ByRef oNode As XmlElement) As Boolean
            Dim reg As Microsoft.Win32.RegistryKey
            Dim oRegKey As RegistryKey
            reg = Microsoft.Win32.Registry.CurrentUser
            Dim RegKey As String = "Software\" + p_prodname + "\" + p_ver + "\" + "Settings\Project"
            oRegKey = reg.OpenSubKey(RegKey)

            If Not (oRegKey Is Nothing) Then
                ' Each registry value name becomes an attribute name, so a value called ListExport
                ' sets ListExport only if the project lacks it.
                For Each sKey As String In oRegKey.GetValueNames()
                    Dim sKeyValue As Object = oRegKey.GetValue(sKey)
                    Dim sKeyKind As RegistryValueKind = oRegKey.GetValueKind(sKey)
                    SetRegValueToNode(oNode, sKey, sKeyValue, sKeyKind)
                Next
            End If


            Dim RegKeyDatabase As String = "Software\" + p_prodname + "\" + p_ver + "\" + "Settings\Database"
            Dim oRegKeyDatabase As RegistryKey
            oRegKeyDatabase = reg.OpenSubKey(RegKeyDatabase)
            Dim RegKeyTable As String = "Software\" + p_prodname + "\" + p_ver + "\" + "Settings\Table"
            Dim oRegKeyTable As RegistryKey
            oRegKeyTable = reg.OpenSubKey(RegKeyTable)
            Dim RegKeyChart As String = "Software\" + p_prodname + "\" + p_ver + "\" + "Settings\Chart"
            Dim oRegKeyChart As RegistryKey
            oRegKeyChart = reg.OpenSubKey(RegKeyChart)
            Dim RegKeyField As String = "Software\" + p_prodname + "\" + p_ver + "\" + "Settings\Field"
            Dim oRegKeyField As RegistryKey
            oRegKeyField = reg.OpenSubKey(RegKeyField)

            For Each oChildNode As XmlNode In oNode.ChildNodes

                If oChildNode.Name.ToLowerInvariant() = "database" AndAlso Not (oRegKeyDatabase Is Nothing) Then
                    For Each sKey As String In oRegKeyDatabase.GetValueNames()
                        Dim sKeyValue As Object = oRegKeyDatabase.GetValue(sKey)
                        Dim sKeyKind As RegistryValueKind = oRegKeyDatabase.GetValueKind(sKey)
                        ' With source product 2, MaxUploadSize from the registry replaces any
                        ' existing attribute. The SetRegValueToNode call that follows then does
                        ' nothing because the attribute now exists.
                        If m_SourcePrdType = TargetProductType.Report And sKey = "MaxUploadSize" Then
                            CType(oChildNode, XmlElement).SetAttribute(sKey, Convert.ToString(sKeyValue))
                        End If
                        SetRegValueToNode(CType(oChildNode, XmlElement), sKey, sKeyValue, sKeyKind)
                    Next
                    For Each oSubChildNode As XmlNode In oChildNode.ChildNodes
                        If oSubChildNode.Name.ToLowerInvariant() = "table" AndAlso Not (oRegKeyTable Is Nothing) Then
                            For Each sKey As String In oRegKeyTable.GetValueNames()
                                Dim sKeyValue As Object = oRegKeyTable.GetValue(sKey)
                                Dim sKeyKind As RegistryValueKind = oRegKeyTable.GetValueKind(sKey)
                                SetRegValueToNode(CType(oSubChildNode, XmlElement), sKey, sKeyValue, sKeyKind)
                            Next
                            For Each oTableNode As XmlNode In oSubChildNode.ChildNodes
                                If oTableNode.Name.ToLowerInvariant() = "chart" Then
                                    If Not (oRegKeyChart Is Nothing) Then
                                        For Each sKey As String In oRegKeyChart.GetValueNames()
                                            Dim sKeyValue As Object = oRegKeyChart.GetValue(sKey)
                                            Dim sKeyKind As RegistryValueKind = oRegKeyChart.GetValueKind(sKey)
                                            SetRegValueToNode(CType(oTableNode, XmlElement), sKey, sKeyValue, sKeyKind)
                                        Next
                                    End If
                                End If
                                If oTableNode.Name.ToLowerInvariant() = "field" Then
                                    If Not (oRegKeyField Is Nothing) Then
                                        For Each sKey As String In oRegKeyField.GetValueNames()
                                            Dim sKeyValue As Object = oRegKeyField.GetValue(sKey)
                                            Dim sKeyKind As RegistryValueKind = oRegKeyField.GetValueKind(sKey)
                                            SetRegValueToNode(CType(oTableNode, XmlElement), sKey, sKeyValue, sKeyKind)
                                        Next
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            Next
            For Each oKey As RegistryKey In {oRegKey, oRegKeyDatabase, oRegKeyTable, oRegKeyChart, oRegKeyField}
                If Not (oKey Is Nothing) Then oKey.Close()
            Next

            Return True
        End Function

        ''' <summary>
        ''' Writes only when the attribute is absent, so values already in the project always take
        ''' precedence over registry defaults. The kind is not used. The value is turned into text
        ''' with Convert.ToString, so a DWORD 1 becomes "1".
        ''' </summary>
        Private Sub SetRegValueToNode(ByRef oNode As XmlElement, ByVal key As String, ByVal value As Object, ByVal kind As RegistryValueKind)
            If Not oNode.HasAttribute(key) Then
                oNode.SetAttribute(key, Convert.ToString(value))
            End If
        End Sub

        ''' <summary>
        ''' Returns True when the table has Chart children or drill-parameter fields, or when it is
        ''' named as a dashboard SourceTable or a ChartDrillTable in any loaded, generated table.
        ''' Those references are rewritten to NewTblName while searching. A reference is rewritten
        ''' only when it also makes the result True, so no reference can point to a report that the
        ''' caller does not create.
        ''' </summary>
        Private Function ConvertToReport(ByRef oDoc As XmlDocument, ByRef TblName As String, ByRef NewTblName As String) As Boolean
            Dim ReportConvertRequired As Boolean = False
            Dim fNodeList As XmlNodeList
            ' XPath compares TblName with case sensitivity, unlike the = comparisons elsewhere in
            ' this class.
            fNodeList = oDoc.SelectNodes("/Project/Database/Table[@TblName=" & XPathLiteral(TblName) & "]/Chart")
            If fNodeList.Count > 0 Then
                ReportConvertRequired = True
            End If
            fNodeList = oDoc.SelectNodes("/Project/Database/Table[@TblName=" & XPathLiteral(TblName) & "]/Field[@FldDrillParameter='1']")
            If fNodeList.Count > 0 Then
                ReportConvertRequired = True
            End If
            Dim nodelist As XmlNodeList = oDoc.SelectNodes("/Project/Database/Table")
            Dim oNode As XmlNode
            For Each oNode In nodelist
                Dim sTblLoaded As String = CType(oNode, XmlElement).GetAttribute("TblLoaded")
                Dim sTblGen As String = CType(oNode, XmlElement).GetAttribute("TblGen")
                Dim sTblReportType As String = CType(oNode, XmlElement).GetAttribute("TblReportType")
                ' Only loaded, generated tables have their references updated. Dashboard items are
                ' searched only in tables whose report type is "dashboard", in any case.
                If sTblLoaded = "1" And sTblGen = "1" Then
                    If sTblReportType = "dashboard" Then
                        ' update dashboard table source
                        Dim dashboardlist As XmlNodeList = oNode.SelectNodes("DashboardItem[@SourceTable=" & XPathLiteral(TblName) & "]")
                        If dashboardlist.Count > 0 Then
                            ReportConvertRequired = True
                        End If
                        For Each DashboardItem As XmlElement In dashboardlist
                            DashboardItem.SetAttribute("SourceTable", NewTblName)
                        Next
                    End If
                    'update drill to table from other tables
                    Dim chartlist As XmlNodeList = oNode.SelectNodes("Chart[@ChartDrillTable=" & XPathLiteral(TblName) & "]")
                    If chartlist.Count > 0 Then
                        ReportConvertRequired = True
                    End If
                    For Each tnode As XmlElement In chartlist
                        tnode.SetAttribute("ChartDrillTable", NewTblName)
                    Next
                End If
            Next
            Return ReportConvertRequired
        End Function

        ''' <summary>
        ''' Removes every Extension child whose XML file cannot be found in the registered source
        ''' folders. Names are collected first and nodes removed afterwards, so the ChildNodes walk
        ''' is not changed while it runs. Removal looks up /Project/Extension by name, which relies
        ''' on oNode being the Project element. Always returns True.
        ''' </summary>
        Private Function RemoveUnusedExtensions(ByRef oNode As XmlElement) As Boolean
            Dim extlist As New List(Of String)
            For Each oChildNode As XmlNode In oNode.ChildNodes
                Select Case oChildNode.Name.ToLower()
                    Case "extension"
                        Dim sExtName As String = CType(oChildNode, XmlElement).GetAttribute("Name")
                        ' The file name is lowercased before the existence check.
                        Dim sExtFile As String = CType(oChildNode, XmlElement).GetAttribute("XmlFile")?.ToLower()
                        If Not ExtensionFileExist(sExtFile) Then
                            extlist.Add(sExtName)
                        End If
                End Select
            Next
            For Each sExtName As String In extlist
                Dim extnode As XmlNode = oNode.OwnerDocument.SelectSingleNode("/Project/Extension[@Name='" & sExtName & "']")
                oNode.RemoveChild(extnode)
            Next
            Return True
        End Function

        ''' <summary>
        ''' The file is looked for in the folder stored in the SourceFolder value of the Extensions
        ''' key. For example, a folder C:\Ext and file abc.xml give C:\Ext\abc.xml. An empty file
        ''' name gives a path that names the folder itself, which File.Exists reports as missing, so
        ''' that extension is removed.
        ''' </summary>
        Private Function ExtensionFileExist(ByVal xmlFile As String) As Boolean
            Dim sType As String = "HKCU"
            Dim sKey As String = "Software\" + p_prodname + "\" + p_ver + "\" + "Extensions"
            Dim name As String = "SourceFolder"
            Dim sValue As String = LoadRegValue(sType, sKey, name)
            If Not (String.IsNullOrEmpty(sValue)) AndAlso Directory.Exists(sValue) AndAlso File.Exists(sValue + "\" + xmlFile) Then
                Return True
            Else
                ' Only for target product type 2 is a second folder, the SourceFolder2 value, also
                ' tried before False is returned.
                If m_TargetPrdType = TargetProductType.Report Then
                    'load MVC ext from IXRELIN folder
                    name = "SourceFolder2"
                    sValue = LoadRegValue(sType, sKey, name)
                    If Not (String.IsNullOrEmpty(sValue)) AndAlso Directory.Exists(sValue) AndAlso File.Exists(sValue + "\" + xmlFile) Then
                        Return True
                    End If
                End If
                Return False
            End If
        End Function

        ''' <summary>
        ''' Reads from the same Extensions key as ExtensionFileExist but passes no value name to
        ''' LoadRegValue.
        ''' </summary>
        Private Function GetDefaultExtensions() As String
            Dim sType As String = "HKCU"
            Dim sKey As String = "Software\" + p_prodname + "\" + p_ver + "\" + "Extensions"
            Return LoadRegValue(sType, sKey, Nothing)
        End Function
        ''' <summary>
        ''' Maps a string function between three naming sets by column position: row 1 holds
        ''' UCase-style names, row 2 strtoupper-style names and row 3 .NET method suffixes. Matching
        ''' is case-insensitive. For example, ("ucase", 1, 3) matches column 1 and returns
        ''' ".ToUpper()", and ("htmlentities", 2, 1) returns "" because column 3 of row 1 is empty.
        ''' A name with no match returns "", while src or target outside 1 to 3 returns fn
        ''' unchanged.
        ''' </summary>
        Public Function ConvertFldStrFunc(ByVal fn As String, ByVal src As Integer, ByVal target As Integer) As String
            Dim result As String = ""
            ' Returning here also keeps the empty cells in the table from ever matching.
            If fn = "" Then
                Return ""
            End If
            Dim convertmrx()() As String = New String(2)() {New String(9) {"", "UCase", "LCase", "", "Server.HtmlEncode", "Server.UrlEncode", "", "Trim", "LTrim", "RTrim"}, New String(9) {"", "strtoupper", "strtolower", "htmlentities", "htmlspecialchars", "urlencode", "rawurlencode", "trim", "ltrim", "rtrim"}, New String(9) {".ToString()", ".ToUpper()", ".ToLower()", "", "", "", "", ".Trim()", "", ""}}
            If (src >= 1 And src <= convertmrx.GetUpperBound(0) + 1) And (target >= 1 And target <= convertmrx.GetUpperBound(0) + 1) Then
                Dim idx As Integer
                For idx = 0 To convertmrx(src - 1).GetUpperBound(0)
                    If convertmrx(src - 1)(idx).ToLower = fn.ToLower Then
                        Return convertmrx(target - 1)(idx)
                    End If
                Next
            Else
                result = fn
            End If
            Return result
        End Function
        ''' <summary>
        ''' On the first successful call this loads the code-base XML from the path in the
        ''' General\CodeBase setting. It then returns the text of the first Code element whose
        ''' ScriptType, CodeType and Name match case-insensitively. Any exception, including a
        ''' failed load or a Code element with no children, gives an empty string. The ByRef
        ''' arguments are never changed.
        ''' </summary>
        Public Function LoadCodeBase(ByRef ScriptType As String, ByRef ScriptCodeType As String, ByRef ScriptName As String) As String
            Dim CodeScript As String = ""
            Try
                Dim CodeXml As String
                Dim CodeText As String
                CodeXml = ""
                CodeText = ""
                If Not bCodeBaseLoaded Then
                    CodeXml = LoadRegistry("General", "CodeBase")
                    oCodeBase = New XmlDocument()
                    oCodeBase.Load(CodeXml)
                    bCodeBaseLoaded = True
                End If

                For Each oChildNode As XmlNode In oCodeBase.DocumentElement.ChildNodes
                    If oChildNode.Name.ToLower = "code" Then
                        Dim st As String
                        Dim ct As String
                        Dim sn As String
                        Dim lang As String
                        st = CType(oChildNode, XmlElement).GetAttribute("ScriptType")
                        ct = CType(oChildNode, XmlElement).GetAttribute("CodeType")
                        sn = CType(oChildNode, XmlElement).GetAttribute("Name")
                        lang = CType(oChildNode, XmlElement).GetAttribute("Language")
                        ' Target language 3 also requires Language to be C#, in any case because
                        ' of Option Compare Text. Other language types take the first match
                        ' whatever its Language is.
                        If st.ToLower = ScriptType.ToLower And ct.ToLower = ScriptCodeType.ToLower And sn.ToLower = ScriptName.ToLower And (Not (m_TargetLangType = 3) Or (m_TargetLangType = 3 And lang = "C#")) Then
                            CodeText = oChildNode.ChildNodes(0).InnerText
                            Exit For
                        End If
                    End If
                Next
                CodeScript = CodeText
            Catch ex As Exception
            End Try
            Return CodeScript
        End Function
        Public Function CommentCodes(ScriptCodes As String) As String
            Dim CommentPrefix As String
            Dim CommentStart As String
            Dim CommentEnd As String
            If m_TargetLangType = 2 Or m_TargetLangType = 3 Then
                CommentPrefix = "//*** "
                CommentStart = "//*** (Start original codes)"
                CommentEnd = "//*** (End original codes)"
            Else
                CommentPrefix = "'*** "
                CommentStart = "'*** (Start original codes)"
                CommentEnd = "'*** (End original codes)"
            End If
            ' Lines are split only at vbLf, so CRLF input keeps each CR before the next prefix. A
            ' trailing vbLf in the input produces a final line holding only the prefix.
            Return CommentStart & vbLf & CommentPrefix & ScriptCodes.Replace(vbLf, vbLf & CommentPrefix) & vbLf & CommentEnd & vbLf
        End Function


    End Class
End Namespace

Option Compare Text

Imports System.Xml
Imports System.Text
Imports Microsoft.Win32
Imports Newtonsoft.Json

Namespace pelleno.DraraRel
Partial Public Class Converter

#Region "Class Variables"

    ''' <summary>
    ''' Backing field for oCodeBase; it stays Nothing until the property getter first runs.
    ''' </summary>
    Private _oCodeBase As XmlDocument = Nothing

    Private m_SourceProduct As String = ""               'Source product
    Private m_SourceLogo As String = ""               'Source product
    Private m_SourceVersion As String = ""               'Source product version

    Private m_NodeType As String = ""               'Collection type
    Private m_CurTable As String = ""               'Current table name
    Private m_CurField As String = ""               'Current field name
    ''' <summary>
    ''' Filled by GetFieldInfo in step with m_SecondCombo. Slot 0 stays empty, so pair i is
    ''' m_FirstCombo(i) (the field) with m_SecondCombo(i) (its FldSelectOnChange value), from i = 1
    ''' upward.
    ''' </summary>
    Private m_FirstCombo() As String              'Parent fields
    Private m_SecondCombo() As String              'Parent fields

    Private m_TargetProduct As String = ""              'Target product
    Private m_TargetLogo As String = ""              'Target product
    Private m_TargetVersion As String = ""              'Target product version
    Private m_ErrorMessage As String = ""              'Error message
    Private p_DefaultDateFormat As String = ""
    ''' <summary>
    ''' Both spec arrays are 1-based: the constructor creates an empty slot 0 and
    ''' DefineProdVer/DefinePrpSpec append at UBound + 1.
    ''' </summary>
    Private m_ProdVer() As ewProductVersion = Nothing    'Product version array
    Private m_PrpSpec() As ewPropertySpec = Nothing    'Property specification array
    Private ImportReportProject As String = "0"
    ''' <summary>
    ''' These settings are read from the main project's properties before any branching, and
    ''' each one only takes effect when it equals "1" (or, for the folder, is combined with
    ''' Destination).
    ''' </summary>
    Private RemoveGanttCharts As String = "0"
    Private Convert3dCharts As String = "0"
    Private RemoveUnsupportedReports As String = "0"
    Private UpdateReportProject As String = "0"
    Private ReportProjectFolder As String = ""
    ''' <summary>
    ''' 1-based list built by GetTableInfo; m_MasterDetailCount always equals its upper bound, and
    ''' ProcessMasterDetail reads entries 1 to that count.
    ''' </summary>
    Private m_MasterDetails() As AGMasterDetail = Nothing
#End Region

#Region "Property Helper Functions"

    'Get extended project attribute
    Private Function GetExtProjAttr(ByRef oNode As XmlElement, ByVal Name As String) As String
        ' Only direct children are searched, and the name test ignores case, so "ExtProject" and
        ' "extproject" both match.
        For Each oProject As XmlNode In oNode.ChildNodes
            If oProject.Name?.ToLower() = "extproject" Then
                ' For old projects the first ExtProject child decides the result: its attribute
                ' value, or empty if it lacks that attribute, with no look at later siblings.
                If m_SourceIntVer < 9 Then
                    If CType(oProject, XmlElement).HasAttribute(Name) Then
                        Return CType(oProject, XmlElement).GetAttribute(Name)
                    End If
                    Return String.Empty
                Else
                    ' Newer projects keep the settings as JSON text in a CDATA section that must
                    ' be the first child of a Properties element.
                    For Each prpNode As XmlNode In oProject.ChildNodes
                        If prpNode.Name?.ToLower() = "properties" Then
                            Dim jsonProperties = CType(prpNode.FirstChild, XmlCDataSection).Data
                            ' The JSON is parsed again on every call, so reading many names costs
                            ' one full parse each.
                            Dim properties = JsonConvert.DeserializeObject(Of List(Of AGProperty))(jsonProperties)
                            ' Under Option Compare Text the = in this lambda ignores case, and
                            ' Find returns the first match only.
                            Dim [property] = properties.Find(Function(p) p.Id = Name)
                            If [property] IsNot Nothing Then
                                ' Convert.ToString turns a property whose Value is Nothing into an
                                ' empty string, so a null value and a missing one look the same to
                                ' callers.
                                Return Convert.ToString([property].Value)
                            End If
                        End If
                    Next
                End If
            End If
        Next
        ' Reached when oNode has no ExtProject child or no Properties list holds the name.
        Return String.Empty
    End Function

    'Remove extended project attribute
    Private Function RemoveExtProjAttr(ByRef oNode As XmlElement, ByVal Name As String) As Boolean
        For Each oProject As XmlNode In oNode.ChildNodes
            If oProject.Name?.ToLower() = "extproject" Then
                ' Same layout split as GetExtProjAttr: attribute removal below version 9, JSON
                ' list edit from 9 on.
                If m_SourceIntVer < 9 Then
                    If CType(oProject, XmlElement).HasAttribute(Name) Then
                        CType(oProject, XmlElement).RemoveAttribute(Name)
                        Return True
                    End If
                    Return False
                Else
                    For Each prpNode As XmlNode In oProject.ChildNodes
                        If prpNode.Name.ToLower() = "properties" Then
                            Dim jsonProperties = CType(prpNode.FirstChild, XmlCDataSection).Data
                            Dim properties = JsonConvert.DeserializeObject(Of List(Of AGProperty))(jsonProperties)
                            Dim [property] = properties.Find(Function(p) p.Id = Name)
                            If [property] IsNot Nothing Then
                                ' Only the first property with that name is removed; any later
                                ' duplicates stay in the list.
                                properties.Remove([property])
                            Else
                                ' Stops at the first Properties element that lacks the name,
                                ' without looking at any later ones.
                                Return False
                            End If
                            ' The edited list is serialized and written back into the same CDATA
                            ' node, so the change lands in the XML document itself.
                            jsonProperties = JsonConvert.SerializeObject(properties)
                            CType(prpNode.FirstChild, XmlCDataSection).Data = jsonProperties
                            Return True
                        End If
                    Next
                End If
            End If
        Next
        Return False
    End Function

    'Process Master Detail Option
    Private Sub ProcessMasterDetail(ByRef oNode As XmlElement)
        ' Runs only during an allowed, required upgrade from a source below version 2 to target
        ' type 1. GetTableInfo must already have run over the table nodes, or the count is 0 and
        ' nothing is added.
        If m_AllowUpgrade And m_UpgradeRequired And m_SourceIntVer < 2 And m_TargetPrdType = TargetProductType.Web Then
            For i As Integer = 1 To m_MasterDetailCount
                ' Elements come from currentXmlDoc, so that field must hold the document that owns
                ' oNode; appending a node created by another XmlDocument throws.
                Dim oMasterDetail As XmlElement = currentXmlDoc.CreateElement("MasterDetail")
                oNode.AppendChild(oMasterDetail)
                oMasterDetail.SetAttribute("MasterTable", m_MasterDetails(i).MasterTable)
                oMasterDetail.SetAttribute("DetailTable", m_MasterDetails(i).DetailTable)
                ' One Relation per field pair, e.g. TblMasterFld "A,B" and TblDetailFld "X,Y" give
                ' Relations A-X and B-Y. GetTableInfo guarantees both arrays have the same bounds.
                For j As Integer = 0 To m_MasterDetails(i).MasterField.GetUpperBound(0)
                    Dim oRelation As XmlElement = currentXmlDoc.CreateElement("Relation")
                    oMasterDetail.AppendChild(oRelation)
                    oRelation.SetAttribute("MasterField", m_MasterDetails(i).MasterField(j))
                    oRelation.SetAttribute("DetailField", m_MasterDetails(i).DetailField(j))
                Next j
            Next i
        End If
    End Sub

    'Get Table Info
    Private Sub GetTableInfo(ByRef oNode As XmlElement)

        Try
            ' m_NodeType is shared class state and is overwritten here and in GetFieldInfo.
            m_NodeType = oNode.Name.ToLower
            If m_NodeType = "table" Then
                Dim strDetailTable As String = oNode.GetAttribute("TblName")
                Dim strMasterTable = oNode.GetAttribute("TblMasterTbl")
                Dim strMasterFields = oNode.GetAttribute("TblMasterFld")
                Dim strDetailFields = oNode.GetAttribute("TblDetailFld")
                ' A relation is recorded only when all four attributes are non-empty; a table with
                ' only some of them is ignored.
                If strDetailTable <> "" And strMasterTable <> "" And strMasterFields <> "" And strDetailFields <> "" Then
                    ' Names are split on commas without trimming, so "A, B" keeps a leading space
                    ' on " B".
                    Dim objMasterFields() As String = strMasterFields.Split(","c)
                    Dim objDetailFields() As String = strDetailFields.Split(","c)
                    ' Lists of different lengths are skipped with no message, e.g. "A,B" against
                    ' "X".
                    If objMasterFields.GetUpperBound(0) = objDetailFields.GetUpperBound(0) Then
                        m_MasterDetailCount += 1
                        ' The array grows by one each time; slot 0 is never written.
                        ReDim Preserve m_MasterDetails(m_MasterDetailCount)
                        m_MasterDetails(m_MasterDetailCount).MasterTable = strMasterTable
                        m_MasterDetails(m_MasterDetailCount).DetailTable = strDetailTable
                        ' Sized to the split upper bound, so a single name gives one-element
                        ' arrays at index 0.
                        ReDim m_MasterDetails(m_MasterDetailCount).MasterField(objMasterFields.GetUpperBound(0))
                        ReDim m_MasterDetails(m_MasterDetailCount).DetailField(objDetailFields.GetUpperBound(0))
                        For i As Integer = 0 To objMasterFields.GetUpperBound(0)
                            m_MasterDetails(m_MasterDetailCount).MasterField(i) = objMasterFields(i)
                            m_MasterDetails(m_MasterDetailCount).DetailField(i) = objDetailFields(i)
                        Next
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub

    'Get Field Info
    Private Sub GetFieldInfo(ByRef oNode As XmlElement)
        ' Both lists are reset on each call, so only the pairs found under the current oNode are
        ' kept for PropertyOverride.
        ReDim m_FirstCombo(0)
        ReDim m_SecondCombo(0)
        Try
            For Each oChildNode As XmlNode In oNode.ChildNodes
                m_NodeType = oChildNode.Name.ToLower
                If m_NodeType = "field" Then
                    Dim FieldName As String = CType(oChildNode, XmlElement).GetAttribute("FldName")
                    Dim ParentField As String = CType(oChildNode, XmlElement).GetAttribute("FldSelectOnChange")
                    ' A pair is kept only when the field has both a name and a FldSelectOnChange
                    ' value.
                    If FieldName <> "" And ParentField <> "" Then
                        ' Both arrays grow together, so the same index always joins a field to its
                        ' FldSelectOnChange value.
                        ReDim Preserve m_FirstCombo(m_FirstCombo.GetUpperBound(0) + 1)
                        ReDim Preserve m_SecondCombo(m_SecondCombo.GetUpperBound(0) + 1)
                        m_FirstCombo(m_FirstCombo.GetUpperBound(0)) = FieldName
                        m_SecondCombo(m_SecondCombo.GetUpperBound(0)) = ParentField
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

#End Region

    Public Sub New()
        MyBase.New()
        'Visual product versions
        ReDim m_ProdVer(0)
        ' Arguments in order: product code, file extension, name, internal name, display name and
        ' logo; the last product has no logo.
        DefineProdVer("ASP", "agp", "aspmaker", "ASPMaker", "ASPMaker", "aspmkrlogo")
        DefineProdVer("PHP", "pmp", "phpmaker", "PHPMaker", "PHPMaker", "phpmkrlogo")
        DefineProdVer("ASPX", "agx", "aspnetmaker", "ASPNETMaker", "ASP.NET Maker", "aspnetmkrlogo")
        DefineProdVer("ASR", "arp", "aspreportmaker", "ASPReportMaker", "ASP Report Maker", "asprptmkrlogo")
        DefineProdVer("PHR", "prp", "phpreportmaker", "PHPReportMaker", "PHP Report Maker", "phprptmkrlogo")
        DefineProdVer("ASRX", "nrp", "aspnetreportmaker", "ASPNETReportMaker", "ASP.NET Report Maker", "aspnetrptmkrlogo")
        DefineProdVer("DBAPP", "amp", "dbappmaker", "DBAppMaker", "DB AppMaker", "")


        'Property specification
        ReDim m_PrpSpec(0)

        '-- Project --
        DefinePrpSpec("Project", "BodySize", "", "ALL")
        ' Arguments: level, property name, default value, scope and the override flag. Scope is
        ' "ALL" or a comma list of product codes, some with a version suffix. None of these
        ' definitions sets the registry flag, so LoadValue returns their stated defaults.
        DefinePrpSpec("Project", "SessTimeOut", "20", "ASP,XML,ASPX", True)
        DefinePrpSpec("Project", "DefaultDateFormat", "0", "ALL", True)
        DefinePrpSpec("Project", "SetLocale", "0", "PHP", True)
        DefinePrpSpec("Project", "Locale", "", "PHP", True)
        DefinePrpSpec("Project", "CGI", "0", "PHP", True)
        DefinePrpSpec("Project", "CGIPath", "", "PHP", True)
        DefinePrpSpec("Project", "Ext", "php", "PHP", True)
        DefinePrpSpec("Project", "DefaultPage", "index.php", "PHP", True)
        DefinePrpSpec("Project", "DHTMLGrid", "0", "XML_2.0", True)
        DefinePrpSpec("Project", "UseCss", "1", "ASPX,ASP_3.1,XML_2.0,PHP_2.0", True)
        DefinePrpSpec("Project", "AppRootFolder", "", "ASP_5.0,PHP_4.0,ASPX_2.0", True)
        DefinePrpSpec("Project", "RptGrpSummaryColor1", "", "ASR_2.0,PHR_2.0", True)
        DefinePrpSpec("Project", "RptGrpSummaryColor2", "", "ASR_2.0,PHR_2.0", True)
        DefinePrpSpec("Project", "RptGrpSummaryColor3", "", "ASR_2.0,PHR_2.0", True)
        DefinePrpSpec("Project", "RptGrpSummaryColor4", "", "ASR_2.0,PHR_2.0", True)
        '-- Database --
        DefinePrpSpec("Database", "DBConnectionMethod", "", "PHP,JSP", True)
        DefinePrpSpec("Database", "DBURL", "", "PHP,JSP", True)
        DefinePrpSpec("Database", "SecDefault", "", "ALL", True)
        DefinePrpSpec("Database", "DBDotNetConnectionType", "", "ASPX", True)
        DefinePrpSpec("Database", "DBDotNetConnectionString", "", "ASPX", True)
        '-- Table --
        DefinePrpSpec("Table", "TblSecurity", "", "ALL", True)
        DefinePrpSpec("Table", "TblAnonymous", "0", "ASP_6.0,PHP_5.0,ASPX_4.0,ASR_2.0,PHR_2.0", True) 'ASP_6.0,PHP_5.0,ASPX_4.0,ASR_2.0,PHR_2.0
        DefinePrpSpec("Table", "TblDetailShowCount", "1", "ASP_8.0", True)
        '-- Field --
        DefinePrpSpec("Field", "FldMultiUpdate", "1", "ASP_6.0,PHP_5.0", True) 'ASP_6.0,PHP_5.0
        DefinePrpSpec("Field", "FldParentSelect", "", "ASP_5.0,PHP_4.0,ASPX_3.0", True) 'ASP_5.0,PHP_4.0,ASPX_3.0
        DefinePrpSpec("Field", "FldCustomFunction", "", "XML", True)
        DefinePrpSpec("Field", "FldMemoCRLFReplace", "0", "ASP_7.0,PHP_6.0", True) 'ASP_7.0,PHP_6.0

    End Sub

#Region "Helper functions"

    ''' <summary>
    ''' Appends one product entry; the ByRef parameters are only read.
    ''' </summary>
    Private Sub DefineProdVer(ByRef ProdCode As String, ByRef ProdExt As String, ByRef ProdName As String, ByRef ProdIntName As String, ByRef ProdDispName As String, ByRef ProdLogo As String)
        'Create a product version specification
        Dim PrdCnt As Integer = m_ProdVer.GetUpperBound(0) + 1
        ReDim Preserve m_ProdVer(PrdCnt)
        With m_ProdVer(PrdCnt)
            .ewProdCode = ProdCode      'Product code
            .ewProdExtension = ProdExt      'Product Extensions
            .ewProdName = ProdName      'Product Name
            .ewProdIntName = ProdIntName      'Product internal Name
            .ewProdDispName = ProdDispName      'Product display name
            .ewProdLogo = ProdLogo           'Product display logo
        End With
    End Sub

    ''' <summary>
    ''' Appends one property spec the same way DefineProdVer appends products.
    ''' </summary>
    Private Sub DefinePrpSpec(ByVal PrpLevel As String, ByVal PrpName As String _
                            , ByVal PrpDefaultValue As String, ByVal PrpScope As String _
                            , Optional ByVal PrpOverride As Boolean = False _
                            , Optional ByVal PrpRegistry As Boolean = False)
        'Create a product version specification
        Dim PrpCnt As Integer = m_PrpSpec.GetUpperBound(0) + 1
        ReDim Preserve m_PrpSpec(PrpCnt)
        With m_PrpSpec(PrpCnt)
            .ewPrpLevel = PrpLevel       'Property Level
            .ewPrpName = PrpName         'Property Name
            .ewPrpDefaultValue = PrpDefaultValue  'Default Value
            .ewPrpScope = PrpScope        'Product Scope
            .ewPrpOverride = PrpOverride     'Value is overriden by another property
            .ewPrpRegistry = PrpRegistry     'Value is loaded from system registry
        End With
    End Sub

    ''' <summary>
    ''' Registry-backed specs try LoadRegistry first and fall back to the default when it gives null
    ''' or empty; other specs return the default directly.
    ''' </summary>
    Private Function LoadValue(ByRef oPrp As ewPropertySpec) As String
        LoadValue = ""
        'Load from registry
        If oPrp.ewPrpRegistry Then
            LoadValue = LoadRegistry(oPrp.ewPrpLevel, oPrp.ewPrpName)
            If String.IsNullOrEmpty(LoadValue) Then
                LoadValue = oPrp.ewPrpDefaultValue
            End If
        Else
            LoadValue = oPrp.ewPrpDefaultValue
        End If
    End Function

    ''' <summary>
    ''' Works out a property's new value. Lower-casing the name picks a case: some copy vOldParm,
    ''' some prefer an attribute on oNode, some derive from shared state. Unknown names get
    ''' LoadValue. Any exception gives an empty string.
    ''' </summary>
    Private Function PropertyOverride(ByRef oNode As XmlElement, ByVal oPrp As ewPropertySpec, ByVal vOldParm As String) As String
        'Determine if a visual property should be overriden by old value and return the value if exists
        PropertyOverride = ""
        Try
            Dim vNewParm As String = ""
            Dim prpName As String = oPrp.ewPrpName
            Dim paramFound As Boolean = True 'Set to false if parameter is newly added in version 5 and needs to be initialized from LoadValue function
            Select Case prpName.ToLower
                Case "defaultdateformat"
                    vNewParm = ConvertDefaultDateFormat(vOldParm)

                Case "setlocale"
                    ' GetAttribute returns an empty string for a missing attribute, so an absent
                    ' P_ attribute falls back to the old value.
                    vNewParm = oNode.GetAttribute("P_SetLocale")
                    If String.IsNullOrEmpty(vNewParm) Then
                        vNewParm = vOldParm
                    End If

                Case "locale"
                    vNewParm = oNode.GetAttribute("P_Locale")
                    If String.IsNullOrEmpty(vNewParm) Then
                        vNewParm = vOldParm
                    End If

                Case "cgi"
                    vNewParm = oNode.GetAttribute("P_CGI")
                    If String.IsNullOrEmpty(vNewParm) Then
                        vNewParm = vOldParm
                    End If

                Case "cgipath"
                    vNewParm = oNode.GetAttribute("P_CGIPath")
                    If String.IsNullOrEmpty(vNewParm) Then
                        vNewParm = vOldParm
                    End If

                Case "ext"
                    vNewParm = oNode.GetAttribute("P_Ext")
                    If String.IsNullOrEmpty(vNewParm) Then
                        vNewParm = vOldParm
                    End If

                Case "defaultpage"
                    vNewParm = oNode.GetAttribute("P_DefaultPage")
                    If String.IsNullOrEmpty(vNewParm) Then
                        vNewParm = vOldParm
                    End If

                Case "tblanonymous"
                    ' Anonymous access is derived from the node's own TblSecurity attribute
                    ' together with the old value.
                    vNewParm = oNode.GetAttribute("TblSecurity")
                    vNewParm = AnonymousSecurity(vNewParm, vOldParm)

                Case "tblsecurity", "secdefault"
                    vNewParm = ConvertSecurity(vOldParm)

                Case "fldmultiupdate"
                    vNewParm = vOldParm
                    ' FldEdit is copied only during an allowed, required upgrade from a source
                    ' below version 1 to target type 1; otherwise the old value stays.
                    If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 1 And m_TargetPrdType = TargetProductType.Web Then
                        vNewParm = oNode.GetAttribute("FldEdit")
                    End If

                Case "version"
                    vNewParm = m_TargetVersion

                Case "approotfolder"
                    vNewParm = vOldParm
                    ' An empty old root folder falls back to the node's Destination attribute.
                    If String.IsNullOrEmpty(vNewParm) Then
                        vNewParm = oNode.GetAttribute("Destination")
                    End If

                Case "dbdotnetconnectiontype"
                    vNewParm = DBDotNetConnectionType()

                Case "dbdotnetconnectionstring"
                    vNewParm = DBDotNetConnectionString()

                Case "usecss"
                    ' Always "1", whatever the old value was.
                    vNewParm = "1"

                Case "fldparentselect"
                    vNewParm = vOldParm
                    ' Looks for a field whose FldSelectOnChange names the current field. If field
                    ' City has FldSelectOnChange "Country", then processing Country (m_CurField)
                    ' sets FldParentSelect to "City". With no match the old value stays.
                    For i As Integer = 1 To m_SecondCombo.GetUpperBound(0)
                        If m_SecondCombo(i) = m_CurField Then
                            vNewParm = m_FirstCombo(i)
                            Exit For
                        End If
                    Next i

                Case "p_ext"
                    vNewParm = vOldParm
                    If String.IsNullOrEmpty(vNewParm) Then
                        vNewParm = "php"
                    End If

                Case "dburl"
                    vNewParm = vOldParm
                    If String.IsNullOrEmpty(vNewParm) Then
                        vNewParm = oNode.GetAttribute("PHPURL")
                    End If

                Case "dbconnectionmethod"
                    vNewParm = vOldParm
                    If String.IsNullOrEmpty(vNewParm) Then
                        vNewParm = "DIRECT"
                    End If

                Case "sesstimeout"
                    vNewParm = vOldParm
                    ' Only an exact "0" becomes "20"; an empty old value stays empty.
                    If vNewParm = "0" Then
                        vNewParm = "20"
                    End If

                Case "rptgrpsummarycolor1"
                    ' Summary colors are copied from the matching RptGrpColor attribute with no
                    ' fallback, so a missing attribute gives an empty value.
                    vNewParm = oNode.GetAttribute("RptGrpColor1")

                Case "rptgrpsummarycolor2"
                    vNewParm = oNode.GetAttribute("RptGrpColor2")

                Case "rptgrpsummarycolor3"
                    vNewParm = oNode.GetAttribute("RptGrpColor3")

                Case "rptgrpsummarycolor4"
                    vNewParm = oNode.GetAttribute("RptGrpColor4")

                Case "fldcustomfunction"
                    vNewParm = oNode.GetAttribute("FldFmtFunction")
                    ' When FldFmtFunction is empty it is filled from the old value with the prefix
                    ' renamed, e.g. "Custom_Field_Price" becomes "Custom_Field_Format_Price".
                    ' String.Replace matches case exactly.
                    If String.IsNullOrEmpty(vNewParm) Then
                        vNewParm = vOldParm
                        vNewParm = vNewParm.Replace("Custom_Field_", "Custom_Field_Format_")
                        oNode.SetAttribute("FldFmtFunction", vNewParm)
                    End If
                    ' The property itself always comes back empty; its content lives on only in
                    ' FldFmtFunction.
                    vNewParm = ""

                Case "fldmemocrlfreplace"
                    vNewParm = oNode.GetAttribute("FldUseDHTMLEditor")
                    ' A DHTML editor forces "0"; a TEXTAREA (matched ignoring case under Option
                    ' Compare Text) takes the project's MemoCRLFReplace; any other control gets
                    ' "0".
                    If vNewParm = "1" Then
                        vNewParm = "0"
                    Else
                        If oNode.GetAttribute("FldHtmlTag") = "TEXTAREA" Then
                            vNewParm = GetAttributeValue("Project", "MemoCRLFReplace")
                        Else
                            vNewParm = "0"
                        End If
                    End If

                Case Else
                    ' Names with no case here, such as BodySize, take the registry or default
                    ' value from LoadValue instead of the old value.
                    paramFound = False
            End Select

            If Not paramFound Then
                vNewParm = LoadValue(oPrp)
            End If

            PropertyOverride = vNewParm
        Catch ex As Exception
        End Try
    End Function
    'Function to Create field name
    Private Function strfieldName(ByRef str As String, ByRef pfx As String) As String
        ' Builds an identifier: the prefix, then each character of str. Listed characters are kept
        ' and others become their UTF-16 code in uppercase hex without padding. Spaces become
        ' underscores at the end, e.g. prefix "x_" with "Unit Price-" gives "x_Unit_Price2D".
        Dim strChars As String = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789 _"
        Dim sReturn As New StringBuilder()
        Dim iStrLen As Integer
        Dim ch As Integer
        sReturn.Append(pfx)
        iStrLen = Len(str)
        For ch = 1 To iStrLen
            ' The Min(1, ...) length is always 1 inside this loop, so exactly one character is
            ' tested.
            If strChars.IndexOf(str.Substring(ch - 1, System.Math.Min(1, str.Length - (ch - 1)))) >= 0 Then
                sReturn.Append(str.Substring(ch - 1, System.Math.Min(1, str.Length - (ch - 1))))
            Else
                sReturn.Append(AscW(str.Substring(ch - 1, System.Math.Min(1, str.Length - (ch - 1)))).ToString("X"))
            End If
        Next ch
        ' The replacement covers the whole result, so spaces in the prefix also become
        ' underscores.
        Return sReturn.ToString().Replace(" "c, "_"c)
    End Function

    ' Load a string value from the system registry
    Private Function LoadRegValue(ByVal sClass As String, ByVal sSection As String, ByVal sKey As String) As String
        'Load single value (key/value pair) from registry
        '**This function also supports reading registry entries from both 32/64 bit.
        Try
            Dim oBaseKey As RegistryKey = Nothing
            ' The class test ignores case. HKLM tries the normal view first, then the WOW6432Node
            ' path, which is found only when sSection has "Software\" spelled exactly that way,
            ' since Replace matches case.
            If sClass.ToLower = "hklm" Then
                oBaseKey = Registry.LocalMachine
                oBaseKey = oBaseKey.OpenSubKey(sSection)
                If IsNothing(oBaseKey) Then
                    'Try WOW32Node - Related to 32/64 bit OS versions
                    oBaseKey = Registry.LocalMachine.OpenSubKey(sSection.Replace("Software\", "Software\WOW6432Node\"))
                End If
            Else
                ' Any class other than hklm means the current user hive, with no WOW6432Node
                ' retry.
                oBaseKey = Registry.CurrentUser
                oBaseKey = oBaseKey.OpenSubKey(sSection)
            End If

            If IsNothing(oBaseKey) Then
                Return String.Empty
            Else
                ' GetValue returns the given empty-string default when the value name is missing,
                ' so a missing value and an empty one both give "".
                Dim oTempValue = oBaseKey.GetValue(sKey, String.Empty)
                oBaseKey.Close()
                If IsNothing(oTempValue) Then
                    Return String.Empty
                Else
                    Return oTempValue.ToString
                End If
            End If
        Catch ex As Exception
            ' Any registry error also gives an empty string, so callers cannot tell it apart from
            ' a missing value.
            Return String.Empty
        End Try
    End Function

    ' Load a string value from the system registry
    Private Function LoadRegistry(ByVal sLvl As String, ByVal sRegKey As String) As String
        'Property value is first searched from HKEY_CURRENT_USER then HKEY_LOCAL_MACHINE if valid
        Dim sClass As String = "HKCU"
        ' E.g. level "Project" and key "SessTimeOut" read value SessTimeOut under
        ' Software\<p_prodname>\<p_ver>\Settings\Project; p_prodname and p_ver must be set before
        ' the first lookup.
        Dim sSection As String = "Software\" & p_prodname & "\" & p_ver & "\Settings\" & sLvl
        Dim sKey As String = sRegKey
        Dim sValue As String = LoadRegValue(sClass, sSection, sKey)
        ' HKLM is asked only when the user hive gives nothing or an empty string, so a user value
        ' always takes precedence.
        If String.IsNullOrEmpty(sValue) Then
            sClass = "HKLM"
            sValue = LoadRegValue(sClass, sSection, sKey)
        End If
        Return sValue
    End Function

    Private Function DBDotNetConnectionType() As String
        DBDotNetConnectionType = ""
        Dim sFrameWk As String = GetAttributeValue("Project", "DotNetFrameWorkVersion")
        ' Maps the database type to a connection type name: ACCESS to OleDb, MSSQL to Sql, ORACLE
        ' to Oracle, ODBC to Odbc, and anything else to OleDb. Select Case ignores case here under
        ' Option Compare Text.
        Select Case GetDBMSName()
            Case "ACCESS"
                DBDotNetConnectionType = "OleDb"
            Case "MSSQL"
                DBDotNetConnectionType = "Sql"
            Case "ORACLE"
                If sFrameWk = "1.0" Then
                    DBDotNetConnectionType = "Oracle"
                Else
                    DBDotNetConnectionType = "Oracle"
                End If
            Case "ODBC"
                If sFrameWk = "1.0" Then
                    DBDotNetConnectionType = "Odbc"
                Else
                    DBDotNetConnectionType = "Odbc"
                End If
            Case Else
                DBDotNetConnectionType = "OleDb"
        End Select
    End Function

#End Region

End Class
End Namespace

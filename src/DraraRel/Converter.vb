Option Compare Text
Imports Newtonsoft.Json
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml
Imports Microsoft.VisualBasic
Namespace pelleno.DraraRel
    <ClassInterface(ClassInterfaceType.AutoDual)> _
    Partial Public Class Converter
        '
        '*** Global variables ***
        '
        ''' <summary>
        ''' Main project document being converted; it is reassigned on every ConvertXml call and
        ''' cleared to Nothing once the file is saved or the conversion fails.
        ''' </summary>
        Dim oXmlDoc As System.Xml.XmlDocument
        Dim oXmlRoot As System.Xml.XmlElement
        Dim oXmlNode As System.Xml.XmlNode
        ''' <summary>
        ''' Related report project loaded for conversion and merging; this copy is transformed and
        ''' its nodes are imported into the main document.
        ''' </summary>
        Dim oXmlRelatedDocImport As XmlDocument
        Dim oXmlRelatedRootImport As XmlElement
        ''' <summary>
        ''' Second, independent load of the same related file; it receives only the sync and
        ''' identity changes and is written back over the related file.
        ''' </summary>
        Dim oXmlRelatedDocSave As XmlDocument
        Dim oXmlRelatedRootSave As XmlElement
        ''' <summary>
        ''' Points at the document whose root is being processed: the related import document while
        ''' it is converted, otherwise oXmlDoc.
        ''' </summary>
        Dim currentXmlDoc As XmlDocument
        Dim m_SourceName As String
        Dim m_SourceIntName As String
        Dim m_TargetName As String
        Dim m_TargetIntName As String
        Dim m_SourceMjVer As Integer
        Dim m_SourceMnVer As Integer
        Dim m_SourceLangType As Integer
        Dim m_OutFile As String
        Dim m_OutExt As String
        '
        Dim m_TargetMjVer As Integer
        Dim m_TargetMnVer As Integer
        '
        '*** Master-detail support (15.7.0) ***
        '
        ''' <summary>
        ''' Reset to 0 together with m_MasterDetails at the start of every ConvertXml, so entries
        ''' never carry over between conversions.
        ''' </summary>
        Dim m_MasterDetailCount As Integer
        '
        ' Add DSN
        '
        <DllImport("ODBCCP32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
        Private Shared Function SQLConfigDataSourceW(ByVal hwndParent As IntPtr, ByVal fRequest As UInt16, ByVal lpszDriver As String, ByVal lpszAttributes As String) As Boolean
        End Function
        <DllImport("ODBCCP32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
        Private Shared Function SQLInstallerError(ByVal iError As Int32, ByRef pfErrorCode As Int32, ByVal lpszErrorMsg As StringBuilder, ByVal cbErrorMsgMax As Int32, ByRef pcbErrorMsg As Int32) As Int32
        End Function
        ''' <summary>
        ''' Returns an empty string on success, or an error text; callers must test for "" rather
        ''' than for an exception.
        ''' </summary>
        Private Function AddSystemDSN(ByVal DSName As String, ByVal DBPath As String, ByVal DBUID As String, ByVal DBPwd As String) As String
            Dim DRName As String, ErrCode As Integer, ErrLen As Integer, ErrMsg As StringBuilder, ErrTot As Integer, RetVal2 As Boolean, DSKeyString As String, Result As String
            DRName = "Microsoft Access Driver (*.mdb)"
            ' The extension decides the driver name: "data.MDB" gives ".mdb" and the mdb-only
            ' driver, while "data.accdb" or a path with no extension selects the combined
            ' mdb/accdb driver.
            If System.IO.Path.GetExtension(DBPath)?.ToLowerInvariant() <> ".mdb" Then DRName = "Microsoft Access Driver (*.mdb, *.accdb)"
            ' The ODBC installer expects the driver name as a null-terminated string.
            DRName = DRName & vbNullChar
            Result = ""
            ' Attributes are a list of key=value pairs, each ended by a null, e.g.
            ' "DSN=Sales\0DBQ=C:\db\sales.mdb\0"; the marshalled string's own terminator supplies
            ' the closing null that ends the list.
            DSKeyString = "DSN=" & DSName & vbNullChar & "DBQ=" & DBPath & vbNullChar
            ' Uid and pwd are only sent when a password is given; a user ID with an empty password
            ' is dropped.
            If Not String.IsNullOrEmpty(DBPwd) Then DSKeyString = DSKeyString & "Uid=" & DBUID & vbNullChar & "pwd=" & DBPwd & vbNullChar
            RetVal2 = SQLConfigDataSourceW(IntPtr.Zero, 4, DRName, DSKeyString)
            If Not RetVal2 Then
                ErrMsg = New StringBuilder(512)
                ErrCode = 0
                ErrLen = 0
                ' Index 1 reads the first queued installer error; ErrCode and the message are
                ' filled through ByRef/StringBuilder, and the returned status is not checked.
                ErrTot = SQLInstallerError(1, ErrCode, ErrMsg, ErrMsg.Capacity, ErrLen)
                Result = "Error (" & Convert.ToString(ErrCode) & "): " & ErrMsg.ToString()
            Else
                Dim odbcKey As Object
                ' After a reported success the DSN's presence is confirmed by looking for its name
                ' among the subkeys of HKLM\SOFTWARE\ODBC\odbc.ini.
                odbcKey = Global.Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\ODBC\odbc.ini")

                Dim dsnName As String
                Dim dsnFound As Boolean

                dsnFound = False

                For Each dsnName In odbcKey.GetSubKeyNames()
                    ' Under Option Compare Text this match ignores case, so "Sales" finds a key
                    ' named "SALES".
                    If dsnName = DSName Then
                        dsnFound = True
                        Exit For
                    End If
                Next
                odbcKey.Close()

                If Not dsnFound Then
                    ' When the DSN is not found, the call is repeated with an empty DBQ; its
                    ' return value is not read and the result is the error text either way.
                    DSKeyString = "DSN=" & DSName & vbNullChar & "DBQ=" & vbNullChar
                    RetVal2 = SQLConfigDataSourceW(IntPtr.Zero, 4, DRName, DSKeyString)
                    Result = "Error: DSN not created"
                End If
            End If
            Return Result
        End Function
        '
        '*** Property: oCodeBase ***
        '
        Private Property _
        oCodeBase() As XmlDocument

            Get

                ' The getter creates an empty document on demand, so it never returns Nothing,
                ' even after the setter was given Nothing.
                If _oCodeBase Is Nothing Then _
                    _oCodeBase = New XmlDocument

                Return _oCodeBase

            End Get

            Set(value As XmlDocument)

                _oCodeBase = value

            End Set

        End Property
        '
        '*** Property: TargetProduct ***
        '
        Public ReadOnly Property TargetProduct() As String

            Get

                TargetProduct = m_TargetProduct

            End Get

        End Property
        '
        '*** Property: TargetVersion ***
        '
        Public ReadOnly Property TargetVersion() As String

            Get

                TargetVersion = m_TargetVersion

            End Get

        End Property
        '
        '*** Property: ErrorMessage ***
        '
        Public ReadOnly Property ErrorMessage() As String

            Get

                ' Reset to "" at the start of each ConvertXml and set on every failure path there,
                ' so after a successful conversion it is empty.
                ErrorMessage = m_ErrorMessage

            End Get

        End Property
        '
        ' Convert ewt project
        '
        Public Function ConvertProject(ByVal sFile As String, ByVal sTargetProduct As String, ByVal sTargetVersion As String) As String

            ' Stays "" unless ConvertXml returns a path; an exception here gives "" with its
            ' message in ErrorMessage.
            Dim sOutFile As String = ""

            Try

                Dim sFileName As String = ""
                ' For "C:\proj\app.xml" LastIndexOf gives 7, so i is 8 and the name is "app.xml";
                ' with no backslash i is 0 and the whole string is kept.
                Dim i As Integer = sFile.LastIndexOf("\") + 1
                If i > 0 Then sFileName = sFile.Substring(i) Else sFileName = sFile

                m_TargetProduct = sTargetProduct
                m_TargetVersion = sTargetVersion

                LoadTargetProduct(sTargetProduct)
                ' Read only after LoadTargetProduct has run, so it takes whatever that call leaves
                ' in m_TargetIntName.
                p_prodname = m_TargetIntName

                ' "18.2" splits into "18" and "2", giving major 18 and minor 2; a version with no
                ' dot gives minor 0, and a non-numeric part sets its field to 0.
                Dim stringParts As String() = m_TargetVersion.Split(New Char() {"."c})
                Integer.TryParse(stringParts(0), m_TargetMjVer)
                m_TargetMnVer = 0
                If stringParts.GetUpperBound(0) >= 1 Then
                    Integer.TryParse(stringParts(1), m_TargetMnVer)
                End If

                ' Option Compare Text makes the product test case-insensitive; PHP 18 yields p_ver
                ' "18", while ASPX 18.2 yields "18.2".
                If (m_TargetProduct = "PHP" And m_TargetMjVer >= 18) Or (m_TargetProduct = "ASPX" And m_TargetMjVer >= 19) Then
                    p_ver = Convert.ToString(m_TargetMjVer)
                Else
                    p_ver = Convert.ToString(m_TargetMjVer) & "." & Convert.ToString(m_TargetMnVer)
                End If

                p_DefaultDateFormat = LoadRegistry("Project", "DefaultDateFormat")

                bCodeBaseLoaded = False
                ' ConvertXml reports failure by returning "" and setting m_ErrorMessage.
                sOutFile = ConvertXml(sFile)

            Catch ex As Exception

                m_ErrorMessage = "Convert Project File failed: " & ex.Message

            End Try

            Return sOutFile

        End Function
        '
        ' Convert xml project
        '
        Private Function ConvertXml(ByRef sFile As String) As String

            ' Returned on every failure path, so failure is signalled by an empty path.
            Dim sResults As String = ""
            m_ErrorMessage = ""

            Try

                oXmlDoc = New XmlDocument
                oXmlDoc.Load(sFile)
                currentXmlDoc = oXmlDoc
                ' The root is kept in a field because helper calls and the save path below read
                ' it.
                oXmlRoot = oXmlDoc.DocumentElement
                '
                ' Get AppGen Properties
                '
                ImportReportProject = GetProjectProperty(oXmlRoot, "ImportReportProject")
                RemoveGanttCharts = GetProjectProperty(oXmlRoot, "RemoveGanttCharts")
                Convert3dCharts = GetProjectProperty(oXmlRoot, "Convert3dCharts")
                RemoveUnsupportedReports = GetProjectProperty(oXmlRoot, "RemoveUnsupportedReports")
                UpdateReportProject = GetProjectProperty(oXmlRoot, "UpdateReportProject")
                ReportProjectFolder = GetProjectProperty(oXmlRoot, "ReportProjectFolder")
                '
                ' Initialize master-detail (15.7.0)
                '
                ReDim m_MasterDetails(0)
                m_MasterDetailCount = 0
                '
                m_NodeType = oXmlRoot.Name.ToLower()

                ' Only a root named "project" is accepted; any other root sets "Invalid Project
                ' File!" and aborts without writing output.
                If m_NodeType.ToLower() = "project" Then
                    ' On input this attribute holds the related project's file path; after a merge
                    ' it is replaced with that project's ProjID.
                    Dim sImportFile = oXmlRoot.GetAttribute("AppRelatedProject")
                    If Not String.IsNullOrEmpty(sImportFile) Then
                        ' Source product and internal version are set up from the main file first,
                        ' because the next test reads m_TargetIntVer and m_TargetPrdType.
                        LoadSourceProduct(sFile, oXmlRoot)
                        SetupIntVersion()
                        ' The related project is only used when its file exists and the target
                        ' internal version is 12 or more with product type 1; otherwise the main
                        ' file is converted alone.
                        If File.Exists(sImportFile) And (m_TargetIntVer >= 12 And m_TargetPrdType = TargetProductType.Web) Then
                            ' The same file is loaded twice so that converting and importing from
                            ' one copy leaves the other copy untouched for writing back.
                            oXmlRelatedDocImport = New XmlDocument
                            oXmlRelatedDocImport.Load(sImportFile)
                            oXmlRelatedRootImport = oXmlRelatedDocImport.DocumentElement
                            oXmlRelatedDocSave = New XmlDocument
                            oXmlRelatedDocSave.Load(sImportFile)
                            oXmlRelatedRootSave = oXmlRelatedDocSave.DocumentElement
                            ' Captured before conversion; it replaces AppRelatedProject in the
                            ' main root once merging is done.
                            Dim projectId = oXmlRelatedRootImport.GetAttribute("ProjID")
                            If oXmlRelatedRootImport.Name.ToLower() = "project" Then
                                If ImportReportProject = "1" Then
                                    ' Source product and version are switched to the related file,
                                    ' and currentXmlDoc follows, before its root is converted.
                                    LoadSourceProduct(sImportFile, oXmlRelatedRootImport)
                                    SetupIntVersion()
                                    currentXmlDoc = oXmlRelatedDocImport
                                    ' A failed conversion of the related project aborts
                                    ' everything, so neither the main output nor the related file
                                    ' is written.
                                    If Not ProcessProjectNode(oXmlRelatedRootImport) Then GoTo Convert_Failed
                                    ' Merging runs after conversion, so the nodes imported into
                                    ' the main document are already in target form.
                                    MergeRelatedProject(oXmlDoc, oXmlRelatedDocImport)
                                    oXmlRoot.SetAttribute("AppRelatedProject", projectId)
                                    If UpdateReportProject = "1" Then
                                        ' Marks tables in the save copy as not generated, and
                                        ' hides their menus, when the converted import copy also
                                        ' generates them.
                                        SyncRelatedProject(oXmlRelatedDocImport, oXmlRelatedDocSave)
                                        Dim outputPath = oXmlRoot.GetAttribute("Destination")
                                        ' Destination "C:\out\app" with folder "..\reports"
                                        ' combines to "C:\out\app\..\reports" and normalises to
                                        ' "C:\out\reports"; a rooted folder replaces Destination
                                        ' outright.
                                        outputPath = System.IO.Path.GetFullPath(Path.Combine(outputPath, ReportProjectFolder))
                                        ' The written report project takes the main project's name
                                        ' and ID, and its destination and root folder both point
                                        ' at the report folder.
                                        oXmlRelatedRootSave.SetAttribute("ProjName", oXmlRoot.GetAttribute("ProjName"))
                                        oXmlRelatedRootSave.SetAttribute("ProjID", oXmlRoot.GetAttribute("ProjID"))
                                        oXmlRelatedRootSave.SetAttribute("AppCompat", "0")
                                        oXmlRelatedRootSave.SetAttribute("AppCompatVersion", "16")
                                        oXmlRelatedRootSave.SetAttribute("Destination", outputPath)
                                        oXmlRelatedRootSave.SetAttribute("AppRootFolder", outputPath)
                                        ' Option Compare Text lets "php" match here too; every
                                        ' other target gets the ASP.NET namespace.
                                        If m_TargetProduct = "PHP" Then
                                            SetProjectProperty(oXmlRelatedRootSave, "ProjectNamespace", "PHPMaker2020")
                                        Else
                                            SetProjectProperty(oXmlRelatedRootSave, "ProjectNamespace", "AspNetMaker2020")
                                        End If
                                        ' Overwrites the related project file in place.
                                        oXmlRelatedDocSave.Save(sImportFile)
                                    End If
                                End If
                            End If
                            ' Clearing these fields keeps a later conversion on the same instance
                            ' from seeing this related project.
                            oXmlRelatedDocImport = Nothing
                            oXmlRelatedRootImport = Nothing
                            oXmlRelatedDocSave = Nothing
                            oXmlRelatedRootSave = Nothing
                        End If
                    End If
                    ' Main document, source product and version are restored here because the
                    ' related-project steps may have switched them.
                    currentXmlDoc = oXmlDoc
                    LoadSourceProduct(sFile, oXmlRoot) ' Load source product before branching
                    SetupIntVersion() ' Setup internal version
                    ' Product is set on the root before ProcessProjectNode runs.
                    oXmlRoot.SetAttribute("Product", m_TargetIntName)
                    If Not ProcessProjectNode(oXmlRoot) Then GoTo Convert_Failed
                Else
                    m_ErrorMessage = "Invalid Project File!"
                    GoTo Convert_Failed
                End If
                '
                ' Save output
                '
                m_OutFile = LoadTargetFileName(sFile)
                ' False means an existing output file is overwritten instead of appended to.
                Using oStreamWriter = New StreamWriter(m_OutFile, False, Encoding.UTF8)
                    oXmlDoc.Save(oStreamWriter)
                End Using
                oXmlRoot = Nothing
                oXmlDoc = Nothing
                ConvertXml = m_OutFile
                Exit Function
' Reached only by GoTo from inside the Try; a message already set, such as "Invalid Project
' File!", is kept, and otherwise a generic one is used.
Convert_Failed:
                oXmlRoot = Nothing
                oXmlDoc = Nothing
                If m_ErrorMessage = "" Then m_ErrorMessage = "Convert Project File failed"
                ConvertXml = sResults
                Exit Function
            Catch ex As Exception
                ' Any exception from loading, merging, conversion or saving ends here with the
                ' "Load Project File failed" prefix and an empty result.
                oXmlRoot = Nothing
                oXmlDoc = Nothing
                m_ErrorMessage = "Load Project File failed: " & ex.Message
                ConvertXml = sResults
                Exit Function
            End Try

        End Function
        '
        ' Process project node
        '
        Private Function ProcessProjectNode(oNode As XmlElement) As Boolean

            '
            ' Convert language
            '
            If Not ProcessLanguageType(oNode) Then Return False
            '
            ' Convert product type
            '
            If Not ProcessProductType(oNode) Then Return False
            '
            ' Convert attributes
            '
            If Not ConvertAttributes(oNode, "project") Then Return False
            '
            ' Convert database tables
            '
            If m_SourceProduct <> "DBAPP" And m_TargetProduct = "DBAPP" Then
                ' Remove reports, customviews, linktables
                Dim oList As XmlNodeList
                ' Only a conversion from another product into DBAPP removes custom views, reports,
                ' link tables, lookup databases, extensions and custom scripts from the main
                ' document.
                oList = oXmlDoc.SelectNodes("/Project/Database/Table[@TblType='CUSTOMVIEW' or @TblType='REPORT' or @TblType='LINKTABLE']")
                For Each oRemoveNode As XmlNode In oList
                    oRemoveNode.ParentNode.RemoveChild(oRemoveNode)
                Next
                ' Remove lookup databases
                oList = oXmlDoc.SelectNodes("/Project/LinkDatabase")
                For Each oRemoveNode As XmlNode In oList
                    oRemoveNode.ParentNode.RemoveChild(oRemoveNode)
                Next
                ' Remove extensions
                oList = oXmlDoc.SelectNodes("/Project/Extension")
                For Each oRemoveNode As XmlNode In oList
                    oRemoveNode.ParentNode.RemoveChild(oRemoveNode)
                Next
                ' Remove scripts
                oList = oXmlDoc.SelectNodes("/Project/CustomScript")
                For Each oRemoveNode As XmlNode In oList
                    oRemoveNode.ParentNode.RemoveChild(oRemoveNode)
                Next
            End If
            '
            ' Convert database nodes
            '
            ProcessDBNode(oNode)
            ' Database nodes and extensions are handled before ConvertNode, whose failure is the
            ' only step from here on that can make the conversion fail.
            ProcessExtensions(oNode)
            If Not ConvertNode(oNode) Then Return False
            '
            ' Handle master-detail (15.7.0)
            '
            ProcessMasterDetail(oNode)
            '
            ' Handle header and footer
            '
            ProcessHeaderFooter(oNode)
            '
            ' Handle product compat
            '
            ProcessCompat(oNode)
            '
            ' Handle codepage
            '
            ProcessCodepage(oNode)
            '
            ' Handle Theme
            '
            ProcessTheme(oNode)
            '
            ' Handle menu
            '
            ProcessMenu(oNode)
            '
            ' Handle Export
            '
            ProcessExport(oNode)
            '
            ' Handle chart settings
            '
            ProcessChartSettings(oNode)
            '
            ' Handle field settings
            '
            ProcessFieldSettings(oNode)
            '
            ' Handle autosuggest
            '
            ProcessAutoSuggest(oNode)
            '
            ' Handle autofill
            '
            ProcessAutoFill(oNode)
            '
            ' Handle multipage attribute
            '
            ProcessMultiPage(oNode)
            '
            ' Handle search type
            '
            ProcessTblSrchType(oNode)
            '
            ' Handle events
            '
            ProcessEvents(oNode)
            '
            ' Handle User levels
            '
            ProcessUserLevels(oNode)
            '
            ' Handle Project ID
            '
            If m_TargetIntVer < 12 Then
                ' Project ID handling only runs for targets whose internal version is below 12.
                ProcessProjectID(oNode)
            End If
            ProcessTableSetting(oNode)
            '
            ' Handle Detail View/Addedit/Multiedit
            '
            ProcessDetailAddEditView(oNode)
            '
            ' Handle crosstab
            '
            ProcessCrosstab(oNode)
            '
            ' Handle dashboard
            '
            ProcessDashboard(oNode)
            '
            ' Miscellaneous
            '
            ProcessMisc(oNode)
            '
            ' Set new version
            '
            oNode.SetAttribute("Version", m_TargetVersion)
            ' Version and Template are written last, after every processing step has read the
            ' root.
            oNode.SetAttribute("Template", LoadRegistry("Project", "Template"))
            Return True
        End Function
        '
        ' Merge related project
        '
        Private Sub MergeRelatedProject(oDoc As XmlDocument, oRelatedDoc As XmlDocument)
            ' Main project's Database element; if there is none, no lookup databases, tables or
            ' scripts are merged, but menu cleaning still runs.
            Dim oNode As XmlNode = Nothing
            For Each oChildNode As XmlNode In oDoc.DocumentElement.ChildNodes
                If oChildNode.Name.ToLower() = "database" Then
                    oNode = oChildNode
                    Exit For
                End If
            Next
            '
            ' Append lookup database
            '
            For Each oRelatedChildNode As XmlNode In oRelatedDoc.DocumentElement.ChildNodes
                If oRelatedChildNode.Name.ToLower() = "linkdatabase" Then
                    ' Original lookup database id, kept to detect whether ResolveLinkDbId assigned
                    ' a different one.
                    Dim sRelatedDBid = CType(oRelatedChildNode, XmlElement).GetAttribute("DBID")
                    If oNode IsNot Nothing Then
                        ' A non-empty id imports the lookup database under that id; an empty one
                        ' leaves it out and keeps the related id.
                        Dim sDBid = ResolveLinkDbId(oDoc, oRelatedChildNode)
                        If Not String.IsNullOrEmpty(sDBid) Then
                            ' When the id changed, tables under this lookup database in the related
                            ' document that pointed at the old id are retargeted to the new one,
                            ' before the copy is imported, so the imported tables follow it.
                            If sDBid <> sRelatedDBid Then
                                For Each oRelatedTableNode As XmlNode In oRelatedChildNode.ChildNodes
                                    If oRelatedTableNode.Name.ToLower = "table" Then
                                        Dim sLinkDBID = CType(oRelatedTableNode, XmlElement).GetAttribute("LinkDBID")
                                        If sRelatedDBid = sLinkDBID Then CType(oRelatedTableNode, XmlElement).SetAttribute("LinkDBID", sDBid)
                                    End If
                                Next
                            End If
                            Dim oLinkDBNode = oDoc.ImportNode(oRelatedChildNode, True)
                            oDoc.DocumentElement.AppendChild(oLinkDBNode)
                            CType(oLinkDBNode, XmlElement).SetAttribute("DBID", sDBid)
                        Else
                            sDBid = CType(oRelatedChildNode, XmlElement).GetAttribute("DBID")
                        End If
                    End If
                End If
            Next
            '
            ' Update tables
            '
            For Each oRelatedChildNode As XmlNode In oRelatedDoc.DocumentElement.ChildNodes
                If oRelatedChildNode.Name.ToLower() = "database" Then
                    For Each oRelatedTableNode As XmlNode In oRelatedChildNode.ChildNodes
                        If oRelatedTableNode.Name.ToLower = "table" Then
                            Dim sTblName = CType(oRelatedTableNode, XmlElement).GetAttribute("TblName")
                            Dim sTblType = CType(oRelatedTableNode, XmlElement).GetAttribute("TblType")
                            Dim sTblLoaded = CType(oRelatedTableNode, XmlElement).GetAttribute("TblLoaded")
                            Dim sTblGen = CType(oRelatedTableNode, XmlElement).GetAttribute("TblGen")
                            Dim sTblReportType = CType(oRelatedTableNode, XmlElement).GetAttribute("TblReportType")
                            '
                            ' Skip unloaded and generated table
                            ' Unless report table based on generated table
                            '
                            If sTblLoaded = "0" Or (sTblGen = "0" And sTblType <> "REPORT" And sTblType <> "LINKTABLE") Then
                                Dim bSkip = True
                                For Each oReportNode As XmlNode In oRelatedDoc.SelectNodes("/Project/Database/Table[@TblRptSrc=" & XPathLiteral(sTblName) & "]")
                                    Dim sChildTblType = CType(oReportNode, XmlElement).GetAttribute("TblType")
                                    Dim sChildTblGen = CType(oReportNode, XmlElement).GetAttribute("TblGen")
                                    If sChildTblGen = "1" And sChildTblType = "REPORT" Then
                                        bSkip = False
                                        Exit For
                                    End If
                                Next
                                If bSkip Then Continue For
                            End If
                            If oNode IsNot Nothing Then
                                ' Empty means the table is not imported because the main project
                                ' already has an ordinary table of that name.
                                Dim sTblNodeName = ResolveTblNode(oDoc, oRelatedTableNode)
                                If Not String.IsNullOrEmpty(sTblNodeName) Then
                                    ' Menu items are resolved with the old and new names before
                                    ' the table is imported.
                                    ResolveMenuItem(oDoc, sTblName, sTblNodeName)
                                    Dim oTblNode = oDoc.ImportNode(oRelatedTableNode, True)
                                    oNode.AppendChild(oTblNode)
                                    ' The imported copy takes the resolved name, which differs
                                    ' from the original only for a renamed report or link table.
                                    CType(oTblNode, XmlElement).SetAttribute("TblName", sTblNodeName)
                                    ' References to the old name in the related document are
                                    ' updated to the new one, which affects tables and scripts
                                    ' handled later in this merge.
                                    RenameRelatedNodes(oRelatedDoc, sTblName, sTblNodeName)
                                    ' Gantt reports are imported as summary reports.
                                    If sTblReportType = "gantt" Then
                                        CType(oTblNode, XmlElement).SetAttribute("TblType", "REPORT")
                                        CType(oTblNode, XmlElement).SetAttribute("TblReportType", "summary")
                                    End If
                                End If
                                ' With the report project being updated, menu items are cleaned
                                ' per table here; otherwise one cleanup with an empty name runs at
                                ' the end.
                                If UpdateReportProject = "1" Then
                                    CleanMenuItem(oDoc, sTblName)
                                End If
                            End If
                        End If
                    Next
                End If
            Next
            '
            ' Merge script
            '
            For Each oRelatedChildNode As XmlNode In oRelatedDoc.DocumentElement.ChildNodes
                If oRelatedChildNode.Name.ToLower = "customscript" Then
                    If oNode IsNot Nothing Then
                        Dim sScriptType = CType(oRelatedChildNode, XmlElement).GetAttribute("ScriptType")
                        Dim sScriptCodeType = CType(oRelatedChildNode, XmlElement).GetAttribute("ScriptCodeType")
                        Dim sScriptName = CType(oRelatedChildNode, XmlElement).GetAttribute("ScriptName")
                        Dim sScriptCtrlID = CType(oRelatedChildNode, XmlElement).GetAttribute("ScriptCtrlID")
                        Dim sScriptL1Key = CType(oRelatedChildNode, XmlElement).GetAttribute("ScriptL1Key")
                        Dim sScriptL2Key = CType(oRelatedChildNode, XmlElement).GetAttribute("ScriptL2Key")
                        ' A script is identified by all six attributes; XPath compares them
                        ' exactly, including case.
                        Dim oScriptNode = oDoc.SelectSingleNode("/Project/CustomScript[@ScriptType=" & XPathLiteral(sScriptType) & " and @ScriptCodeType = " & XPathLiteral(sScriptCodeType) & " and @ScriptName = " & XPathLiteral(sScriptName) & " and @ScriptCtrlID = " & XPathLiteral(sScriptCtrlID) & " and @ScriptL1Key = " & XPathLiteral(sScriptL1Key) & " and @ScriptL2Key = " & XPathLiteral(sScriptL2Key) & "]")
                        ' Only missing scripts are added, so a matching script already in the main
                        ' project always wins.
                        If oScriptNode Is Nothing Then
                            Dim oScriptNodeCopy = oDoc.ImportNode(oRelatedChildNode, True)
                            oDoc.DocumentElement.AppendChild(oScriptNodeCopy)
                        End If
                    End If
                End If
            Next
            '
            ' Finally clean menu items
            '
            If UpdateReportProject <> "1" Then
                CleanMenuItem(oDoc, "")
            End If
        End Sub
        '
        Private Sub SyncRelatedProject(oImportDoc As XmlDocument, oSaveDoc As XmlDocument)
            ' Only Table elements directly under Database children of the save copy are examined.
            For Each oChildNode As XmlNode In oSaveDoc.DocumentElement.ChildNodes
                If oChildNode.Name.ToLower() = "database" Then
                    For Each oSaveTableNode As XmlNode In oChildNode.ChildNodes
                        If oSaveTableNode.Name.ToLower = "table" Then
                            Dim sTblName = CType(oSaveTableNode, XmlElement).GetAttribute("TblName")
                            Dim sTblGen = CType(oSaveTableNode, XmlElement).GetAttribute("TblGen")
                            ' Only tables generated in the save copy are candidates.
                            If sTblGen = "1" Then
                                ' A same-named table in the converted import copy that is also
                                ' generated causes the save copy's table to be set to not
                                ' generated.
                                Dim oImportTable = oImportDoc.SelectSingleNode("/Project/Database/Table[@TblName=" & XPathLiteral(sTblName) & "]")
                                Dim bSkip = False
                                If oImportTable IsNot Nothing Then
                                    Dim sTblGenImport = CType(oImportTable, XmlElement).GetAttribute("TblGen")
                                    If sTblGenImport = "1" Then bSkip = True
                                End If
                                If bSkip Then
                                    CType(oSaveTableNode, XmlElement).SetAttribute("TblGen", "0")
                                    ' Its menu item, matched by MenuUrl equal to the table name,
                                    ' is hidden rather than removed.
                                    Dim oSaveMenuNode = oSaveDoc.SelectSingleNode("/Project/Menu[@MenuUrl=" & XPathLiteral(sTblName) & "]")
                                    If oSaveMenuNode IsNot Nothing Then
                                        CType(oSaveMenuNode, XmlElement).SetAttribute("MenuShow", "0")
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        End Sub
        '
        ' Resolve table node name
        '
        Private Function ResolveTblNode(oDoc As XmlDocument, TblNode As XmlNode) As String
            ' Reports and link tables are always imported, under a unique name; other tables only
            ' when no table of that name exists.
            Dim sTblName = CType(TblNode, XmlElement).GetAttribute("TblName")
            Dim sTblType = CType(TblNode, XmlElement).GetAttribute("TblType")
            If sTblType = "REPORT" Or sTblType = "LINKTABLE" Then
                Return ResolveTblName(oDoc, sTblName)
            End If
            Dim oNode = oDoc.SelectSingleNode("/Project/Database/Table[@TblName=" & XPathLiteral(sTblName) & "]")
            ' Empty tells the caller to skip the table.
            If oNode IsNot Nothing Then Return String.Empty
            Return sTblName
        End Function
        '
        ' Resolve table name
        '
        Private Function ResolveTblName(oDoc As XmlDocument, TblName As String) As String
            ' The counter starts at 1, so the first suffix tried is 2.
            Dim iIndex As Integer = 1
            Dim sTblName = TblName
            Dim oNode = oDoc.SelectSingleNode("/Project/Database/Table[@TblName=" & XPathLiteral(sTblName) & "]")
            ' If "Sales" and "Sales2" exist but "Sales3" does not, the loop stops and returns
            ' "Sales3"; a name not in use is returned unchanged.
            While oNode IsNot Nothing
                iIndex += 1
                sTblName = TblName & iIndex
                oNode = oDoc.SelectSingleNode("/Project/Database/Table[@TblName=" & XPathLiteral(sTblName) & "]")
            End While
            Return sTblName
        End Function
    End Class
End Namespace

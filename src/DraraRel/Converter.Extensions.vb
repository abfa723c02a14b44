Option Compare Text

Imports System.IO
Imports System.Xml
Imports Newtonsoft.Json

Namespace pelleno.DraraRel

    Partial Public Class Converter

#Region "Extensions"

        ''' <summary>
        ''' Walks the Extension children of oNode through a fixed series of version steps. Each step
        ''' is gated on the source and target versions and on the target product or product type,
        ''' and each makes its own pass over the children. The steps run from oldest to newest and
        ''' depend on that order, because a later step looks for names that an earlier one produced:
        ''' Container becomes YUIContainer, the version 6 step folds that into Preview, and the
        ''' version 14 step then extends Preview. Only some steps also require m_AllowUpgrade and
        ''' m_UpgradeRequired.
        ''' </summary>
        Private Sub ProcessExtensions(ByRef oNode As XmlElement)

            ' Scratch values shared by every step: s holds the lower-cased element name of the
            ' current child and sExtName its Name attribute. Under Option Compare Text, the =
            ' comparisons and Select Case on these strings ignore letter case.
            Dim sExtName As String = ""
            Dim s As String
            Dim sValue As String = ""
            ' Set when a Popup Calendar entry is renamed (sources below version 2) or a JSCalendar
            ' entry is already there, so the block after the pass appends no second one.
            Dim bJSCalendarExists As Boolean = False

            'upgrade extensions
            If m_AllowUpgrade And m_UpgradeRequired And m_SourceIntVer < 3 And m_TargetPrdType = TargetProductType.Web Then
                ' Runs only for web targets from sources below version 3. In one pass, each
                ' pre-version-2 Extension child is renamed, given a definition file and enabled,
                ' and any entry read as FCKeditor is then moved to CKEditor.
                For Each oChildNode As XmlNode In oNode.ChildNodes
                    s = oChildNode.Name.ToLower
                    If s = "extension" Then
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        If sExtName = "JSCalendar" Then bJSCalendarExists = True
                        'change extension names
                        If m_SourceIntVer < 2 Then

                            ' Maps each old name to its replacement. CAPTCHA and Image Resize pick
                            ' a different replacement for ASP, for ASPX and for every other
                            ' product. The editor choice comes from the Template attribute:
                            ' Template tinymce.zip gives TinyMCE and any other template, empty
                            ' included, gives FCKeditor. Names not listed keep their value.
                            Select Case sExtName
                                Case "DHTML Editor"
                                    sValue = CType(oChildNode, XmlElement).GetAttribute("Template")
                                    If sValue = "tinymce.zip" Then
                                        sValue = "TinyMCE"
                                    Else
                                        sValue = "FCKeditor"
                                    End If
                                Case "Popup Calendar"
                                    sValue = "JSCalendar"
                                    bJSCalendarExists = True
                                Case "CAPTCHA"
                                    If m_TargetProduct = "ASP" Then
                                        sValue = "AspCaptcha"
                                    ElseIf m_TargetProduct = "ASPX" Then
                                        sValue = "ASPNETCaptcha"
                                    Else
                                        sValue = "CAPTCHA"
                                    End If
                                Case "Container"
                                    sValue = "YUIContainer"
                                Case "Upload"
                                    sValue = "AspUpload"
                                Case "Image Resize"
                                    If m_TargetProduct = "ASP" Then
                                        sValue = "AspJpeg"
                                    ElseIf m_TargetProduct = "ASPX" Then
                                        sValue = "ASPNETResize"
                                    Else
                                        sValue = "PHP Thumbnailer Class"
                                    End If
                                Case Else
                                    sValue = sExtName
                            End Select

                            ' Every entry in this branch gets an XmlFile derived from its Template
                            ' by replacing .zip with .xml, so Template jscalendar.zip yields
                            ' XmlFile jscalendar.xml. The entry is then forced to Enabled 1
                            ' whatever it was before. A missing Template gives an empty XmlFile,
                            ' because GetAttribute returns an empty string for an absent
                            ' attribute.
                            CType(oChildNode, XmlElement).SetAttribute("Name", sValue)
                            sValue = CType(oChildNode, XmlElement).GetAttribute("Template")
                            sValue = sValue.Replace(".zip", ".xml")
                            CType(oChildNode, XmlElement).SetAttribute("XmlFile", sValue)
                            sValue = "1"
                            CType(oChildNode, XmlElement).SetAttribute("Enabled", sValue)

                            ' add default setting for container extension v1
                            If sExtName = "Container" Then
                                ' sExtName still holds the old name, so this tests the entry that
                                ' was just renamed YUIContainer. The entry gets a new ExtProject
                                ' with one ExtDatabase per Database child of oXmlRoot. Each
                                ' ExtDatabase holds one ExtTable, with UseDetailPreview 1, for
                                ' every Table whose TblLoaded is exactly 1. A database with no
                                ' loaded tables still gets an empty ExtDatabase.
                                Dim pExtension As XmlElement = currentXmlDoc.CreateElement("ExtProject")
                                oChildNode.AppendChild(pExtension)
                                For Each oSubNode As XmlNode In oXmlRoot.ChildNodes
                                    Dim sSubNode As String = oSubNode.Name.ToLower
                                    If sSubNode = "database" Then
                                        Dim oNewNode1 As XmlElement = currentXmlDoc.CreateElement("ExtDatabase")
                                        pExtension.AppendChild(oNewNode1)
                                        For Each oSubNode1 As XmlNode In oSubNode.ChildNodes
                                            Dim sSubNode1 As String = oSubNode1.Name.ToLower
                                            If sSubNode1 = "table" Then
                                                ' Only tables flagged as loaded are carried over.
                                                ' Any other TblLoaded value, including a missing
                                                ' attribute read as an empty string, skips the
                                                ' table.
                                                Dim sTblLoaded As String = CType(oSubNode1, XmlElement).GetAttribute("TblLoaded")
                                                If sTblLoaded = "1" Then
                                                    Dim sTblName As String = CType(oSubNode1, XmlElement).GetAttribute("TblName")
                                                    Dim oNewNode2 As XmlElement = currentXmlDoc.CreateElement("ExtTable")
                                                    oNewNode1.AppendChild(oNewNode2)
                                                    oNewNode2.SetAttribute("TblName", sTblName)
                                                    oNewNode2.SetAttribute("UseDetailPreview", "1")
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        End If

                        ' Runs in the same pass, after the renaming above, and tests sExtName,
                        ' which holds the name read before that renaming. An entry read as
                        ' FCKeditor, in any letter case, is moved to CKEditor with the matching
                        ' template and definition file.
                        If m_SourceIntVer < 3 And m_TargetPrdType = TargetProductType.Web Then
                            If sExtName.ToLower = "fckeditor" Then ' Uses CKEditor
                                CType(oChildNode, XmlElement).SetAttribute("Name", "CKEditor")
                                CType(oChildNode, XmlElement).SetAttribute("Template", "ckeditor.zip")
                                CType(oChildNode, XmlElement).SetAttribute("XmlFile", "ckeditor.xml")
                            End If
                        End If
                    End If
                Next
                ' After the pass, an enabled JSCalendar entry with its template and definition
                ' file is appended to oXmlRoot whenever no Popup Calendar entry was renamed in the
                ' pass and no JSCalendar entry was found.
                If Not bJSCalendarExists Then
                    'create new extension (Popup Calendar)
                    Dim oNewExtNode As XmlElement
                    oNewExtNode = currentXmlDoc.CreateElement("Extension")
                    oXmlRoot.AppendChild(oNewExtNode)
                    oNewExtNode.SetAttribute("Name", "JSCalendar")
                    oNewExtNode.SetAttribute("Template", "jscalendar.zip")
                    oNewExtNode.SetAttribute("XmlFile", "jscalendar.xml")
                    oNewExtNode.SetAttribute("Enabled", "1")
                End If
            End If

            ' v4.0 Upgrade: change PHP Thumbnailer Class to PHP Thumb Library
            If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 4 And m_TargetIntVer >= 4 And m_TargetProduct = "PHP" Then
                ' Version 4 step for PHP targets. Every entry named PHP Thumbnailer Class,
                ' including one created by the Image Resize mapping above, is renamed PHP Thumb
                ' Library. Its Template and XmlFile attributes are left unchanged.
                For Each oChildNode As XmlNode In oNode.ChildNodes
                    s = oChildNode.Name.ToLower
                    If s = "extension" Then
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        If sExtName = "PHP Thumbnailer Class" Then
                            CType(oChildNode, XmlElement).SetAttribute("Name", "PHP Thumb Library")
                        End If
                    End If
                Next
            End If

            ' v5.0 Upgrade: change ASPNETResize to WebImageResize
            If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 5 And m_TargetIntVer >= 5 And (m_TargetProduct = "ASPX" Or m_TargetProduct = "ASRX") Then
                ' Version 5 step for ASPX and ASRX targets. ASPNETResize becomes WebImageResize
                ' with a new template and definition file, and the attributes on its ExtProject
                ' elements are translated to the newer option names.
                For Each oChildNode As XmlNode In oNode.ChildNodes
                    s = oChildNode.Name.ToLower
                    If s = "extension" Then
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        If sExtName = "ASPNETResize" Then
                            CType(oChildNode, XmlElement).SetAttribute("Name", "WebImageResize")
                            CType(oChildNode, XmlElement).SetAttribute("Template", "webimageresize.zip")
                            CType(oChildNode, XmlElement).SetAttribute("XmlFile", "webimageresize.xml")

                            ' Convert ResizeOption
                            For Each oSubNode As XmlNode In oChildNode.ChildNodes
                                If oSubNode.Name.ToLower = "extproject" Then
                                    ' AlwaysKeepAspectRatio is copied to PreserveAspectRatio, with
                                    ' a missing or empty value written as 0. The old attribute
                                    ' stays on the element next to the new one.
                                    Dim sAlwaysKeepAspectRatio = CType(oSubNode, XmlElement).GetAttribute("AlwaysKeepAspectRatio")
                                    If String.IsNullOrEmpty(sAlwaysKeepAspectRatio) Then
                                        sAlwaysKeepAspectRatio = "0"
                                    End If
                                    CType(oSubNode, XmlElement).SetAttribute("PreserveAspectRatio", sAlwaysKeepAspectRatio)
                                    ' ResizeOption is replaced by PreventEnlarge. A value of
                                    ' larger, in any case, gives 0. Any other value, including a
                                    ' missing attribute read as an empty string, gives 1. The
                                    ' ResizeOption attribute is then removed.
                                    Dim sResizeOption = CType(oSubNode, XmlElement).GetAttribute("ResizeOption")
                                    If sResizeOption.ToLower = "larger" Then
                                        sResizeOption = "0"
                                    Else
                                        sResizeOption = "1"
                                    End If
                                    CType(oSubNode, XmlElement).SetAttribute("PreventEnlarge", sResizeOption)
                                    CType(oSubNode, XmlElement).RemoveAttribute("ResizeOption")
                                End If
                            Next
                        End If
                    End If
                Next
            End If

            ' v4.0 Upgrade: change FusionCharts Free to FusionCharts, PHP Thumbnailer Class to PHP Thumb Library
            If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 4 And m_TargetIntVer >= 4 And m_TargetPrdType = TargetProductType.Report Then
                ' Version 4 step for report targets. FusionCharts Free is moved to the newer chart
                ' name, template and definition file, and PHP Thumbnailer Class is renamed as in
                ' the PHP step. A Graphical entry has its ExtProject HoverColor cleared when it
                ' equals #33C, a test that under Option Compare Text also matches #33c.
                Dim oSubNode As XmlNode
                For Each oChildNode As XmlNode In oNode.ChildNodes
                    s = oChildNode.Name.ToLower
                    If s = "extension" Then
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        If sExtName = "FusionCharts Free" Then
                            CType(oChildNode, XmlElement).SetAttribute("Name", "FusionCharts")
                            CType(oChildNode, XmlElement).SetAttribute("Template", "fusioncharts.zip")
                            CType(oChildNode, XmlElement).SetAttribute("XmlFile", "fusioncharts.xml")
                        End If
                        If sExtName = "PHP Thumbnailer Class" Then
                            CType(oChildNode, XmlElement).SetAttribute("Name", "PHP Thumb Library")
                        End If
                        If sExtName = "Graphical" Then
                            For Each oSubNode In oChildNode.ChildNodes
                                If oSubNode.Name.ToLower = "extproject" Then
                                    Dim sHoverColor As String = CType(oSubNode, XmlElement).GetAttribute("HoverColor")
                                    If sHoverColor = "#33C" Then ' default for v3.0
                                        CType(oSubNode, XmlElement).SetAttribute("HoverColor", "") ' default for v4.0
                                    End If
                                End If
                            Next
                        End If
                    End If
                    oChildNode = Nothing
                Next
            End If

            ' Remove jQuery library extension for v5.1
            If m_SourceIntVer < 5 And m_TargetIntVer >= 5 And (m_TargetProduct = "ASP" Or m_TargetProduct = "PHP" Or m_TargetProduct = "ASPX") _
                Or (m_TargetMjVer > 5 Or m_TargetMjVer = 5 And m_TargetMnVer >= 1) And (m_TargetProduct = "ASR" Or m_TargetProduct = "PHR" Or m_TargetProduct = "ASRX") Then
                ' And binds tighter than Or, so the condition has two alternatives. The first
                ' covers sources below version 5 going to version 5 or later for ASP, PHP or ASPX.
                ' The second covers any source going to version 5.1 or later for ASR, PHR or ASRX;
                ' for example major 6 minor 0 passes through m_TargetMjVer > 5. Neither
                ' alternative checks m_AllowUpgrade or m_UpgradeRequired.
                For Each oChildNode As XmlNode In oNode.ChildNodes
                    s = oChildNode.Name.ToLower
                    If s = "extension" Then
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        ' sLocaljQueryFiles starts at 0, so a jQuery Library entry without an
                        ' ExtProject still writes 0. When an ExtProject exists but lacks the
                        ' attribute, GetAttribute gives an empty string instead. When several
                        ' ExtProject children exist, the last one read wins.
                        Dim sEnabled = "", sLocaljQueryFiles As String = "0"
                        sEnabled = CType(oChildNode, XmlElement).GetAttribute("Enabled")
                        If sExtName = "jQuery Library" Then
                            For Each oSubNode As XmlNode In oChildNode.ChildNodes
                                If oSubNode.Name.ToLower = "extproject" Then
                                    sLocaljQueryFiles = CType(oSubNode, XmlElement).GetAttribute("LocaljQueryFiles")
                                End If
                            Next
                            ' The entry is removed and its settings are lifted onto oNode itself:
                            ' its Enabled value becomes UsejQuery and the ExtProject value becomes
                            ' LocaljQueryFiles. Exit For follows at once, so only the first jQuery
                            ' Library entry is converted and the loop stops right after the list
                            ' changes.
                            oNode.RemoveChild(oChildNode)
                            oNode.SetAttribute("UsejQuery", sEnabled)
                            oNode.SetAttribute("LocaljQueryFiles", sLocaljQueryFiles)
                            Exit For
                        End If
                    End If
                Next
            End If

            ' Remove FCKeditor & Use CKEditor
            If m_SourceIntVer < 6 And m_TargetIntVer >= 6 And m_TargetPrdType = TargetProductType.Web Then
                ' Version 6 step for web targets, run whatever the upgrade flags say. It makes
                ' ordered passes for the editor, upload, image resize and preview entries. Each
                ' search pass records the first entry with the wanted name so that the following
                ' pass can merge into it.
                Dim oCKEditorNode As XmlNode = Nothing, oAspNetResize As XmlNode = Nothing
                Dim bFound As Boolean = False
                For Each oChildNode As XmlNode In oNode.ChildNodes
                    s = oChildNode.Name.ToLower
                    If s = "extension" Then
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        If sExtName = "CKEditor" Then
                            bFound = True
                            oCKEditorNode = oChildNode
                            Exit For
                        End If
                    End If
                Next

                ' Convert FCKeditor & enable CKEditor
                For Each oChildNode As XmlNode In oNode.ChildNodes
                    s = oChildNode.Name.ToLower
                    If s = "extension" Then
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        Dim sEnabled As String = CType(oChildNode, XmlElement).GetAttribute("Enabled")
                        ' When a CKEditor entry already exists, the FCKeditor entry is merged into
                        ' it. An enabled FCKeditor turns CKEditor on, a disabled one leaves
                        ' CKEditor's own Enabled value alone, and the FCKeditor entry is dropped
                        ' with its settings. Without a CKEditor entry, FCKeditor is converted in
                        ' place and keeps its Enabled value and ExtProject children. Only the
                        ' first FCKeditor entry is handled.
                        If sExtName = "FCKeditor" Then
                            If bFound Then
                                If sEnabled = "1" And Not IsNothing(oCKEditorNode) Then
                                    CType(oCKEditorNode, XmlElement).SetAttribute("Enabled", "1")
                                End If
                                oNode.RemoveChild(oChildNode)
                            Else
                                CType(oChildNode, XmlElement).SetAttribute("Name", "CKEditor")
                                CType(oChildNode, XmlElement).SetAttribute("Template", "ckeditor.zip")
                                CType(oChildNode, XmlElement).SetAttribute("XmlFile", "ckeditor.xml")
                            End If
                            Exit For
                        End If
                    End If
                Next

                ' Remove AspUpload
                For Each oChildNode As XmlNode In oNode.ChildNodes
                    s = oChildNode.Name.ToLower
                    If s = "extension" Then
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        Dim sEnabled As String = CType(oChildNode, XmlElement).GetAttribute("Enabled")
                        ' The first entry with this name is removed for every web target, whatever
                        ' its Enabled value. Its settings are carried nowhere, and sEnabled is
                        ' read but not used.
                        If sExtName = "AspUpload" Then
                            oNode.RemoveChild(oChildNode)
                            Exit For
                        End If
                    End If
                Next

                ' Use AspNetResize
                bFound = False
                ' bFound was just reset, so this search result has nothing to do with the CKEditor
                ' search above. Under Option Compare Text the test also matches ASPNETResize in
                ' any casing.
                For Each oChildNode As XmlNode In oNode.ChildNodes
                    s = oChildNode.Name.ToLower
                    If s = "extension" Then
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        If sExtName = "AspNetResize" Then
                            bFound = True
                            oAspNetResize = oChildNode
                            Exit For
                        End If
                    End If
                Next

                ' Convert AspJpeg & AspNetResize
                For Each oChildNode As XmlNode In oNode.ChildNodes
                    s = oChildNode.Name.ToLower
                    If s = "extension" Then
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        Dim sEnabled As String = CType(oChildNode, XmlElement).GetAttribute("Enabled")
                        ' Handled like the editor merge above. The entry is merged into an
                        ' existing AspNetResize entry, switching it on when this entry was
                        ' enabled, or it is renamed in place when no such entry exists. Worked
                        ' case: this entry at Enabled 1 and AspNetResize at Enabled 0 end as a
                        ' single AspNetResize entry at Enabled 1.
                        If sExtName = "AspJpeg" Then
                            If bFound Then
                                If sEnabled = "1" And Not IsNothing(oAspNetResize) Then
                                    CType(oAspNetResize, XmlElement).SetAttribute("Enabled", "1")
                                End If
                                oNode.RemoveChild(oChildNode)
                            Else
                                CType(oChildNode, XmlElement).SetAttribute("Name", "AspNetResize")
                                CType(oChildNode, XmlElement).SetAttribute("Template", "aspnetresize.zip")
                                CType(oChildNode, XmlElement).SetAttribute("XmlFile", "aspnetresize.xml")
                            End If
                            Exit For
                        End If
                    End If
                Next

                ' Convert YUIContainer & PreviewRow
                Dim bYUIContainer As Boolean = False
                ' Both enabled flags default to 0, so an absent entry counts as off when the two
                ' are combined below.
                Dim sYUIContainer_Enabled As String = "0"
                Dim oYUIContainerNode As XmlNode = Nothing
                For Each oChildNode As XmlNode In oNode.ChildNodes
                    s = oChildNode.Name.ToLower
                    If s = "extension" Then
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        If sExtName = "YUIContainer" Then
                            sYUIContainer_Enabled = CType(oChildNode, XmlElement).GetAttribute("Enabled")
                            bYUIContainer = True
                            oYUIContainerNode = oChildNode
                            Exit For
                        End If
                    End If
                Next

                Dim bPreviewRow As Boolean = False
                Dim sPreviewRow_Enabled As String = "0"
                Dim oPreviewRowNode As XmlNode = Nothing
                For Each oChildNode As XmlNode In oNode.ChildNodes
                    s = oChildNode.Name.ToLower
                    If s = "extension" Then
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        If sExtName = "PreviewRow" Then
                            sPreviewRow_Enabled = CType(oChildNode, XmlElement).GetAttribute("Enabled")
                            bPreviewRow = True
                            oPreviewRowNode = oChildNode
                            Exit For
                        End If
                    End If
                Next

                ' The surviving Preview entry is the PreviewRow entry when one exists, otherwise
                ' the YUIContainer entry. It is enabled when either source entry was enabled.
                ' Example: YUIContainer at Enabled 1 and no PreviewRow entry give a Preview entry
                ' at Enabled 1, and each of its ExtTable elements gets PreviewOverlay 1 and
                ' PreviewRow 0.
                If bYUIContainer Or bPreviewRow Then
                    Dim oPreviewNode As XmlNode
                    If bPreviewRow Then
                        oPreviewNode = oPreviewRowNode
                    Else
                        oPreviewNode = oYUIContainerNode
                    End If

                    CType(oPreviewNode, XmlElement).SetAttribute("Name", "Preview")
                    CType(oPreviewNode, XmlElement).SetAttribute("Template", "preview.zip")
                    CType(oPreviewNode, XmlElement).SetAttribute("XmlFile", "preview.xml")
                    If sYUIContainer_Enabled = "1" Or sPreviewRow_Enabled = "1" Then
                        CType(oPreviewNode, XmlElement).SetAttribute("Enabled", "1")
                    Else
                        CType(oPreviewNode, XmlElement).SetAttribute("Enabled", "0")
                    End If

                    ' Convert new options
                    For Each oSubNode As XmlNode In oPreviewNode.ChildNodes
                        ' Only the ExtTable elements of the surviving entry receive the two flags,
                        ' and every table gets the same entry-level values. When both entries
                        ' existed, the per-table settings of the YUIContainer entry are not copied
                        ' before it is removed below.
                        If oSubNode.Name.ToLower = "extproject" Then
                            For Each oSub1Node As XmlNode In oSubNode.ChildNodes
                                If oSub1Node.Name.ToLower = "extdatabase" Then
                                    For Each oSub2Node As XmlNode In oSub1Node.ChildNodes
                                        If oSub2Node.Name.ToLower = "exttable" Then
                                            CType(oSub2Node, XmlElement).SetAttribute("PreviewOverlay", sYUIContainer_Enabled)
                                            CType(oSub2Node, XmlElement).SetAttribute("PreviewRow", sPreviewRow_Enabled)
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    Next

                    ' Clean up unnecessary XML tags
                    If bYUIContainer And bPreviewRow Then
                        ' The YUIContainer entry is removed only when both entries existed. When
                        ' it was the only one, it has just become the Preview entry and must stay.
                        oNode.RemoveChild(oYUIContainerNode)
                    End If
                End If
            End If

            ' Declared outside the step and reset for each Graphical entry before that entry's
            ' ExtProject is read.
            Dim bHorizontal As Boolean = False
            ' Version 6 step for web and report targets, run whatever the upgrade flags say. The
            ' first Graphical entry is kept as HorizontalMenu only when its first ExtProject has
            ' Orientation horizontal, in any case. With any other orientation, a missing or empty
            ' one, or no ExtProject at all, the entry is removed. Exit For ends the pass after
            ' that one entry.
            If m_SourceIntVer < 6 And m_TargetIntVer >= 6 And (m_TargetPrdType = TargetProductType.Web Or m_TargetPrdType = TargetProductType.Report) Then
                For Each oChildNode As XmlNode In oNode.ChildNodes
                    s = oChildNode.Name.ToLower
                    If s = "extension" Then
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        If sExtName = "Graphical" Then
                            bHorizontal = False
                            For Each oSubNode As XmlNode In oChildNode.ChildNodes
                                If oSubNode.Name.ToLower = "extproject" Then
                                    bHorizontal = (CType(oSubNode, XmlElement).GetAttribute("Orientation")?.ToLower = "horizontal")
                                    Exit For
                                End If
                            Next
                            If bHorizontal Then
                                CType(oChildNode, XmlElement).SetAttribute("Name", "HorizontalMenu")
                                CType(oChildNode, XmlElement).SetAttribute("Template", "horizontalmenu.zip")
                                CType(oChildNode, XmlElement).SetAttribute("XmlFile", "horizontalmenu.xml")
                            Else
                                ' Not convert
                                oNode.RemoveChild(oChildNode)
                            End If
                            Exit For
                        End If
                    End If
                Next
            End If

            ' Enable Gantt Chart extension
            If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 6 And m_TargetIntVer >= 6 And m_TargetPrdType = TargetProductType.Report Then
                ' Report targets upgraded to version 6 or later get the first Gantt Chart entry
                ' switched on. Nothing is created when there is no such entry.
                For Each oChildNode As XmlNode In oNode.ChildNodes
                    s = oChildNode.Name.ToLower
                    If s = "extension" Then
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        If sExtName = "Gantt Chart" Then
                            CType(oChildNode, XmlElement).SetAttribute("Enabled", "1")
                            Exit For
                        End If
                    End If
                Next
            End If

            ' v8 & Upper
            ' 1. By default remove "PHP Thumbnail Class" (replaced by ewthumbnailer.php)
            ' 2. By default remove "WebImageResize" (replaced by ewthumbnailer.php)
            If m_SourceIntVer < 8 And m_TargetIntVer >= 8 And (m_TargetProduct = "PHP" Or m_TargetProduct = "PHR") Then ' remove the extension tag
                ' PHP and PHR targets lose the first PHP Thumb Library entry. That is the name the
                ' version 4 steps give, so an entry renamed by them earlier in the same run is
                ' also removed. The upgrade flags are not checked.
                For Each oChildNode As XmlNode In oNode.ChildNodes
                    s = oChildNode.Name.ToLower
                    If s = "extension" Then
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        If sExtName = "PHP Thumb Library" Then
                            oNode.RemoveChild(oChildNode)
                            Exit For
                        End If
                    End If
                Next
            End If
            If m_SourceIntVer < 8 And m_TargetIntVer >= 8 And (m_TargetProduct = "ASPX" Or m_TargetProduct = "ASRX") Then ' remove the extension tag
                ' For ASPX and ASRX targets, WebImageResize entries are removed and
                ' FCKeditorFileManager is renamed FileManager in the same pass. Only the Name
                ' changes here; the version 12 step also sets the template and definition file.
                ' The children are walked from a copy, so a removal does not end the pass.
                For Each oChildNode As XmlNode In oNode.ChildNodes.Cast(Of XmlNode)().ToList()
                    s = oChildNode.Name.ToLower
                    If s = "extension" Then
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        If sExtName = "WebImageResize" Then
                            oNode.RemoveChild(oChildNode)
                        End If
                        If sExtName = "FCKeditorFileManager" Then
                            CType(oChildNode, XmlElement).SetAttribute("Name", "FileManager")
                        End If
                    End If
                Next
            End If

            ' Version 10 step for web and report targets. Names are lower-cased before the Select
            ' Case, so the three old captcha spellings are handled alike. bDateTimePicker ends
            ' true when a date picker entry exists after the pass, whether converted from
            ' JSCalendar or already named DateTimePicker.
            If m_AllowUpgrade And m_UpgradeRequired And m_SourceIntVer < 10 And m_TargetIntVer >= 10 And (m_TargetPrdType = TargetProductType.Web Or m_TargetPrdType = TargetProductType.Report) Then
                Dim bUseReCaptcha As Boolean = False
                Dim bDateTimePicker As Boolean = False
                For Each oChildNode As XmlNode In oNode.ChildNodes
                    s = oChildNode.Name.ToLower
                    If s = "extension" Then
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        sExtName = sExtName?.ToLower
                        Select Case sExtName
                            Case "captcha", "aspcaptcha", "aspnetcaptcha"
                                ' UseReCaptcha is read from the entry's project settings through
                                ' GetExtProjAttr and then dropped through RemoveExtProjAttr, so it
                                ' no longer lives on the captcha entry. Exactly 1 switches the
                                ' entry to reCAPTCHA; any other value, empty included, leaves it a
                                ' captcha. In that case only ASPX targets move it to the Captcha
                                ' template and definition file.
                                Dim sRecaptcha As String = GetExtProjAttr(CType(oChildNode, XmlElement), "UseReCaptcha")
                                bUseReCaptcha = (sRecaptcha = "1")
                                RemoveExtProjAttr(CType(oChildNode, XmlElement), "UseReCaptcha")
                                If bUseReCaptcha Then
                                    Dim sName As String, sTemplate As String, sXmlFile As String
                                    If m_TargetProduct = "ASP" Then
                                        sName = "reCAPTCHA"
                                        sTemplate = "recaptcha.zip"
                                        sXmlFile = "recaptcha.xml"
                                    ElseIf m_TargetProduct = "ASPX" Then
                                        sName = "reCAPTCHA"
                                        sTemplate = "recaptcha.zip"
                                        sXmlFile = "recaptcha.xml"
                                    Else
                                        sName = "reCAPTCHA"
                                        sTemplate = "recaptcha.zip"
                                        sXmlFile = "recaptcha.xml"
                                    End If
                                    CType(oChildNode, XmlElement).SetAttribute("Name", sName)
                                    CType(oChildNode, XmlElement).SetAttribute("Template", sTemplate)
                                    CType(oChildNode, XmlElement).SetAttribute("XmlFile", sXmlFile)
                                Else
                                    If m_TargetProduct = "ASPX" Then    ' Use rich control
                                        CType(oChildNode, XmlElement).SetAttribute("Name", "Captcha")
                                        CType(oChildNode, XmlElement).SetAttribute("Template", "captcha.zip")
                                        CType(oChildNode, XmlElement).SetAttribute("XmlFile", "captcha.xml")
                                    End If
                                End If
                            Case "jscalendar"
                                CType(oChildNode, XmlElement).SetAttribute("Name", "DateTimePicker")
                                ' Report targets get an empty Template and web targets
                                ' datetimepicker.zip. IIf returns Object, hence the ToString.
                                CType(oChildNode, XmlElement).SetAttribute("Template", IIf(m_TargetPrdType = TargetProductType.Web, "datetimepicker.zip", "").ToString())
                                CType(oChildNode, XmlElement).SetAttribute("XmlFile", "datetimepicker.xml")
                                bDateTimePicker = True
                            Case "datetimepicker"
                                bDateTimePicker = True
                        End Select
                    End If
                Next
                ' A report target with no date picker entry after the pass gets a new enabled
                ' DateTimePicker entry. Its Template is empty, the same value the JSCalendar
                ' conversion writes for report targets. Web targets never get one created here.
                If Not bDateTimePicker And m_TargetPrdType = TargetProductType.Report Then
                    Dim oNewExtNode As XmlElement
                    oNewExtNode = currentXmlDoc.CreateElement("Extension")
                    oNode.AppendChild(oNewExtNode)
                    oNewExtNode.SetAttribute("Name", "DateTimePicker")
                    oNewExtNode.SetAttribute("Template", "")
                    oNewExtNode.SetAttribute("XmlFile", "datetimepicker.xml")
                    oNewExtNode.SetAttribute("Enabled", "1")
                End If
            End If

            ' Use new Brand in horizontal menu
            If m_SourceIntVer < 11 And m_TargetIntVer >= 11 And (m_TargetPrdType = TargetProductType.Web Or m_TargetPrdType = TargetProductType.Report) Then
                ' Version 11 step for web and report targets, run whatever the upgrade flags say.
                ' HorizontalMenu, matched ignoring case, is always removed; when it was enabled,
                ' its settings are moved onto the project first. PHPExcel entries, also matched
                ' ignoring case, become PhpSpreadsheet with a new template and definition file.
                ' The children are walked from a copy, so removing HorizontalMenu does not end the
                ' pass.
                For Each oChildNode As XmlNode In oNode.ChildNodes.Cast(Of XmlNode)().ToList()
                    s = oChildNode.Name.ToLower
                    If s = "extension" Then
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        Dim sOldEnabled As String = CType(oChildNode, XmlElement).GetAttribute("Enabled")
                        If String.Compare(sExtName, "HorizontalMenu", True) = 0 Then
                            If sOldEnabled = "1" Then
                                ' Every Menu element directly under oNode is marked MenuNavbar 1.
                                ' This only happens when the menu extension was enabled.
                                For Each oSubNode As XmlNode In oNode.ChildNodes
                                    If oSubNode.Name.ToLower = "menu" Then
                                        CType(oSubNode, XmlElement).SetAttribute("MenuNavbar", "1")
                                    End If
                                Next
                                ' Brand is copied to the project's HeaderLogo, and BrandHref to
                                ' the project's BrandHref, only when the extension value is set
                                ' and the project value is empty, so an existing project setting
                                ' always wins. Example: Brand set and HeaderLogo empty make
                                ' HeaderLogo equal Brand, while an empty Brand leaves HeaderLogo
                                ' untouched. sExtName is reused to hold the project value being
                                ' checked.
                                Dim sBrand As String = GetExtProjAttr(CType(oChildNode, XmlElement), "Brand")
                                If Not String.IsNullOrEmpty(sBrand) Then
                                    sExtName = oNode.GetAttribute("HeaderLogo")
                                    If String.IsNullOrEmpty(sExtName) Then
                                        oNode.SetAttribute("HeaderLogo", sBrand)
                                    End If
                                End If
                                Dim sBrandHref As String = GetExtProjAttr(CType(oChildNode, XmlElement), "BrandHref")
                                If Not String.IsNullOrEmpty(sBrandHref) Then
                                    sExtName = oNode.GetAttribute("BrandHref")
                                    If String.IsNullOrEmpty(sExtName) Then
                                        oNode.SetAttribute("BrandHref", sBrandHref)
                                    End If
                                End If
                            End If
                            oNode.RemoveChild(oChildNode)
                        End If

                        If String.Compare(sExtName, "PHPExcel", True) = 0 Then
                            CType(oChildNode, XmlElement).SetAttribute("Name", "PhpSpreadsheet")
                            CType(oChildNode, XmlElement).SetAttribute("Template", "phpspreadsheet.zip")
                            CType(oChildNode, XmlElement).SetAttribute("XmlFile", "phpspreadsheet.xml")
                        End If
                    End If
                Next
            End If

            ' v12.0 Upgrade
            If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 12 And m_TargetIntVer >= 12 And m_TargetPrdType = TargetProductType.Web Then
                ' Version 12 step for web targets. In one pass it renames the file manager, PDF,
                ' spreadsheet and scrolling table entries and rewrites their JSON properties.
                ' sExtName keeps the name read at the start of the pass, so the lower-case dompdf
                ' rename does not affect the later DOMPDF test, which ignores case anyway.
                For Each oChildNode As XmlNode In oNode.ChildNodes
                    s = oChildNode.Name.ToLower
                    If s = "extension" Then
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        Dim sOldEnabled As String = CType(oChildNode, XmlElement).GetAttribute("Enabled")
                        If String.Compare(sExtName, "FCKeditorFileManager", True) = 0 Then
                            CType(oChildNode, XmlElement).SetAttribute("Name", "FileManager")
                            CType(oChildNode, XmlElement).SetAttribute("Template", "filemanager.zip")
                            CType(oChildNode, XmlElement).SetAttribute("XmlFile", "filemanager.xml")
                        End If
                        If String.Compare(sExtName, "DOMPDF", True) = 0 Then
                            CType(oChildNode, XmlElement).SetAttribute("Name", "dompdf")
                        End If
                        If String.Compare(sExtName, "PhpSpreadsheet", True) = 0 Then
                            ' Convert temp folder to cache path
                            For Each oSubNode As XmlNode In oChildNode.ChildNodes
                                If oSubNode.Name.ToLower = "extproject" Then
                                    For Each oSub1Node As XmlNode In oSubNode.ChildNodes
                                        If oSub1Node.Name.ToLower = "extdatabase" Then
                                            For Each oSub2Node As XmlNode In oSub1Node.ChildNodes
                                                If oSub2Node.Name.ToLower = "exttable" Then
                                                    For Each oSub3Node As XmlNode In oSub2Node.ChildNodes
                                                        If oSub3Node.Name?.ToLower = "properties" Then
                                                            ' Properties are stored as a JSON array of
                                                            ' AGProperty objects in a CDATA section that must be
                                                            ' the first child of the Properties element; any
                                                            ' other node type there makes the cast throw. The
                                                            ' array is deserialized with Json.NET, changed,
                                                            ' serialized and written back in full.
                                                            Dim propsText As String = CType(oSub3Node.FirstChild, XmlCDataSection).Data
                                                            Dim props As List(Of AGProperty) = JsonConvert.DeserializeObject(Of List(Of AGProperty))(propsText)
                                                            Dim prop As AGProperty = props.Find(Function(x) x.Id = "PageOrientation")
                                                            If prop IsNot Nothing Then
                                                                ' PageOrientation portrait or landscape, compared in
                                                                ' any case under Option Compare Text, becomes
                                                                ' ORIENTATION_PORTRAIT or ORIENTATION_LANDSCAPE. Any
                                                                ' other value is kept. The list is reserialized
                                                                ' whenever the property exists, even when its value
                                                                ' did not change.
                                                                If Convert.ToString(prop.Value) = "portrait" Then
                                                                    prop.Value = "ORIENTATION_PORTRAIT"
                                                                ElseIf Convert.ToString(prop.Value) = "landscape" Then
                                                                    prop.Value = "ORIENTATION_LANDSCAPE"
                                                                End If
                                                                propsText = JsonConvert.SerializeObject(props)
                                                                CType(oSub3Node.FirstChild, XmlCDataSection).Data = propsText
                                                            End If
                                                        End If
                                                    Next
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            Next
                        End If
                        If String.Compare(sExtName, "DOMPDF", True) = 0 Then
                            For Each oSubNode As XmlNode In oChildNode.ChildNodes
                                If oSubNode.Name.ToLower = "extproject" Then
                                    For Each oSub1Node As XmlNode In oSubNode.ChildNodes
                                        If oSub1Node.Name.ToLower = "extdatabase" Then
                                            For Each oSub2Node As XmlNode In oSub1Node.ChildNodes
                                                If oSub2Node.Name.ToLower = "exttable" Then
                                                    For Each oSub3Node As XmlNode In oSub2Node.ChildNodes
                                                        If oSub3Node.Name?.ToLower = "properties" Then
                                                            Dim propsText As String = CType(oSub3Node.FirstChild, XmlCDataSection).Data
                                                            Dim props As List(Of AGProperty) = JsonConvert.DeserializeObject(Of List(Of AGProperty))(propsText)
                                                            ' ExportList and ExportView are added as Boolean
                                                            ' properties with value 1 only when absent, so
                                                            ' existing values, 0 included, are kept. A table
                                                            ' that already has both just gets the same list
                                                            ' written back.
                                                            Dim prop As AGProperty = props.Find(Function(x) x.Id = "ExportList") ' ExportList
                                                            If prop Is Nothing Then ' Add "ExportList" = "1"
                                                                prop = New AGProperty
                                                                prop.Id = "ExportList"
                                                                prop.Type = "Boolean" ' Boolean
                                                                prop.Value = "1"
                                                                props.Add(prop)
                                                            End If
                                                            prop = props.Find(Function(x) x.Id = "ExportView") ' ExportView
                                                            If prop Is Nothing Then ' Add "ExportView" = "1"
                                                                prop = New AGProperty
                                                                prop.Id = "ExportView"
                                                                prop.Type = "Boolean"
                                                                prop.Value = "1"
                                                                props.Add(prop)
                                                            End If
                                                            propsText = JsonConvert.SerializeObject(props)
                                                            CType(oSub3Node.FirstChild, XmlCDataSection).Data = propsText
                                                        End If
                                                    Next
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            Next
                        End If
                        ' LayoutResetHeight is read from the project through GetProjectProperty
                        ' for every Extension child in the pass. Only the ScrollingTable branch
                        ' below uses it.
                        Dim sLayoutResetHeight As String = GetProjectProperty(oNode, "LayoutResetHeight")
                        If String.Compare(sExtName, "ScrollingTable", True) = 0 Then
                            For Each oSubNode As XmlNode In oChildNode.ChildNodes
                                If oSubNode.Name.ToLower = "extproject" Then
                                    For Each oSub1Node As XmlNode In oSubNode.ChildNodes
                                        If oSub1Node.Name?.ToLower = "properties" Then
                                            Dim propsText As String = CType(oSub1Node.FirstChild, XmlCDataSection).Data
                                            Dim props As List(Of AGProperty) = JsonConvert.DeserializeObject(Of List(Of AGProperty))(propsText)
                                            ' Project-level UseOverlayScrollbars is set to the
                                            ' opposite of LayoutResetHeight: 1 gives 0, and any
                                            ' other value, empty included, gives 1. The property
                                            ' is created as a Boolean when missing. The stored
                                            ' value is the string that IIf returns as an Object.
                                            Dim prop As AGProperty = props.Find(Function(x) x.Id = "UseOverlayScrollbars")
                                            If prop IsNot Nothing Then
                                                prop.Value = IIf(sLayoutResetHeight = "1", "0", "1")
                                            Else
                                                prop = New AGProperty()
                                                prop.Id = "UseOverlayScrollbars"
                                                prop.Type = "Boolean"
                                                prop.Value = IIf(sLayoutResetHeight = "1", "0", "1")
                                                props.Add(prop)
                                            End If
                                            propsText = JsonConvert.SerializeObject(props)
                                            CType(oSub1Node.FirstChild, XmlCDataSection).Data = propsText
                                        ElseIf oSub1Node.Name?.ToLower = "extdatabase" Then
                                            For Each oSub2Node As XmlNode In oSub1Node.ChildNodes
                                                If oSub2Node.Name?.ToLower = "exttable" Then
                                                    For Each oSub3Node As XmlNode In oSub2Node.ChildNodes
                                                        If oSub3Node.Name?.ToLower = "properties" Then
                                                            Dim propsText As String = CType(oSub3Node.FirstChild, XmlCDataSection).Data
                                                            Dim props As List(Of AGProperty) = JsonConvert.DeserializeObject(Of List(Of AGProperty))(propsText)
                                                            ' Table-level keys are renamed in place, keeping
                                                            ' their types and values: Scrollable becomes
                                                            ' Enabled, ScrollWidth becomes TableWidth and
                                                            ' ScrollHeight becomes TableHeight. Find stops at
                                                            ' the first match, so only one property per key is
                                                            ' renamed.
                                                            Dim prop As AGProperty = props.Find(Function(x) x.Id = "Scrollable") ' Change "Scrollable" to "Enabled"
                                                            If prop IsNot Nothing Then
                                                                prop.Id = "Enabled"
                                                            End If
                                                            prop = props.Find(Function(x) x.Id = "ScrollWidth") ' Change "ScrollWidth" to "TableWidth"
                                                            If prop IsNot Nothing Then
                                                                prop.Id = "TableWidth"
                                                            End If
                                                            prop = props.Find(Function(x) x.Id = "ScrollHeight") ' Change "ScrollHeight" to "TableHeight"
                                                            If prop IsNot Nothing Then
                                                                prop.Id = "TableHeight"
                                                            End If
                                                            propsText = JsonConvert.SerializeObject(props)
                                                            CType(oSub3Node.FirstChild, XmlCDataSection).Data = propsText
                                                        End If
                                                    Next
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            Next
                            ' The entry is renamed only after its properties are converted. The
                            ' new name, FixedHeaderTable, is one of the keys in the version 14
                            ' first-party list.
                            CType(oChildNode, XmlElement).SetAttribute("Name", "FixedHeaderTable")
                            CType(oChildNode, XmlElement).SetAttribute("Template", "fixedheadertable.zip")
                            CType(oChildNode, XmlElement).SetAttribute("XmlFile", "fixedheadertable.xml")
                        End If
                    End If
                Next
            End If

            ' v14 upgrade
            If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 14 And m_TargetIntVer >= 14 And m_TargetPrdType = TargetProductType.Web Then
                ' Version 14 step for web targets. Entries whose definition file names a known
                ' first-party key move to a scoped name and all others are disabled. Chart,
                ' Preview and TimePicker settings are then converted, and finally entries with
                ' duplicate names are removed.
                For Each oChildNode As XmlNode In oNode.ChildNodes
                    s = oChildNode.Name.ToLower
                    If s = "extension" Then
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        Dim sOldEnabled As String = CType(oChildNode, XmlElement).GetAttribute("Enabled")

                        ' Prepend "@aspnetmaker" or "@phpmaker" to 1st party extensions
                        ' Disable custom extensions & 3rd party extensions
                        Dim sXmlFile As String = CType(oChildNode, XmlElement).GetAttribute("XmlFile")
                        ' The key is the XmlFile name without folder or extension, so XmlFile
                        ' captcha.xml gives captcha. List.Contains compares case-sensitively
                        ' despite Option Compare Text, so CKEditor.xml gives CKEditor, which is
                        ' not in the list, and that entry is disabled. An empty XmlFile gives an
                        ' empty key and is disabled too.
                        Dim sExt As String = Path.GetFileNameWithoutExtension(sXmlFile)
                        Dim sExtList As List(Of String) = New List(Of String) From { _
                            "audittrail", _
                            "captcha", _
                            "chartjs", _
                            "ckeditor", _
                            "datetimepicker", _
                            "fieldencryption", _
                            "fieldvisibility", _
                            "filemanager", _
                            "fixedheadertable", _
                            "preview", _
                            "recaptcha", _
                            "timepicker", _
                            "tinymce" _
                            }
                        ' The three export keys depend on the target: ASPX adds its own export
                        ' keys, and every other web target adds the PHP library keys.
                        If m_TargetProduct = "ASPX" Then
                            sExtList.Add("pdfexport")
                            sExtList.Add("excelexport")
                            sExtList.Add("wordexport")
                        Else
                            sExtList.Add("dompdf")
                            sExtList.Add("phpspreadsheet")
                            sExtList.Add("phpword")
                        End If
                        If sExtList.Contains(sExt) Then
                            ' A matched entry gets Name and Template both set to @scope/key, where
                            ' the scope depends on whether the target is ASPX; XmlFile is left as
                            ' it was. Entries not in the list keep their names but are set to
                            ' Enabled 0, whatever they were before.
                            sExt = "@" & If(m_TargetProduct = "ASPX", "aspnetmaker", "phpmaker") & "/" & sExt
                            CType(oChildNode, XmlElement).SetAttribute("Name", sExt)
                            CType(oChildNode, XmlElement).SetAttribute("Template", sExt)
                        Else
                            CType(oChildNode, XmlElement).SetAttribute("Enabled", "0")
                        End If

                        ' Change ExtChart keys for Chartjs
                        If String.Compare(sExtName, "Chartjs", True) = 0 Then
                            For Each oSubNode As XmlNode In oChildNode.ChildNodes
                                If oSubNode.Name.ToLower = "extproject" Then
                                    For Each oSub1Node As XmlNode In oSubNode.ChildNodes
                                        If oSub1Node.Name.ToLower = "extdatabase" Then
                                            For Each oSub2Node As XmlNode In oSub1Node.ChildNodes
                                                If oSub2Node.Name.ToLower = "exttable" Then
                                                    For Each oSub3Node As XmlNode In oSub2Node.ChildNodes
                                                        If oSub3Node.Name.ToLower = "extchart" Then
                                                            For Each oSub4Node As XmlNode In oSub3Node.ChildNodes
                                                                If oSub4Node.Name?.ToLower = "properties" Then
                                                                    Dim propsText As String = CType(oSub4Node.FirstChild, XmlCDataSection).Data
                                                                    Dim props As List(Of AGProperty) = JsonConvert.DeserializeObject(Of List(Of AGProperty))(propsText)
                                                                    ' sExtName was read before the Name rewrite above,
                                                                    ' so this still matches the unscoped Chartjs name,
                                                                    ' in any case. In each ExtChart's properties, keys
                                                                    ' move to their newer paths:
                                                                    ' options.cutoutPercentage becomes options.cutout,
                                                                    ' and the legend, title and tooltips prefixes move
                                                                    ' under options.plugins, so options.tooltips.enabled
                                                                    ' becomes options.plugins.tooltip.enabled.
                                                                    Dim ps As List(Of AGProperty) = props.FindAll(Function(x As AGProperty)
                                                                                                                      Return x.Id = "options.cutoutPercentage" _
                                                                                                                          Or x.Id.StartsWith("options.legend.") _
                                                                                                                          Or x.Id.StartsWith("options.title.") _
                                                                                                                          Or x.Id.StartsWith("options.tooltips.")
                                                                                                                  End Function)
                                                                    ' Matches are collected first with FindAll, so
                                                                    ' removing from props while looping over ps leaves
                                                                    ' the loop undisturbed. Each renamed property is
                                                                    ' appended as a new object with the same type and
                                                                    ' value, so it ends up at the end of the serialized
                                                                    ' list.
                                                                    For Each p As AGProperty In ps
                                                                        Dim p2 As New AGProperty
                                                                        p2.Id = p.Id.Replace("options.cutoutPercentage", "options.cutout") _
                                                                                    .Replace("options.legend.", "options.plugins.legend.") _
                                                                                    .Replace("options.title.", "options.plugins.title.") _
                                                                                    .Replace("options.tooltips.", "options.plugins.tooltip.")
                                                                        p2.Type = p.Type
                                                                        p2.Value = p.Value
                                                                        props.Add(p2)
                                                                        props.Remove(p)
                                                                    Next
                                                                    propsText = JsonConvert.SerializeObject(props)
                                                                    CType(oSub4Node.FirstChild, XmlCDataSection).Data = propsText
                                                                End If
                                                            Next
                                                        End If
                                                    Next
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            Next
                        End If

                        ' Change ExtProject keys for Preview
                        If String.Compare(sExtName, "Preview", True) = 0 Then
                            For Each oSubNode As XmlNode In oChildNode.ChildNodes
                                If oSubNode.Name.ToLower = "extproject" Then
                                    For Each oSub1Node As XmlNode In oSubNode.ChildNodes
                                        If oSub1Node.Name?.ToLower = "properties" Then
                                            Dim propsText As String = CType(oSub1Node.FirstChild, XmlCDataSection).Data
                                            Dim props As List(Of AGProperty) = JsonConvert.DeserializeObject(Of List(Of AGProperty))(propsText)

                                            ' Four project-level Preview options are appended with
                                            ' fixed string values whatever the list already holds.
                                            ' They are written back to the first-child CDATA of
                                            ' each Properties element under ExtProject.
                                            Dim p1 As New AGProperty
                                            p1.Id = "Icon"
                                            p1.Type = "String"
                                            p1.Value = "fas fa-caret-right fa-fw"
                                            props.Add(p1)

                                            Dim p2 As New AGProperty
                                            p2.Id = "PopoverDelay"
                                            p2.Type = "String"
                                            p2.Value = "{ show: 100, hide: 500 }"
                                            props.Add(p2)

                                            Dim p3 As New AGProperty
                                            p3.Id = "PopoverPlacement"
                                            p3.Type = "String"
                                            p3.Value = "default"
                                            props.Add(p3)

                                            Dim p4 As New AGProperty
                                            p4.Id = "Selector"
                                            p4.Type = "String"
                                            p4.Value = ".ew-preview-btn"
                                            props.Add(p4)

                                            propsText = JsonConvert.SerializeObject(props)
                                            CType(oSub1Node.FirstChild, XmlCDataSection).Data = propsText
                                        End If
                                    Next
                                    For Each oSub1Node As XmlNode In oSubNode.ChildNodes
                                        If oSub1Node.Name.ToLower = "extdatabase" Then
                                            For Each oSub2Node As XmlNode In oSub1Node.ChildNodes
                                                If oSub2Node.Name.ToLower = "exttable" Then
                                                    For Each oSub3Node As XmlNode In oSub2Node.ChildNodes
                                                        If oSub3Node.Name?.ToLower = "properties" Then
                                                            Dim propsText As String = CType(oSub3Node.FirstChild, XmlCDataSection).Data
                                                            Dim props As List(Of AGProperty) = JsonConvert.DeserializeObject(Of List(Of AGProperty))(propsText)

                                                            ' Add Type row/popover
                                                            Dim preview As AGProperty = props.Find(Function(x) x.Id = "PreviewRow")
                                                            ' Each table gets a Type property derived from its
                                                            ' PreviewRow property: value 1 gives row and
                                                            ' anything else, a missing PreviewRow included, gives
                                                            ' popover.
                                                            Dim type = New AGProperty
                                                            type.Id = "Type"
                                                            type.Type = "String"
                                                            type.Value = If(preview?.Value?.ToString() = "1", "row", "popover")
                                                            props.Add(type)

                                                            propsText = JsonConvert.SerializeObject(props)
                                                            CType(oSub3Node.FirstChild, XmlCDataSection).Data = propsText
                                                        End If
                                                    Next
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    End If

                    ' This test sits outside the extension check and uses sExtName as last read
                    ' from an Extension child. For a TimePicker entry, matched ignoring case,
                    ' every TimeFormat property in each ExtField's properties is removed, not just
                    ' the first, and the list is written back.
                    If String.Compare(sExtName, "TimePicker", True) = 0 Then
                        For Each oSubNode As XmlNode In oChildNode.ChildNodes
                            If oSubNode.Name.ToLower = "extproject" Then
                                For Each oSub1Node As XmlNode In oSubNode.ChildNodes
                                    If oSub1Node.Name.ToLower = "extdatabase" Then
                                        For Each oSub2Node As XmlNode In oSub1Node.ChildNodes
                                            If oSub2Node.Name.ToLower = "exttable" Then
                                                For Each oSub3Node As XmlNode In oSub2Node.ChildNodes
                                                    If oSub3Node.Name.ToLower = "extfield" Then
                                                        For Each oSub4Node As XmlNode In oSub3Node.ChildNodes
                                                            If oSub4Node.Name?.ToLower = "properties" Then
                                                                Dim propsText As String = CType(oSub4Node.FirstChild, XmlCDataSection).Data
                                                                Dim props As List(Of AGProperty) = JsonConvert.DeserializeObject(Of List(Of AGProperty))(propsText)

                                                                Dim ps As List(Of AGProperty) = props.FindAll(Function(x As AGProperty)
                                                                                                                  Return x.Id = "TimeFormat"
                                                                                                              End Function)
                                                                For Each p As AGProperty In ps
                                                                    props.Remove(p)
                                                                Next

                                                                propsText = JsonConvert.SerializeObject(props)
                                                                CType(oSub4Node.FirstChild, XmlCDataSection).Data = propsText
                                                            End If
                                                        Next
                                                    End If
                                                Next
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next

                ' Remove duplicate extensions
                Dim extensions As XmlNodeList = oNode.SelectNodes("//Project/Extension")
                ' Duplicates are found by Name after the renaming above, so two entries whose
                ' XmlFile named the same first-party key now share @scope/key and the later one is
                ' removed. The comparison is case-sensitive and the first entry in document order
                ' is kept. SelectNodes searches from the document root, and each duplicate must be
                ' a direct child of oNode for RemoveChild to accept it.
                ' The matches are copied into a List first, so the removals do not end the walk.
                Dim extNames As New List(Of String)
                For Each extension1 As XmlNode In extensions.Cast(Of XmlNode)().ToList()
                    Dim name As String = CType(extension1, XmlElement).GetAttribute("Name")
                    If extNames.Contains(name) Then
                        oNode.RemoveChild(extension1)
                    Else
                        extNames.Add(name)
                    End If
                Next
            End If
        End Sub

#End Region

    End Class

End Namespace

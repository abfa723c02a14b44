Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Xml
Imports Newtonsoft.Json
Imports System.IO


Namespace pelleno.DraraRel
Partial Public Class Converter

    ''' <summary>
    ''' Rewrites theme attributes on the project element in place through a fixed series of
    ''' independent gated blocks, run top to bottom. Order matters because later blocks read and
    ''' overwrite what earlier ones wrote. For example, ApplicationTheme set to "Custom" in the
    ''' first block becomes the file name the version-3 block looks for. Every theme-file read sits
    ''' in a Try with an empty Catch. A missing or malformed file therefore leaves the element as it
    ''' was before that read, plus whatever the loop had already written.
    ''' </summary>
    Private Sub ProcessTheme(ByRef ProjNode as XmlElement)
        
        Dim sValue as String

        ' Legacy colour migration. ApplicationTheme is forced to "Custom", then each old attribute
        ' is copied to its newer Theme name only when it holds a value. Missing old values leave
        ' the new attributes untouched rather than blanking them.
        If m_UpgradeRequired = True And m_AllowUpgrade = True And m_SourceIntVer < 2 And (m_TargetPrdType = TargetProductType.Web Or m_TargetPrdType = TargetProductType.Report) Then
            sValue = "Custom"
            ProjNode.SetAttribute("ApplicationTheme", sValue)

            sValue = ProjNode.GetAttribute("BodyBgColor")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeSiteBodyBackColor", sValue)
            End if
            sValue = ProjNode.GetAttribute("BodyTextColor")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeSiteBodyTextColor", sValue)
            End if
            sValue = ProjNode.GetAttribute("BodyALnkColor")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeSiteActiveLinkColor", sValue)
            End if
            sValue = ProjNode.GetAttribute("BodyLnkColor")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeSiteLinkColor", sValue)
            End if
            sValue = ProjNode.GetAttribute("BodyVLnkColor")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeSiteVisitedLinkColor", sValue)
            End if
            sValue = ProjNode.GetAttribute("HeaderColor")
            ' For type 2, an empty header colour falls back to a fixed default, so the new header
            ' attribute is always written. For type 1, an empty value means no header attribute is
            ' written here.
            If String.IsNullOrEmpty(sValue) And m_TargetPrdType = TargetProductType.Report Then
                sValue = "#FF6600"
            End If
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeSiteHeaderBackColor", sValue)
            End if
            sValue = ProjNode.GetAttribute("MenuColor")
            ' Unlike header and footer, the left panel colour gets a default for both types, so
            ' ThemeSiteLeftBackColor is always written by this block.
            If String.IsNullOrEmpty(sValue) Then
                sValue = "#F1F1F1"
            End If
            ProjNode.SetAttribute("ThemeSiteLeftBackColor", sValue)

            sValue = ProjNode.GetAttribute("BodyBgColor")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeSiteBodyBackColor", sValue)
            End if
            sValue = ProjNode.GetAttribute("FooterColor")
            If String.IsNullOrEmpty(sValue) And m_TargetPrdType = TargetProductType.Report Then
                sValue = "#FF6600"
            End If
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeSiteFooterBackColor", sValue)
            End if
            ' Footer text colour is always set to white here, whatever the old project held.
            sValue = "#FFFFFF"
            ProjNode.SetAttribute("ThemeSiteFooterTextColor", sValue)

            sValue = ProjNode.GetAttribute("TblPadding")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeGridPadding", sValue)
            End if

            sValue = ProjNode.GetAttribute("PagerBackColor")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeGridPagerPanelBackColor", sValue)
            End if

            sValue = ProjNode.GetAttribute("TblSpacing")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeGridBorderWidth", sValue)
            End if
            ' One old table background colour feeds three new attributes: grid border colour, grid
            ' line colour and table header border colour.
            sValue = ProjNode.GetAttribute("TblBgColor")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeGridBorderColor", sValue)
                ProjNode.SetAttribute("ThemeGridLineColor", sValue)
                ProjNode.SetAttribute("ThemeTableHeaderBorderColor", sValue)
            End if
            sValue = ProjNode.GetAttribute("TblHdrColor")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeTableHeaderBackColor", sValue)
            End if
            sValue = ProjNode.GetAttribute("TblHdrFontColor")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeTableHeaderTextColor", sValue)
            End if
            sValue = ProjNode.GetAttribute("TblAltColor1")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeTableBodyRowColor", sValue)
            End if
            sValue = ProjNode.GetAttribute("TblAltColor2")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeTableBodyAlternatingRowColor", sValue)
            End if
            sValue = ProjNode.GetAttribute("EditBackColor")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeTableBodyEditRowColor", sValue)
            End if
            sValue = ProjNode.GetAttribute("HighlightColor")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeTableBodyHighlightRowColor", sValue)
            End if
            sValue = ProjNode.GetAttribute("SelectColor")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeTableBodySelectRowColor", sValue)
                ' A migrated select colour also sets the select text colour to an empty string.
                ' This clears any text colour already on the element.
                ProjNode.SetAttribute("ThemeTableBodySelectRowTextColor", "")
            End if

            sValue = ProjNode.GetAttribute("FooterBackColor")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeTableFooterBackColor", sValue)
            End if
            ' Grid line settings are fixed rather than migrated: width 1, with horizontal and
            ' vertical lines both shown at width 1.
            ProjNode.SetAttribute("ThemeGridLineWidth", "1")
            ProjNode.SetAttribute("ThemeGridLineShow", "Both")
            ProjNode.SetAttribute("ThemeGridHorzLineWidth", "1")
            ProjNode.SetAttribute("ThemeGridVertLineWidth", "1")


        End if

        ' Runs after the block above, so for an "ASPX" target these fixed header, left and footer
        ' colours replace whatever the migration just copied or defaulted. It does not check the
        ' product type number.
        if m_UpgradeRequired = True And m_AllowUpgrade = True And m_SourceIntVer < 2 And m_TargetProduct = "ASPX" Then
            sValue = "#0066CC"
            ProjNode.SetAttribute("ThemeSiteHeaderBackColor", sValue)
            sValue = "#F1F1F1"
            ProjNode.SetAttribute("ThemeSiteLeftBackColor", sValue)
            sValue = "#0066CC"
            ProjNode.SetAttribute("ThemeSiteFooterBackColor", sValue)
        End If

        ' Only for type 1 coming from below version 3. The first block has already set
        ' ApplicationTheme to "Custom" when the source was below 2, so such projects look for
        ' Custom.xml here before falling back to the registry's project theme name.
        If m_UpgradeRequired = True And m_AllowUpgrade = True And m_SourceIntVer < 3 And m_TargetPrdType = TargetProductType.Web Then
            'changes for the 10.0 theming model. select indicator color changes based on the theme selected.  this is set by theme.  read the selected menu theme.  
            sValue = ProjNode.GetAttribute("ApplicationTheme")
            ' An empty theme name stays empty, so the path tested below ends in a backslash and
            ' names the folder itself. File.Exists returns False for a directory, which sends
            ' control to the registry fallback.
            If Not String.IsNullOrEmpty(sValue) Then
                sValue &= ".xml"
            End If        
            Dim sThemeFolder as string = ""
            Dim sCSSFile as string = ""
            Dim sThemeFilePath As String = ""
            ' The folder is the directory of the CSSFile registry value when that is set,
            ' otherwise the ThemeFolder value. The later bootstrap and 16.2 loads always use
            ' ThemeFolder instead.
            sCSSFile = LoadRegistry("General","CSSFile")
            If Not String.IsNullOrEmpty(sCSSFile) Then
                sThemeFolder = System.IO.Path.GetDirectoryName(sCSSFile)
            Else
                sThemeFolder = LoadRegistry("General","ThemeFolder")
            End if
            If System.IO.File.Exists(sThemeFolder & "\" & sValue) Then
                sThemeFilePath = sThemeFolder & "\" & sValue
            Else
                sValue = LoadRegistry("Project","ApplicationTheme")
                If Not String.IsNullOrEmpty(sValue) Then
                    sValue &= ".xml"
                End If
                IF System.IO.File.Exists(sThemeFolder & "\" & sValue) Then
                    sThemeFilePath = sThemeFolder & "\" & sValue
                Else
                    sThemeFilePath = ""
                End If
            End If
            ' Tab values are read only when a theme file was found in one of the two places. A
            ' load or parse failure is swallowed, keeping whichever tab attributes were already
            ' written.
            If Not String.IsNullOrEmpty(sThemeFilePath) Then
                Try
                    Dim xNewDoc As XmlDocument = New XmlDocument
                    xNewDoc.Load(sThemeFilePath)
                    Dim xNewTheme As XmlElement = xNewDoc.DocumentElement
                    ' Each tab setting is looked up with GetAttByTag using the style, id and value
                    ' names. It is copied only when the result is non-empty, so project values
                    ' survive for settings the theme file does not supply.
                    sValue = GetAttByTag(xNewTheme, "style","id","ThemeTabSelectColor","value")
                    If Not String.IsNullOrEmpty(sValue) Then
                        ProjNode.SetAttribute("ThemeTabSelectColor", sValue)
                    End If
                    sValue = GetAttByTag(xNewTheme, "style","id","ThemeTabBackColor","value")
                    If Not String.IsNullOrEmpty(sValue) Then
                        ProjNode.SetAttribute("ThemeTabBackColor", sValue)
                    End If
                    sValue = GetAttByTag(xNewTheme, "style","id","ThemeTabBackImage","value")
                    If Not String.IsNullOrEmpty(sValue) Then
                        ProjNode.SetAttribute("ThemeTabBackImage", sValue)
                    End If
                    sValue = GetAttByTag(xNewTheme, "style","id","ThemeTabHighlightColor","value")
                    If Not String.IsNullOrEmpty(sValue) Then
                        ProjNode.SetAttribute("ThemeTabHighlightColor", sValue)
                    End If
                    sValue = GetAttByTag(xNewTheme, "style","id","ThemeTabHighlightBackImage","value")
                    If Not String.IsNullOrEmpty(sValue) Then
                        ProjNode.SetAttribute("ThemeTabHighlightBackImage", sValue)
                    End If
                    sValue = GetAttByTag(xNewTheme, "style","id","ThemeTabSelectBackImage","value")
                    If Not String.IsNullOrEmpty(sValue) Then
                        ProjNode.SetAttribute("ThemeTabSelectBackImage", sValue)
                    End If
                    sValue = GetAttByTag(xNewTheme, "style","id","ThemeTabSelectTextColor","value")
                    If Not String.IsNullOrEmpty(sValue) Then
                        ProjNode.SetAttribute("ThemeTabSelectTextColor", sValue)
                    End If
                Catch ex As Exception

                End Try
            End If
        End If

        ' For type 2 only, report grouping, summary, page total, grand total and column colours
        ' are copied to their Theme-prefixed names. Each is copied only when the old attribute has
        ' a value.
        If m_UpgradeRequired = True And m_AllowUpgrade = True And m_SourceIntVer < 2 And m_TargetPrdType = TargetProductType.Report Then
            sValue = ProjNode.GetAttribute("RptGrpColor1")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeRptGrpColor1", sValue)
            End if
            sValue = ProjNode.GetAttribute("RptGrpColor2")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeRptGrpColor2", sValue)
            End if
            sValue = ProjNode.GetAttribute("RptGrpColor3")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeRptGrpColor3", sValue)
            End if
            sValue = ProjNode.GetAttribute("RptGrpColor4")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeRptGrpColor4", sValue)
            End if

            sValue = ProjNode.GetAttribute("RptGrpSummaryColor1")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeRptGrpSummaryColor1", sValue)
            End if
            sValue = ProjNode.GetAttribute("RptGrpSummaryColor2")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeRptGrpSummaryColor2", sValue)
            End if
            sValue = ProjNode.GetAttribute("RptGrpSummaryColor3")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeRptGrpSummaryColor3", sValue)
            End if
            sValue = ProjNode.GetAttribute("RptGrpSummaryColor4")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeRptGrpSummaryColor4", sValue)
            End if
            sValue = ProjNode.GetAttribute("RptPageTotalColor")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeRptPageTotalColor", sValue)
            End if
            sValue = ProjNode.GetAttribute("RptGrandTotalColor")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeRptGrandTotalColor", sValue)
            End if
            sValue = ProjNode.GetAttribute("RptColColor")
            If Not String.IsNullOrEmpty(sValue) Then
                ProjNode.SetAttribute("ThemeRptColColor", sValue)
            End if


        End If
        
        'bootstrap theming and changes to remove undocumented properties in 10.2
        If m_SourceIntVer < 6 And m_TargetIntVer >= 6 And (m_TargetPrdType = TargetProductType.Web Or m_TargetPrdType = TargetProductType.Report) Then
            ' Runs without the upgrade flags. A missing BodySize becomes an empty string so the
            ' ToLower and EndsWith calls below always have a string to work on.
            sValue = ProjNode.GetAttribute("BodySize")
            If String.IsNullOrEmpty(sValue) Then
                sValue = ""
            End If
            ' Named sizes map to whole pixel numbers; for example, "Small" lowercases to "small"
            ' and becomes "13", and "medium" and "larger" both become "16". Values not listed fall
            ' through unchanged to the unit checks.
            select case sValue.ToLower
                case "xx-small"
                    sValue = "9"
                case "x-small"
                    sValue = "10"
                case "small"
                    sValue = "13"
                case "medium", "larger"
                    sValue = "16"
                case "large"
                    sValue = "18"
                case "x-large"
                    sValue = "24"
                case "xx-large"
                    sValue = "32"
                case "smaller"
                    sValue = "12"
                end select
            
            ' Unit suffixes become plain pixel numbers. "14px" becomes "14"; "12pt" gives 12*4/3 =
            ' 16; "11pt" gives 14.67, which Convert.ToInt32 rounds to 15; "75%" gives 75*16/100 =
            ' 12. EndsWith is case-sensitive, so "12PT" skips these branches.
            if sValue.EndsWith("px") then
                sValue = sValue.Substring( 0, sValue.Length - 2)
            else if sValue.EndsWith("pt") then
                dim sNum as string  = sValue.Substring( 0, sValue.Length - 2)
                dim num as Integer = 0
                ' A point value that is not a whole number, such as "10.5pt", fails
                ' Integer.TryParse and keeps its suffix, so the numeric check below replaces it
                ' with "10".
                if Integer.TryParse(sNum, num)
                    sValue = Convert.ToInt32((num * 4)/3).ToString
                End if                
            else if sValue.EndsWith("%") then
                dim sNum as string  = sValue.Substring( 0, sValue.Length - 1)
                dim num as Integer = 0
                if Integer.TryParse(sNum, num)
                    sValue = Convert.ToInt32((num * 16)/100).ToString
                End if                
            End if
            ' Anything still not numeric, including an empty or unrecognised value, becomes "10".
            ' A stripped decimal such as "1.5" from "1.5px" passes IsNumeric and is kept.
            If Not IsNumeric(sValue) Then
                sValue = "10"
            End If
            ProjNode.SetAttribute("BodySize", sValue)


            'also need to load themes properties from bootstrap.xml for properites that may not be set.
            Dim sXMLFile As String = LoadRegistry("General", "ThemeFolder") & "\bootstrap.xml"
            ' Fills gaps only. Each style entry in bootstrap.xml with a non-empty id and value is
            ' written only when the project's attribute of that name is empty, so existing
            ' settings win.
            If System.IO.File.Exists(sXMLFile) Then
                Try
                    Dim xNewDoc As XmlDocument = New XmlDocument
                    xNewDoc.Load(sXMLFile)
                    Dim xNewTheme As XmlElement = xNewDoc.DocumentElement
                    dim xChildNode as XmlNode
                    dim id as String
                    dim sV as String
                    For Each xChildNode In xNewTheme.ChildNodes
                        if xChildNode.Name.ToLower = "style" then
                            id = CType(xChildNode,XmlElement).GetAttribute("id")
                            sV = CType(xChildNode,XmlElement).GetAttribute("value")
                            if Not String.IsNullOrEmpty(id) And Not String.IsNullOrEmpty(sV) Then
                                sValue = ProjNode.GetAttribute( id)
                                if String.IsNullOrEmpty(sValue) then
                                    ProjNode.SetAttribute( id, sV)
                                End if
                            End if
                        End if
                    Next                   
                Catch ex As Exception
                End Try
            End If

        End If

        ' Runs without the upgrade flags or a product type check. Unlike the version-6 load, every
        ' style id in bootstrap.xml is written. An existing project value is passed through
        ' ConvertBootstrap3 and written back, and an empty one takes the file's value.
        if m_SourceIntVer < 7 And m_TargetIntVer >= 7 then
            'load theme sttings from bootstrap.xml thme
            Dim sXMLFile As String = LoadRegistry("General", "ThemeFolder") & "\bootstrap.xml"
            If System.IO.File.Exists(sXMLFile) Then
                Try
                    Dim xNewDoc As XmlDocument = New XmlDocument
                    xNewDoc.Load(sXMLFile)
                    Dim xNewTheme As XmlElement = xNewDoc.DocumentElement
                    dim xChildNode as XmlNode
                    dim id as String
                    dim sV as String
                    For Each xChildNode In xNewTheme.ChildNodes
                        if xChildNode.Name.ToLower = "style" then
                            id = CType(xChildNode,XmlElement).GetAttribute("id")
                            sV = CType(xChildNode,XmlElement).GetAttribute("value")
                            
                            sValue = ProjNode.GetAttribute( id)
                            if Not String.isNullOrEmpty(sValue) Then
                                'some color related properties will have a value from 4 but with a #
                                sValue = ConvertBootstrap3(sValue)
                                ProjNode.SetAttribute( id, sValue)
                            Else
                                ProjNode.SetAttribute( id, sV)
                            End if
                            ' ThemeLinkColor ends as "#999999" whichever branch ran above, since
                            ' it is written after them. Under Option Compare Text the id
                            ' comparison ignores case.
                            if id = "ThemeLinkColor" Then
                                ProjNode.SetAttribute( id, "#999999") 
                                
                            End If                          
                        End if
                    Next                   
                Catch ex As Exception
                End Try
            End If
            ' When the gradient start or end colour is missing, the plain header back colour fills
            ' it. A header of "#336699" with neither set gets that colour as both ends of the
            ' gradient.
            sValue = ProjNode.GetAttribute("ThemeTableHeaderBackColorFrom")
            If String.IsNullOrEmpty(sValue) Then
                sValue = ProjNode.GetAttribute("ThemeTableHeaderBackColor")
                If Not String.IsNullOrEmpty(sValue) Then
                    ProjNode.SetAttribute("ThemeTableHeaderBackColorFrom", sValue)
                End If
            End If
            sValue = ProjNode.GetAttribute("ThemeTableHeaderBackColorTo")
            If String.IsNullOrEmpty(sValue) Then
                sValue = ProjNode.GetAttribute("ThemeTableHeaderBackColor")
                If Not String.IsNullOrEmpty(sValue) Then
                    ProjNode.SetAttribute("ThemeTableHeaderBackColorTo", sValue)
                End If
            End If
            ' Always marks the project as using the bootstrap theme once it crosses version 7. The
            ' 16.2 block below sets this to "0" when the selected theme file lists
            ' ThemeUseBootstrapTheme and the target is 10 or above.
            ProjNode.SetAttribute("ThemeUseBootstrapTheme", "1")
        End if

        ' Only properties named in bootstrap.xml are touched, and only those whose current value
        ' contains "@". Every "@" becomes "$", so "darken(@brand-primary, 10%)" becomes
        ' "darken($brand-primary, 10%)". Writes go through SetProjectProperty rather than
        ' SetAttribute.
        if m_UpgradeRequired = True And m_AllowUpgrade = True And m_SourceIntVer < 9 And m_TargetIntVer >= 9 And (m_TargetPrdType = TargetProductType.Web Or m_TargetPrdType = TargetProductType.Report) then
            'load theme sttings from bootstrap.xml thme
            Dim sXMLFile As String = LoadRegistry("General", "ThemeFolder") & "\bootstrap.xml"
            If System.IO.File.Exists(sXMLFile) Then
                Try
                    Dim xNewDoc As XmlDocument = New XmlDocument
                    xNewDoc.Load(sXMLFile)
                    Dim xNewTheme As XmlElement = xNewDoc.DocumentElement
                    dim xChildNode as XmlNode
                    dim id as String
                    dim sV as String
                    For Each xChildNode In xNewTheme.ChildNodes
                        if xChildNode.Name.ToLower = "style" then
                            id = CType(xChildNode,XmlElement).GetAttribute("id")
                            sV = CType(xChildNode,XmlElement).GetAttribute("value")
                            
                            sValue = ProjNode.GetAttribute( id)
                            if Not String.isNullOrEmpty(sValue) AndAlso sValue.Contains("@") then
                                'some color related properties will have a value from 4 but with a #
                                Call SetProjectProperty( ProjNode, id, sValue.Replace("@", "$"))
                            End if
                        End if
                    Next                   
                Catch ex As Exception
                End Try
            End If      
                    
            ' The four border properties swap the spin function for adjust-hue, matching only the
            ' text "(spin(". For example, "darken(spin($c, -10), 5%)" becomes
            ' "darken(adjust-hue($c, -10), 5%)", while a value that starts with "spin(" is left as
            ' it is.
            sValue = GetProjectProperty(ProjNode, "ThemeSuccessBorder")
            If Not String.isNullOrEmpty(sValue) Then
                sValue = sValue.Replace("(spin(", "(adjust-hue(")
                Call SetProjectProperty(ProjNode,"ThemeSuccessBorder", sValue)
            End if
            sValue = GetProjectProperty(ProjNode, "ThemeInfoBorder")
            If Not String.isNullOrEmpty(sValue) Then
                sValue = sValue.Replace("(spin(", "(adjust-hue(")
                Call SetProjectProperty(ProjNode,"ThemeInfoBorder", sValue)
            End if
            sValue = GetProjectProperty(ProjNode, "ThemeWarningBorder")
            If Not String.isNullOrEmpty(sValue) Then
                sValue = sValue.Replace("(spin(", "(adjust-hue(")
                Call SetProjectProperty(ProjNode,"ThemeWarningBorder", sValue)
            End if
            sValue = GetProjectProperty(ProjNode, "ThemeErrorBorder")
            If Not String.isNullOrEmpty(sValue) Then
                sValue = sValue.Replace("(spin(", "(adjust-hue(")
                Call SetProjectProperty(ProjNode,"ThemeErrorBorder", sValue)
            End if

        end if
        ' Has no source version check, so it runs on every upgrade for types 1 and 2. Its file
        ' loads also need a target of version 10 or above.
        If m_UpgradeRequired = True And m_AllowUpgrade = True And (m_TargetPrdType = TargetProductType.Web Or m_TargetPrdType = TargetProductType.Report) Then
            'changes for the 16.2 theming model. Bootstrap 4.
            'upgrade v15 theme to the level for 16 with a theme update.
            'update the theme properties for the upgrade to 16
            Dim sThemePath as String = LoadRegistry("General","ThemeFolder")
            dim sNewThemeFilePath as String = ""
            ' The theme name is lowercased before ".xml" is added, unlike the version-3 block, so
            ' a theme "Blue" is looked up as blue.xml. If that file is missing, the registry's
            ' project theme name is tried the same way.
            sValue = ProjNode.GetAttribute("ApplicationTheme")
            If Not String.IsNullOrEmpty(sValue) Then
                sValue = sValue.ToLowerInvariant & ".xml"
            End If
            sNewThemeFilePath = sThemePath & "\" & sValue
            If Not System.IO.File.Exists(sNewThemeFilePath) Then
                sValue = LoadRegistry("Project","ApplicationTheme")
                If Not String.IsNullOrEmpty(sValue) Then
                    sValue = sValue.ToLowerInvariant & ".xml"
                End If
                sNewThemeFilePath = sThemePath & "\" & sValue
            End If
            ' If the fallback file is missing too, nothing is loaded and the project keeps its
            ' current theme values.
            If System.IO.File.Exists(sNewThemeFilePath) And m_TargetIntVer >= 10 Then
                    Try
                        Dim xNewDoc As XmlDocument = New XmlDocument
                        xNewDoc.Load(sNewThemeFilePath)
                        Dim xNewTheme As XmlElement = xNewDoc.DocumentElement
                        dim id as String
                        dim sV as String
                        For Each xChildNode As XmlNode In xNewTheme.ChildNodes
                            if xChildNode.Name.ToLower = "style" then
                                id = CType(xChildNode,XmlElement).GetAttribute("id")
                                sV = CType(xChildNode,XmlElement).GetAttribute("value")
                                ' Every style id in the selected theme is written back. The value
                                ' is the project's own when ProjectHasProperty reports one,
                                ' otherwise the theme's default, and in both cases any "@" becomes
                                ' "$" after that choice.
                                If ProjectHasProperty(ProjNode, id) Then
                                    sV = GetProjectProperty(ProjNode,id)
                                End If
                                If Not String.IsNullOrEmpty(sV) AndAlso sV.Contains("@") Then
                                'some color related properties will have a value from 4 but with a #
                                    sV = sV.Replace("@", "$")
                                End If
                                ' ThemeUseBootstrapTheme is forced to "0" whatever the project or
                                ' theme held, replacing the "1" the version-7 block may have set.
                                If id = "ThemeUseBootstrapTheme" Then
                                    sV = "0"
                                End If
                                SetProjectProperty(ProjNode, id, sV)
                            End if
                        Next                   
                    Catch ex As Exception
                    End Try
            End If
            'load theme properties for the theme that is selected for the project
            'adminlte
            Dim sAdminLTEThemeFilePath As String = LoadRegistry("General", "ThemeFolder") & "\adminlte.xml"
            ' Same merge as above, but here the "@" to "$" swap runs on the file value before the
            ' project value is chosen. A project value that still contains "@" is therefore
            ' written back unchanged by this loop.
            If System.IO.File.Exists(sAdminLTEThemeFilePath) And m_TargetIntVer >= 10 Then
                    Try
                        Dim xNewDoc As XmlDocument = New XmlDocument
                        xNewDoc.Load(sAdminLTEThemeFilePath)
                        Dim xNewTheme As XmlElement = xNewDoc.DocumentElement
                        dim id as String
                        dim sV as String
                        For Each xChildNode As XmlNode In xNewTheme.ChildNodes
                            if xChildNode.Name.ToLower = "style" then
                                id = CType(xChildNode,XmlElement).GetAttribute("id")
                                sV = CType(xChildNode,XmlElement).GetAttribute("value")
                                If Not String.IsNullOrEmpty(sV) AndAlso sV.Contains("@") Then
                                'some color related properties will have a value from 4 but with a #
                                    sV = sV.Replace("@", "$")
                                End If
                                If ProjectHasProperty(ProjNode, id) Then
                                    sV = GetProjectProperty(ProjNode,id)
                                End If
                                SetProjectProperty(ProjNode, id, sV)
                            End if
                        Next                   
                    Catch ex As Exception
                    End Try
            End If
        End if

        ' Runs without the upgrade flags for type 2 at target 10 or above. It replaces the
        ' dashboard colour with "#ECF0F5" only when the project already has a value, so an empty
        ' one stays empty.
        If m_TargetIntVer >= 10 And m_TargetPrdType = TargetProductType.Report then
            sValue = GetProjectProperty(ProjNode, "ThemeDashboardBackColor")
            If Not String.IsNullOrEmpty(sValue) Then
                SetProjectProperty(ProjNode, "ThemeDashboardBackColor", "#ECF0F5")
            End If
        End If

        ' BodySize becomes a scale in eighths. num*2\4 is integer division, which equals num
        ' halved and rounded down, and the result is multiplied by 0.125. "16" gives 32\4 = 8 and
        ' 8*0.125 = 1; "14" gives 0.875; "13" gives 6 and 0.75, the same as "12".
        If m_UpgradeRequired = True And m_AllowUpgrade = True And m_SourceIntVer < 11 And m_TargetIntVer >= 11 And (m_TargetPrdType = TargetProductType.Web Or m_TargetPrdType = TargetProductType.Report) Then
            'defaul BodySize is now 12, need px to do the calculations for table padding and increased cell padding.
            sValue = ProjNode.GetAttribute("BodySize")
            Dim num As Integer = 0
            ' A BodySize that is not a whole number, such as an already scaled "0.75", fails the
            ' parse and falls back to 12. Values below 12 are raised to it, so the smallest result
            ' is 0.75.
            If Not int32.TryParse(sValue,num ) Then
                num = 12
            ElseIf num < 12 Then
                num = 12
            End If
            sValue = convert.ToString((num * 2 \ 4) * 0.125, System.Globalization.CultureInfo.InvariantCulture)
            ProjNode.SetAttribute("BodySize", sValue)
            ' Each existing grid, table, sidebar, input and dropdown value is replaced with a
            ' fixed stylesheet variable or literal. Properties that were empty stay empty, so only
            ' settings the project already had are redirected.
            sValue = GetProjectProperty(ProjNode, "ThemeGridLineWidth")
            If Not String.IsNullOrEmpty(sValue) Then
                SetProjectProperty(ProjNode,"ThemeGridLineWidth","$table-border-width")
            End If
            sValue = GetProjectProperty(ProjNode, "ThemeGridBorderWidth")
            If Not String.IsNullOrEmpty(sValue) Then
                SetProjectProperty(ProjNode,"ThemeGridBorderWidth","$table-border-width")
            End If
            sValue = GetProjectProperty(ProjNode, "ThemeGridPadding")
            If Not String.IsNullOrEmpty(sValue) Then
                SetProjectProperty(ProjNode,"ThemeGridPadding","$table-cell-padding-sm")
            End If
            sValue = GetProjectProperty(ProjNode, "ThemeTableBackgroundActive")
            If Not String.IsNullOrEmpty(sValue) Then
                SetProjectProperty(ProjNode,"ThemeTableBackgroundActive","$table-hover-bg")
            End If
            sValue = GetProjectProperty(ProjNode, "ThemeTableBodyRowColor")
            If Not String.IsNullOrEmpty(sValue) Then
                SetProjectProperty(ProjNode,"ThemeTableBodyRowColor","$table-accent-bg")
            End If
            sValue = GetProjectProperty(ProjNode, "ThemeTableBodyHighlightRowColor")
            If Not String.IsNullOrEmpty(sValue) Then
                SetProjectProperty(ProjNode,"ThemeTableBodyHighlightRowColor","$table-hover-bg")
            End If
            'sidebar dark and light
            sValue = GetProjectProperty(ProjNode, "ThemeSidebarDarkBg")
            If Not String.IsNullOrEmpty(sValue) Then
                SetProjectProperty(ProjNode,"ThemeSidebarDarkBg","$dark")
            End If
            sValue = GetProjectProperty(ProjNode, "ThemeSidebarDarkHoverBg")
            If Not String.IsNullOrEmpty(sValue) Then
                SetProjectProperty(ProjNode,"ThemeSidebarDarkHoverBg","hsla(100, 100%, 100%, 0.1)")
            End If
            sValue = GetProjectProperty(ProjNode, "ThemeSidebarDarkColor")
            If Not String.IsNullOrEmpty(sValue) Then
                SetProjectProperty(ProjNode,"ThemeSidebarDarkColor","#C2C7D0")
            End If
            sValue = GetProjectProperty(ProjNode, "ThemeSidebarDarkHoverColor")
            If Not String.IsNullOrEmpty(sValue) Then
                SetProjectProperty(ProjNode,"ThemeSidebarDarkHoverColor","$white")
            End If
            sValue = GetProjectProperty(ProjNode, "ThemeSidebarDarkSubmenuBg")
            If Not String.IsNullOrEmpty(sValue) Then
                SetProjectProperty(ProjNode,"ThemeSidebarDarkSubmenuBg","transparent")
            End If
            sValue = GetProjectProperty(ProjNode, "ThemeSidebarDarkSubmenuColor")
            If Not String.IsNullOrEmpty(sValue) Then
                SetProjectProperty(ProjNode,"ThemeSidebarDarkSubmenuColor","#C2C7D0")
            End If
             sValue = GetProjectProperty(ProjNode, "ThemeSidebarLightBg")
            If Not String.IsNullOrEmpty(sValue) Then
                SetProjectProperty(ProjNode,"ThemeSidebarLightBg","$white")
            End If
            sValue = GetProjectProperty(ProjNode, "ThemeSidebarLightHoverBg")
            If Not String.IsNullOrEmpty(sValue) Then
                SetProjectProperty(ProjNode,"ThemeSidebarLightHoverBg","lighten(#f0f0f1, 1.5%)")
            End If
            sValue = GetProjectProperty(ProjNode, "ThemeSidebarLightColor")
            If Not String.IsNullOrEmpty(sValue) Then
                SetProjectProperty(ProjNode,"ThemeSidebarLightColor","$gray-800")
            End If
            sValue = GetProjectProperty(ProjNode, "ThemeSidebarLightHoverColor")
            If Not String.IsNullOrEmpty(sValue) Then
                SetProjectProperty(ProjNode,"ThemeSidebarLightHoverColor","$gray-900")
            End If
            sValue = GetProjectProperty(ProjNode, "ThemeSidebarLightSubmenuBg")
            If Not String.IsNullOrEmpty(sValue) Then
                SetProjectProperty(ProjNode,"ThemeSidebarLightSubmenuBg","transparent")
            End If
            sValue = GetProjectProperty(ProjNode, "ThemeSidebarLightSubmenuColor")
            If Not String.IsNullOrEmpty(sValue) Then
                SetProjectProperty(ProjNode,"ThemeSidebarLightSubmenuColor","#777777")
            End If
            'sidebar width
            SetProjectProperty(ProjNode,"ThemeSidebarWidth","250px")
            'navbar
            SetProjectProperty(ProjNode,"ThemeNavbarBorder","1")
             'input
            sValue = GetProjectProperty(ProjNode, "ThemeInputBorderRadius")
            If Not String.IsNullOrEmpty(sValue) Then
                SetProjectProperty(ProjNode,"ThemeInputBorderRadius","$border-radius")
            End If
            'dropdown 
            sValue = GetProjectProperty(ProjNode, "ThemeDropdownLinkColor")
            If Not String.IsNullOrEmpty(sValue) Then
                SetProjectProperty(ProjNode,"ThemeDropdownLinkColor","$gray-900")
            End If
            'table
            SetProjectProperty(ProjNode,"ThemeTableCondensed","1")
            ' Sidebar width, navbar border and both table flags are written whatever the project
            ' held, unlike the conditional replacements above.
            SetProjectProperty(ProjNode,"ThemeTableStriped","1")


        End if
         ' ThemeFolder may contain a %AppFolder% token. Replace with start 1, count -1 and
         ' CompareMethod.Text substitutes every occurrence, in any letter case, with the
         ' AppDataPath registry value. The earlier loads use ThemeFolder without this
         ' substitution.
         Dim sAppPath As String = LoadRegistry("General", "AppDataPath")
        Dim sAdminLTEXMLFilePath As String = Replace(LoadRegistry("General", "ThemeFolder") & "\adminlte.xml","%AppFolder%",sAppPath,1,-1,CompareMethod.Text)
        Dim sBlueXMLFilePath As String = Replace(LoadRegistry("General", "ThemeFolder") & "\blue.xml","%AppFolder%",sAppPath,1,-1,CompareMethod.Text)
        ' Runs on every call with a target of 12 or above, without the upgrade flags. Both
        ' adminlte.xml and blue.xml must exist, and their root elements go with the project node
        ' to CleanThemeProperties. An exception while loading or cleaning is swallowed.
        If (System.IO.File.Exists(sAdminLTEXMLFilePath) And System.IO.File.Exists(sBlueXMLFilePath)) And m_TargetIntVer >= 12 Then
            Try
                'load theme properties for the theme that is selected for the project
                Dim xAdminLTEDoc As XmlDocument = New XmlDocument
                xAdminLTEDoc.Load(sAdminLTEXMLFilePath)
                Dim xAdminLTETheme As XmlElement = xAdminLTEDoc.DocumentElement
                Dim xBlueDoc As XmlDocument = New XmlDocument
                xBlueDoc.Load(sBlueXMLFilePath)
                Dim xBlueTheme As XmlElement = xBlueDoc.DocumentElement
                CleanThemeProperties(ProjNode, xAdminLTETheme,xBlueTheme)
            Catch ex As Exception
            End Try
        End If
        ' Type 1 projects crossing version 12 get the fixed values 900 and 950 for the main header
        ' and main sidebar z-index properties.
        If m_UpgradeRequired = True And m_AllowUpgrade = True And m_SourceIntVer < 12 And m_TargetIntVer >= 12 And m_TargetPrdType = TargetProductType.Web Then
            'Adminlte theme columns center
            SetProjectProperty(ProjNode, "ThemeZindexMainHeader", "900")
            SetProjectProperty(ProjNode, "ThemeZindexMainSidebar", "950")
        End If


    End Sub


End Class
End Namespace

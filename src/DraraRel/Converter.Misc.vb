Option Compare Text

Imports System.Xml
Imports Newtonsoft.Json

Namespace pelleno.DraraRel
    Partial Public Class Converter
        ''' <summary>
        ''' Upgrades one project element in place, with each block gated by the source and target
        ''' internal version numbers, the target product code or type, and often the
        ''' m_UpgradeRequired and m_AllowUpgrade flags held on the Converter. Project attributes are
        ''' renamed, defaulted or removed first. Then each properties child's CDATA JSON is
        ''' deserialized into AGProperty objects, edited and serialized back. Password strength and
        ''' generation flags, taken from either the old attributes or the old properties, are then
        ''' set on the security table's password field. Because Option Compare Text is on, every =
        ''' and Select Case string test here ignores case, including the Id tests inside the Find
        ''' lambdas.
        ''' </summary>
        Private Sub ProcessMisc(ByRef ProjNode As XmlElement)
            ' Runs on every call, whatever the versions, so the generator list is always cleared.
            ProjNode.SetAttribute("OtherGenList", String.Empty)

            If Me.m_UpgradeRequired And Me.m_AllowUpgrade And Me.m_SourceIntVer < 5 And Me.m_TargetIntVer >= 5 And
                (Me.m_TargetProduct = "PHR" Or Me.m_TargetProduct = "ASR" Or Me.m_TargetProduct = "ASRX") Then
                ' These changes apply to PHR/ASR V10 and later
                ' The option 3 for SearchPanelOption is for table level event and search panel option together
                Dim SearchPanelOption As String = ProjNode.GetAttribute("FilterPanelOption")
                ' Values "1" and "3" both mean the panel starts collapsed. Anything else becomes
                ' "0", including a missing attribute, which GetAttribute reads as an empty string.
                Dim SearchPanelCollapsed As String
                If SearchPanelOption = "1" Or SearchPanelOption = "3" Then
                    SearchPanelCollapsed = "1"
                Else
                    SearchPanelCollapsed = "0"
                End If
                ProjNode.SetAttribute("SearchPanelCollapsed", SearchPanelCollapsed)
                ' The old attribute is dropped only after its value has been folded into
                ' SearchPanelCollapsed, so the order of these two calls matters.
                ProjNode.RemoveAttribute("FilterPanelOption")
            End If

            If Me.m_UpgradeRequired And Me.m_AllowUpgrade And Me.m_SourceIntVer < 5 And Me.m_TargetIntVer >= 5 And
                (Me.m_TargetProduct = "PHR" Or Me.m_TargetProduct = "ASR" Or Me.m_TargetProduct = "ASRX") Or
                (Me.m_AllowUpgrade And (Me.m_TargetMjVer > 9 Or (Me.m_TargetMjVer = 9 And Me.m_TargetMnVer >= 1)) And Me.m_TargetProduct = "PHP") Or
                (Me.m_AllowUpgrade And (Me.m_TargetMjVer > 10 Or (Me.m_TargetMjVer = 10 And Me.m_TargetMnVer >= 1)) And Me.m_TargetProduct = "ASP") Then
                ' These changes apply to PHR/ASR V10 and later or PHP V9.1 and later or ASPNET V10.1 and later
                Dim jQueryFiles As String = ProjNode.GetAttribute("LocaljQueryFiles")
                ' VB And binds tighter than Or, so the condition above is three alternatives: the
                ' PHR/ASR/ASRX upgrade, PHP at 9.1 or later, and ASP at 10.1 or later. The last
                ' two do not check m_UpgradeRequired or the internal versions.
                Dim YUIFiles As String = ProjNode.GetAttribute("LocalYUIFiles")
                Dim YUIjQueryFiles As String = ProjNode.GetAttribute("LocalYUIjQueryFiles")
                ' Runs only when the combined flag is still absent, so a project that already has
                ' it keeps it and is not merged again. For example, jQuery "0" with YUI "1" gives
                ' "1", and two missing attributes give "0".
                If String.IsNullOrEmpty(YUIjQueryFiles) Then
                    If jQueryFiles = "1" Or YUIFiles = "1" Then
                        ProjNode.SetAttribute("LocalYUIjQueryFiles", "1")
                    Else
                        ProjNode.SetAttribute("LocalYUIjQueryFiles", "0")
                    End If
                    ' The two separate flags are removed only in the branch that created the
                    ' combined one.
                    ProjNode.RemoveAttribute("LocaljQueryFiles")
                    ProjNode.RemoveAttribute("LocalYUIFiles")
                End If
            End If

            If Me.m_UpgradeRequired And Me.m_AllowUpgrade And Me.m_SourceIntVer < 7 And Me.m_TargetIntVer >= 7 Then
                Dim UseMobileMenu As String = ProjNode.GetAttribute("UseMobileMenu")
                ' When UseMobileMenu is absent, nothing is written, so UseResponsiveLayout keeps
                ' whatever value it already had.
                If Not String.IsNullOrEmpty(UseMobileMenu) Then
                    ProjNode.SetAttribute("UseResponsiveLayout", UseMobileMenu)
                    ProjNode.RemoveAttribute("UseMobileMenu")
                End If
            End If

            ' This gate does not check m_UpgradeRequired or m_AllowUpgrade, so it runs on every
            ' conversion across version 8.
            If Me.m_SourceIntVer < 8 And Me.m_TargetIntVer >= 8 And
                (Me.m_TargetProduct = "PHP" Or Me.m_TargetProduct = "PHR") Then
                ' This change applies to PHP V11 / PHR V12 and later
                Dim UseMysqlt As String = ProjNode.GetAttribute("UseMysqlt")
                ' The old value carries over unchanged. When UseMysqlt is missing, UseADOdb is
                ' forced to "0", which overwrites any UseADOdb attribute already present.
                If Not String.IsNullOrEmpty(UseMysqlt) Then
                    ProjNode.SetAttribute("UseADOdb", UseMysqlt)
                    ProjNode.RemoveAttribute("UseMysqlt")
                Else
                    ProjNode.SetAttribute("UseADOdb", "0")
                End If
            End If

            If Me.m_SourceIntVer < 8 And Me.m_TargetIntVer >= 8 And Me.m_TargetProduct = "ASPX" Then
                ' This change applies to ASPX V14.3 and later. Upgrade StartPage as view pages are no longer used
                Dim StartPage As String = ProjNode.GetAttribute("StartPage")
                If Not String.IsNullOrEmpty(StartPage) Then
                    ' String.EndsWith here is a .NET method, so Option Compare Text does not apply
                    ' and the test is case-sensitive: "Home.CSHTML" is left alone.
                    If StartPage.EndsWith(".vbhtml") Or StartPage.EndsWith(".cshtml") Then
                        ' Both suffixes are 7 characters long, so "Home.cshtml" becomes "Home".
                        StartPage = StartPage.Substring(0, StartPage.Length - 7)
                        ProjNode.SetAttribute("StartPage", StartPage)
                    End If
                End If
            End If

            ' The DBAPP blocks below have no upgrade-flag checks. They depend only on the version
            ' crossing, so each applies once per crossing.
            If Me.m_SourceIntVer < 1 And Me.m_TargetIntVer >= 1 And Me.m_TargetProduct = "DBAPP" Then
                ProjNode.SetAttribute("Platform", "Android")
            End If
            If Me.m_SourceIntVer < 2 And Me.m_TargetIntVer >= 2 And Me.m_TargetProduct = "DBAPP" Then
                ProjNode.SetAttribute("OutputNameLCase", "1")
            End If
            ' This uses the same gate as the previous block. The thumbnail size attributes are
            ' dropped and the two APK output properties are written through SetProjectProperty.
            If Me.m_SourceIntVer < 2 And Me.m_TargetIntVer >= 2 And Me.m_TargetProduct = "DBAPP" Then
                ProjNode.RemoveAttribute("ThumbnailWidth")
                ProjNode.RemoveAttribute("ThumbnailHeight")
                ProjNode.RemoveAttribute("ThumbnailWidthView")
                ProjNode.RemoveAttribute("ThumbnailHeightView")
                SetProjectProperty(ProjNode, "UnalignApkPath", "platforms/android/app/build/outputs/apk/release")
                SetProjectProperty(ProjNode, "UnalignApkFile", "app-release-unsigned.apk")
            End If
            ' There is no source-version test, so every conversion to version 3 or later clears
            ' AutoBrowseURL; ServerFileFolder is moved into the UploadPath attribute only while the
            ' project has it, so a project converted before keeps its UploadPath.
            If Me.m_TargetIntVer >= 3 And Me.m_TargetProduct = "DBAPP" Then
                ProjNode.SetAttribute("AutoBrowseURL", "")
                Dim sServerFileFolder As String = GetProjectProperty(ProjNode, "ServerFileFolder")
                If ProjectHasProperty(ProjNode, "ServerFileFolder") Then ProjNode.SetAttribute("UploadPath", sServerFileFolder)
                ' The property is read before it is removed, so its value survives in UploadPath.
                RemoveProjectProperty(ProjNode, "ServerFileFolder")
            End If

            ' Both flags start as "0" and may be replaced from the old attributes below and then
            ' from the old properties. Only the exact value "1" later triggers the field update.
            Dim CheckPasswordStrength As String = "0"
            Dim GeneratePassword As String = "0"
            ' The security table and password field names are captured now, because they are used
            ' after the properties loop to locate the field to mark.
            Dim strSecTbl As String = ProjNode.GetAttribute("SecTbl")
            Dim strSecPasswdFld As String = ProjNode.GetAttribute("SecPasswdFld")

            ' A missing attribute yields an empty string here, not "0". That is harmless, because
            ' the later test looks only for "1".
            If Me.m_UpgradeRequired And Me.m_AllowUpgrade And Me.m_SourceIntVer < 9 And Me.m_TargetIntVer >= 10 And Me.m_TargetPrdType = TargetProductType.Web Then
                ' These changes apply to ASPNET V10.1 and later
                CheckPasswordStrength = ProjNode.GetAttribute("CheckPasswordStrength")
                ProjNode.RemoveAttribute("CheckPasswordStrength")
                GeneratePassword = ProjNode.GetAttribute("GeneratePassword")
                ProjNode.RemoveAttribute("GeneratePassword")
            End If

            ' Counts Access and Oracle databases among both database and linkdatabase children. A
            ' count of zero later switches TargetFramework to netcoreapp2.0.
            Dim nDBCount As Integer = 0
            For Each dbNode As XmlNode In ProjNode.ChildNodes
                If dbNode.Name.ToLowerInvariant = "database" Or dbNode.Name.ToLowerInvariant = "linkdatabase" Then
                    Dim strDBType As String = DirectCast(dbNode, XmlElement).GetAttribute("DBType")
                    ' The DBType value is lower-cased before comparing, so mixed-case values such
                    ' as "Oracle" are counted.
                    If strDBType.ToLowerInvariant = "access" Or strDBType.ToLowerInvariant = "oracle" Then
                        nDBCount = nDBCount + 1
                    End If
                End If
            Next

            ' This is declared once outside the loop and is filled only when the framework
            ' whitelist is needed.
            Dim strFrameworks As List(Of String)
            For Each sectionNode As XmlNode In ProjNode.ChildNodes
                If sectionNode.Name.ToLower = "properties" Then
                    ' Each properties element must have a CDATA section as its first child. Any
                    ' other first node fails the DirectCast, and an element with no child throws
                    ' when Data is read.
                    Dim json As String = DirectCast(sectionNode.FirstChild, XmlCDataSection).Data
                    Dim propList As List(Of AGProperty) = JsonConvert.DeserializeObject(Of List(Of AGProperty))(json)
                    Dim matchedProp As AGProperty
                    ' When a property exists, its value overrides any flag read from the project
                    ' attribute earlier, because this assignment runs later.
                    If Me.m_UpgradeRequired And Me.m_AllowUpgrade And Me.m_SourceIntVer < 10 And Me.m_TargetIntVer >= 10 And (Me.m_TargetPrdType = TargetProductType.Web Or Me.m_TargetPrdType = TargetProductType.Report) Then
                        'These changes apply to ASPNET V10.1 and later
                        matchedProp = propList.Find(Function(x) x.Id = "CheckPasswordStrength")
                        If matchedProp IsNot Nothing Then
                            CheckPasswordStrength = Convert.ToString(matchedProp.Value)
                            ' The property is removed after its value is taken, because the flag
                            ' moves onto the password field instead.
                            propList.Remove(matchedProp)
                        End If
                        matchedProp = propList.Find(Function(x) x.Id = "GeneratePassword")
                        If matchedProp IsNot Nothing Then
                            GeneratePassword = Convert.ToString(matchedProp.Value)
                            propList.Remove(matchedProp)
                        End If
                        If Me.m_TargetProduct = "ASPX" Then
                            matchedProp = propList.Find(Function(x) x.Id = "AllowedImageFileExt")
                            If matchedProp IsNot Nothing Then
                                matchedProp.Value = "gif,jpe,jpeg,jpg,png,bmp"
                            End If
                        End If
                    End If
                    ' This gate has no upgrade-flag checks, so it applies on every ASPX or ASRX
                    ' conversion from below version 10 to version 10 or later.
                    If Me.m_SourceIntVer < 10 And Me.m_TargetIntVer >= 10 And (Me.m_TargetProduct = "ASPX" Or Me.m_TargetProduct = "ASRX") Then
                        matchedProp = propList.Find(Function(x) x.Id = "TargetFramework")
                        If matchedProp IsNot Nothing Then
                            ' With no Access or Oracle database, .NET Core is chosen. Otherwise a
                            ' listed .NET Framework value is kept. For example, "net47" stays,
                            ' while "net452" or "NET47" becomes "net461", since List.Contains
                            ' compares case-sensitively.
                            If nDBCount = 0 Then
                                matchedProp.Value = "netcoreapp2.0"
                            Else
                                strFrameworks = New List(Of String) From {"net461", "net462", "net47", "net471"}
                                If Not strFrameworks.Contains(Convert.ToString(matchedProp.Value)) Then
                                    matchedProp.Value = "net461"
                                End If
                            End If
                        End If
                        matchedProp = propList.Find(Function(x) x.Id = "AspNetCoreVersion")
                        If matchedProp IsNot Nothing Then
                            matchedProp.Value = "2.0.0"
                        End If
                        If Me.m_TargetProduct = "ASRX" Then
                            matchedProp = propList.Find(Function(x) x.Id = "ReduceImageOnly")
                            If matchedProp IsNot Nothing Then
                                matchedProp.Value = "1"
                            End If
                            matchedProp = propList.Find(Function(x) x.Id = "AlwaysKeepAspectRatio")
                            If matchedProp IsNot Nothing Then
                                matchedProp.Value = "1"
                            End If
                        End If
                    End If
                    ' Across version 11, this overwrites the framework just chosen, whatever the
                    ' database count. Later blocks for ASPX at versions 12 and 13
                    ' overwrite it again, so the highest gate passed decides the final value.
                    If Me.m_SourceIntVer < 11 And Me.m_TargetIntVer >= 11 And (Me.m_TargetProduct = "ASPX" Or Me.m_TargetProduct = "ASRX") Then
                        matchedProp = propList.Find(Function(x) x.Id = "TargetFramework")
                        If matchedProp IsNot Nothing Then
                            matchedProp.Value = "netcoreapp2.1"
                        End If
                        matchedProp = propList.Find(Function(x) x.Id = "AspNetCoreVersion")
                        If matchedProp IsNot Nothing Then
                            matchedProp.Value = "2.1.1"
                        End If
                        matchedProp = propList.Find(Function(x) x.Id = "AlwaysKeepAspectRatio")
                        If matchedProp IsNot Nothing Then
                            matchedProp.Value = "1"
                        End If
                        matchedProp = propList.Find(Function(x) x.Id = "AuthenticateMode")
                        ' A project-level attribute wins over the property, and the attribute is
                        ' removed once read. The property is used only when no attribute exists.
                        Dim strAuthMode As String = String.Empty
                        If ProjNode.HasAttribute("AuthenticateMode") Then
                            strAuthMode = ProjNode.GetAttribute("AuthenticateMode")
                            ProjNode.RemoveAttribute("AuthenticateMode")
                        ElseIf matchedProp IsNot Nothing Then
                            strAuthMode = Convert.ToString(matchedProp.Value)
                        End If
                        ' Case-insensitive matching applies here too, so "ldap" or "none" also
                        ' match. Any other non-empty mode passes through unchanged.
                        Select Case strAuthMode
                            ' LDAP becomes a separate UseLDAP Boolean property, and the mode
                            ' itself becomes Cookie. An attribute "LDAP" therefore ends as
                            ' AuthenticateMode "Cookie" plus UseLDAP "1".
                            Case "LDAP" ' AuthenticateMode attribute may still be stored as "LDAP" to distinguish cases.
                                Dim prop As New AGProperty With {
                                    .Id = "UseLDAP",
                                    .Type = "Boolean",
                                    .Value = "1"
                                }
                                propList.Add(prop)
                                strAuthMode = "Cookie"
                            Case String.Empty, "None"
                                strAuthMode = "Cookie"
                        End Select
                        ' The existing property is updated in place. Otherwise a new one is
                        ' appended, so AuthenticateMode always exists after this block.
                        If matchedProp IsNot Nothing Then
                            matchedProp.Value = strAuthMode
                        Else
                            matchedProp = New AGProperty With {
                                .Id = "AuthenticateMode",
                                .Type = "String",
                                .Value = strAuthMode
                            }
                            propList.Add(matchedProp)
                        End If
                    End If
                    If Me.m_UpgradeRequired And Me.m_AllowUpgrade And Me.m_SourceIntVer < 12 And Me.m_TargetIntVer >= 12 And (Me.m_TargetPrdType = TargetProductType.Web Or Me.m_TargetPrdType = TargetProductType.Report) Then
                        ' A rename is done as add-new-then-remove-old, carrying the old Value
                        ' object across. The renamed entry therefore moves to the end of the list.
                        matchedProp = propList.Find(Function(x) x.Id = "EncryptAdminDbUsernamePassword")
                        If matchedProp IsNot Nothing Then
                            Dim encAProp As New AGProperty With {
                                .Id = "EncryptUsernamePassword",
                                .Type = "Boolean",
                                .Value = matchedProp.Value
                            }
                            propList.Add(encAProp)
                            propList.Remove(matchedProp)
                        End If
                        ' This is the same add-then-remove pattern, turning the responsive layout
                        ' flag into UseResponsiveTable.
                        matchedProp = propList.Find(Function(x) x.Id = "UseResponsiveLayout")
                        If matchedProp IsNot Nothing Then
                            Dim prop As New AGProperty With {
                            .Id = "UseResponsiveTable",
                            .Type = "Boolean",
                            .Value = matchedProp.Value
                            }
                            propList.Add(prop)
                            propList.Remove(matchedProp)
                        End If
                        matchedProp = propList.Find(Function(x) x.Id = "LayoutResetHeight")
                        If matchedProp IsNot Nothing Then
                            propList.Remove(matchedProp)
                        End If
                        If Me.m_TargetProduct = "ASPX" Then
                            matchedProp = propList.Find(Function(x) x.Id = "TargetFramework")
                            If matchedProp IsNot Nothing Then
                                matchedProp.Value = "netcoreapp3.0"
                            End If
                        End If
                    End If
                    If Me.m_UpgradeRequired And Me.m_AllowUpgrade And Me.m_SourceIntVer < 13 And Me.m_TargetIntVer >= 13 And (Me.m_TargetPrdType = TargetProductType.Web Or Me.m_TargetPrdType = TargetProductType.Report) Then
                        ' Only the UseADOdb entry in the JSON list is removed. The UseADOdb
                        ' project attribute set earlier for PHP and PHR is not touched.
                        matchedProp = propList.Find(Function(x) x.Id = "UseADOdb")
                        If matchedProp IsNot Nothing Then
                            propList.Remove(matchedProp)
                        End If
                        matchedProp = propList.Find(Function(x) x.Id = "UseAdodbTimeZoneOffset")
                        If matchedProp IsNot Nothing Then
                            propList.Remove(matchedProp)
                        End If
                        ' UseIISCustomHeader is carried over as ApiCustomHeaders with its original
                        ' value.
                        matchedProp = propList.Find(Function(x) x.Id = "UseIISCustomHeader")
                        If matchedProp IsNot Nothing Then
                            Dim cprop As New AGProperty With {
                                .Id = "ApiCustomHeaders",
                                .Type = "Boolean",
                                .Value = matchedProp.Value
                            }
                            propList.Add(cprop)
                            propList.Remove(matchedProp)
                        End If
                        If Me.m_TargetProduct = "ASPX" Then
                            matchedProp = propList.Find(Function(x) x.Id = "TargetFramework")
                            If matchedProp IsNot Nothing Then
                                matchedProp.Value = "net5.0"
                            End If
                            matchedProp = propList.Find(Function(x) x.Id = "ApiJwtAuthHeader")
                            If matchedProp IsNot Nothing Then
                                matchedProp.Value = "Authorization"
                            End If
                            ' Each of these three settings is forced on or to Development, whether
                            ' or not it already existed. A missing entry is appended with the
                            ' matching type.
                            matchedProp = propList.Find(Function(x) x.Id = "UseSwaggerUI")
                            If matchedProp IsNot Nothing Then
                                matchedProp.Value = "1"
                            Else
                                Dim prop As New AGProperty With {
                                    .Id = "UseSwaggerUI",
                                    .Type = "Boolean",
                                    .Value = "1"
                                }
                                propList.Add(prop)
                            End If
                            matchedProp = propList.Find(Function(x) x.Id = "LogToFile")
                            If matchedProp IsNot Nothing Then
                                matchedProp.Value = "1"
                            Else
                                Dim prop As New AGProperty With {
                                    .Id = "LogToFile",
                                    .Type = "Boolean",
                                    .Value = "1"
                                }
                                propList.Add(prop)
                            End If
                            matchedProp = propList.Find(Function(x) x.Id = "Environment")
                            If matchedProp IsNot Nothing Then
                                matchedProp.Value = "Development"
                            Else
                                Dim prop As New AGProperty With {
                                    .Id = "Environment",
                                    .Type = "String",
                                    .Value = "Development"
                                }
                                propList.Add(prop)
                            End If
                        End If
                    End If
                    ' The theme colour renames must happen before the list is serialized below.
                    ' RenameProperty works on propList itself, and the group-colour names are
                    ' passed with "StartsWith" while the rest use "=".
                    If Me.m_UpgradeRequired And Me.m_AllowUpgrade And Me.m_SourceIntVer < 14 And Me.m_TargetIntVer >= 14 And Me.m_TargetPrdType = TargetProductType.Web Then
                        ' These changes apply to ASPNET V15.0 and later
                        ' To distinguish it from PHP and ASPNET, we must check if it is ASPNET V15.0
                        RenameProperty(propList, "UseCssFlip", "UseRtlCss", "=")
                        RenameProperty(propList, "ThemeRptGrpColor", "ThemeReportGroupBackgroundColor", "StartsWith")
                        RenameProperty(propList, "ThemeRptGrpTextColor", "ThemeReportGroupColor", "StartsWith")
                        RenameProperty(propList, "ThemeRptGrpSummaryColor", "ThemeReportGroupSummaryBackgroundColor", "StartsWith")
                        RenameProperty(propList, "ThemeRptGrpSummaryTextColor", "ThemeReportGroupSummaryColor", "StartsWith")
                        RenameProperty(propList, "ThemeRptPageSummaryColor", "ThemeReportPageSummaryBackgroundColor", "=")
                        RenameProperty(propList, "ThemeRptPageSummaryTextColor", "ThemeReportPageSummaryColor", "=")
                        RenameProperty(propList, "ThemeRptGrandSummaryColor", "ThemeReportGrandSummaryBackgroundColor", "=")
                        RenameProperty(propList, "ThemeRptGrandSummaryTextColor", "ThemeReportGrandSummaryColor", "=")
                        RenameProperty(propList, "ThemeTableBodyRowColor", "ThemeTableBodyBackgroundColor", "=")
                        RenameProperty(propList, "ThemeTableBodyRowTextColor", "ThemeTableBodyColor", "=")
                        RenameProperty(propList, "ThemeTableBodyAlternatingRowColor", "ThemeTableBodyStripedBackgroundColor", "=")
                        RenameProperty(propList, "ThemeTableBodyAlternatingRowTextColor", "ThemeTableBodyStripedColor", "=")
                        RenameProperty(propList, "ThemeTableHeaderBackColor", "ThemeTableHeaderBackgroundColor", "=")
                        RenameProperty(propList, "ThemeTableHeaderTextColor", "ThemeTableHeaderColor", "=")
                        RenameProperty(propList, "ThemeTableBodyHighlightRowColor", "ThemeTableBodyHoverBackgroundColor", "=")
                        RenameProperty(propList, "ThemeTableBodyHighlightRowTextColor", "ThemeTableBodyHoverColor", "=")
                        RenameProperty(propList, "ThemeTableBodySelectRowColor", "ThemeTableBodyActiveBackgroundColor", "=")
                        RenameProperty(propList, "ThemeTableBodySelectRowTextColor", "ThemeTableBodyActiveColor", "=")
                        RenameProperty(propList, "ThemeTableFooterBackColor", "ThemeTableFooterBackgroundColor", "=")
                        RenameProperty(propList, "ThemeTableFooterTextColor", "ThemeTableFooterColor", "=")
                        RenameProperty(propList, "ThemeGridPagerPanelBackColor", "ThemeGridPagerPanelBackgroundColor", "=")
                        RenameProperty(propList, "ThemeGridPagerPanelTextColor", "ThemeGridPagerPanelColor", "=")
                        ' This value is overwritten whatever it held before.
                        matchedProp = propList.Find(Function(x) x.Id = "MultiColumnGridClass")
                        If matchedProp IsNot Nothing Then
                            matchedProp.Value = "row-cols-md"
                        End If
                    End If
                    ' Writing the JSON back into the same CDATA node is the only way the list
                    ' edits above reach the document. Changes made to propList after this line
                    ' would be lost.
                    json = JsonConvert.SerializeObject(propList)
                    DirectCast(sectionNode.FirstChild, XmlCDataSection).Data = json
                End If
            Next

            ' Only database children are searched here, not linkdatabase. A field is marked when
            ' its table's TblName matches SecTbl and its FldName matches SecPasswdFld, and both
            ' comparisons ignore case under Option Compare Text.
            If CheckPasswordStrength = "1" Or GeneratePassword = "1" Then
                ' These changes apply to ASPNET V10.1 and later
                For Each dbNode As XmlNode In ProjNode.ChildNodes
                    If dbNode.Name.ToLower = "database" Then
                        For Each tableNode As XmlNode In dbNode.ChildNodes
                            If tableNode.Name.ToLower = "table" Then
                                If DirectCast(tableNode, XmlElement).GetAttribute("TblName") = strSecTbl Then
                                    For Each fldNode As XmlNode In tableNode.ChildNodes
                                        If fldNode.Name.ToLower = "field" Then
                                            If DirectCast(fldNode, XmlElement).GetAttribute("FldName") = strSecPasswdFld Then
                                                ' Each flag is set independently, so a field can
                                                ' receive one or both attributes.
                                                If CheckPasswordStrength = "1" Then
                                                    DirectCast(fldNode, XmlElement).SetAttribute("FldCheckPasswordStrength", "1")
                                                End If
                                                If GeneratePassword = "1" Then
                                                    DirectCast(fldNode, XmlElement).SetAttribute("FldGeneratePassword", "1")
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    End If
                Next
            End If

            If Me.m_UpgradeRequired And Me.m_AllowUpgrade And Me.m_SourceIntVer < 10 And Me.m_TargetIntVer >= 10 And (Me.m_TargetPrdType = TargetProductType.Web Or Me.m_TargetPrdType = TargetProductType.Report) Then
                ' This and the next block require the target product type to be 1 or 2, in
                ' addition to the upgrade flags.
                Dim strLoginOption As String = String.Empty
                'These changes apply to ASPNET V10.1 and later
                strLoginOption = ProjNode.GetAttribute("LoginOption")
                If Not String.IsNullOrEmpty(strLoginOption) Then
                    ' String.Contains is case-sensitive. Any value containing "AUTO" collapses to
                    ' exactly "AUTO", and any other non-empty value is cleared to empty. A missing
                    ' attribute stays missing.
                    If strLoginOption.Contains("AUTO") Then
                        strLoginOption = "AUTO"
                    Else
                        strLoginOption = String.Empty
                    End If
                    ProjNode.SetAttribute("LoginOption", strLoginOption)
                End If
            End If

            If Me.m_UpgradeRequired And Me.m_AllowUpgrade And Me.m_SourceIntVer < 11 And Me.m_TargetIntVer >= 11 And (Me.m_TargetPrdType = TargetProductType.Web Or Me.m_TargetPrdType = TargetProductType.Report) Then
                ' Only the path prefix is replaced, so a trailing part such as an extension is
                ' kept. String.Replace here matches case exactly.
                Dim scripts As String = String.Empty
                ' Replaces bower_components/bootstrap-colorpicker/dist/js/bootstrap-colorpicker with plugins/colorpicker/bootstrap-colorpicker
                scripts = ProjNode.GetAttribute("JavaScripts")
                If Not String.IsNullOrEmpty(scripts) Then
                    ' Change value of JavaScripts attribute at project level
                    scripts = scripts.Replace("bower_components/bootstrap-colorpicker/dist/js/bootstrap-colorpicker", "plugins/colorpicker/bootstrap-colorpicker")
                    ProjNode.SetAttribute("JavaScripts", scripts)
                End If
                ' Replaces bower_components/bootstrap-colorpicker/dist/css/bootstrap-colorpicker with plugins/colorpicker/bootstrap-colorpicker
                scripts = ProjNode.GetAttribute("StyleSheets")
                If Not String.IsNullOrEmpty(scripts) Then
                    ' Change value of StyleSheets attribute at project level
                    scripts = scripts.Replace("bower_components/bootstrap-colorpicker/dist/css/bootstrap-colorpicker", "plugins/colorpicker/bootstrap-colorpicker")
                    ProjNode.SetAttribute("StyleSheets", scripts)
                End If
            End If

            ' There are no upgrade-flag checks here, so this runs on any PHP conversion across
            ' version 13.
            If Me.m_SourceIntVer < 13 And Me.m_TargetIntVer >= 13 And Me.m_TargetProduct = "PHP" Then
                ' This change applies to PHP V16 and later. Remove extension .php of StartPage if it is not a view page
                Dim StartPage As String = ProjNode.GetAttribute("StartPage")
                If Not String.IsNullOrEmpty(StartPage) Then
                    ' The query string is cut before the extension test. For example,
                    ' "list.php?cmd=reset" is tested as "list.php", but the shortened value is
                    ' written back only if the page is confirmed below.
                    If StartPage.Contains("?") Then
                        StartPage = StartPage.Substring(0, StartPage.IndexOf("?"))
                    End If
                    ' The comparison is explicitly case-insensitive, so ".PHP" also qualifies.
                    If StartPage.EndsWith(".php", StringComparison.InvariantCultureIgnoreCase) Then
                        Dim fIsViewPage As Boolean = False
                        For Each dbNode As XmlNode In ProjNode.ChildNodes
                            If dbNode.Name.ToLower = "database" Then
                                For Each tableNode As XmlNode In dbNode.ChildNodes
                                    If tableNode.Name.ToLower = "table" Then
                                        ' The page is confirmed by a table whose TblName equals
                                        ' the trimmed StartPage and whose IncludeFiles is "1".
                                        If DirectCast(tableNode, XmlElement).GetAttribute("TblName") = StartPage AndAlso
                                            DirectCast(tableNode, XmlElement).GetAttribute("IncludeFiles") = "1" Then
                                            fIsViewPage = True
                                            ' Exit For leaves only the table loop, but the flag is
                                            ' already set, so the outer database loop finding
                                            ' nothing more changes nothing.
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        Next
                        If fIsViewPage Then
                            ' Removes the 4 characters of ".php", so "list.php" becomes "list".
                            StartPage = StartPage.Substring(0, StartPage.Length - 4)
                            ProjNode.SetAttribute("StartPage", StartPage)
                        End If
                    End If
                End If
            End If

            If Me.m_SourceIntVer < 13 And Me.m_TargetIntVer >= 13 And Me.m_TargetProduct = "ASPX" Then
                ' This change applies to ASPNET V16.1 and later
                ' If SecureSMTP SSL is selected, change the SmtpSecureOption attribute value from SSL to SslOnConnect
                Dim SmtpSecureOption As String = ProjNode.GetAttribute("SmtpSecureOption")
                ' Only "SSL", in any case, becomes SslOnConnect. Every other value, including a
                ' missing attribute, is rewritten as "None".
                If SmtpSecureOption = "SSL" Then
                    SmtpSecureOption = "SslOnConnect"
                Else
                    SmtpSecureOption = "None"
                End If
                ProjNode.SetAttribute("SmtpSecureOption", SmtpSecureOption)
            End If

            ' Remove unused tag <Locale> in an .xpjs5 project
            If Me.m_SourceIntVer < 14 And Me.m_TargetIntVer >= 14 And Me.m_TargetPrdType = TargetProductType.Web Then
                ' These changes apply to ASPNET V15.0 and later
                ' To distinguish it from PHP and ASPNET, we must check if it is ASPNET V15.0
                ' The matches are copied into a List first, so the removals do not end the walk.
                For Each lNode As XmlNode In ProjNode.SelectNodes("Locale").Cast(Of XmlNode)().ToList()
                    ProjNode.RemoveChild(lNode)
                Next
            End If
        End Sub
    End Class 'Converter
End Namespace

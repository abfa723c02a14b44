Imports System.IO
Imports Xunit

''' <summary>Source and target setup: product, type, language, internal version and upgrade flags.</summary>
Public Class SetupTests
    ' Job 1: PHP 9.0 to 16.0 crosses internal version 8 (PHP major - 3): UseMysqlt moves to UseADOdb.
    <Fact>
    Public Sub UpgradeAppliesCrossedVersionSteps()
        Dim oConverter As New pelleno.DraraRel.Converter()
        Dim sFile = WriteProject("<Project Product=""PHPMaker"" Version=""9.0"" UseMysqlt=""1""/>", "xml")
        Assert.Equal(Path.ChangeExtension(sFile, "pmp"), oConverter.ConvertProject(sFile, "PHP", "16.0"))
        Dim oDoc As New Xml.XmlDocument()
        oDoc.Load(Path.ChangeExtension(sFile, "pmp"))
        Dim oRoot = oDoc.DocumentElement
        Assert.Equal("PHPMaker", oRoot.GetAttribute("Product"))
        Assert.Equal("16.0", oRoot.GetAttribute("Version"))
        Assert.Equal("1", oRoot.GetAttribute("UseADOdb"))
        Assert.False(oRoot.HasAttribute("UseMysqlt"))
    End Sub

    ' Report type (2) and PHR's internal version (major - 4): PHR 8 to 12 crosses 5 and 8.
    <Fact>
    Public Sub ReportProductStepsFollowTypeAndVersion()
        Dim oRoot = Convert("<Project Product=""PHPReportMaker"" Version=""8.0"" FilterPanelOption=""3"" UseMysqlt=""1""/>", "prp", "PHR", "12.0").DocumentElement
        Assert.Equal("1", oRoot.GetAttribute("SearchPanelCollapsed"))
        Assert.Equal("1", oRoot.GetAttribute("UseADOdb"))
    End Sub

    ' ASPX's internal version is major - 6, so V14.3 is 8; the product is found by the file's
    ' extension where the root names no known product.
    <Fact>
    Public Sub AspxVersionEightStartsAt14()
        Dim sXml = "<Project Version=""{0}"" StartPage=""Home.cshtml""/>"
        Assert.Equal("Home", Convert(String.Format(sXml, "13.0"), "agx", "ASPX", "14.3").DocumentElement.GetAttribute("StartPage"))
        Assert.Equal("Home.cshtml", Convert(String.Format(sXml, "14.0"), "agx", "ASPX", "14.3").DocumentElement.GetAttribute("StartPage"))
    End Sub

    ' m_AllowUpgrade holds for a same-version conversion and not for a downgrade.
    <Fact>
    Public Sub AllowUpgradeExcludesOlderTarget()
        Dim sXml = "<Project Product=""PHPMaker"" Version=""{0}"" LocaljQueryFiles=""1""/>"
        Assert.Equal("1", Convert(String.Format(sXml, "16.0"), "pmp", "PHP", "16.0").DocumentElement.GetAttribute("LocalYUIjQueryFiles"))
        Assert.False(Convert(String.Format(sXml, "17.0"), "pmp", "PHP", "16.0").DocumentElement.HasAttribute("LocalYUIjQueryFiles"))
    End Sub

    ' Job 7: a root other than Project, or a file that cannot be read, gives "" and the reason.
    <Fact>
    Public Sub InvalidOrMissingFileFails()
        Dim oConverter As New pelleno.DraraRel.Converter()
        Assert.Equal("", oConverter.ConvertProject(WriteProject("<Other/>", "pmp"), "PHP", "16.0"))
        Assert.Equal("Invalid Project File!", oConverter.ErrorMessage)
        Assert.Equal("", oConverter.ConvertProject(Path.Combine(Path.GetTempPath(), "missing.pmp"), "PHP", "16.0"))
        Assert.StartsWith("Load Project File failed", oConverter.ErrorMessage)
    End Sub

    ' Job 1: steps that remove entries while walking the extensions still visit every entry:
    ' ASPX v8 (WebImageResize before FCKeditorFileManager), web v11 (HorizontalMenu before
    ' PHPExcel); a v14 Preview table without PreviewRow gets popover.
    <Fact>
    Public Sub ExtensionStepsVisitEveryEntry()
        Dim oDoc = Convert("<Project Version=""13.0""><Extension Name=""WebImageResize""/><Extension Name=""FCKeditorFileManager""/><Extension Name=""WebImageResize""/></Project>", "agx", "ASPX", "14.3")
        Assert.Equal(0, oDoc.SelectNodes("//Extension[@Name='WebImageResize']").Count)
        Assert.Equal(1, oDoc.SelectNodes("//Extension[@Name='FileManager']").Count)
        oDoc = Convert("<Project Product=""PHPMaker"" Version=""13.0""><Extension Name=""HorizontalMenu""/><Extension Name=""PHPExcel""/></Project>", "pmp", "PHP", "14.0")
        Assert.Equal("PhpSpreadsheet", CType(oDoc.SelectSingleNode("//Extension"), Xml.XmlElement).GetAttribute("Name"))
        oDoc = Convert("<Project Product=""PHPMaker"" Version=""16.0""><Extension Name=""Preview"" XmlFile=""preview.xml""><ExtProject><ExtDatabase><ExtTable><Properties><![CDATA[[]]]></Properties></ExtTable></ExtDatabase></ExtProject></Extension></Project>", "pmp", "PHP", "17.0")
        Assert.Contains("""popover""", oDoc.SelectSingleNode("//ExtTable/Properties").InnerText)
    End Sub

    ' Job 1: the v12 chart step with an empty chart type, and the removal of charts and tables
    ' (RemoveUnsupportedReports) whose names hold an apostrophe.
    <Fact>
    Public Sub ChartStepHandlesEmptyTypeAndApostrophes()
        Dim oDoc = Convert("<Project Product=""PHPMaker"" Version=""14.0"" RemoveUnsupportedReports=""1""><Database>" &
            "<Table TblName=""Bob's"" TblLoaded=""1""><Chart ChartName=""Bob's chart"" ChartType=""5000""/></Table>" &
            "<Table TblName=""t"" TblLoaded=""1""><Chart ChartName=""c"" ChartType=""""/></Table></Database></Project>", "pmp", "PHP", "15.0")
        Assert.Equal(0, oDoc.SelectNodes("//Table[@TblName=""Bob's""]").Count)
    End Sub

    ' Job 1: ASRX v5 merges VB chart bodies into a VB Chart_Rendering whatever script comes last;
    ' a report v10 step and the event passes meet script elements with no text.
    <Fact>
    Public Sub ReportScriptStepsKeepLanguageAndEmptyTemplate()
        Dim oDoc = Convert("<Project Version=""9.0""><Database><Table TblName=""t""/></Database>" &
            "<CustomScript ScriptType=""Server"" ScriptCodeType=""Table"" ScriptName=""Chart_Rendering"" ScriptL1Key=""t"" ScriptLanguage=""VB""><![CDATA[Public Sub Chart_Rendering(chart As crChart)" & vbLf & "x = 1" & vbLf & "End Sub]]></CustomScript>" &
            "<CustomScript ScriptType=""Client"" ScriptCodeType=""Global"" ScriptName=""Global Code""><![CDATA[]]></CustomScript></Project>", "nrp", "ASRX", "10.0")
        Dim oScript = CType(oDoc.SelectSingleNode("//CustomScript[@ScriptName='Chart_Rendering']"), Xml.XmlElement)
        Assert.Equal("VB", oScript.GetAttribute("ScriptLanguage"))
        Assert.StartsWith("' Chart Rendering event", oScript.InnerText)
        Convert("<Project Product=""PHPReportMaker"" Version=""13.0""><CustomScript ScriptType=""Template"" ScriptCodeType=""Table"" ScriptName=""CustomTemplate"" ScriptCtrlID=""dashboard""/></Project>", "prp", "PHR", "14.0")
        Convert("<Project Product=""PHPMaker"" Version=""9.0""><CustomScript ScriptType=""Client"" ScriptCodeType=""Global"" ScriptName=""Client Code""/></Project>", "pmp", "PHP", "16.0")
    End Sub

    ' Job 1: the ASP.NET version 10 and 11 framework steps run only across those versions.
    <Fact>
    Public Sub FrameworkStepsRunOnlyAcrossTheirVersions()
        Dim oDoc = Convert("<Project Product=""ASPNETMaker"" Version=""30.0""><Properties><![CDATA[[{""Id"":""TargetFramework"",""Value"":""net8.0""}]]]></Properties></Project>", "agx", "ASPX", "31.0")
        Assert.Contains("""net8.0""", oDoc.SelectSingleNode("//Properties").InnerText)
    End Sub
End Class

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
End Class

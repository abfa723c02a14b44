' These tests drive whole conversions, either through a Converter's ConvertProject or through the
' Convert helper, and check the written project's attributes. Each fact gives the source XML, the
' source file's extension, and the target product code and version. Tests that need host settings
' write registry values under the target's internal name and version first. They clear those
' values in a Finally block, so later tests never see them. The culture test restores the thread's
' culture the same way.
Imports System.IO
Imports Xunit

''' <summary>Product type, language, DBAPP and host-setting conversions, as the host runs them.</summary>
Public Class JobTests
    ' Job 2: web to report; a non-custom REPORT table becomes a summary report.
    <Fact>
    Public Sub WebToReportMakesSummaryReports()
        ' PHP to PHR: GetProductType gives Web for PHP and Report for PHR, so the web-to-report
        ' steps run on this crosstab REPORT table.
        Dim oDoc = Convert("<Project Product=""PHPMaker"" Version=""16.0""><Database><Table TblName=""r"" TblType=""REPORT"" TblReportType=""crosstab""/></Database></Project>", "pmp", "PHR", "12.0")
        ' The root's Product attribute takes the target's internal name, which LoadTargetProduct
        ' reads from m_ProdVer.
        Assert.Equal("PHPReportMaker", oDoc.DocumentElement.GetAttribute("Product"))
        Assert.Equal("summary", CType(oDoc.SelectSingleNode("//Table"), Xml.XmlElement).GetAttribute("TblReportType"))
    End Sub

    ' Jobs 3, 6 and 8: PHP to ASP.NET with the host's Template, extension folder and code base.
    <Fact>
    Public Sub LanguageConversionUsesHostSettings()
        ' The code base file's folder also serves as the extension source folder, so kept.xml can
        ' be placed beside it.
        Dim sDir = Path.GetDirectoryName(WriteProject("<CodeBase><Code ScriptType=""Server"" CodeType=""addon"" Name=""Global Code"" Language=""C#""><![CDATA[// base]]></Code></CodeBase>", "xml"))
        ' Only kept.xml is written, not gone.xml, and the Extension count checked below is 1, so
        ' the extension whose file is absent from that folder is expected to be dropped.
        File.WriteAllText(Path.Combine(sDir, "kept.xml"), "<Extension/>")
        ' The key "ASPNETMaker\17.0" pairs the target's internal name with the target version, the
        ' key the converter reads host settings from.
        SetRegistry("ASPNETMaker\17.0", "Settings\Project", "Template", "web.zip")
        SetRegistry("ASPNETMaker\17.0", "Settings\General", "CodeBase", Path.Combine(sDir, "project.xml"))
        SetRegistry("ASPNETMaker\17.0", "Extensions", "SourceFolder", sDir)
        Try
            Dim oConverter As New pelleno.DraraRel.Converter()
            ' A Converter instance is used here rather than Convert, because the public helpers
            ' are queried afterwards on that same instance.
            Dim sOutFile = oConverter.ConvertProject(WriteProject(
                "<Project Product=""PHPMaker"" Version=""16.0""><Database DBType=""MySQL"" DBName=""shop"" DBHost=""db1"" DBUID=""u"" DBPwd=""p"" DBConnectionMethod=""DIRECT""/>" &
                "<Extension Name=""Kept"" XmlFile=""kept.xml""/><Extension Name=""Gone"" XmlFile=""gone.xml""/><Menu MenuUrl=""orders.php""/>" &
                "<CustomScript ScriptType=""Server"" ScriptCodeType=""addon"" ScriptName=""Global Code"" ScriptL1Key=""""><![CDATA[echo 1;]]></CustomScript><CustomScript ScriptType=""Client"" ScriptName=""Client Code""/></Project>", "pmp"), "ASPX", "17.0")
            Dim oDoc As New Xml.XmlDocument()
            oDoc.Load(sOutFile)
            Assert.Equal("web.zip", oDoc.DocumentElement.GetAttribute("Template"))
            ' The connection string is built from DBHost, DBName, DBUID and DBPwd; no Port part
            ' appears because the source sets no DBPort.
            Assert.Equal("Server=db1;Database=shop;Uid=u;Pwd=p", CType(oDoc.SelectSingleNode("//Database"), Xml.XmlElement).GetAttribute("DBConnstr"))
            ' The menu URL "orders.php" loses its PHP file extension in the ASP.NET project.
            Assert.Equal("orders", CType(oDoc.SelectSingleNode("//Menu"), Xml.XmlElement).GetAttribute("MenuUrl"))
            Assert.Equal("Kept", CType(oDoc.SelectSingleNode("//Extension"), Xml.XmlElement).GetAttribute("Name"))
            Assert.Equal(1, oDoc.SelectNodes("//Extension").Count)
            Dim oScript = CType(oDoc.SelectSingleNode("//CustomScript"), Xml.XmlElement)
            Assert.Equal("C#", oScript.GetAttribute("ScriptLanguage"))
            Assert.Equal("// base//*** (Start original codes)" & vbLf & "//*** echo 1;" & vbLf & "//*** (End original codes)" & vbLf, oScript.InnerText)
            ' Job 8: the public helpers answer for the last target (C#, slash comments).
            Assert.Equal("// base", oConverter.LoadCodeBase("server", "ADDON", "global code"))
            ' CommentCodes uses slash comments because the last target was C#.
            Assert.StartsWith("//*** (Start original codes)", oConverter.CommentCodes("x"))
        Finally
            ClearRegistry("ASPNETMaker\17.0")
        End Try
    End Sub

    ' Job 6: ASR from major version 1, an invalid date format becomes the host's DefaultDateFormat.
    <Fact>
    Public Sub DefaultDateFormatFromHost()
        ' ASR 1.0 to 2.0 is the ASR-to-ASR case from major version 1. The field's FldDtFormat
        ' therefore goes through the same rule as the project's DefaultDateFormat, so both are
        ' expected to read 9.
        SetRegistry("ASPReportMaker\2.0", "Settings\Project", "DefaultDateFormat", "9")
        Try
            Dim oDoc = Convert("<Project Product=""ASPReportMaker"" Version=""1.0"" DefaultDateFormat=""8""><Database><Table TblName=""t""><Field FldName=""d"" FldType=""135"" FldDtFormat=""8""/></Table></Database></Project>", "arp", "ASR", "2.0")
            Assert.Equal("9", oDoc.DocumentElement.GetAttribute("DefaultDateFormat"))
            Assert.Equal("9", CType(oDoc.SelectSingleNode("//Field"), Xml.XmlElement).GetAttribute("FldDtFormat"))
        Finally
            ClearRegistry("ASPReportMaker\2.0")
        End Try
    End Sub

    ' Job 4: to DBAPP, reports, custom views, link tables, lookup databases, extensions and scripts go.
    <Fact>
    Public Sub DbAppDropsWhatItCannotGenerate()
        ' The DBAPP internal version is its own major, so target 3.0 gives 3, which also opens the
        ' version-3 DBAPP steps.
        Dim oDoc = Convert("<Project Product=""PHPMaker"" Version=""16.0"" AutoBrowseURL=""x""><Database DBType=""MySQL"" DBConnectionMethod=""DIRECT""><Table TblName=""t"" TblType=""TABLE""/><Table TblName=""r"" TblType=""REPORT""/><Table TblName=""v"" TblType=""CUSTOMVIEW""/><Table TblName=""l"" TblType=""LINKTABLE""/></Database>" &
                           "<LinkDatabase DBID=""lk""/><Extension Name=""e""/><CustomScript ScriptType=""Client""><![CDATA[x]]></CustomScript></Project>", "pmp", "DBAPP", "3.0")
        Assert.Equal("t", CType(oDoc.SelectSingleNode("//Table"), Xml.XmlElement).GetAttribute("TblName"))
        ' Only the plain TABLE is left; the REPORT, CUSTOMVIEW and LINKTABLE tables are removed.
        Assert.Equal(1, oDoc.SelectNodes("//Table").Count)
        Assert.Equal(0, oDoc.SelectNodes("/Project/LinkDatabase | /Project/Extension | /Project/CustomScript").Count)
        ' GetAttribute returns "" for an absent attribute too, so this holds whether AutoBrowseURL
        ' is emptied or removed.
        Assert.Equal("", oDoc.DocumentElement.GetAttribute("AutoBrowseURL"))
    End Sub

    ' Job 3: a PostgreSQL connection is split into the discrete fields for PHP and rebuilt from them leaving PHP.
    <Fact>
    Public Sub PostgreSqlConnectionToAndFromPhp()
        ' ASPX to PHP: the connection string is split into DBHost, DBPort, DBName, DBUID and DBPwd
        ' with method DIRECT, and the last joined value shows DBConnstr left empty.
        Dim oDb = CType(Convert("<Project Product=""ASPNETMaker"" Version=""16.0""><Database DBType=""PostgreSQL"" DBConnstr=""Server=db1;Port=5432;Database=shop;Uid=u;Pwd=p""/></Project>", "agx", "PHP", "17.0").SelectSingleNode("//Database"), Xml.XmlElement)
        Assert.Equal("DIRECT|db1|5432|shop|u|p|", String.Join("|", {"DBConnectionMethod", "DBHost", "DBPort", "DBName", "DBUID", "DBPwd", "DBConnstr"}.Select(Function(a) oDb.GetAttribute(a))))
        oDb = CType(Convert("<Project Product=""PHPMaker"" Version=""16.0""><Database DBType=""PostgreSQL"" DBConnectionMethod=""DIRECT"" DBHost=""db1"" DBPort=""5432"" DBName=""shop"" DBUID=""u"" DBPwd=""p""/></Project>", "pmp", "ASPX", "17.0").SelectSingleNode("//Database"), Xml.XmlElement)
        ' Port now appears in the rebuilt string because DBPort is set.
        Assert.Equal("Server=db1;Port=5432;Database=shop;Uid=u;Pwd=p", oDb.GetAttribute("DBConnstr"))
    End Sub

    ' Job 1: the version 11 BodySize is written with a point on a comma-decimal machine.
    <Fact>
    Public Sub BodySizeKeepsDecimalPoint()
        ' The culture is saved so the Finally block can restore it for other tests.
        Dim oCulture = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE writes decimals with a comma, so the expected "0.875" shows the value is formatted
        ' independently of culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' PHP 13 to 14 is internal version 10 to 11 (major minus 3), which crosses the version
            ' 11 step.
            Assert.Equal("0.875", Convert("<Project Product=""PHPMaker"" Version=""13.0"" BodySize=""14""><Database/></Project>", "pmp", "PHP", "14.0").DocumentElement.GetAttribute("BodySize"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = oCulture
        End Try
    End Sub

    ' Job 1: across versions 11 and 14 the map view template keeps its cleared key and gets the scoped id.
    <Fact>
    Public Sub MapViewTemplateKeyStaysCleared()
        ' PHP 13 to 17 is internal 10 to 14, so both the version 11 and version 14 steps touch
        ' this template.
        Dim oDoc = Convert("<Project Product=""PHPMaker"" Version=""13.0""><Database><Table TblName=""t"" TblType=""TABLE"" TblLoaded=""1""><Field FldName=""loc"" FldType=""200"" FldViewTemplate='{""id"":""GoogleMaps"",""apikey"":""YOUR_GOOGLE_MAPS_API_KEY""}'/></Table></Database></Project>", "pmp", "PHP", "17.0")
        ' The id becomes the scoped name, a matching name key is added, and the placeholder apikey
        ' stays cleared.
        Assert.Equal("{""id"":""@phpmaker/googlemaps"",""apikey"":"""",""name"":""@phpmaker/googlemaps""}", CType(oDoc.SelectSingleNode("//Field"), Xml.XmlElement).GetAttribute("FldViewTemplate"))
    End Sub

    ' Job 4: converting a DBAPP 3 project again keeps its UploadPath.
    <Fact>
    Public Sub DbAppReconvertKeepsUploadPath()
        ' Same product and version: no ServerFileFolder setting exists, so ConvertFieldUploadPath
        ' and the project step copy nothing, and UploadPath keeps "files/".
        Assert.Equal("files/", Convert("<Project Product=""DBAppMaker"" Version=""3.0"" UploadPath=""files/""><Database/></Project>", "amp", "DBAPP", "3.0").DocumentElement.GetAttribute("UploadPath"))
    End Sub

    ' Job 1: script renames keep identifiers that end in a renamed member, and convert a PHP
    ' block spanning lines as server code.
    <Fact>
    Public Sub ScriptUpgradeRenames()
        ' The local names sFldName and sTableCaption end in the renamed members. The expected text
        ' shows only the member after the dot is renamed.
        Dim sScripts = "<CustomScript ScriptType=""Server"" ScriptName=""a""><![CDATA[string sFldName = f.FldName;]]></CustomScript>" &
                       "<CustomScript ScriptType=""Client"" ScriptName=""b""><![CDATA[var sTableCaption = t.TableCaption;]]></CustomScript></Project>"
        ' ASPX 15 to 16 is internal 9 to 10 (major minus 6).
        Dim oDoc = Convert("<Project Product=""ASPNETMaker"" Version=""15.0""><Database/>" & sScripts, "agx", "ASPX", "16.0")
        Assert.Equal("string sFldName = f.Name;", oDoc.SelectSingleNode("//CustomScript[@ScriptName='a']").InnerText)
        Assert.Equal("var sTableCaption = t.Caption;", oDoc.SelectSingleNode("//CustomScript[@ScriptName='b']").InnerText)
        ' ASRX 14 to 15 is internal 9 to 10 (major minus 5), and the same renames are expected for
        ' the report product.
        oDoc = Convert("<Project Product=""ASPNETReportMaker"" Version=""14.0""><Database/>" & sScripts, "nrp", "ASRX", "15.0")
        Assert.Equal("string sFldName = f.Name;", oDoc.SelectSingleNode("//CustomScript[@ScriptName='a']").InnerText)
        Assert.Equal("var sTableCaption = t.Caption;", oDoc.SelectSingleNode("//CustomScript[@ScriptName='b']").InnerText)
        ' PHP 13 to 14 crosses internal version 11. The PHP block inside this client script spans
        ' lines and is converted as server code, so EW_ROOT becomes ROOT.
        oDoc = Convert("<Project Product=""PHPMaker"" Version=""13.0""><Database/><CustomScript ScriptType=""Client""><![CDATA[var p = ""<?php" & vbLf & "echo EW_ROOT;" & vbLf & "?>"";]]></CustomScript></Project>", "pmp", "PHP", "14.0")
        Assert.Equal("var p = ""<?php" & vbLf & "echo ROOT;" & vbLf & "?>"";", oDoc.SelectSingleNode("//CustomScript").InnerText)
    End Sub
End Class

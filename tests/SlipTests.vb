Imports Microsoft.Win32
Imports Xunit

Public Class SlipTests
    ' Job 8: the .NET row lines up with the Trim column; RTrim has no .NET counterpart.
    <Fact>
    Public Sub FldStrFuncTrimColumn()
        Dim oConverter As New pelleno.DraraRel.Converter()
        Assert.Equal(".Trim()", oConverter.ConvertFldStrFunc("Trim", 1, 3))
        Assert.Equal("", oConverter.ConvertFldStrFunc("rawurlencode", 2, 3))
        Assert.Equal("", oConverter.ConvertFldStrFunc("RTrim", 1, 3))
    End Sub

    ' Job 6: Table and Field defaults from the registry land on the tables and their fields.
    <Fact>
    Public Sub RegistryDefaultsReachTablesAndFields()
        Dim sKey As String = "Software\PHPReportMaker\12.9"
        ' A Settings\Database key must exist too: the table pass sits inside the Database one.
        Registry.CurrentUser.CreateSubKey(sKey & "\Settings\Database").SetValue("DBCharset", "utf8")
        Registry.CurrentUser.CreateSubKey(sKey & "\Settings\Table").SetValue("TblRecPerPage", "25")
        Registry.CurrentUser.CreateSubKey(sKey & "\Settings\Field").SetValue("FldColumnWidth", "40")
        Try
            Dim oDoc = Convert("<Project Product=""PHPMaker"" Version=""15.0""><Database><Table TblName=""t"" TblType=""TABLE""><Field FldName=""f"" FldType=""3""/></Table></Database></Project>", "pmp", "PHR", "12.9")
            Dim oTable = CType(oDoc.SelectSingleNode("/Project/Database/Table[@TblName='t']"), Xml.XmlElement)
            Assert.Equal("25", oTable.GetAttribute("TblRecPerPage"))
            Assert.Equal("40", CType(oTable.SelectSingleNode("Field"), Xml.XmlElement).GetAttribute("FldColumnWidth"))
        Finally
            Registry.CurrentUser.DeleteSubKeyTree(sKey)
        End Try
    End Sub

    ' Job 3: to ASP.NET, extension table names under ExtProject/ExtDatabase are cut at the first dot.
    <Fact>
    Public Sub ExtTableNameCutForAspNet()
        ' The extension survives only if its XmlFile is found in the registered SourceFolder.
        Dim sKey As String = "Software\ASPNETMaker\16.9"
        Dim sDir As String = IO.Path.GetDirectoryName(WriteProject("", "xml"))
        IO.File.WriteAllText(sDir & "\x.xml", "")
        Registry.CurrentUser.CreateSubKey(sKey & "\Extensions").SetValue("SourceFolder", sDir)
        Try
            Dim oDoc = Convert("<Project Product=""PHPMaker"" Version=""16.0""><Database/><Extension Name=""x"" XmlFile=""x.xml""><ExtProject><ExtDatabase><ExtTable TblName=""a.b""/></ExtDatabase></ExtProject></Extension></Project>", "pmp", "ASPX", "16.9")
            Assert.Equal("a", CType(oDoc.SelectSingleNode("//ExtTable"), Xml.XmlElement).GetAttribute("TblName"))
        Finally
            Registry.CurrentUser.DeleteSubKeyTree(sKey)
        End Try
    End Sub

    ' Job 1: the ASRX version 10 step rewrites the Cell_Rendered header once, keeping one ")".
    <Fact>
    Public Sub CellRenderedHeaderKeepsOneParen()
        Dim sScript = "void Cell_Rendered(ReportField Field, object CurrentValue, ref string ViewValue, Dictionary<string, string> ViewAttrs, Dictionary<string, string> CellAttrs, ref string HrefValue, Dictionary<string, string> LinkAttrs) {}"
        Dim oDoc = Convert("<Project Product=""ASPNETReportMaker"" Version=""14.0""><Database/><CustomScript ScriptType=""Server"" ScriptCodeType=""Global"" ScriptName=""Cell_Rendered""><![CDATA[" & sScript & "]]></CustomScript></Project>", "nrp", "ASRX", "15.0")
        Assert.EndsWith("ref object HrefValue, Attributes LinkAttrs) {}", oDoc.SelectSingleNode("//CustomScript").InnerText)
    End Sub
End Class

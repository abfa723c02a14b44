Imports System.Xml
Imports Xunit

Public Class AttributeTests
    Private Const Tbl As String = "<Database DBType=""MySQL"" DBConnectionMethod=""DIRECT""><Table TblName=""t"" TblSecurity=""0,Admins,1,2;1,Users,3,4""><Field FldName=""Country"" FldType=""200""/><Field FldName=""City"" FldType=""200"" FldSelectOnChange=""Country""/></Table></Database></Project>"

    Private Function Country(oDoc As XmlDocument) As XmlElement
        Return CType(oDoc.SelectSingleNode("//Field[@FldName='Country']"), XmlElement)
    End Function

    ' Scope: "ASPX_3.0" covers a property new to the project (PHP source) but not one an ASPX 6.0 source had.
    <Fact>
    Public Sub VersionedScopeCoversNewPropertiesOnly()
        Dim oDoc = Convert("<Project Product=""PHPMaker"" Version=""3.0"">" & Tbl, "pmp", "ASPX", "11.0")
        Assert.Equal("City", Country(oDoc).GetAttribute("FldParentSelect"))
        Assert.False(oDoc.DocumentElement.HasAttribute("SetLocale"))
        oDoc = Convert("<Project Product=""ASPNETMaker"" Version=""6.0"">" & Tbl, "agx", "ASPX", "11.0")
        Assert.False(Country(oDoc).HasAttribute("FldParentSelect"))
    End Sub

    ' Override flag: PropertyOverride rewrites the old values.
    <Fact>
    Public Sub OverrideConvertsOldValues()
        Dim oDoc = Convert("<Project Product=""ASPNETMaker"" Version=""6.0"" SessTimeOut=""0"">" & Tbl, "agx", "ASPX", "11.0")
        Assert.Equal("20", oDoc.DocumentElement.GetAttribute("SessTimeOut"))
        Assert.Equal("0,""Default"",1;1,Users,3", oDoc.SelectSingleNode("//Table").Attributes("TblSecurity").Value)
    End Sub

    ' No override flag: a missing attribute takes the default, a present one is kept.
    <Fact>
    Public Sub DefaultFillsMissingAttributeOnly()
        Assert.True(Convert("<Project Product=""ASPNETMaker"" Version=""6.0"">" & Tbl, "agx", "ASPX", "11.0").DocumentElement.HasAttribute("BodySize"))
        Assert.Equal("12", Convert("<Project Product=""ASPNETMaker"" Version=""6.0"" BodySize=""12"">" & Tbl, "agx", "ASPX", "11.0").DocumentElement.GetAttribute("BodySize"))
    End Sub

    ' With a related project converted first, the main root still gets the project-level specs.
    <Fact>
    Public Sub RootConvertedAfterRelatedProject()
        Dim sRelated = WriteProject("<Project Product=""ASPNETReportMaker"" Version=""12.0""><Database/></Project>", "nrp")
        Dim oDoc = Convert("<Project Product=""ASPNETMaker"" Version=""19.0"" SessTimeOut=""0"" ImportReportProject=""1"" AppRelatedProject=""" & sRelated & """><Database/></Project>", "agx", "ASPX", "20.0")
        Assert.Equal("20", oDoc.DocumentElement.GetAttribute("SessTimeOut"))
    End Sub
End Class

Imports Xunit

Public Class RelatedProjectTests
    ' Job 5: the report's tables, lookup database and script are merged; the clashing report is
    ' renamed with its references and its menu item, a lookup database whose DBID clashes comes
    ' in under a new one that its tables follow, one already held is not added again, and a menu
    ' item of a table not merged is hidden.
    <Fact>
    Public Sub ImportMergesRelatedReportProject()
        Dim sReport = WriteProject("<Project Product=""PHPReportMaker"" Version=""16.0"" ProjID=""{R}""><Database>" &
            "<Table TblName=""Sales"" TblType=""REPORT"" TblLoaded=""1"" TblGen=""1""/>" &
            "<Table TblName=""Detail"" TblType=""REPORT"" TblLoaded=""1"" TblGen=""1""><Chart ChartDrillTable=""Sales""/></Table></Database>" &
            "<LinkDatabase DBID=""L"" DBName=""b""><Table TblName=""lk"" LinkDBID=""L""/></LinkDatabase><LinkDatabase DBID=""M""/><CustomScript ScriptType=""Server"" ScriptL1Key=""Sales""><![CDATA[x]]></CustomScript></Project>", "prp")
        Dim oDoc = Convert("<Project Product=""PHPMaker"" Version=""16.0"" ImportReportProject=""1"" AppRelatedProject=""" & sReport & """>" &
            "<Database><Table TblName=""Sales"" TblLoaded=""1"" TblGen=""1""/></Database><LinkDatabase DBID=""L"" DBName=""a""/><LinkDatabase DBID=""M""/>" &
            "<Menu MenuUrl=""Sales"" MenuSource=""{R}""/><Menu MenuUrl=""Gone"" MenuSource=""{R}""/></Project>", "pmp", "PHP", "16.0")
        Assert.Equal("{R}", oDoc.DocumentElement.GetAttribute("AppRelatedProject"))
        Assert.NotNull(oDoc.SelectSingleNode("/Project/Database/Table[@TblName='Detail']/Chart[@ChartDrillTable='Sales2']"))
        Assert.NotNull(oDoc.SelectSingleNode("/Project/LinkDatabase[@DBID='L2' and @DBName='b']"))
        Assert.Equal("L2", oDoc.SelectSingleNode("/Project/LinkDatabase[@DBID='L2']/Table/@LinkDBID").Value)
        Assert.Equal(3, oDoc.SelectNodes("/Project/LinkDatabase").Count)
        Assert.NotNull(oDoc.SelectSingleNode("/Project/CustomScript[@ScriptL1Key='Sales2']"))
        Assert.NotNull(oDoc.SelectSingleNode("/Project/Menu[1][@MenuUrl='Sales2' and not(@MenuSource)]"))
        Assert.Equal("0", oDoc.SelectSingleNode("/Project/Menu[2]/@MenuShow").Value)
    End Sub

    ' Job 2: a report table with a chart becomes a summary REPORT copy in a web project; its menu
    ' item follows the copy.
    <Fact>
    Public Sub ReportToWebRenamesChartTable()
        Dim oDoc = Convert("<Project Product=""PHPReportMaker"" Version=""10.0""><Database>" &
            "<Table TblName=""Orders"" TblLoaded=""1"" TblGen=""1""><Chart ChartType=""1001""/></Table></Database>" &
            "<Menu MenuUrl=""Orders""/></Project>", "prp", "PHP", "16.0")
        Assert.NotNull(oDoc.SelectSingleNode("/Project/Database/Table[@TblName='Orders2' and @TblType='REPORT' and @TblRptSrc='Orders']"))
        Assert.Equal("Orders2", oDoc.SelectSingleNode("/Project/Menu/@MenuUrl").Value)
    End Sub
End Class

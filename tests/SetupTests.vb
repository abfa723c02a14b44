Imports System.IO
Imports Xunit

Public Class SetupTests
    ' Job 1: a PHP 9.0 project upgraded to PHP 16.0 crosses internal version 8 (UseMysqlt moves to UseADOdb).
    <Fact>
    Public Sub UpgradeAppliesCrossedVersionSteps()
        Dim oDoc = Convert("<Project Product=""PHPMaker"" Version=""9.0"" UseMysqlt=""1""><Database DBType=""MySQL""/></Project>", "pmp", "PHP", "16.0")
        Dim oRoot = oDoc.DocumentElement
        Assert.Equal("PHPMaker", oRoot.GetAttribute("Product"))
        Assert.Equal("16.0", oRoot.GetAttribute("Version"))
        Assert.Equal("1", oRoot.GetAttribute("UseADOdb"))
        Assert.False(oRoot.HasAttribute("UseMysqlt"))
    End Sub

    ' Job 7: a root other than Project gives "" and the message.
    <Fact>
    Public Sub InvalidRootFails()
        Dim oConverter As New pelleno.DraraRel.Converter()
        Assert.Equal("", oConverter.ConvertProject(WriteProject("<Other/>", "pmp"), "PHP", "16.0"))
        Assert.Equal("Invalid Project File!", oConverter.ErrorMessage)
    End Sub
End Class

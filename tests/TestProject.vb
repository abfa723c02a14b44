Imports System.IO
Imports System.Xml

''' <summary>
''' Writes a project file to a temp folder, converts it as the host does and reads what it wrote.
''' </summary>
Public Module TestProject
    Public Function WriteProject(sXml As String, sExt As String) As String
        Dim sDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        Dim sFile As String = Path.Combine(sDir, "project." & sExt)
        File.WriteAllText(sFile, sXml)
        Return sFile
    End Function

    ''' <summary>Converts the project and returns the written document; fails the test on "".</summary>
    Public Function Convert(sXml As String, sExt As String, sProduct As String, sVersion As String) As XmlDocument
        Dim oConverter As New pelleno.DraraRel.Converter()
        Dim sOutFile As String = oConverter.ConvertProject(WriteProject(sXml, sExt), sProduct, sVersion)
        Xunit.Assert.True(sOutFile <> "", oConverter.ErrorMessage)
        Dim oDoc As New XmlDocument()
        oDoc.Load(sOutFile)
        Return oDoc
    End Function

    ''' <summary>Writes a host setting under HKCU Software\prodname\ver\section (Mono's file registry).</summary>
    Public Sub SetRegistry(sProdVer As String, sSection As String, sName As String, sValue As String)
        Using oKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\" & sProdVer & "\" & sSection)
            oKey.SetValue(sName, sValue)
        End Using
    End Sub

    Public Sub ClearRegistry(sProdVer As String)
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\" & sProdVer, False)
    End Sub
End Module

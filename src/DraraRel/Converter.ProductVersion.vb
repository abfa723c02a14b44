Option Compare Text

Imports System.Xml
Namespace pelleno.DraraRel
Partial Public Class Converter

#Region "Source and target product"

    ''' <summary>
    ''' Looks the target product code up in m_ProdVer and sets its name, internal name (the
    ''' registry key and the root's Product attribute), logo and file extension.
    ''' </summary>
    Private Sub LoadTargetProduct(ByVal sTargetProduct As String)
        For i As Integer = 1 To m_ProdVer.GetUpperBound(0)
            If m_ProdVer(i).ewProdCode = sTargetProduct Then
                m_TargetName = m_ProdVer(i).ewProdName
                m_TargetIntName = m_ProdVer(i).ewProdIntName
                m_TargetLogo = m_ProdVer(i).ewProdLogo
                m_OutExt = m_ProdVer(i).ewProdExtension
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' The root's Product attribute (the internal name that wrote the file) picks the source
    ''' product; where it matches no product, the file's extension does. Version is split into
    ''' major and minor by the rule ConvertProject uses for the target.
    ''' </summary>
    Private Sub LoadSourceProduct(ByVal sFile As String, ByRef oRoot As XmlElement)
        Dim sProduct As String = oRoot.GetAttribute("Product")
        Dim sExt As String = System.IO.Path.GetExtension(sFile).TrimStart("."c)
        Dim iProd As Integer = 0
        For i As Integer = 1 To m_ProdVer.GetUpperBound(0)
            If m_ProdVer(i).ewProdIntName = sProduct Then
                iProd = i
                Exit For
            ElseIf iProd = 0 And m_ProdVer(i).ewProdExtension = sExt Then
                iProd = i
            End If
        Next
        If iProd > 0 Then
            m_SourceProduct = m_ProdVer(iProd).ewProdCode
            m_SourceName = m_ProdVer(iProd).ewProdName
            m_SourceIntName = m_ProdVer(iProd).ewProdIntName
            m_SourceLogo = m_ProdVer(iProd).ewProdLogo
        End If
        m_SourceVersion = oRoot.GetAttribute("Version")
        Dim stringParts As String() = m_SourceVersion.Split(New Char() {"."c})
        Integer.TryParse(stringParts(0), m_SourceMjVer)
        m_SourceMnVer = 0
        If stringParts.GetUpperBound(0) >= 1 Then
            Integer.TryParse(stringParts(1), m_SourceMnVer)
        End If
    End Sub

    ''' <summary>
    ''' Sets product type (1 web, 2 report, 3 DBAPP), language type (1 ASP, 2 PHP, 3 C#) and the
    ''' internal version of source and target, and the two upgrade flags.
    ''' </summary>
    Private Sub SetupIntVersion()
        m_SourcePrdType = GetProductType(m_SourceProduct)
        m_TargetPrdType = GetProductType(m_TargetProduct)
        m_SourceLangType = GetLanguageType(m_SourceProduct)
        m_TargetLangType = GetLanguageType(m_TargetProduct)
        m_SourceIntVer = GetIntVersion(m_SourceProduct, m_SourceMjVer)
        m_TargetIntVer = GetIntVersion(m_TargetProduct, m_TargetMjVer)
        m_UpgradeRequired = m_TargetIntVer > m_SourceIntVer
        m_AllowUpgrade = m_TargetIntVer >= m_SourceIntVer
    End Sub

    Private Function GetProductType(ByVal sProduct As String) As Integer
        Select Case sProduct
            Case "ASR", "PHR", "ASRX" : Return TargetProductType.Report
            Case "DBAPP" : Return 3
            Case Else : Return TargetProductType.Web
        End Select
    End Function

    Private Function GetLanguageType(ByVal sProduct As String) As Integer
        Select Case sProduct
            Case "PHP", "PHR" : Return 2
            Case "ASPX", "ASRX", "DBAPP" : Return 3
            Case Else : Return 1
        End Select
    End Function

    ''' <summary>
    ''' Internal version from the product's major version, one offset a product, fitted to the
    ''' versions the comments name: PHP V11 = 8 and PHP V16 = 13; ASP = PHP + 1 (DefinePrpSpec
    ''' scopes); PHR V12 = 8; ASR V10 = 5 (ASRX follows ASR); ASPX V14.3 = 8; DBAPP its own major.
    ''' The comments contradict each other for PHR ("PHR/ASR V10" = 5 against "PHR V12" = 8; V12 is
    ''' kept) and for ASP.NET ("V10.1" = 10, "V15.0" = 14 and "V16.1" = 13 cannot all hold; V14.3 is
    ''' kept).
    ''' </summary>
    Private Function GetIntVersion(ByVal sProduct As String, ByVal iMjVer As Integer) As Integer
        Select Case sProduct
            Case "PHP" : Return iMjVer - 3
            Case "ASP", "PHR" : Return iMjVer - 4
            Case "ASR", "ASRX" : Return iMjVer - 5
            Case "ASPX" : Return iMjVer - 6
            Case Else : Return iMjVer
        End Select
    End Function

    ''' <summary>
    ''' The output path: the source file's folder and name with the target product's extension.
    ''' </summary>
    Private Function LoadTargetFileName(ByVal sFile As String) As String
        Return System.IO.Path.ChangeExtension(sFile, m_OutExt)
    End Function

#End Region

End Class
End Namespace

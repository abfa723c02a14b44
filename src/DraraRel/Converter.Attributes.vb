Option Compare Text

Imports System.Xml
Namespace pelleno.DraraRel
Partial Public Class Converter

#Region "Property conversion"

    ''' <summary>
    ''' Applies every property spec whose level is sNodeType ("project", "database", "table" or
    ''' "field"; Option Compare Text matches it to "Project" and so on) and whose scope covers the
    ''' target. A spec with the override flag takes PropertyOverride of the current value; one
    ''' without fills only a missing attribute from LoadValue. Nothing here can leave the
    ''' conversion unable to go on, so the result is True.
    ''' </summary>
    Private Function ConvertAttributes(ByRef oNode As XmlElement, ByVal sNodeType As String) As Boolean
        For i As Integer = 1 To m_PrpSpec.GetUpperBound(0)
            If m_PrpSpec(i).ewPrpLevel = sNodeType AndAlso PrpInScope(m_PrpSpec(i).ewPrpScope) Then
                If m_PrpSpec(i).ewPrpOverride Then
                    oNode.SetAttribute(m_PrpSpec(i).ewPrpName, PropertyOverride(oNode, m_PrpSpec(i), oNode.GetAttribute(m_PrpSpec(i).ewPrpName)))
                ElseIf Not oNode.HasAttribute(m_PrpSpec(i).ewPrpName) Then
                    oNode.SetAttribute(m_PrpSpec(i).ewPrpName, LoadValue(m_PrpSpec(i)))
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' True when the scope covers the target: "ALL", a bare code equal to the target product, or a
    ''' code with a real version, e.g. "ASP_6.0", that the target reaches while the property is
    ''' new to the project (the source is another product, or the same product below that
    ''' version).
    ''' </summary>
    Private Function PrpInScope(ByVal sScope As String) As Boolean
        If sScope = "ALL" Then Return True
        For Each sItem As String In sScope.Split(","c)
            Dim aParts() As String = sItem.Split("_"c)
            If aParts(0) = m_TargetProduct Then
                If aParts.GetUpperBound(0) = 0 Then Return True
                Dim aVer() As String = aParts(1).Split("."c)
                Dim iMj As Integer = CInt(aVer(0)), iMn As Integer = CInt(aVer(1))
                If (m_TargetMjVer > iMj Or m_TargetMjVer = iMj And m_TargetMnVer >= iMn) And
                    (m_SourceProduct <> aParts(0) Or m_SourceMjVer < iMj Or m_SourceMjVer = iMj And m_SourceMnVer < iMn) Then Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Passes the field's FldDtFormat through ConvertDefaultDateFormat, the rule the project's
    ''' DefaultDateFormat gets. ConvertNode calls it only for date/time fields of an ASR to ASR
    ''' conversion from major version 1 or an XML to XML one.
    ''' </summary>
    Private Sub ConvertFieldDate(ByRef oField As XmlElement)
        oField.SetAttribute("FldDtFormat", ConvertDefaultDateFormat(oField.GetAttribute("FldDtFormat")))
    End Sub

    ''' <summary>
    ''' Web to report: a report field's tag serves its search only, and the report code knows the
    ''' tags SELECT, RADIO, CHECKBOX and TEXT (ProcessProductType), so any other tag (TEXTAREA,
    ''' FILE, ...) becomes TEXT. An empty tag stays empty.
    ''' </summary>
    Private Sub ConvertFieldHtmlTag(ByRef oField As XmlElement)
        If m_SourcePrdType = TargetProductType.Web And m_TargetPrdType = TargetProductType.Report Then
            Dim sTag As String = oField.GetAttribute("FldHtmlTag")
            If sTag <> "" And sTag <> "SELECT" And sTag <> "RADIO" And sTag <> "CHECKBOX" And sTag <> "TEXT" Then
                oField.SetAttribute("FldHtmlTag", "TEXT")
            End If
        End If
    End Sub

    ''' <summary>
    ''' DBAPP version 3 or later, with the gate of the project's own step in ProcessMisc: a field's
    ''' ServerFileFolder setting (attribute or JSON property) is copied into its UploadPath
    ''' attribute and dropped from its JSON properties, as that step does for the project. A field
    ''' without that setting keeps its UploadPath.
    ''' </summary>
    Private Sub ConvertFieldUploadPath(ByRef oField As XmlElement)
        If m_TargetIntVer >= 3 And m_TargetProduct = "DBAPP" AndAlso ProjectHasProperty(oField, "ServerFileFolder") Then
            oField.SetAttribute("UploadPath", GetProjectProperty(oField, "ServerFileFolder"))
            RemoveProjectProperty(oField, "ServerFileFolder")
        End If
    End Sub

#End Region

End Class
End Namespace

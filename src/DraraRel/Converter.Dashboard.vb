Option Compare Text
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Namespace pelleno.DraraRel
Partial Public Class Converter

    ''' <summary>
    ''' Rewrites the project XML in place. Dashboard tables swap their chart elements for
    ''' DashboardItem elements, other tables get their ChartType codes remapped, and dashboard
    ''' custom templates get their placeholders renamed. Any other child of ProjNode is left
    ''' untouched.
    ''' </summary>
    Private Sub ProcessDashboard(ByRef ProjNode As XmlElement)
        Dim strTblReportType As String
        ' All five flags must hold, otherwise the project is left exactly as it was. Because of
        ' Option Compare Text, every string "=" test below ignores case.
        If m_UpgradeRequired = True And m_AllowUpgrade = True And m_SourceIntVer < 10 And m_TargetIntVer >= 10 And m_TargetPrdType = TargetProductType.Report Then
            For Each objNode As XmlNode In ProjNode.ChildNodes
                If objNode.Name.ToLower = "database" Then
                    For Each tblNode As XmlNode In objNode.ChildNodes
                        If tblNode.Name.ToLower = "table" Then
                            ' GetAttribute yields an empty string when the attribute is missing,
                            ' so a table without TblReportType takes the chart-type remapping
                            ' branch.
                            strTblReportType = DirectCast(tblNode, XmlElement).GetAttribute("TblReportType")
                            If strTblReportType = "dashboard" Then
                                ' Chart nodes are collected here and removed only after the loop,
                                ' because removing children of tblNode while enumerating its
                                ' ChildNodes would disturb the enumeration.
                                Dim chartsToRemove As New List(Of XmlNode)
                                For Each chartNode As XmlNode In tblNode.ChildNodes
                                    If chartNode.Name.ToLower = "chart" Then
                                        Dim strChartName As String = DirectCast(chartNode, XmlElement).GetAttribute("ChartName")
                                        ' Every converted chart becomes an item of type "Chart";
                                        ' the old element's own ChartType is not carried over.
                                        Dim strChartType As String = "Chart"
                                        Dim strChartTable As String = DirectCast(chartNode, XmlElement).GetAttribute("ChartSourceTable")
                                        Dim strChart As String = DirectCast(chartNode, XmlElement).GetAttribute("ChartSourceChart")

                                        ' Width and height are copied as raw strings, and a
                                        ' missing attribute becomes an empty attribute on the new
                                        ' item.
                                        Dim strChartWidth As String = DirectCast(chartNode, XmlElement).GetAttribute("ChartWidth")
                                        Dim strChartHeight As String = DirectCast(chartNode, XmlElement).GetAttribute("ChartHeight")

                                        'Create Dashboard Item Node
                                        Dim dbItem As XmlNode = ProjNode.OwnerDocument.CreateNode("element", "DashboardItem", "")
                                        ' All six attributes are always written, even when empty,
                                        ' so each DashboardItem has the same attribute set.
                                        DirectCast(dbItem, XmlElement).SetAttribute("Name", strChartName)
                                        DirectCast(dbItem, XmlElement).SetAttribute("Type", strChartType)
                                        DirectCast(dbItem, XmlElement).SetAttribute("SourceTable", strChartTable)
                                        DirectCast(dbItem, XmlElement).SetAttribute("SourceChart", strChart)
                                        DirectCast(dbItem, XmlElement).SetAttribute("ChartWidth", strChartWidth)
                                        DirectCast(dbItem, XmlElement).SetAttribute("ChartHeight", strChartHeight)
                                        ' Appended after the table's existing children, so items
                                        ' keep the original chart order. The live enumeration
                                        ' later reaches them, but their name is not "chart", so
                                        ' they are skipped.
                                        tblNode.AppendChild(dbItem)

                                        'Add to the list of charts to remove
                                        chartsToRemove.Add(chartNode)
                                    End If
                                Next
                                'Now Remove all the orignal chart nodes
                                For Each chartToRemove As XmlNode In chartsToRemove
                                    ' Removal happens only once the enumeration above has
                                    ' finished, leaving only DashboardItem elements in place of
                                    ' the charts.
                                    tblNode.RemoveChild(chartToRemove)
                                Next
                            Else
                                ' Tables that are not dashboards keep their chart elements; only
                                ' the ChartType code is translated to the new numbering.
                                For Each chartNode As XmlNode In tblNode.ChildNodes
                                    If chartNode.Name.ToLower = "chart" Then
                                        Dim chart_type As String = DirectCast(chartNode, XmlElement).GetAttribute("ChartType")
                                        ' Each listed code maps to exactly one new code, for
                                        ' example "5" becomes "1101" and "102" becomes "2104". Any
                                        ' value not listed, including an empty string from a
                                        ' missing attribute or a code already in the new range,
                                        ' falls to Case Else.
                                        Select Case chart_type
                                            Case "1"
                                                chart_type = "1001"
                                            Case "5"
                                                chart_type = "1101"
                                            Case "4"
                                                chart_type = "1002"
                                            Case "7"
                                                chart_type = "1003"
                                            Case "3"
                                                chart_type = "1004"
                                            Case "104"
                                                chart_type = "1104"
                                            Case "2"
                                                chart_type = "1005"
                                            Case "6"
                                                chart_type = "1105"
                                            Case "8"
                                                chart_type = "1006"
                                            Case "101"
                                                chart_type = "1106"
                                            Case "9"
                                                chart_type = "2001"
                                            Case "10"
                                                chart_type = "2101"
                                            Case "11"
                                                chart_type = "2002"
                                            Case "12"
                                                chart_type = "2003"
                                            Case "13"
                                                chart_type = "2004"
                                            Case "102"
                                                chart_type = "2104"
                                            Case "14"
                                                chart_type = "3001"
                                            Case "15"
                                                chart_type = "3101"
                                            Case "16"
                                                chart_type = "3003"
                                            Case "17"
                                                chart_type = "3004"
                                            Case "103"
                                                chart_type = "3104"
                                            Case "18"
                                                chart_type = "4031"
                                            Case "19"
                                                chart_type = "4131"
                                            Case "20"
                                                chart_type = "5099"
                                            Case "21"
                                                chart_type = "6098"
                                            Case Else
                                                ' Unlisted codes are forced to "1001", the same
                                                ' result as old code "1".
                                                chart_type = "1001"
                                        End Select
                                        ' Always written, so a chart that had no ChartType
                                        ' attribute gains ChartType="1001".
                                        DirectCast(chartNode, XmlElement).SetAttribute("ChartType", chart_type)
                                    End If
                                Next
                            End If
                        End If
                    Next
                ElseIf objNode.Name.ToLower = "customscript" Then
                    ' Only the template script with all four matching attributes is rewritten;
                    ' other custom scripts pass through unchanged.
                    Dim sType As String = DirectCast(objNode, XmlElement).GetAttribute("ScriptType")
                    Dim sCodeType As String = DirectCast(objNode, XmlElement).GetAttribute("ScriptCodeType")
                    Dim sName As String = DirectCast(objNode, XmlElement).GetAttribute("ScriptName")
                    Dim sCtrlID As String = DirectCast(objNode, XmlElement).GetAttribute("ScriptCtrlID")
                    If sType = "Template" And sCodeType = "Table" And sName = "CustomTemplate" And sCtrlID = "dashboard" Then
                        ' The template text is read from, and written back to, the first child
                        ' node of the script element; an element with no child has no text.
                        Dim strHTML As String = objNode.ChildNodes(0)?.InnerText
                        If Not String.IsNullOrEmpty(strHTML) Then
                            ' Renames triple-brace placeholders while keeping the number. For
                            ' example, "{{{chart3}}}" and "{{{CHART12}}}" become "{{{item3}}}" and
                            ' "{{{item12}}}", but "{{chart3}}" with only two braces is left as it
                            ' is.
                            strHTML = Regex.Replace(strHTML, "\{{3}chart(\d+)\}{3}", "{{{item$1}}}", RegexOptions.IgnoreCase)
                            ' The replaced text is written back only when the template was
                            ' non-empty, so an empty template node is never touched.
                            objNode.ChildNodes(0).InnerText = strHTML
                        End If
                    End If
                End If
            Next
        End If
    End Sub
End Class
End Namespace

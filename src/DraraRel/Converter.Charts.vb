Option Compare Text

Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Xml
Imports Newtonsoft.Json

Namespace pelleno.DraraRel

Partial Public Class Converter

	Private Sub ProcessChartSettings(ByRef ProjNode As XmlElement)

		Dim remove3DChart As Boolean = False
		Dim removelist As List(Of String)
		Dim tbllist As List(Of String)
		Dim singleChartRemove As Boolean = False
		Dim objNode As Xml.XmlNode

		For Each objNode In ProjNode.ChildNodes
			Select Case objNode.Name.ToLower
				Case "database"
					tbllist = New List(Of String)
					Dim tbl As XmlNode
					For Each tbl In objNode.ChildNodes()
						Select Case tbl.Name.ToLower
							Case "table"
								Dim tblname As String = CType(tbl, XmlElement).GetAttribute("TblName")
								Dim loaded As String = CType(tbl, XmlElement).GetAttribute("TblLoaded")
								' Reset for each table so that only this table's charts decide
								' whether the table itself is removed.
								singleChartRemove = False
								If loaded = "1" Then
									removelist = New List(Of String)
									Dim chartNode As XmlNode
									For Each chartNode In tbl.ChildNodes()
										Select Case chartNode.Name.ToLower
											Case "chart"
												' Runs only when crossing from below version 9 to 9
												' or above, and strips a single trailing "|", e.g.
												' "Sales|Cost|" becomes "Sales|Cost".
												If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 9 And m_TargetIntVer >= 9 Then
													Dim ChartYFldName As String = CType(chartNode, XmlElement).GetAttribute("ChartYFldName")
													If Not String.IsNullOrEmpty(ChartYFldName) AndAlso ChartYFldName.Substring(ChartYFldName.Length - 1) = "|" Then
														ChartYFldName = ChartYFldName.Substring(0, ChartYFldName.Length - 1)
														CType(chartNode, XmlElement).SetAttribute("ChartYFldName", ChartYFldName)
													End If
												End If
												If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 12 And m_TargetIntVer >= 12 Then
													CType(chartNode, XmlElement).SetAttribute("ChartColorPalette", "")
													CType(chartNode, XmlElement).SetAttribute("ChartAlpha", "0")
													Dim chartname As String = CType(chartNode, XmlElement).GetAttribute("ChartName")
													Dim chartType As String = CType(chartNode, XmlElement).GetAttribute("ChartType")
													If Convert3dCharts = "1" Then
														If chartType?.Length = 4 Then
															' Flattens four-character types: "4111" becomes
															' "4001", "4141" becomes "4031", and any other type
															' with second digit 1 gets a 0 there, e.g. "2130"
															' becomes "2030".
															If chartType = "4111" Then chartType = "4001" Else If chartType = "4141" Then chartType = "4031" Else If chartType.Substring(1, 1) = "1" Then chartType = chartType.Substring(0, 1) & "0" & chartType.Substring(2)
														End If
														CType(chartNode, XmlElement).SetAttribute("ChartType", chartType)
													End If
													Dim _3dcharts As String() = {"1", "2", "3", "4"}
													Dim baseChartValid As Boolean? = chartType?.Length = 4
													' A four-character type is kept only if its first
													' digit is 1 to 4, it is neither 4111 nor 4141, and
													' its second digit is not 1. So "5000" and "2100"
													' are queued, while "2030" stays.
													Dim true3dChartType As Boolean? = baseChartValid AndAlso Array.IndexOf(_3dcharts, chartType.Substring(0, 1)) >= 0
													Dim pseudo3dPieChart As Boolean? = true3dChartType And chartType <> "4111"
													Dim realty3dPieChart As Boolean? = pseudo3dPieChart And chartType <> "4141"
													If realty3dPieChart AndAlso chartType.Substring(1, 1) <> "1" Then
														remove3DChart = False
													Else
														remove3DChart = True
													End If
													If remove3DChart Then
														singleChartRemove = True
														removelist.Add(chartname)
													End If
												End If
										End Select
									Next
									' Removal happens only after the ChildNodes loop, so the node
									' list is not changed while it is being enumerated; each chart
									' is found again by its ChartName, quoted with " when the name holds an apostrophe.
									For Each detail In removelist
										Dim chartToRemove As XmlNode = tbl.SelectSingleNode("Chart[@ChartName=" & XPathLiteral(detail) & "]")
										tbl.RemoveChild(chartToRemove)
									Next
									If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 12 And m_TargetIntVer >= 12 Then
										' A table is queued only if at least one of its charts was
										' removed in this pass and the option equals "1".
										If RemoveUnsupportedReports = "1" And singleChartRemove = True Then
											tbllist.Add(tblname)
										End If
									End If
								End If
						End Select
					Next
					' Tables are removed once every Table child has been visited, again by looking
					' each one up by its TblName, quoted with " when the name holds an apostrophe.
					For Each detail In tbllist
						Dim tblnode As XmlNode = objNode.SelectSingleNode("Table[@TblName=" & XPathLiteral(detail) & "]")
						objNode.RemoveChild(tblnode)
					Next
			End Select
		Next
	End Sub
End Class

End Namespace

Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Xml
Namespace pelleno.DraraRel
Partial Public Class Converter

#Region "EDD Structures"

    Private Structure ewProductVersion

        Public ewProdCode As String
        Public ewProdExtension As String
        Public ewProdName As String
        Public ewProdIntName As String
        Public ewProdDispName As String
        Public ewProdLogo As String

        ''' <summary>
        ''' Returns an instance whose six string fields are empty strings rather than the Nothing
        ''' that New alone would leave.
        ''' </summary>
        Shared Function CreateInstance() As ewProductVersion
            Dim result As New ewProductVersion()
            result.ewProdCode = String.Empty
            result.ewProdExtension = String.Empty
            result.ewProdName = String.Empty
            result.ewProdIntName = String.Empty
            result.ewProdDispName = String.Empty
            result.ewProdLogo = String.Empty
            Return result
        End Function

    End Structure

    Private Structure ewPropertySpec

        Public ewPrpLevel As String
        Public ewPrpName As String
        Public ewPrpDefaultValue As String
        Public ewPrpScope As String
        Public ewPrpOverride As Boolean
        Public ewPrpRegistry As Boolean

        ''' <summary>
        ''' Only level, name and scope become empty strings; ewPrpDefaultValue stays Nothing and
        ''' both flags stay False.
        ''' </summary>
        Shared Function CreateInstance() As ewPropertySpec
            Dim result As New ewPropertySpec()
            result.ewPrpLevel = String.Empty
            result.ewPrpName = String.Empty
            result.ewPrpScope = String.Empty
            Return result
        End Function

    End Structure

    Private Structure AGMasterDetail
        Public MasterTable As String
        Public MasterField() As String
        Public DetailTable As String
        Public DetailField() As String

        ''' <summary>
        ''' The two table names become empty strings, while MasterField and DetailField stay Nothing
        ''' until a caller assigns arrays.
        ''' </summary>
        Shared Function CreateInstance() As AGMasterDetail
            Dim result As New AGMasterDetail()
            result.MasterTable = String.Empty
            result.DetailTable = String.Empty
            Return result
        End Function

    End Structure

    ''' <summary>
    ''' Product type held in m_SourcePrdType / m_TargetPrdType: 1 for the web makers, 2 for the
    ''' report makers (DBAPP has a type of its own, 3).
    ''' </summary>
    Private Enum TargetProductType
        Web = 1
        Report = 2
    End Enum

    Public Class AGProperty
        Public Id As String
        Public Type As String
        Public Value As Object
    End Class
    ''' <summary>
    ''' Renames entries of json in place. With opr "startswith" in any case, every Id beginning with
    ''' find gets that prefix replaced: find "Grid" and replace "List" turn "GridPageSize" into
    ''' "ListPageSize". Any other opr renames only the first Id equal to find. Under Option Compare
    ''' Text that exact match ignores case, while String.StartsWith does not.
    ''' </summary>
    Private Sub RenameProperty(ByRef json As List(Of AGProperty), ByVal find As String, ByVal replace As String, Optional ByVal opr As String = "=")
        Dim value As AGProperty
        Dim values As New List(Of AGProperty)

        If opr.ToLower = "startswith" Then
            values = json.FindAll(Function(x) x.Id.StartsWith(find))
        Else
            value = json.Find(Function(x) x.Id = find)
            If value IsNot Nothing Then
                values.Add(value)
            End If
        End If
        ' values is a separate list, so adding to and removing from json inside the loop is
        ' allowed. Each renamed copy goes to the end of json, so entry order changes, and an Id
        ' that already equals the new name is not merged.
        For Each item In values
            Dim newValue As New AGProperty
            Dim id As String = replace
            If opr.ToLower = "startswith" Then
                id = replace + item.Id.Substring(find.Length)
            End If
            newValue.Id = id
            newValue.Type = item.Type
            newValue.Value = item.Value
            json.Add(newValue)
            json.Remove(item)
        Next
    End Sub

    ''' <summary>
    ''' Scans the direct "database" children of ProjNode and their "table" children in document
    ''' order. It returns AttName from the first table whose TblName equals TableName, ignoring case
    ''' under Option Compare Text. A missing table or any exception gives an empty string, and
    ''' GetAttribute also gives an empty string when the table lacks the attribute.
    ''' </summary>
    Private Function GetTableAtt(ByRef ProjNode As XmlElement, ByVal TableName As String, ByRef AttName As String) As String
        Dim sTemp As String
        Dim dbNode As XmlNode
        Dim tblNode As XmlNode
        GetTableAtt = ""
        Try

            GetTableAtt = ""
            For Each dbNode In ProjNode.ChildNodes
                If dbNode.Name.ToLower = "database" Then
                    For Each tblNode In dbNode.ChildNodes
                        If tblNode.Name.ToLower = "table" Then
                            sTemp = CType(tblNode, XmlElement).GetAttribute("TblName")
                            If TableName = sTemp Then
                                Return CType(tblNode, XmlElement).GetAttribute(AttName)

                            End If
                        End If
                    Next tblNode
                End If
            Next dbNode
        Catch ex As Exception
        End Try

    End Function

#End Region

End Class
End Namespace

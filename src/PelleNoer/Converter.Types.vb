' Helpers that rename entries in a flat list of id/type/value properties and that read or write
' attributes of table elements in a project XML tree, plus small value types for property,
' master-detail and product data. Option Compare Text makes every VB = string comparison here
' case-insensitive, so property ids and table names match regardless of case, while
' String.StartsWith stays case-sensitive. The XML helpers search only the database children of the
' project node and then their table children, and they act on the first table whose TblName
' matches.
Option Compare Text

Imports System.Xml
Imports System.Reflection.Emit
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports Microsoft.Win32

Namespace PelleNoer

Partial Public Class Converter

    ''' <summary>
    ''' Renames by adding a new entry and removing the old one, so renamed properties move to the
    ''' end of the list. With opr "startswith", each id with the prefix is renamed and keeps its
    ''' suffix: find "ew" and replace "ag" turn "ewTable" into "agTable". Any other opr renames only
    ''' the first exact, case-insensitive match, and nothing happens if there is none.
    ''' </summary>
    Private Sub RenameProperty(ByRef json As List(Of AGProperty), find As String, replace As String, Optional opr As String = "=")
        Dim properties As New List(Of AGProperty)
        If opr.ToLower = "startswith" Then
            ' FindAll returns a separate list, so adding to and removing from json in the loop
            ' below does not disturb the iteration.
            properties = json.FindAll(Function(x) x.Id.StartsWith(find))
        Else
            Dim [property] As AGProperty = json.Find(Function(x) x.Id = find)
            If Not [property] Is Nothing Then properties.Add([property])
        End If
        For Each p As AGProperty In properties
            Dim newProp As New AGProperty
            Dim key As String = replace
            If opr.ToLower = "startswith" Then
                key = replace & p.Id.Substring(find.Length)
            End If
            newProp.Id = key
            newProp.Type = p.Type
            newProp.Value = p.Value
            json.Add(newProp)
            json.Remove(p)
        Next
    End Sub

    Private Function GetTableAtt(ByRef ProjNode As XmlElement, TableName As String, ByRef AttName As String) As String
        Try
            ' Set first so that an exception or a missing table still returns an empty string.
            ' GetAttribute also returns an empty string when the table lacks the attribute.
            GetTableAtt = ""
            For Each dbNode As XmlNode In ProjNode.ChildNodes
                If dbNode.Name.ToLower = "database" Then
                    For Each tableNode As XmlNode In dbNode.ChildNodes
                        If tableNode.Name.ToLower = "table" Then
                            Dim strTbl As String = CType(tableNode, XmlElement).GetAttribute("TblName")
                            If TableName = strTbl Then Return CType(tableNode, XmlElement).GetAttribute(AttName)
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
        End Try
    End Function

    Private Function SetTableAtt(ByRef ProjNode As XmlElement, TableName As String, ByRef AttName As String, Value As String) As Boolean
        Try
            For Each dbNode As XmlNode In ProjNode.ChildNodes
                If dbNode.Name.ToLower = "database" Then
                    For Each tableNode As XmlNode In dbNode.ChildNodes
                        If tableNode.Name.ToLower = "table" Then
                            Dim strTbl As String = CType(tableNode, XmlElement).GetAttribute("TblName")
                            If TableName = strTbl Then
                                ' Only the first matching table is changed. SetAttribute adds the
                                ' attribute if the table does not have it yet.
                                CType(tableNode, XmlElement).SetAttribute(AttName, Value)
                                Return True
                            End If
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            ' An exception while walking the tree gives the same False as finding no table.
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' One entry of the list that RenameProperty rewrites. Value is untyped and is copied unchanged
    ''' when the entry is renamed.
    ''' </summary>
    Public Class AGProperty
        Public Id As String
        Public Type As String
        Public Value As Object
    End Class

    Private Structure ewProductVersion
        Public ewProdCode As String
        Public ewProdExtension As String
        Public ewProdName As String
        Public ewProdIntName As String
        Public ewProdDispName As String
        Public ewProdLogo As String

        ''' <summary>
        ''' Returns an instance whose strings are empty rather than Nothing, so callers can read
        ''' them without null checks.
        ''' </summary>
        Public Shared Function CreateInstance() As ewProductVersion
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
        ''' Only level, name and scope are set to empty. ewPrpDefaultValue stays Nothing, and both
        ''' flags stay False.
        ''' </summary>
        Public Shared Function CreateInstance() As ewPropertySpec
            Dim result As New ewPropertySpec()
            result.ewPrpLevel = String.Empty
            result.ewPrpName = String.Empty
            result.ewPrpScope = String.Empty
            Return result
        End Function
    End Structure

    Private Structure AGMasterDetail
        Public MasterTable As String
        Public MasterField As String()
        Public DetailTable As String
        Public DetailField As String()

        ''' <summary>
        ''' Both table names start empty, while the field arrays stay Nothing until assigned.
        ''' </summary>
        Public Shared Function CreateInstance() As AGMasterDetail
            Dim result As New AGMasterDetail()
            result.MasterTable = String.Empty
            result.DetailTable = String.Empty
            Return result
        End Function
    End Structure

    ' Product types in the numbering that SetupIntVersion gives m_TargetPrdType.
    Private Enum PrdType
        ASPNET = 1
        PHP = 2
    End Enum

End Class

End Namespace

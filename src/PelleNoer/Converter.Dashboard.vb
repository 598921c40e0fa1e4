' Rewrites a project XML tree in place during an upgrade, but only when an upgrade is required and
' allowed, the source version is below 10, the target version is 10 or later and the target
' product type is 2. It walks the project element's children once. Database elements have their
' tables examined, and customscript elements are checked for the dashboard table template. In
' dashboard tables, each chart child is replaced by a DashboardItem element carrying its name,
' source and size. In every other table, each chart keeps its place but its ChartType code is
' translated to a new numbering, and Option Compare Text makes every = and Select Case string test
' here case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Threading.Thread
Imports Microsoft.Win32

Namespace PelleNoer
Partial Public Class Converter


    '*********************************************************
    ' Procedure:	ProcessDashboard
    ' Purpose:	    Hookup up the chart records to the items, create the DashboardItem records.
    ' Inputs:		ProjNode
    '*********************************************************
    Private Sub ProcessDashboard(ByRef ProjNode As XmlElement)
        Dim aProjChildNode As XmlNode
        Dim aTblNode As XmlNode
        ' Holds the table's TblReportType attribute. It is empty when the attribute is absent, and
        ' that empty value falls to the Case Else remap branch.
        Dim sTableType As String

        ' All five conditions must hold. For example, source version 9 to target 10 with product
        ' type 2 runs the conversion, while source 10 to target 11 skips it entirely and leaves
        ' the tree untouched.
        If m_UpgradeRequired = True _
            And m_AllowUpgrade = True _
            And m_SourceIntVer < 10 _
            And m_TargetIntVer >= 10 _
            And m_TargetPrdType = 2 Then

            For Each aProjChildNode In ProjNode.ChildNodes
                ' Lowercasing combined with Option Compare Text means element names match
                ' regardless of case.
                Select Case aProjChildNode.Name.ToLower
                    Case "database"
                        For Each aTblNode In aProjChildNode.ChildNodes
                            Select Case aTblNode.Name.ToLower
                                Case "table"
                                    sTableType = CType(aTblNode, XmlElement).GetAttribute("TblReportType")
                                    Select Case sTableType
                                        ' Because comparison is case-insensitive, a TblReportType
                                        ' of "Dashboard" or "DASHBOARD" also takes this branch.
                                        Case "dashboard"
                                            'move chart item list from ItemList (WebObjectList) to DashboardItem
                                            Dim aChartNodeList As New List(Of XmlNode)
                                            ' New DashboardItem elements are appended to this same
                                            ' table while its children are enumerated. Their
                                            ' element name is not "chart", so the test below never
                                            ' converts them again.
                                            For Each aChartNode As XmlNode In aTblNode.ChildNodes
                                                If aChartNode.Name.ToLower = "chart" Then
                                                    ' GetAttribute yields an empty string for a missing
                                                    ' attribute. A chart lacking any of these attributes
                                                    ' still produces a DashboardItem, with that
                                                    ' attribute set to empty.
                                                    Dim sItemName As String = CType(aChartNode, XmlElement).GetAttribute("ChartName")
                                                    Dim sType As String = "Chart"
                                                    Dim sSourceTable As String = CType(aChartNode, XmlElement).GetAttribute("ChartSourceTable")
                                                    Dim sSourceChart As String = CType(aChartNode, XmlElement).GetAttribute("ChartSourceChart")
                                                    Dim sChartWidth As String = CType(aChartNode, XmlElement).GetAttribute("ChartWidth")
                                                    Dim sChartHeight As String = CType(aChartNode, XmlElement).GetAttribute("ChartHeight")

                                                    ' The item is created from the project's owner
                                                    ' document so it can be appended into this tree. The
                                                    ' empty namespace URI gives an unqualified element.
                                                    Dim aDashboardItemNode As XmlNode = ProjNode.OwnerDocument.CreateNode(XmlNodeType.Element, "DashboardItem", "")
                                                    CType(aDashboardItemNode, XmlElement).SetAttribute("Name", sItemName)
                                                    CType(aDashboardItemNode, XmlElement).SetAttribute("Type", sType)
                                                    CType(aDashboardItemNode, XmlElement).SetAttribute("SourceTable", sSourceTable)
                                                    CType(aDashboardItemNode, XmlElement).SetAttribute("SourceChart", sSourceChart)
                                                    CType(aDashboardItemNode, XmlElement).SetAttribute("ChartWidth", sChartWidth)
                                                    CType(aDashboardItemNode, XmlElement).SetAttribute("ChartHeight", sChartHeight)
                                                    ' Items go to the end of the table after its
                                                    ' existing children, in the same order their charts
                                                    ' appeared. The chart's ChartType is not carried
                                                    ' over.
                                                    aTblNode.AppendChild(aDashboardItemNode)

                                                    ' Charts are only recorded here, and each recorded
                                                    ' chart is removed once enumeration has finished.
                                                    aChartNodeList.Add(aChartNode)

                                                End If
                                            Next
                                            'remove these chart child nodes from the table node after, 
                                            'to avoid causing collection modified exception on the enumerator
                                            For Each aChartNode As XmlNode In aChartNodeList
                                                aTblNode.RemoveChild(aChartNode)
                                            Next
                                        Case Else
                                            ' Non-dashboard tables keep their chart elements. Only
                                            ' each chart's ChartType attribute is rewritten in
                                            ' place, and other children are left alone.
                                            For Each aTblChildNode As XmlNode In aTblNode.ChildNodes
                                                Select Case aTblChildNode.Name.ToLower
                                                    Case "chart"
                                                        ' Translates the old chart type code through a fixed
                                                        ' table. For example, ChartType "5" becomes "1101"
                                                        ' and "102" becomes "2104". Any unlisted value,
                                                        ' including an empty one from a missing attribute,
                                                        ' becomes "1001", the same as "1". A code already in
                                                        ' the new numbering, such as "1101", would itself
                                                        ' fall to Case Else, so this step must run only once
                                                        ' on a tree.
                                                        Dim sChartType As String = CType(aTblChildNode, XmlElement).GetAttribute("ChartType")
                                                        Select Case sChartType
                                                            Case "1"
                                                                sChartType = "1001"
                                                            Case "5"
                                                                sChartType = "1101"
                                                            Case "4"
                                                                sChartType = "1002"
                                                            Case "7"
                                                                sChartType = "1003"
                                                            Case "3"
                                                                sChartType = "1004"
                                                            Case "104"
                                                                sChartType = "1104"
                                                            Case "2"
                                                                sChartType = "1005"
                                                            Case "6"
                                                                sChartType = "1105"
                                                            Case "8"
                                                                sChartType = "1006"
                                                            Case "101"
                                                                sChartType = "1106"
                                                            Case "9"
                                                                sChartType = "2001"
                                                            Case "10"
                                                                sChartType = "2101"
                                                            Case "11"
                                                                sChartType = "2002"
                                                            Case "12"
                                                                sChartType = "2003"
                                                            Case "13"
                                                                sChartType = "2004"
                                                            Case "102"
                                                                sChartType = "2104"
                                                            Case "14"
                                                                sChartType = "3001"
                                                            Case "15"
                                                                sChartType = "3101"
                                                            Case "16"
                                                                sChartType = "3003"
                                                            Case "17"
                                                                sChartType = "3004"
                                                            Case "103"
                                                                sChartType = "3104"
                                                            Case "18"
                                                                sChartType = "4031"
                                                            Case "19"
                                                                sChartType = "4131"
                                                            Case "20"
                                                                sChartType = "5099"
                                                            Case "21"
                                                                sChartType = "6098"
                                                            Case Else
                                                                sChartType = "1001"
                                                        End Select
                                                        ' SetAttribute overwrites the existing ChartType, or
                                                        ' adds it if the chart had none. A chart without the
                                                        ' attribute therefore ends up with "1001".
                                                        CType(aTblChildNode, XmlElement).SetAttribute("ChartType", sChartType)
                                                    Case Else
                                                        'noop
                                                End Select
                                            Next
                                    End Select
                                Case Else
                                    'noop
                            End Select
                        Next
                    ' Only a script whose four attributes all match the test below is touched.
                    ' Every other customscript element passes through unchanged.
                    Case "customscript"
                        Dim sScriptType As String = CType(aProjChildNode, XmlElement).GetAttribute("ScriptType")
                        Dim sCodeType As String = CType(aProjChildNode, XmlElement).GetAttribute("ScriptCodeType")
                        Dim sScriptName As String = CType(aProjChildNode, XmlElement).GetAttribute("ScriptName")
                        Dim sCtrlID As String = CType(aProjChildNode, XmlElement).GetAttribute("ScriptCtrlID")
                        ' All four comparisons are case-insensitive under Option Compare Text, so
                        ' a ScriptCtrlID of "Dashboard" also qualifies.
                        If sScriptType = "Template" _
                            And sCodeType = "Table" _
                            And sScriptName = "CustomTemplate" _
                            And sCtrlID = "dashboard" Then

                            ' The script element's first child holds the template body. An empty
                            ' element has none and is left as it is.
                            Dim sScriptBody As String = aProjChildNode.ChildNodes(0)?.InnerText
                            If Not String.IsNullOrEmpty(sScriptBody) Then
                                'replace {{{chartX}}} in text item custom template with corresponding {{{itemX}}}
                                sScriptBody = Regex.Replace(sScriptBody, "\{{3}chart(\d+)\}{3}", "{{{item$1}}}", RegexOptions.IgnoreCase)
                                ' Writes the rewritten text back through the same first child that
                                ' was read. A body with no placeholders is reassigned unchanged.
                                aProjChildNode.ChildNodes(0).InnerText = sScriptBody
                            End If
                        End If
                    ' Project children other than database and customscript elements are left
                    ' untouched.
                    Case Else
                        'noop
                End Select
            Next

        End If

    End Sub

End Class
End Namespace

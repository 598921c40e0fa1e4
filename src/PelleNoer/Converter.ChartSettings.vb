' Upgrades chart records in a project XML tree during a version conversion. It walks every table
' with TblLoaded "1" under each database element. Moving to version 9, it strips a trailing "|"
' from chart Y field names. Moving to version 12, it adds palette and alpha attributes, can
' flatten 3D bar types, and marks charts with an unsupported type code for deletion. Charts and
' tables are collected in lists and removed only after their loop, so ChildNodes is never changed
' while it is being enumerated.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.Collections.Generic
Imports Newtonsoft.Json
Imports Microsoft.ClearScript
Imports Microsoft.ClearScript.V8

Namespace PelleNoer
Partial Public Class Converter
#Region "Version-specific changes"
    ''' <summary>
    ''' Edits ProjNode's descendants in place, using the class's version fields and the "1"-valued
    ''' string settings Convert3dCharts and RemoveUnsupportedReports.
    ''' </summary>
    Private Sub ProcessChartSettings(ByRef ProjNode As Xml.XmlElement)
        Dim blnDeleteChart As Boolean = False
        Dim blnUnsupportedReport As Boolean = False
        For Each xmlTopNode As XmlNode In ProjNode.ChildNodes
            If xmlTopNode.Name.ToLower = "database" Then
                Dim l_TablesToDelete As New List(Of XmlNode)
                For Each xmlNodeA As XmlNode In xmlTopNode.ChildNodes
                    If xmlNodeA.Name.ToLower = "table" Then
                        Dim l_TableNode As XmlElement = xmlNodeA
                        Dim tblLoaded As String = l_TableNode.GetAttribute("TblLoaded")
                        ' Reset for each table so a deleted chart in one table does not mark the
                        ' next table for removal.
                        blnUnsupportedReport = False
                        If tblLoaded = "1" Then
                            Dim l_ChartsToDelete As New List(Of XmlNode)
                            For Each xmlNodeB As XmlNode In xmlNodeA.ChildNodes
                                If xmlNodeB.Name.ToLower = "chart" Then
                                    Dim l_ChartNode As XmlElement = xmlNodeB
                                    'remove trailing separator from the chart Y field name
                                    If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 9 And m_TargetIntVer >= 9 Then
                                        Dim strYFldName As String = l_ChartNode.GetAttribute("ChartYFldName")
                                        ' GetAttribute returns an empty string for a missing
                                        ' attribute, so the empty check also skips charts without
                                        ' one; for example, "Sales|" becomes "Sales".
                                        If Not String.IsNullOrEmpty(strYFldName) AndAlso strYFldName.Substring(strYFldName.Length - 1) = "|" Then
                                            strYFldName = strYFldName.Substring(0, strYFldName.Length - 1)
                                            l_ChartNode.SetAttribute("ChartYFldName", strYFldName)
                                        End If
                                    End If
                                    If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 12 And m_TargetIntVer >= 12 Then
                                        'Add new parms to chart records
                                        l_ChartNode.SetAttribute("ChartColorPalette", "")
                                        l_ChartNode.SetAttribute("ChartAlpha", "0")
                                        Dim chartType As String = l_ChartNode.GetAttribute("ChartType")
                                        'convert 3d bar charts to 2d if needed
                                        If Convert3dCharts = "1" Then
                                            ' The length check protects the Substring calls below.
                                            ' The two explicit codes must be tested before the
                                            ' general rule, which would turn "4111" into "4011"
                                            ' instead of "4001". For example, "2130" becomes
                                            ' "2030".
                                            If chartType?.Length = 4 Then
                                                If chartType = "4111" Then
                                                    chartType = "4001"
                                                ElseIf chartType = "4141" Then
                                                    chartType = "4031"
                                                ElseIf chartType.Substring(1, 1) = "1" Then
                                                    chartType = chartType.Substring(0, 1) & "0" & chartType.Substring(2)
                                                End If
                                            End If
                                            ' Written back even when the code is unchanged or not
                                            ' four characters long.
                                            l_ChartNode.SetAttribute("ChartType", chartType)
                                        End If
                                        Dim l_Array = {"1", "2", "3", "4"}
                                        ' A chart is kept only if its code has four characters,
                                        ' starts with 1 to 4, and is not a 3D code. When
                                        ' conversion is off, "3120" is deleted while "3020" is
                                        ' kept. "5020" and a missing type are always deleted.
                                        If chartType?.Length = 4 AndAlso
                                            Array.IndexOf(l_Array, chartType.Substring(0, 1)) >= 0 AndAlso
                                            chartType <> "4111" AndAlso
                                            chartType <> "4141" AndAlso
                                            chartType.Substring(1, 1) <> "1" Then
                                            blnDeleteChart = False
                                        Else
                                            'set flag for deletion
                                            blnDeleteChart = True
                                        End If
                                        'Check for unsupported report types
                                        If blnDeleteChart Then
                                            blnUnsupportedReport = True
                                            l_ChartsToDelete.Add(xmlNodeB)
                                        End If
                                    End If
                                End If
                            Next
                            'delete chart records
                            For Each item As XmlNode In l_ChartsToDelete
                                ' Removing the charts happens after enumeration has finished,
                                ' because removing them inside the loop would skip siblings.
                                xmlNodeA.RemoveChild(item)
                            Next
                            ' A table is dropped only on the version 12 path, and only if the
                            ' setting is "1" and at least one of its charts was deleted.
                            If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 12 And m_TargetIntVer >= 12 Then
                                'delete report settings for unsupported report types
                                If RemoveUnsupportedReports = "1" And blnUnsupportedReport = True Then
                                    l_TablesToDelete.Add(xmlNodeA)
                                End If
                            End If
                        End If

                    End If
                Next
                ' Tables are removed from the database element after its child loop ends, for the
                ' same enumeration reason as the charts.
                For Each item As XmlNode In l_TablesToDelete
                    xmlTopNode.RemoveChild(item)
                Next
            End If
        Next
    End Sub
#End Region
End Class
End Namespace

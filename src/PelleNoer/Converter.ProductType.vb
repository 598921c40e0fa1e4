' Converts a project XML tree from one product type to another, and upgrades it across internal
' versions when an upgrade is allowed. ProcessProductType is the entry point and does nothing when
' the source and target types match. Otherwise it rewrites Database tables and their fields, and
' may clone generated tables into REPORT tables after ConvertToReport finds references to them. It
' then sets the menu type, calls LoadDefault to fill absent attributes from current-user registry
' settings, and calls ConvertExtensions to drop or rename extensions. Option Compare Text makes
' every VB `=`/`<>` string test in the file case-insensitive, but String.Compare calls are not
' affected.
Option Compare Text

Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.IO
Imports Newtonsoft.Json
Imports Microsoft.Win32
Imports System.Windows.Forms

Namespace PelleNoer
Partial Public Class Converter

    ''' <summary>
    ''' Works in place on the project element and returns True whenever it returns. It reads the
    ''' shared m_ source/target version and product-type fields, which must be set before the call.
    ''' The order matters: table and field edits come first, then menus, then registry defaults,
    ''' then extensions.
    ''' </summary>
    Private Function ProcessProductType(ByRef oNode As XmlElement) As Boolean

        ' When the types match, nothing else runs, including LoadDefault and ConvertExtensions.
        If m_SourcePrdType = m_TargetPrdType Then
            Return True
        End If

        ' Gantt removal needs an allowed upgrade that goes from below version 12 to 12 or above,
        ' with source type 2 and target type 1.
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 12 And _
            m_TargetIntVer >= 12 And m_SourcePrdType = 2 And m_TargetPrdType = 1 Then
            ' The XPath is absolute, so the search starts at the document root and does not depend
            ' on the node it is called from.
            Dim oGanttTables As XmlNodeList = oNode.ParentNode.SelectNodes("/Project/Database/Table[@TblReportType='gantt']")
            If oGanttTables.Count > 0 Then
                ' Only the string "1" removes them. With any other value the gantt tables stay,
                ' and the upgrade branch below turns their report type into "summary".
                If RemoveGanttCharts = "1" Then
                    For Each oTable As XmlNode In oGanttTables
                        oTable.ParentNode.RemoveChild(oTable)
                    Next
                End If
            End If
        End If

        ' A fresh ProjID is given only when the target version is below 12.
        If m_UpgradeRequired And m_AllowUpgrade And m_TargetIntVer < 12 Then
            oNode.SetAttribute("ProjID", NewGuid())
        End If

        ' Cleared for every differing product-type conversion, upgrade or not.
        oNode.SetAttribute("OtherGenList", String.Empty)
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 12 And _
            m_TargetIntVer >= 12 And m_TargetPrdType = 1 Then
            oNode.SetAttribute("ListExport", "1")
        End If

        Dim sSection As String = String.Empty
        Dim sLoaded As String = String.Empty
        Dim sTblName As String = String.Empty
        Dim sTblType As String = String.Empty
        Dim sTblReportType As String = String.Empty
        Dim sTblRptSrc As String = String.Empty
        Dim sTblGen As String = String.Empty

        ' This first pass handles only Database sections. Menus get their own later pass, so they
        ' are set after every table change.
        For Each oChildNode As XmlNode In oNode.ChildNodes
            sSection = oChildNode.Name.ToLower()

            If sSection = "database" Then
                For Each oTable As XmlNode In oChildNode.ChildNodes
                    If oTable.Name.ToLower() = "table" Then
                        ' Every table loses its TblGenList, whichever branch follows.
                        CType(oTable, XmlElement).SetAttribute("TblGenList", String.Empty)

                        ' These are snapshots taken before any edit. Later tests use the original
                        ' values even after the attributes change. For example, a non-report table
                        ' with TblRptSrc "X" has that attribute cleared below, but its fields
                        ' still get "X" as the default FldTagLnkTbl.
                        sLoaded = CType(oTable, XmlElement).GetAttribute("TblLoaded")
                        sTblName = CType(oTable, XmlElement).GetAttribute("TblName")
                        sTblType = CType(oTable, XmlElement).GetAttribute("TblType")
                        sTblReportType = CType(oTable, XmlElement).GetAttribute("TblReportType")
                        sTblRptSrc = CType(oTable, XmlElement).GetAttribute("TblRptSrc")
                        sTblGen = CType(oTable, XmlElement).GetAttribute("TblGen")

                        ' Upgrade branch, for crossing into version 12+ with target type 1. Unlike
                        ' the gantt removal, it does not check the source type. All other
                        ' conversions use the Else branch.
                        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 12 And _
                            m_TargetIntVer >= 12 And m_TargetPrdType = 1 Then

                            ' make sure default table is TRUE
                            ' since we always generate in new code, SPA, etc (not elistview)
                            CType(oTable, XmlElement).SetAttribute("TblListExport", "1")

                            ' if not a report in V11, must be converted
                            ' so just default report type to ""
                            If sTblType <> "REPORT" Then
                                ' The third argument makes the match case-insensitive, so "RPT" or
                                ' "Rpt" is also cleared.
                                If String.Compare(sTblReportType, "rpt", True) = 0 Then
                                    CType(oTable, XmlElement).SetAttribute("TblReportType", "")
                                End If
                                If Not String.IsNullOrEmpty(sTblRptSrc) Then
                                    CType(oTable, XmlElement).SetAttribute("TblRptSrc", "")
                                End If
                            End If

                            ' Covers gantt tables left in place by the removal step.
                            If sTblReportType = "gantt" Then
                                CType(oTable, XmlElement).SetAttribute("TblReportType", "summary")
                            End If

                            ' Field default and lookup migration runs only when the source product
                            ' type is 2.
                            If m_SourcePrdType = 2 Then
                                For Each oField As XmlNode In oTable.ChildNodes
                                    If oField.Name.ToLower() = "field" Then
                                        Dim tmpValue As String
                                        ' FldDefaultSearch is copied into FldSearchDefault. The
                                        ' original attribute is never changed.
                                        Dim sFldDefaultSearch As String = CType(oField, XmlElement).GetAttribute("FldDefaultSearch")
                                        Dim sFldTypeName As String = CType(oField, XmlElement).GetAttribute("FldTypeName")
                                        ' For DOUBLE fields, zero and non-numeric text both count
                                        ' as no default. "0.0" becomes empty, "abc" becomes empty,
                                        ' and "1.5" is copied as is. Other types are copied
                                        ' unchecked.
                                        If sFldTypeName = "DOUBLE" Then
                                            If IsNumeric(sFldDefaultSearch) Then
                                                If Convert.ToDouble(sFldDefaultSearch) = 0 Then
                                                    sFldDefaultSearch = ""
                                                End If
                                            Else
                                                sFldDefaultSearch = ""
                                            End If
                                        End If

                                        ' default search
                                        If Not String.IsNullOrEmpty(sFldDefaultSearch) Then
                                            CType(oField, XmlElement).SetAttribute("FldSearchDefault", sFldDefaultSearch)
                                        End If

                                        ' load default
                                        sFldDefaultSearch = CType(oField, XmlElement).GetAttribute("FldDefault")
                                        ' Same zero test as above, but a zero FldDefault is also
                                        ' cleared on the element. A non-numeric FldDefault is
                                        ' skipped but left on the element.
                                        If sFldTypeName = "DOUBLE" Then
                                            If IsNumeric(sFldDefaultSearch) Then
                                                If Convert.ToDouble(sFldDefaultSearch) = 0 Then
                                                    sFldDefaultSearch = ""
                                                    CType(oField, XmlElement).SetAttribute("FldDefault", sFldDefaultSearch)
                                                End If
                                            Else
                                                sFldDefaultSearch = ""
                                            End If
                                        End If

                                        ' default search
                                        If Not String.IsNullOrEmpty(sFldDefaultSearch) Then
                                            ' A non-empty FldDefault overrides the value set from
                                            ' FldDefaultSearch. With FldDefaultSearch "5" and
                                            ' FldDefault "7", FldSearchDefault ends as "7".
                                            CType(oField, XmlElement).SetAttribute("FldSearchDefault", sFldDefaultSearch)
                                        End If

                                        ' load default2
                                        sFldDefaultSearch = CType(oField, XmlElement).GetAttribute("FldDefault2")

                                        ' default search2
                                        If Not String.IsNullOrEmpty(sFldDefaultSearch) Then
                                            ' FldDefault2 is copied with no DOUBLE or zero check.
                                            CType(oField, XmlElement).SetAttribute("FldSearchDefault2", sFldDefaultSearch)
                                        End If

                                        ' change textbox to use lookup table
                                        Dim sFldName As String = CType(oField, XmlElement).GetAttribute("FldName")
                                        Dim sFldHtmlTag As String = CType(oField, XmlElement).GetAttribute("FldHtmlTag")
                                        Dim sFldSelectType As String = CType(oField, XmlElement).GetAttribute("FldSelectType")
                                        Dim sFldDateSearch As String = CType(oField, XmlElement).GetAttribute("FldDateSearch")
                                        Dim sFldFilterName As String = CType(oField, XmlElement).GetAttribute("FldFilterName")
                                        Dim sFldGroupByType As String = CType(oField, XmlElement).GetAttribute("FldGroupByType")
                                        ' True when FldDateSearch or FldFilterName is non-empty,
                                        ' or when FldGroupByType is non-empty and not "n". Because
                                        ' of Option Compare Text, "N" also counts as "n".
                                        Dim isdatesearch As Boolean = Not String.IsNullOrEmpty(sFldDateSearch) Or Not String.IsNullOrEmpty(sFldFilterName) Or _
                                            (Not String.IsNullOrEmpty(sFldGroupByType) AndAlso sFldGroupByType <> "n")
                                        ' The SELECT, RADIO, CHECKBOX and TEXT tag tests ignore
                                        ' case. The two-argument compare on FldSelectType is
                                        ' case-sensitive, so "table" does not qualify a TEXT
                                        ' field.
                                        If String.Compare(sFldHtmlTag, "SELECT", True) = 0 Or String.Compare(sFldHtmlTag, "RADIO", True) = 0 Or _
                                            String.Compare(sFldHtmlTag, "CHECKBOX", True) = 0 Or (String.Compare(sFldHtmlTag, "TEXT", True) = 0 And _
                                            String.Compare(sFldSelectType, "Table") = 0) Or isdatesearch Then

                                            Dim sFldTagLnkTbl As String = CType(oField, XmlElement).GetAttribute("FldTagLnkTbl")
                                            Dim sFldTagLnkFld As String = CType(oField, XmlElement).GetAttribute("FldTagLnkFld")
                                            Dim sFldTagLnkDisplay As String = CType(oField, XmlElement).GetAttribute("FldTagLnkDisplay")
                                            If String.IsNullOrEmpty(sFldTagLnkTbl) Then
                                                ' IIf evaluates both branches. It picks the table's
                                                ' original report source if there was one, and the
                                                ' table's own name otherwise.
                                                tmpValue = Convert.ToString(IIf(String.IsNullOrEmpty(sTblRptSrc), sTblName, sTblRptSrc))
                                                CType(oField, XmlElement).SetAttribute("FldTagLnkTbl", tmpValue)
                                            End If

                                            ' Lookup settings are written only when neither link
                                            ' field nor display field exists. The field then looks
                                            ' up its own distinct values, sorted ascending. Only
                                            ' date-search fields are forced to SELECT, so a TEXT
                                            ' field with select type Table keeps its tag.
                                            If String.IsNullOrEmpty(sFldTagLnkFld) And String.IsNullOrEmpty(sFldTagLnkDisplay) Then
                                                If isdatesearch Then
                                                    CType(oField, XmlElement).SetAttribute("FldHtmlTag", "SELECT")
                                                End If
                                                CType(oField, XmlElement).SetAttribute("FldSelectType", "Table")
                                                CType(oField, XmlElement).SetAttribute("FldTagLnkFld", sFldName)
                                                CType(oField, XmlElement).SetAttribute("FldTagLnkDisplay", sFldName)
                                                CType(oField, XmlElement).SetAttribute("FldTagLnkDistinct", "1")
                                                CType(oField, XmlElement).SetAttribute("FldTagLnkOrderBy", sFldName)
                                                CType(oField, XmlElement).SetAttribute("FldTagLnkOrderType", "ASC")
                                            End If
                                        End If
                                    End If
                                Next
                            End If

                            ' create report if needed
                            Dim NewTblName = ResolveTblName(oChildNode.OwnerDocument, sTblName)

                            ' Only loaded, generated, non-REPORT tables can gain a report.
                            ' NewTblName is resolved for every upgraded table, even ones that fail
                            ' this test.
                            If sLoaded = "1" AndAlso sTblGen = "1" AndAlso _
                                sTblType <> "REPORT" Then
                                ' create new report
                                Dim HasReport As Boolean = ConvertToReport(oChildNode.OwnerDocument, sTblName, NewTblName)

                                ' if report is created
                                If HasReport Then
                                    ' ConvertToReport has already pointed dashboard items and
                                    ' drill charts at NewTblName. The menu and related-node calls
                                    ' pass the same old and new names.
                                    ResolveMenuItem(oChildNode.OwnerDocument, sTblName, NewTblName)

                                    ' table is converted, add the report
                                    Dim TblNode As XmlNode = oTable.Clone()
                                    ' Clone copies deeply, so the report gets the field edits made
                                    ' above, including any drill-parameter flags that are turned
                                    ' off on the original below.
                                    CType(TblNode, XmlElement).SetAttribute("TblName", NewTblName)

                                    RenameRelatedNodes(oChildNode.OwnerDocument, sTblName, NewTblName)

                                    CType(TblNode, XmlElement).SetAttribute("TblType", "REPORT")
                                    CType(TblNode, XmlElement).SetAttribute("TblReportType", "summary")
                                    CType(TblNode, XmlElement).SetAttribute("TblRptSrc", sTblName)
                                    ' REPORT is set before the append, so if the running loop
                                    ' reaches this clone it fails the non-REPORT test and is not
                                    ' converted again.
                                    oChildNode.AppendChild(TblNode)

                                    ' The source table stays in the project but is no longer
                                    ' generated. The new report stands in for it.
                                    CType(oTable, XmlElement).SetAttribute("TblGen", "0")

                                    ' get all fields with drill down
                                    ' if there is any drill down parameters fields, turn it off
                                    Dim oFields As XmlNodeList = oTable.SelectNodes("Field[@FldDrillParameter='1']")
                                    ' Only the original table's drill parameters are reset. The
                                    ' clone made earlier keeps them.
                                    For Each oField As XmlElement In oFields
                                        oField.SetAttribute("FldDrillParameter", "0")
                                    Next
                                End If
                            End If
                        Else
                            ' Non-upgrade path: only the report type changes, based on the target
                            ' type. Custom reports are left untouched, and target types other than
                            ' 1 or 2 change nothing.
                            If sTblType = "REPORT" Then
                                ' Report
                                If sTblReportType <> "custom" Then      ' not a custom SQL report
                                    If m_TargetPrdType = 1 Then 'Application Generator
                                        CType(oTable, XmlElement).SetAttribute("TblReportType", String.Empty)
                                    ElseIf m_TargetPrdType = 2 Then     'Application Maker
                                        CType(oTable, XmlElement).SetAttribute("TblReportType", "summary")
                                    End If
                                End If
                            Else
                                ' Non Report
                                If m_TargetPrdType = 1 Then 'Application Generator
                                    CType(oTable, XmlElement).SetAttribute("TblReportType", String.Empty)
                                ElseIf m_TargetPrdType = 2 Then     'Application Maker
                                    CType(oTable, XmlElement).SetAttribute("TblReportType", "rpt")
                                End If
                            End If
                        End If

                    End If
                Next
            End If
        Next

        ' Runs after every table is processed. Only Menu children are touched.
        For Each oChildNode As XmlNode In oNode.ChildNodes
            sSection = oChildNode.Name.ToLower()

            If sSection = "menu" Then
                ' menu
                If m_TargetPrdType = 1 Then 'Application Generator
                    CType(oChildNode, XmlElement).SetAttribute("MenuType", String.Empty)

                ElseIf m_TargetPrdType = 2 Then     'Application Maker
                    CType(oChildNode, XmlElement).SetAttribute("MenuType", "Table")
                End If
            End If
        Next

        ' This runs after conversion because SetRegValueToNode fills only absent attributes, so
        ' registry defaults never override values set above. Extensions are handled last.
        LoadDefault(oNode)
        ConvertExtensions(oNode)

        Return True

    End Function

    ''' <summary>
    ''' Reads defaults from HKEY_CURRENT_USER, from subkeys under
    ''' Software\&lt;p_prodname&gt;\&lt;p_ver&gt;\Settings named Project, Database, Table, Chart and
    ''' Field. Each value name becomes an attribute name on the matching element, and existing
    ''' attributes are kept. Subkeys are opened read-only, and a missing subkey skips its level.
    ''' Always returns True.
    ''' </summary>
    Private Function LoadDefault(ByRef oNode As XmlElement) As Boolean
        Dim regkey As RegistryKey
        Dim regkeypath As String
        regkey = Registry.CurrentUser
        ' With p_prodname "A" and p_ver "B", the path is Software\A\B\Settings\Project.
        regkeypath = "Software\" & p_prodname & "\" & p_ver & "\Settings\Project"
        Dim subkey As RegistryKey = regkey.OpenSubKey(regkeypath)
        If Not subkey Is Nothing Then
            Dim valueNames As String() = subkey.GetValueNames()
            For Each valueName As String In valueNames
                Dim value As Object = subkey.GetValue(valueName)
                Dim kind As RegistryValueKind = subkey.GetValueKind(valueName)
                SetRegValueToNode(oNode, valueName, value, kind)
            Next
        End If

        ' The level subkeys are opened once, then reused for every table, chart and field found in
        ' the walk.
        Dim regkeypath_database As String = "Software\" & p_prodname & "\" & p_ver & "\Settings\Database"
        Dim subkey_database As RegistryKey = regkey.OpenSubKey(regkeypath_database)

        Dim regkeypath_table As String = "Software\" & p_prodname & "\" & p_ver & "\Settings\Table"
        Dim subkey_table As RegistryKey = regkey.OpenSubKey(regkeypath_table)

        Dim regkeypath_chart As String = "Software\" & p_prodname & "\" & p_ver & "\Settings\Chart"
        Dim subkey_chart As RegistryKey = regkey.OpenSubKey(regkeypath_chart)

        Dim regkeypath_field As String = "Software\" & p_prodname & "\" & p_ver & "\Settings\Field"
        Dim subkey_field As RegistryKey = regkey.OpenSubKey(regkeypath_field)

        Dim oChildNode As XmlNode
        For Each oChildNode In oNode.ChildNodes
            Dim sNodeName As String
            sNodeName = oChildNode.Name.ToLowerInvariant
            ' Table, Chart and Field defaults are nested under this check, so they are applied
            ' only when the Database subkey exists.
            If sNodeName = "database" Then
                If Not subkey_database Is Nothing Then
                    Dim valueNames As String() = subkey_database.GetValueNames()
                    For Each valueName As String In valueNames
                        Dim value As Object = subkey_database.GetValue(valueName)
                        Dim kind As RegistryValueKind = subkey_database.GetValueKind(valueName)

                        ' For source type 2, MaxUploadSize is written unconditionally, overwriting
                        ' any existing value. The SetRegValueToNode call that follows then finds
                        ' it present and leaves it alone.
                        If m_SourcePrdType = 2 And valueName = "MaxUploadSize" Then
                            CType(oChildNode, XmlElement).SetAttribute(valueName, Convert.ToString(value))
                        End If
                        SetRegValueToNode(oChildNode, valueName, value, kind)

                    Next

                    For Each oGrandChildNode As XmlNode In oChildNode.ChildNodes
                        ' Only Table elements directly under Database are visited. Chart and Field
                        ' are taken only as direct children of a table.
                        If oGrandChildNode.Name.ToLowerInvariant = "table" Then
                            If Not subkey_table Is Nothing Then
                                Dim valueNamesTbl As String() = subkey_table.GetValueNames()
                                For Each valueName As String In valueNamesTbl
                                    Dim value As Object = subkey_table.GetValue(valueName)
                                    Dim kind As RegistryValueKind = subkey_table.GetValueKind(valueName)
                                    SetRegValueToNode(oGrandChildNode, valueName, value, kind)
                                Next
                            End If

                            For Each oGreatGrandChildNode As XmlNode In oGrandChildNode.ChildNodes
                                If oGreatGrandChildNode.Name.ToLowerInvariant = "chart" Then
                                    If Not subkey_chart Is Nothing Then
                                        Dim valueNamesChart As String() = subkey_chart.GetValueNames()
                                        For Each valueName As String In valueNamesChart
                                            Dim value As Object = subkey_chart.GetValue(valueName)
                                            Dim kind As RegistryValueKind = subkey_chart.GetValueKind(valueName)
                                            SetRegValueToNode(oGreatGrandChildNode, valueName, value, kind)
                                        Next
                                    End If
                                End If
                                If oGreatGrandChildNode.Name.ToLowerInvariant = "field" Then
                                    If Not subkey_field Is Nothing Then
                                        Dim valueNamesField As String() = subkey_field.GetValueNames()
                                        For Each valueName As String In valueNamesField
                                            Dim value As Object = subkey_field.GetValue(valueName)
                                            Dim kind As RegistryValueKind = subkey_field.GetValueKind(valueName)
                                            SetRegValueToNode(oGreatGrandChildNode, valueName, value, kind)
                                        Next
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Converts the registry value with Convert.ToString and sets it only when the attribute is
    ''' missing, so repeated calls keep the first value written.
    ''' </summary>
    Private Sub SetRegValueToNode(ByRef oNode As XmlElement, ByVal [key] As String, ByVal value As Object, ByVal kind As RegistryValueKind)
        If Not oNode.HasAttribute(key) Then
            oNode.SetAttribute(key, Convert.ToString(value))
        End If
    End Sub

    ' Convert a table to a report (do not remove table)
    Private Function ConvertToReport(ByRef oDoc As XmlDocument, ByRef TblName As String, ByRef NewTblName As String) As Boolean
        ' Returns True when any of these hold: the table has Chart children, the table has fields
        ' marked as drill parameters, or a dashboard item or drill chart in a loaded, generated
        ' table names it. As a side effect, those dashboard and chart references are rewritten to
        ' NewTblName. This happens even when an earlier check already returned True, so the
        ' rewrite always runs.
        Dim HasReport As Boolean = False
        ' check if the table is used on any chart or report
        Dim oCharts As XmlNodeList = oDoc.SelectNodes("/Project/Database/Table[@TblName='" & TblName & "']/Chart")
        ' Any chart on the table itself is enough to need a report.
        If oCharts.Count > 0 Then
            HasReport = True
        End If

        ' check if any table fields are used as drilldown
        Dim oFields As XmlNodeList = oDoc.SelectNodes("/Project/Database/Table[@TblName='" & TblName & "']/Field[@FldDrillParameter='1']")
        If oFields.Count > 0 Then
            HasReport = True
        End If

        ' Every table is scanned, including the one being converted.
        Dim oTables As XmlNodeList = oDoc.SelectNodes("/Project/Database/Table")
        For Each oTable As XmlNode In oTables
            Dim sLoaded As String = CType(oTable, XmlElement).GetAttribute("TblLoaded")
            Dim sTblName As String = CType(oTable, XmlElement).GetAttribute("TblName")
            Dim sTblGen As String = CType(oTable, XmlElement).GetAttribute("TblGen")
            Dim sTblType As String = CType(oTable, XmlElement).GetAttribute("TblType")
            Dim sReportType As String = CType(oTable, XmlElement).GetAttribute("TblReportType")
            Dim sTblRptSrc As String = CType(oTable, XmlElement).GetAttribute("TblRptSrc")

            ' References held by tables that are not both loaded and generated are neither counted
            ' nor renamed.
            If sLoaded = "1" And sTblGen = "1" Then
                ' Rename all references to the report in dashboard/chart tables
                If sReportType = "dashboard" Then
                    ' Dashboard items point at source tables through their SourceTable attribute.
                    ' Matching is by the old name inside a single-quoted XPath literal.
                    Dim oRptItems As XmlNodeList = oTable.SelectNodes("DashboardItem[@SourceTable='" & TblName & "']")
                    If oRptItems.Count > 0 Then
                        HasReport = True
                    End If
                    For Each oRptItem As XmlNode In oRptItems
                        CType(oRptItem, XmlElement).SetAttribute("SourceTable", NewTblName)
                    Next
                End If

                ' Rename all references to the report in chart tables
                Dim oDrillCharts As XmlNodeList = oTable.SelectNodes("Chart[@ChartDrillTable='" & TblName & "']")
                ' Drill charts in any qualifying table also count, and they are repointed to the
                ' new report name.
                If oDrillCharts.Count > 0 Then
                    HasReport = True
                End If
                For Each oDrillChart As XmlNode In oDrillCharts
                    CType(oDrillChart, XmlElement).SetAttribute("ChartDrillTable", NewTblName)
                Next
            End If
        Next
        Return HasReport
    End Function

    ''' <summary>
    ''' Walks the Extension children of the project element. An extension is removed when
    ''' ExtensionFileExist reports its file missing. When the target version is 14+, a present
    ''' extension is instead renamed to a scoped name, and for CKEditor and TinyMCE its JSON
    ''' properties are adjusted. Always returns True.
    ''' </summary>
    Private Function ConvertExtensions(ByRef oNode As XmlElement) As Boolean
        Dim arrExt As List(Of String) = New List(Of String)
        Dim sNodeName As String
        For Each oChildNode As XmlNode In oNode.ChildNodes
            sNodeName = oChildNode.Name.ToLower
            If sNodeName = "extension" Then
                Dim sExtName As String = CType(oChildNode, XmlElement).GetAttribute("Name")
                ' A missing XmlFile attribute gives an empty string, so this lower-cases the file
                ' name used to build the new name.
                Dim sExtXmlFile As String = CType(oChildNode, XmlElement).GetAttribute("XmlFile")?.ToLower()
                If Not ExtensionFileExist(sExtName, sExtXmlFile) Then
                    ' Names are collected here and the nodes removed after the walk, so the
                    ' ChildNodes enumeration runs over an unchanged list.
                    arrExt.Add(sExtName)
                Else
                    If m_TargetIntVer >= 14 Then
                        ' for upgrading version 13 to higher version
                        Dim newExtName As String
                        ' The new name is the lower-cased file name without folder or extension.
                        ' For example, "Ext/CKEditor.xml" becomes "ckeditor", then
                        ' "@phpmaker/ckeditor" for a PHP target or "@aspnetmaker/ckeditor" for any
                        ' other target.
                        newExtName = Path.GetFileNameWithoutExtension(sExtXmlFile)
                        ' Under Option Compare Text, "php" also selects the PHP prefix.
                        If m_TargetProduct = "PHP" Then
                            newExtName = "@phpmaker/" & newExtName
                        Else
                            newExtName = "@aspnetmaker/" & newExtName
                        End If
                        CType(oChildNode, XmlElement).SetAttribute("Name", newExtName)
                        CType(oChildNode, XmlElement).SetAttribute("Template", newExtName)
                        ' The test uses the extension's name from before the rename.
                        If sExtName.EndsWith("ckeditor", StringComparison.OrdinalIgnoreCase) Or _
                                sExtName.EndsWith("tinymce", StringComparison.OrdinalIgnoreCase) Then
                            For Each oGrandChildNode As XmlNode In oChildNode.ChildNodes
                                If oGrandChildNode.Name.ToLower() = "extproject" Then
                                    For Each oGreatGrandChildNode As XmlNode In oGrandChildNode.ChildNodes
                                        If oGreatGrandChildNode.Name?.ToLower() = "properties" Then
                                            ' The first child of Properties must be a CDATA
                                            ' section holding a JSON array of properties. Any
                                            ' other node type makes the CType cast throw.
                                            Dim jsonString As String = CType(oGreatGrandChildNode.FirstChild, XmlCDataSection).Data
                                            Dim listExtProject As List(Of AGProperty) = JsonConvert.DeserializeObject(Of List(Of AGProperty))(jsonString)
                                            Dim findAGProperty As AGProperty
                                            ' For ASPX, one Overwrite entry and one Version entry
                                            ' are removed if present. For PHP, they are added when
                                            ' absent. Any other product leaves the list as it is.
                                            If m_TargetProduct = "ASPX" Then
                                                findAGProperty = listExtProject.Find(Function(x) x.Id = "Overwrite")
                                                If Not findAGProperty Is Nothing Then
                                                    listExtProject.Remove(findAGProperty)
                                                End If
                                                findAGProperty = listExtProject.Find(Function(x) x.Id = "Version")
                                                If Not findAGProperty Is Nothing Then
                                                    listExtProject.Remove(findAGProperty)
                                                End If
                                            ElseIf m_TargetProduct = "PHP" Then
                                                findAGProperty = listExtProject.Find(Function(x) x.Id = "Overwrite")
                                                If findAGProperty Is Nothing Then
                                                    Dim newProp As AGProperty = New AGProperty()
                                                    newProp.Id = "Overwrite"
                                                    newProp.Type = "Boolean"
                                                    newProp.Value = "1"
                                                    listExtProject.Add(newProp)
                                                End If
                                                findAGProperty = listExtProject.Find(Function(x) x.Id = "Version")
                                                ' A missing Version is added only for CKEditor
                                                ' extensions, so TinyMCE receives only the Overwrite
                                                ' entry.
                                                If findAGProperty Is Nothing AndAlso sExtName.EndsWith("ckeditor", StringComparison.OrdinalIgnoreCase) Then
                                                    Dim newProp As AGProperty = New AGProperty()
                                                    newProp.Id = "Version"
                                                    newProp.Type = "String"
                                                    newProp.Value = "dev-full/stable" ' default version
                                                    listExtProject.Add(newProp)
                                                End If
                                            End If
                                            ' The CDATA is rewritten from the list even when
                                            ' nothing was added or removed, so its JSON text is
                                            ' always regenerated by Json.NET.
                                            jsonString = JsonConvert.SerializeObject(listExtProject)
                                            CType(oGreatGrandChildNode.FirstChild, XmlCDataSection).Data = jsonString
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        Next

        For Each sExtName As String In arrExt
            ' The lookup is absolute and matches on the Name attribute. oNode must be the /Project
            ' element for the found node to be its child.
            Dim node As XmlNode = oNode.OwnerDocument.SelectSingleNode("/Project/Extension[@Name='" & sExtName & "']")
            oNode.RemoveChild(node)
        Next
        ' Returns True whatever was removed or renamed.
        Return True
    End Function

End Class
End Namespace

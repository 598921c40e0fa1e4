' Builds the converter's tables of product versions and property specs, and provides helpers that
' a conversion pass calls on a project's XML nodes. The extproject helpers read, write and remove
' named properties on an "extproject" child, either as XML attributes or as a JSON array held in
' the CDATA of a "properties" element. GetTableInfo collects master/detail links from Table nodes
' into m_MasterDetails, and ProcessMasterDetail later writes them back as MasterDetail elements.
' GetFieldInfo records combo-box pairs that PropertyOverride reads, through m_CurField, to fill
' FldParentSelect. Option Compare Text makes every VB string comparison here case-insensitive,
' including those inside lambdas.
Option Compare Text

Imports System.Xml
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json

Namespace PelleNoer
Partial Public Class Converter
    Dim ewPrpDefaultValue As String = ""

    ''' <summary>
    ''' Used to create the elements that ProcessMasterDetail appends, so it must be the document
    ''' that owns the node passed there; XmlNode.AppendChild rejects a node created by another
    ''' document.
    ''' </summary>
    Private currentXmlDoc As XmlDocument '' Current xml document

    Private m_SourceProduct As String = ""
    Private m_SourceLogo As String = ""
    Private m_SourceVersion As String = ""
    Private m_NodeType As String = ""
    ''' <summary>
    ''' The table and field being converted; PropertyOverride compares m_CurField with the
    ''' m_SecondCombo entries.
    ''' </summary>
    Private m_CurTable As String = "" ' for subforms/y combo box fix
    Private m_CurField As String = "" ' for subforms/y combo box fix
    ''' <summary>
    ''' Parallel arrays filled by GetFieldInfo: slot 0 is an empty placeholder, and entry i of
    ''' m_FirstCombo is the field whose FldSelectOnChange names entry i of m_SecondCombo.
    ''' </summary>
    Private m_FirstCombo() As String '  for subforms/y combo box fix
    Private m_SecondCombo() As String '  for subforms/y combo box fix
    Private m_TargetProduct As String = ""
    Private m_TargetLogo As String = ""
    Private m_TargetVersion As String = ""
    Private m_ErrorMessage As String = ""
    Private p_DefaultDateFormat As String = ""
    ''' <summary>
    ''' These option flags hold "0" or "1" as strings rather than Booleans.
    ''' </summary>
    Private ImportReportProject As String = "0"
    Private RemoveGanttCharts As String = "0"
    Private Convert3dCharts As String = "0"
    Private RemoveUnsupportedReports As String = "0"
    Private UpdateReportProject As String = "0"
    Private ReportProjectFolder As String = ""
    ''' <summary>
    ''' One-based: slot 0 is never filled and m_MasterDetailCount is the index of the last filled
    ''' entry, so the array stays Nothing until GetTableInfo first adds a link.
    ''' </summary>
    Private m_MasterDetails() As AGMasterDetail = Nothing
    Private m_MasterDetailCount As Integer

    ''' <summary>
    ''' Turns a hyphenated code into an upper-case first part followed by each later part
    ''' capitalised, e.g. "en-us" gives "EN" + "Us" = "ENUs", and "zh-hant-tw" gives "ZHHantTw".
    ''' </summary>
    Private Function ConvertRegion(ByVal value As String) As String
        Dim parts = value.Split("-"c).ToList()
        If parts.Count > 0 Then
            Dim lang = parts(0).ToUpperInvariant()
            Dim country As String = ""
            For i = 1 To parts.Count - 1
                country &= PascalCase(parts(i))
            Next
            Return lang + country
        End If
        Return value
    End Function

    ''' <summary>
    ''' Splits on hyphens, drops empty pieces, upper-cases the first letter of each piece and
    ''' lower-cases the rest, then joins them without separators, so "us" gives "Us" and "a-bC"
    ''' gives "ABc"; an empty input yields "".
    ''' </summary>
    Private Function PascalCase(ByVal value As String) As String
        Dim parts = value.Split(New Char() {"-"c}, StringSplitOptions.RemoveEmptyEntries)
        Return String.Join(String.Empty, parts.Select(Function(v) v.Substring(0, 1).ToUpperInvariant() + v.Substring(1).ToLowerInvariant()).ToList())
    End Function

    ' Add extproject attribute
    Private Sub SetExtProjAttr(ByRef oNode As XmlElement, Name As String, Value As String, Optional Type As String = "String")
        ' Handles only the JSON form: for each "properties" element under each "extproject" child,
        ' it deserialises the list, updates every entry whose Id matches Name, or appends a new
        ' entry with the given Type when none matches, and writes the list back. A first child
        ' that is not a CDATA section makes the cast throw.
        Dim child As XmlNode
        For Each child In oNode.ChildNodes
            If child.Name.ToLower() = "extproject" Then
                Dim sub_child As XmlNode
                For Each sub_child In child.ChildNodes
                    If sub_child.Name?.ToLower() = "properties" Then ' >= 8.2.2
                        Dim data = CType(sub_child.FirstChild, XmlCDataSection).Data
                        Dim props = JsonConvert.DeserializeObject(Of List(Of AGProperty))(data)
                        ' FindAll, not Find, so duplicate entries with the same Id all get the new
                        ' value.
                        Dim cset = props.FindAll(Function(x) x.Id = Name)
                        If cset.Count = 0 Then
                            Dim prp As New AGProperty
                            prp.Id = Name
                            prp.Type = Type
                            prp.Value = Value
                            props.Add(prp)
                        Else
                            For Each prp In cset
                                prp.Value = Value
                            Next
                        End If
                        ' The whole list is reserialised and replaces the CDATA text, so the
                        ' stored JSON may change formatting even for untouched entries.
                        data = JsonConvert.SerializeObject(props)
                        CType(sub_child.FirstChild, XmlCDataSection).Data = data
                    End If
                Next
            End If
        Next
    End Sub

    ' Get extproject attribute
    Private Function GetExtProjAttr(ByRef oNode As XmlElement, Name As String) As String
        ' Returns the named value from the first "extproject" child; it returns "" when nothing
        ' matches, and also when the property has no value.
        Dim child As XmlNode
        For Each child In oNode.ChildNodes
            If child.Name?.ToLower() = "extproject" Then
                ' Sources before internal version 9 store properties as attributes; the answer
                ' comes from the first extproject child, even if that answer is empty.
                If m_SourceIntVer < 9 Then
                    If CType(child, XmlElement).HasAttribute(Name) Then
                        Return CType(child, XmlElement).GetAttribute(Name)
                    Else
                        Return String.Empty
                    End If
                Else ' >= 8.2.2
                    Dim sub_child As XmlNode
                    ' In the JSON form a miss does not return at once, so later "properties"
                    ' elements and extproject children are still searched.
                    For Each sub_child In child.ChildNodes
                        If sub_child.Name?.ToLower() = "properties" Then
                            Dim data = CType(sub_child.FirstChild, XmlCDataSection).Data
                            Dim props = JsonConvert.DeserializeObject(Of List(Of AGProperty))(data)
                            Dim prp = props.Find(Function(x) x.Id = Name)
                            If Not prp Is Nothing Then
                                Return System.Convert.ToString(prp.Value)
                            End If
                        End If
                    Next
                End If
            End If
        Next
        Return String.Empty
    End Function

    ' Remove extproject attribute
    Private Function RemoveExtProjAttr(ByRef oNode As XmlElement, Name As String) As Boolean
        ' Returns True only when something was removed. In the attribute form it answers from the
        ' first extproject child. In the JSON form it stops at the first "properties" element,
        ' whether or not the name is found there.
        Dim child As XmlNode
        For Each child In oNode.ChildNodes
            If child.Name?.ToLower() = "extproject" Then
                If m_SourceIntVer < 9 Then
                    If CType(child, XmlElement).HasAttribute(Name) Then
                        CType(child, XmlElement).RemoveAttribute(Name)
                        Return True
                    Else
                        Return False
                    End If
                Else ' >= 8.2.2
                    Dim sub_child As XmlNode
                    For Each sub_child In child.ChildNodes
                        If sub_child.Name.ToLower() = "properties" Then
                            Dim data = CType(sub_child.FirstChild, XmlCDataSection).Data
                            Dim props = JsonConvert.DeserializeObject(Of List(Of AGProperty))(data)
                            Dim prp = props.Find(Function(x) x.Id = Name)
                            If Not prp Is Nothing Then
                                ' Find removes only the first entry with that Id, whereas
                                ' SetExtProjAttr updates every duplicate.
                                props.Remove(prp)
                            Else
                                Return False
                            End If
                            data = JsonConvert.SerializeObject(props)
                            CType(sub_child.FirstChild, XmlCDataSection).Data = data
                            Return True
                        End If
                    Next
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Runs only when an upgrade is both allowed and required, the source version is below 2 and
    ''' the target product type is 1. It appends one MasterDetail element per collected link, each
    ''' with one Relation per field pair, so GetTableInfo must already have visited the Table nodes.
    ''' For example, a detail table "Lines" with TblMasterTbl "Orders", TblMasterFld "ID,Year" and
    ''' TblDetailFld "OrderID,OrderYear" produces two Relation elements.
    ''' </summary>
    Private Sub ProcessMasterDetail(ByRef oNode As XmlElement)
        ' Note: [MasterTable] and [DetailTable] are stored in the [Table] node
        Dim oMD As XmlElement
        Dim oRel As XmlElement
        Dim idx As Integer
        Dim ctr As Integer
        If m_AllowUpgrade And m_UpgradeRequired And m_SourceIntVer < 2 And m_TargetPrdType = 1 Then
            ' Starts at 1 because slot 0 is unused; with a count of 0 the loop body never runs, so
            ' the Nothing array is never indexed.
            For idx = 1 To m_MasterDetailCount
                oMD = currentXmlDoc.CreateElement("MasterDetail")
                oNode.AppendChild(oMD)
                oMD.SetAttribute("MasterTable", m_MasterDetails(idx).MasterTable)
                oMD.SetAttribute("DetailTable", m_MasterDetails(idx).DetailTable)
                ' DetailField has the same upper bound, which GetTableInfo checks before storing,
                ' so indexing it by ctr stays in range.
                For ctr = 0 To m_MasterDetails(idx).MasterField.GetUpperBound(0)
                    oRel = currentXmlDoc.CreateElement("Relation")
                    oMD.AppendChild(oRel)
                    oRel.SetAttribute("MasterField", m_MasterDetails(idx).MasterField(ctr))
                    oRel.SetAttribute("DetailField", m_MasterDetails(idx).DetailField(ctr))
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Records a master/detail link for a Table node only when TblName, TblMasterTbl, TblMasterFld
    ''' and TblDetailFld are all non-empty and both field lists hold the same number of
    ''' comma-separated names. Any exception is swallowed, leaving the collected links as they were.
    ''' Each call also overwrites m_NodeType.
    ''' </summary>
    Private Sub GetTableInfo(ByRef oNode As XmlElement)
        Dim sTbl As String
        Dim sMaster As String
        Dim sMasterFld As String
        Dim sDetailFld As String
        Dim aMaster() As String
        Dim aDetail() As String

        Try
            m_NodeType = oNode.Name.ToLower
            If m_NodeType = "table" Then
                sTbl = oNode.GetAttribute("TblName")
                sMaster = oNode.GetAttribute("TblMasterTbl")
                sMasterFld = oNode.GetAttribute("TblMasterFld")
                sDetailFld = oNode.GetAttribute("TblDetailFld")
                If sTbl <> "" And sMaster <> "" And sMasterFld <> "" And sDetailFld <> "" Then
                    ' The names are split on commas without trimming, so "A, B" yields "A" and "
                    ' B".
                    aMaster = sMasterFld.Split(","c)
                    aDetail = sDetailFld.Split(","c)
                    ' Unequal counts skip the table; for example, "A,B" against "X" gives upper
                    ' bounds 1 and 0.
                    If aMaster.GetUpperBound(0) = aDetail.GetUpperBound(0) Then
                        m_MasterDetailCount += 1
                        ' ReDim Preserve grows the array by one slot, and creates it on the first
                        ' call when it is still Nothing.
                        ReDim Preserve m_MasterDetails(m_MasterDetailCount)
                        m_MasterDetails(m_MasterDetailCount).MasterTable = sMaster
                        m_MasterDetails(m_MasterDetailCount).DetailTable = sTbl
                        ReDim m_MasterDetails(m_MasterDetailCount).MasterField(aMaster.GetUpperBound(0))
                        ReDim m_MasterDetails(m_MasterDetailCount).DetailField(aDetail.GetUpperBound(0))
                        For ctr = 0 To aMaster.GetUpperBound(0)
                            m_MasterDetails(m_MasterDetailCount).MasterField(ctr) = aMaster(ctr)
                            m_MasterDetails(m_MasterDetailCount).DetailField(ctr) = aDetail(ctr)
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the combo pairs from the direct Field children of the node, discarding earlier
    ''' pairs, so the pairs describe only the last node passed. For example, Field "Country" with
    ''' FldSelectOnChange "City" stores Country in m_FirstCombo(1) and City in m_SecondCombo(1).
    ''' Later, while m_CurField is "City", PropertyOverride gives FldParentSelect "Country".
    ''' </summary>
    Private Sub GetFieldInfo(ByRef oNode As XmlElement)
        Dim sFld As String
        Dim sTgt As String
        ' Resetting to one empty slot keeps index 0 as the placeholder that readers skip.
        ReDim m_FirstCombo(0)
        ReDim m_SecondCombo(0)
        Try
            For Each child As XmlNode In oNode.ChildNodes
                m_NodeType = child.Name.ToLower()
                If m_NodeType = "field" Then
                    sFld = CType(child, XmlElement).GetAttribute("FldName")
                    sTgt = CType(child, XmlElement).GetAttribute("FldSelectOnChange")
                    If sFld <> "" And sTgt <> "" Then
                        ' Both arrays grow together, so each pair keeps the same index in both.
                        ReDim Preserve m_FirstCombo(m_FirstCombo.GetUpperBound(0) + 1)
                        ReDim Preserve m_SecondCombo(m_SecondCombo.GetUpperBound(0) + 1)
                        m_FirstCombo(m_FirstCombo.GetUpperBound(0)) = sFld
                        m_SecondCombo(m_SecondCombo.GetUpperBound(0)) = sTgt
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    '' All product and property definitions and default values
    Public Sub New()
        ' Slot 0 of each table is allocated here and left empty, because DefineProdVer and
        ' DefinePrpSpec append at upper bound + 1; the product entries therefore occupy indexes 1
        ' to 7.
        ReDim m_ProdVer(0)
        DefineProdVer("ASP", "agp", "aspmaker", "ASPMaker", "ASPMaker", "aspmkrlogo")
        DefineProdVer("PHP", "pmp", "phpmaker", "PHPMaker", "PHPMaker", "phpmkrlogo")
        DefineProdVer("ASPX", "agx", "aspnetmaker", "ASPNETMaker", "ASP.NET Maker", "aspnetmkrlogo")
        DefineProdVer("ASR", "arp", "aspreportmaker", "ASPReportMaker", "ASP Report Maker", "asprptmkrlogo")
        DefineProdVer("PHR", "prp", "phpreportmaker", "PHPReportMaker", "PHP Report Maker", "phprptmkrlogo")
        DefineProdVer("ASRX", "nrp", "aspnetreportmaker", "ASPNETReportMaker", "ASP.NET Report Maker", "aspnetrptmkrlogo")
        DefineProdVer("DBAPP", "amp", "dbappmaker", "DBAppMaker", "DB AppMaker", "")

        ' Arguments are level, property name, default value, scope, then the override flag. Scope
        ' lists product codes, optionally with a version after an underscore, or "ALL".
        ReDim m_PrpSpec(0)
        ' BodySize is the only spec here registered without the override flag. None of these specs
        ' sets the registry flag, so LoadValue returns their default without a registry lookup.
        DefinePrpSpec("Project", "BodySize", "", "ALL")
        DefinePrpSpec("Project", "SessTimeOut", "20", "ASP,XML,ASPX", True)
        DefinePrpSpec("Project", "DefaultDateFormat", "0", "ALL", True)
        DefinePrpSpec("Project", "SetLocale", "0", "PHP", True)
        DefinePrpSpec("Project", "Locale", "", "PHP", True)
        DefinePrpSpec("Project", "CGI", "0", "PHP", True)
        DefinePrpSpec("Project", "CGIPath", "", "PHP", True)
        DefinePrpSpec("Project", "Ext", "php", "PHP", True)
        DefinePrpSpec("Project", "DefaultPage", "index.php", "PHP", True)
        DefinePrpSpec("Project", "DHTMLGrid", "0", "XML_2.0", True)
        DefinePrpSpec("Project", "UseCss", "1", "ASPX,ASP_3.1,XML_2.0,PHP_2.0", True)
        DefinePrpSpec("Project", "AppRootFolder", "", "ASP_5.0,PHP_4.0,ASPX_2.0", True)
        DefinePrpSpec("Project", "RptGrpSummaryColor1", "", "ASR_2.0,PHR_2.0", True)
        DefinePrpSpec("Project", "RptGrpSummaryColor2", "", "ASR_2.0,PHR_2.0", True)
        DefinePrpSpec("Project", "RptGrpSummaryColor3", "", "ASR_2.0,PHR_2.0", True)
        DefinePrpSpec("Project", "RptGrpSummaryColor4", "", "ASR_2.0,PHR_2.0", True)
        DefinePrpSpec("Database", "DBConnectionMethod", "", "PHP,JSP", True)
        DefinePrpSpec("Database", "DBURL", "", "PHP,JSP", True)
        DefinePrpSpec("Database", "SecDefault", "", "ALL", True)
        DefinePrpSpec("Database", "DBDotNetConnectionType", "", "ASPX", True)
        DefinePrpSpec("Database", "DBDotNetConnectionString", "", "ASPX", True)
        DefinePrpSpec("Table", "TblSecurity", "", "ALL", True)
        DefinePrpSpec("Table", "TblAnonymous", "0", "ASP_6.0,PHP_5.0,ASPX_4.0,ASR_2.0,PHR_2.0", True)
        DefinePrpSpec("Table", "TblDetailShowCount", "1", "ASP_8.0", True)
        DefinePrpSpec("Field", "FldParentSelect", "", "ASP_5.0,PHP_4.0,ASPX_3.0", True)
        DefinePrpSpec("Field", "FldCustomFunction", "", "XML", True)
        DefinePrpSpec("Field", "FldMemoCRLFReplace", "0", "ASP_7.0,PHP_6.0", True)
    End Sub

    '' ================================================================================
    '' Code intended to be common across all supported web based products
    '' Define a specific version of a product
    Private Sub DefineProdVer(ByRef ProdCode As String, ByRef ProdExt As String, _
                            ByRef ProdName As String, ByRef ProdIntName As String, _
                            ByRef ProdDispName As String, ByRef ProdLogo As String)

        ' Grows m_ProdVer by one slot and fills it. GetUpperBound throws NullReferenceException if
        ' the array was never allocated, so New allocates it before the first call. The ByRef
        ' arguments are only read.
        Dim intIdx As Integer
        intIdx = m_ProdVer.GetUpperBound(0) + 1
        ReDim Preserve m_ProdVer(intIdx)
        With m_ProdVer(intIdx)
            .ewProdCode = ProdCode
            .ewProdExtension = ProdExt
            .ewProdName = ProdName
            .ewProdIntName = ProdIntName
            .ewProdDispName = ProdDispName
            .ewProdLogo = ProdLogo
        End With
    End Sub
    ' Define a versioned property
    Private Sub DefinePrpSpec(ByVal PrpLevel As String, ByVal PrpName As String, _
                              ByVal PrpDefaultValue As String, ByVal PrpScope As String, _
                              Optional ByVal PrpOverride As Boolean = False, Optional ByVal PrpRegistry As Boolean = False)

        ' Same append pattern as DefineProdVer, over m_PrpSpec.
        Dim intIdx As Integer
        intIdx = m_PrpSpec.GetUpperBound(0) + 1
        ReDim Preserve m_PrpSpec(intIdx)
        With m_PrpSpec(intIdx)
            .ewPrpLevel = PrpLevel
            .ewPrpName = PrpName
            .ewPrpDefaultValue = PrpDefaultValue
            .ewPrpScope = PrpScope
            .ewPrpOverride = PrpOverride
            .ewPrpRegistry = PrpRegistry
        End With
    End Sub
    ' Load a specific property value if needed from the registry and default if not available
    Private Function LoadValue(ByRef oPrp As ewPropertySpec) As String
        ' For a spec with the registry flag, an empty or Nothing registry value falls back to the
        ' default; otherwise the default is returned directly.
        Dim sAns As String = ""

        If oPrp.ewPrpRegistry Then
            sAns = LoadRegistry(oPrp.ewPrpLevel, oPrp.ewPrpName)
            If String.IsNullOrEmpty(sAns) Then
                sAns = oPrp.ewPrpDefaultValue
            End If
        Else
            sAns = oPrp.ewPrpDefaultValue
        End If

        Return sAns
    End Function

    ''' <summary>
    ''' Chooses the target value for one property by its lower-cased name. Most cases use a node
    ''' attribute, the old value vOldParm or a conversion helper; names with no case fall through to
    ''' LoadValue. Any exception is swallowed and "" is returned.
    ''' </summary>
    Private Function PropertyOverride(ByRef oNode As XmlElement, oPrp As ewPropertySpec, vOldParm As String) As String
        Dim sAns As String = ""
        Dim bHandled As Boolean
        Dim sTmp As String
        Dim sTgt As String
        Try
            sTgt = ""
            sTmp = oPrp.ewPrpName
            ' Assumed handled unless the Case Else branch clears it.
            bHandled = True

            ' Default Date Format
            Select Case sTmp.ToLower
                Case "defaultdateformat"
                    sTgt = ConvertDefaultDateFormat(vOldParm)
                Case "setlocale"
                    ' A P_ attribute on the node takes priority; the old value is used only when
                    ' that attribute is missing or empty. For example, P_Ext "php5" wins over an
                    ' old "php".
                    sTgt = oNode.GetAttribute("P_SetLocale")
                    If String.IsNullOrEmpty(sTgt) Then
                        sTgt = vOldParm
                    End If
                Case "locale"
                    sTgt = oNode.GetAttribute("P_Locale")
                    If String.IsNullOrEmpty(sTgt) Then
                        sTgt = vOldParm
                    End If
                Case "cgi"
                    sTgt = oNode.GetAttribute("P_CGI")
                    If String.IsNullOrEmpty(sTgt) Then
                        sTgt = vOldParm
                    End If
                Case "cgipath"
                    sTgt = oNode.GetAttribute("P_CGIPath")
                    If String.IsNullOrEmpty(sTgt) Then
                        sTgt = vOldParm
                    End If
                Case "ext"
                    sTgt = oNode.GetAttribute("P_Ext")
                    If String.IsNullOrEmpty(sTgt) Then
                        sTgt = vOldParm
                    End If
                Case "defaultpage"
                    sTgt = oNode.GetAttribute("P_DefaultPage")
                    If String.IsNullOrEmpty(sTgt) Then
                        sTgt = vOldParm
                    End If
                Case "tblanonymous"
                    sTgt = oNode.GetAttribute("TblSecurity")
                    ' Combines the node's TblSecurity attribute with the old value.
                    sTgt = AnonymousSecurity(sTgt, vOldParm)
                Case "tblsecurity", "secdefault"
                    sTgt = ConvertSecurity(vOldParm)
                Case "fldmultiupdate"
                    sTgt = vOldParm
                    ' Only when upgrading from a source version below 1 to target type 1 is the
                    ' value replaced by the node's FldEdit attribute.
                    If (m_UpgradeRequired And m_AllowUpgrade) And ((m_SourceIntVer < 1) And (m_TargetPrdType = 1)) Then        ' To EW
                        sTgt = oNode.GetAttribute("FldEdit")
                    End If
                    '' Moved from ASPX section 
                Case "version"
                    sTgt = m_TargetVersion
                Case "approotfolder"
                    'ASP_5.0, PHP_4.0, ASPX_2.0
                    ' Get existing app root folder
                    sTgt = vOldParm
                    ' If empty, get from destination folder
                    If String.IsNullOrEmpty(sTgt) Then
                        ' An empty old root folder falls back to the node's Destination attribute.
                        sTgt = oNode.GetAttribute("Destination")
                    End If
                Case "dbdotnetconnectiontype"
                    sTgt = DBDotNetConnectionType()
                Case "dbdotnetconnectionstring"
                    sTgt = DBDotNetConnectionString()
                    ' 2.0
                Case "usecss"
                    ' Forced to "1" regardless of the old value.
                    sTgt = "1"
                Case "fldparentselect" ' ASP_5.0, PHP_4.0, ASPX_3.0
                    sTgt = vOldParm
                    ' Find the first combo box
                    For intIdx As Integer = 1 To m_SecondCombo.GetUpperBound(0)
                        If m_SecondCombo(intIdx) = m_CurField Then ' intIdx represents the first combo box
                            sTgt = m_FirstCombo(intIdx)
                            Exit For
                        End If
                    Next
                    ' 4.0
                Case "p_ext"
                    sTgt = vOldParm
                    If String.IsNullOrEmpty(sTgt) Then
                        sTgt = "php"
                    End If
                    ' 5.0
                Case "dburl"
                    sTgt = vOldParm
                    If String.IsNullOrEmpty(sTgt) Then
                        sTgt = oNode.GetAttribute("PHPURL")
                    End If
                    ' 5.0
                Case "dbconnectionmethod"
                    sTgt = vOldParm
                    If String.IsNullOrEmpty(sTgt) Then
                        sTgt = "DIRECT"
                    End If
                    ' 6.0
                Case "sesstimeout"
                    sTgt = vOldParm
                    ' Only "0" is replaced by the registered default of "20"; an empty value stays
                    ' empty.
                    If sTgt = "0" Then
                        sTgt = "20"
                    End If
                Case "rptgrpsummarycolor1"
                    sTgt = oNode.GetAttribute("RptGrpColor1")
                Case "rptgrpsummarycolor2"
                    sTgt = oNode.GetAttribute("RptGrpColor2")
                Case "rptgrpsummarycolor3"
                    sTgt = oNode.GetAttribute("RptGrpColor3")
                Case "rptgrpsummarycolor4"
                    sTgt = oNode.GetAttribute("RptGrpColor4")
                Case "fldcustomfunction"
                    ' Has a side effect and always returns "". When FldFmtFunction is empty, it is
                    ' rebuilt from the old name and written to the node. For example,
                    ' "Custom_Field_Price" becomes "Custom_Field_Format_Price". String.Replace is
                    ' ordinal and replaces every occurrence.
                    sTgt = oNode.GetAttribute("FldFmtFunction")
                    If String.IsNullOrEmpty(sTgt) Then
                        sTgt = vOldParm
                        sTgt = sTgt.Replace("Custom_Field_", "Custom_Field_Format_")
                        oNode.SetAttribute("FldFmtFunction", sTgt)
                    End If
                    sTgt = ""
                Case "fldmemocrlfreplace"
                    sTgt = oNode.GetAttribute("FldUseDHTMLEditor")
                    ' A field using the DHTML editor always gets "0". A TEXTAREA field, matched
                    ' case-insensitively under Option Compare Text, takes the project-level
                    ' MemoCRLFReplace value. Every other field gets "0".
                    If sTgt = "1" Then
                        sTgt = "0"
                    Else
                        If oNode.GetAttribute("FldHtmlTag") = "TEXTAREA" Then
                            sTgt = GetAttributeValue("Project", "MemoCRLFReplace")
                        Else
                            sTgt = "0"
                        End If
                    End If
                Case Else
                    bHandled = False
            End Select
            ' Set Property = original or loaded value
            If Not bHandled Then
                ' Names without a case above take the registry value or the registered default.
                sTgt = LoadValue(oPrp)
            End If
            sAns = sTgt
        Catch ex As Exception
        End Try

        Return sAns
    End Function

    ''' <summary>
    ''' Builds an identifier from the prefix plus each character of str. Letters, digits, spaces and
    ''' underscores are kept; any other character is replaced by the unpadded upper-case hex of its
    ''' UTF-16 code. Finally every space, including any in the prefix, becomes an underscore. For
    ''' example, prefix "x_" with "Unit Price$" gives "x_Unit_Price24", because '$' is code 0x24.
    ''' </summary>
    Private Function strfieldName(ByRef str As String, ByRef pfx As String) As String
        ' Convert from Old Field Name to Internal Field Name
        ' Remove invalid characters
        Dim sValidChar As String = ("abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789 _")
        Dim sSym As New Text.StringBuilder
        Dim sLeft As String
        Dim intLen As Integer
        Dim intCnt As Integer
        sSym.Append(pfx)
        intLen = Len(str)
        For intCnt = 1 To intLen
            ' Math.Min(1, ...) is always 1 inside this loop, so each step takes exactly one
            ' character.
            sLeft = str.Substring(intCnt - 1, Math.Min(1, str.Length - (intCnt - 1)))
            If sValidChar.IndexOf(sLeft) >= 0 Then
                sSym.Append(str.Substring(intCnt - 1, Math.Min(1, str.Length - (intCnt - 1))))
            Else
                ' Hex codes are appended without a separator or padding, so different inputs can
                ' produce the same name.
                sSym.Append(AscW(str.Substring(intCnt - 1, Math.Min(1, str.Length - (intCnt - 1)))).ToString("X"))
            End If
        Next intCnt
        Return sSym.ToString().Replace(" "c, "_"c)
    End Function

End Class

End Namespace

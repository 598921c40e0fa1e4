' Converts a project XML file to a chosen target product and version, merging a related report
' project into it first when one is configured. ConvertProject normalizes the target name, parses
' the version and sets the shared target fields; ConvertXml then loads the file and reads the
' report options. It merges the related project when the conditions hold, runs
' ProcessProjectNode's fixed sequence of conversion steps on the root, and writes the result as
' UTF-8. The merge helpers avoid clashes in table names and link-database DBIDs by appending an
' increasing number. Option Compare Text makes every VB string comparison here case-insensitive,
' but the XPath attribute matches stay case-sensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.Text
Imports Microsoft.Win32
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Xml.XPath
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace PelleNoer

<ClassInterface(ClassInterfaceType.AutoDual)>
Partial Public Class Converter

    ''' <summary>
    ''' Main project document. ConvertXml loads it, the DBAPP cleanup queries it, and every exit
    ''' path of ConvertXml sets it back to Nothing.
    ''' </summary>
    Private oXmlDoc As XmlDocument
    Private _oCodeBase As XmlDocument
    ''' <summary>
    ''' Lazily creates an empty XmlDocument on first read, so a read never returns Nothing;
    ''' assigning Nothing makes the next read create a fresh one.
    ''' </summary>
    Private Property oCodeBase() As XmlDocument
        Get
            If _oCodeBase Is Nothing Then
                _oCodeBase = New XmlDocument
            End If
            Return _oCodeBase
        End Get
        Set(ByVal value As XmlDocument)
            _oCodeBase = value
        End Set
    End Property
    Private oXmlRoot As XmlElement
    Private oXmlNode As XmlNode
    ''' <summary>
    ''' The related project file is loaded twice as independent documents. The Import pair is
    ''' converted and merged into the main project. The Save pair keeps the file's own content, is
    ''' only adjusted, and is written back over the related file.
    ''' </summary>
    Private oXmlRelatedDocImport As XmlDocument
    Private oXmlRelatedRootImport As XmlElement
    Private oXmlRelatedDocSave As XmlDocument
    Private oXmlRelatedRootSave As XmlElement
    Private m_SourceName As String
    Private m_SourceIntName As String
    Private m_TargetName As String
    Private m_TargetIntName As String
    Private m_SourceMjVer, m_SourceMnVer As Integer
    Private m_SourceIntVer As Integer
    Private m_SourcePrdType, m_SourceLangType As Integer
    Private m_TargetIntVer As Integer
    Private m_TargetPrdType, m_TargetLangType As Integer
    Private m_AllowUpgrade, m_UpgradeRequired As Boolean
    Private m_OutFile, m_OutExt As String
    ''' <summary>
    ''' Filled by ConvertProject from the target version string; TryParse leaves 0 when a part is
    ''' not numeric.
    ''' </summary>
    Private m_TargetMjVer As Integer
    Private m_TargetMnVer As Integer

    Private m_ProdVer() As ewProductVersion
    Private m_PrpSpec() As ewPropertySpec

    '=== Properties ====================================================================================================

    Public ReadOnly Property TargetProduct() As String
        Get
            ' Returns the normalized target name, so "ASPNET" passed to ConvertProject reads back
            ' as "ASPX".
            Return m_TargetProduct
        End Get
    End Property

    Public ReadOnly Property TargetVersion() As String
        Get
            Return m_TargetVersion
        End Get
    End Property

    ''' <summary>
    ''' Cleared at the start of ConvertXml and set only on failure, so it is empty after a
    ''' successful conversion.
    ''' </summary>
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return m_ErrorMessage
        End Get
    End Property

    '======Convert Project File ====================================================================
    Public Function ConvertProject(ByVal sFile As String, ByVal sTargetProduct As String, ByVal sTargetVersion As String) As String
        ' Holds "" unless ConvertXml returns the output path, so any failure or exception returns
        ' an empty string.
        Dim RtnStr As String = ""
        Try
            Dim sFileName As String = ""
            ' LastIndexOf gives -1 when there is no backslash, so nPos becomes 0 and the whole
            ' string is used; for "C:\p\a.xml" the index is 4, nPos is 5 and the name is "a.xml".
            Dim nPos As Integer = sFile.LastIndexOf("\") + 1
            If nPos > 0 Then
                sFileName = sFile.Substring(nPos)
            Else
                sFileName = sFile
            End If

            m_TargetProduct = sTargetProduct
            ' The ASPNET alias is mapped before LoadTargetProduct, so the lookup and the later
            ' "ASPX" checks see a single name.
            If m_TargetProduct = "ASPNET" Then m_TargetProduct = "ASPX"
            m_TargetVersion = sTargetVersion

            LoadTargetProduct(m_TargetProduct)
            p_prodname = m_TargetIntName
            Dim sVer() As String = m_TargetVersion.Split("."c)
            ' Both parts are parsed only when the string has at least one dot; a bare "19" leaves
            ' the major and minor fields with whatever they held before this call.
            If sVer.GetUpperBound(0) >= 1 Then
                Int32.TryParse(sVer(0), m_TargetMjVer)
                Int32.TryParse(sVer(1), m_TargetMnVer)
            End If

            ' VB And binds tighter than Or, so this reads (PHP and major >= 18) or (ASPX and major
            ' >= 19). For example, PHP "18.0" gives p_ver "18", while PHP "17.1" or ASPX "18.1"
            ' keep the minor part, giving "17.1" or "18.1".
            If m_TargetProduct = "PHP" And m_TargetMjVer >= 18 Or _
                    m_TargetProduct = "ASPX" And m_TargetMjVer >= 19 Then
                p_ver = Convert.ToString(m_TargetMjVer)
            Else
                p_ver = Convert.ToString(m_TargetMjVer) & "." & Convert.ToString(m_TargetMnVer)
            End If
            p_DefaultDateFormat = LoadRegistry("Project", "DefaultDateFormat")

            ' Reset on every conversion so each run starts with the flag cleared.
            bCodeBaseLoaded = False

            RtnStr = ConvertXml(sFile)

        Catch ex As Exception
            ' Errors raised before ConvertXml runs, such as in LoadTargetProduct or LoadRegistry,
            ' are reported here and the caller gets "".
            MessageBox.Show("Convert project file '" & sFile & "' error: " & ex.Message)
        End Try
        Return RtnStr
    End Function

    '======Convert Project Xml ====================================================================
    Private Function ConvertXml(ByRef sFile As String) As String
        Dim RtnStr As String = ""
        m_ErrorMessage = ""
        Try
            oXmlDoc = New XmlDocument
            ' A missing file or malformed XML throws here, and the Catch block reports "Load
            ' Project File failed".
            oXmlDoc.Load(sFile)
            ' currentXmlDoc points at the document being processed; it is switched to the related
            ' import copy while that copy is processed, and restored at the main pass.
            currentXmlDoc = oXmlDoc
            oXmlRoot = oXmlDoc.DocumentElement
            ' load report projects options
            ImportReportProject = GetProjectProperty(oXmlRoot, "ImportReportProject")
            RemoveGanttCharts = GetProjectProperty(oXmlRoot, "RemoveGanttCharts")
            Convert3dCharts = GetProjectProperty(oXmlRoot, "Convert3dCharts")
            RemoveUnsupportedReports = GetProjectProperty(oXmlRoot, "RemoveUnsupportedReports")
            UpdateReportProject = GetProjectProperty(oXmlRoot, "UpdateReportProject")
            ReportProjectFolder = GetProjectProperty(oXmlRoot, "ReportProjectFolder")
            ' Master-detail state is reset to a single empty slot with a count of zero, so entries
            ' from an earlier conversion do not carry over.
            ReDim m_MasterDetails(0)
            m_MasterDetailCount = 0

            m_NodeType = oXmlRoot.Name.ToLower
            If m_NodeType.ToLower = "project" Then
                ' merge related project
                Dim sRelatedProj As String = oXmlRoot.GetAttribute("AppRelatedProject")
                If Not String.IsNullOrEmpty(sRelatedProj) Then
                    ' Source details and SetupIntVersion run before the check below, which reads
                    ' m_TargetIntVer and m_TargetPrdType.
                    LoadSourceProduct(sFile, oXmlRoot)
                    SetupIntVersion()
                    ' VB And does not short-circuit, so all three tests always run. A merge
                    ' happens only when the file exists, the target internal version is at least
                    ' 12 and the product type is 1. Otherwise the attribute keeps the file path.
                    If File.Exists(sRelatedProj) And m_TargetIntVer >= 12 And m_TargetPrdType = 1 Then
                        oXmlRelatedDocImport = New XmlDocument
                        oXmlRelatedDocImport.Load(sRelatedProj)
                        oXmlRelatedRootImport = oXmlRelatedDocImport.DocumentElement
                        oXmlRelatedDocSave = New XmlDocument
                        oXmlRelatedDocSave.Load(sRelatedProj)
                        oXmlRelatedRootSave = oXmlRelatedDocSave.DocumentElement
                        ' ProjID is read before ProcessProjectNode changes the import copy.
                        Dim ProjID = oXmlRelatedRootImport.GetAttribute("ProjID")
                        If oXmlRelatedRootImport.Name.ToLower = "project" Then
                            If ImportReportProject = "1" Then
                                ' The source details are switched to the related project for its
                                ' own conversion, then reloaded from the main file at the main
                                ' pass.
                                LoadSourceProduct(sRelatedProj, oXmlRelatedRootImport)
                                SetupIntVersion()
                                currentXmlDoc = oXmlRelatedDocImport
                                ' A failed conversion of the related project aborts the whole run,
                                ' and no output file is written.
                                If Not ProcessProjectNode(oXmlRelatedRootImport) Then
                                    GoTo EndConvert
                                End If
                                ' The merge runs after the related copy is converted, so the nodes
                                ' it imports are already in the target format.
                                MergeRelatedProject(oXmlDoc, oXmlRelatedDocImport)
                                ' update report project
                                oXmlRoot.SetAttribute("AppRelatedProject", ProjID)
                                If UpdateReportProject = "1" Then
                                    ' Turns off, in the saved copy, the tables that the merged
                                    ' import copy generates, so the two projects do not both
                                    ' generate them.
                                    SyncRelatedProject(oXmlRelatedDocImport, oXmlRelatedDocSave)
                                    Dim destination As String = oXmlRoot.GetAttribute("Destination")
                                    ' Path.Combine followed by GetFullPath resolves the folder
                                    ' relative to the main project's destination; for example
                                    ' "C:\out\app" with "..\reports" becomes "C:\out\reports". An
                                    ' absolute folder replaces the destination entirely.
                                    destination = Path.GetFullPath(Path.Combine(destination, ReportProjectFolder))
                                    oXmlRelatedRootSave.SetAttribute("ProjName", oXmlRoot.GetAttribute("ProjName"))
                                    oXmlRelatedRootSave.SetAttribute("ProjID", oXmlRoot.GetAttribute("ProjID"))
                                    oXmlRelatedRootSave.SetAttribute("AppCompat", "0")
                                    oXmlRelatedRootSave.SetAttribute("AppCompatVersion", "16")
                                    oXmlRelatedRootSave.SetAttribute("Destination", destination)
                                    oXmlRelatedRootSave.SetAttribute("AppRootFolder", destination)
                                    If m_TargetProduct = "PHP" Then
                                        SetProjectProperty(oXmlRelatedRootSave, "ProjectNamespace", "PHPMaker2020")
                                    Else
                                        SetProjectProperty(oXmlRelatedRootSave, "ProjectNamespace", "AspNetMaker2020")
                                    End If
                                    ' Overwrites the related project file on disk with the
                                    ' adjusted save copy.
                                    oXmlRelatedDocSave.Save(sRelatedProj)
                                End If
                            End If
                        End If
                        ' Both related documents are released whether or not the import step ran.
                        oXmlRelatedDocImport = Nothing
                        oXmlRelatedRootImport = Nothing
                        oXmlRelatedDocSave = Nothing
                        oXmlRelatedRootSave = Nothing
                    End If
                End If
                ' Restored unconditionally, because the related branch may have pointed
                ' currentXmlDoc at the import copy.
                currentXmlDoc = oXmlDoc
                LoadSourceProduct(sFile, oXmlRoot)
                SetupIntVersion()
                ' The Product attribute is set to the target internal name before the conversion
                ' steps run.
                oXmlRoot.SetAttribute("Product", m_TargetIntName)
                If Not ProcessProjectNode(oXmlRoot) Then
                    GoTo EndConvert
                End If
            Else
                m_ErrorMessage = "Invalid Project File!"
                GoTo EndConvert
            End If

            'Save to output file
            m_OutFile = LoadTargetFileName(sFile)
            ' False overwrites any existing file, and the XML is saved through a UTF-8 writer.
            Using writer As New StreamWriter(m_OutFile, False, System.Text.Encoding.UTF8)
                oXmlDoc.Save(writer)
            End Using
            oXmlRoot = Nothing
            oXmlDoc = Nothing
            ' Success returns the output path and leaves ErrorMessage empty.
            Return m_OutFile

' Reached by GoTo on an invalid root or a failed ProcessProjectNode. The message set for an
' invalid root is replaced here by this general one before it is shown.
EndConvert:
            oXmlRoot = Nothing
            oXmlDoc = Nothing
            m_ErrorMessage = "Convert Project File failed"
            MessageBox.Show(m_ErrorMessage)
            Return RtnStr

        Catch ex As Exception
            ' Exception path: clears the document fields like the other exits and returns "".
            oXmlRoot = Nothing
            oXmlDoc = Nothing
            m_ErrorMessage = "Load Project File failed: " & ex.Message
            MessageBox.Show(m_ErrorMessage)
            Return RtnStr
        End Try
    End Function

    '=== Convert Xml node =========================================================================
    Private Function ProcessProjectNode(ByVal oNode As XmlElement) As Boolean
        ' Convert LanguageType
        If Not ProcessLanguageType(oNode) Then Return False

        ' Convert ProductType
        If Not ProcessProductType(oNode) Then Return False

        ' Convert node Attributes
        If Not ConvertAttributes(oNode, "project") Then Return False

        ' Remove Custom Views, Reports and Link Tables if convert from DBAPP
        If m_SourceProduct <> "DBAPP" And m_TargetProduct = "DBAPP" Then
            ' Runs only when converting to DBAPP from another product. It deletes custom-view,
            ' report and link tables, plus all LinkDatabase, Extension and CustomScript elements.
            Dim nodelist As XmlNodeList
            ' XPath attribute values match case-sensitively, unlike the VB comparisons under
            ' Option Compare Text.
            nodelist = oXmlDoc.SelectNodes("/Project/Database/Table[@TblType='CUSTOMVIEW' or @TblType='REPORT' or @TblType='LINKTABLE']")
            For Each odoc As XmlNode In nodelist
                odoc.ParentNode.RemoveChild(odoc)
            Next
            nodelist = oXmlDoc.SelectNodes("/Project/LinkDatabase")
            For Each odoc As XmlNode In nodelist
                odoc.ParentNode.RemoveChild(odoc)
            Next
            nodelist = oXmlDoc.SelectNodes("/Project/Extension")
            For Each odoc As XmlNode In nodelist
                odoc.ParentNode.RemoveChild(odoc)
            Next
            nodelist = oXmlDoc.SelectNodes("/Project/CustomScript")
            For Each odoc As XmlNode In nodelist
                odoc.ParentNode.RemoveChild(odoc)
            Next
        End If

        ' Convert DB node
        ProcessDBNode(oNode)

        ' Convert Extension
        ProcessExtensions(oNode)

        ' Convert node
        If Not ConvertNode(oNode) Then Return False

        ' Convert MasterDetail
        ProcessMasterDetail(oNode)

        ' Convert Header Footer
        ProcessHeaderFooter(oNode)

        ' Convert Compat settings
        ProcessCompat(oNode)

        ' Convert Codepage
        ProcessCodepage(oNode)

        ' Convert Theme
        ProcessTheme(oNode)

        ' Convert menu
        ProcessMenu(oNode)

        ' Process export options
        ProcessExport(oNode)

        ' Convert chart settings
        ProcessChartSettings(oNode)

        ' Convert field settings
        ProcessFieldSettings(oNode)

        ' Convert autosuggest
        ProcessAutoSuggest(oNode)

        ' Convert autofill
        ProcessAutoFill(oNode)

        ' Convert multi-page tables
        ProcessMultiPage(oNode)

        ' Convert TblSrchType
        ProcessTblSrchType(oNode)

        ' Convert events
        ProcessEvents(oNode)

        ' Convert user level permissions
        ProcessUserLevels(oNode)

        ' Convert ProjectID, TblId
        If m_TargetIntVer < 12 Then
            ' Project and table IDs are converted only for target internal versions below 12.
            ProcessProjectID(oNode)
        End If

        ' Convert table settings
        ProcessTableSetting(oNode)


        ' Convert detailadd|view settings
        ProcessDetailAddEditView(oNode)

        ' Convert Crosstab
        ProcessCrosstab(oNode)

        ' Convert Dashboard
        ProcessDashboard(oNode)

        ' Miscellaneous
        ProcessMisc(oNode)

        ' Process others
        oNode.SetAttribute("Version", m_TargetVersion)
        ' Version and Template are written after all the conversion steps; Version is the string
        ' given to ConvertProject.
        oNode.SetAttribute("Template", LoadRegistry("Project", "Template"))
        Return True
    End Function

    ' Merge related project
    Private Sub MergeRelatedProject(ByVal oDoc As XmlDocument, ByVal oRelatedDoc As XmlDocument)
        ' The main project's first Database element. When there is none, no link databases, tables
        ' or scripts are imported; only the menu cleanup still runs.
        Dim dbNode As XmlNode = Nothing
        ' Maps each related DBID to the DBID it has in the main project, so the table pass can
        ' retarget LinkDBID values.
        Dim linkDbIds As New Dictionary(Of String, String) ' Related DBID to the DBID it has in the main project
        For Each ndChild As XmlNode In oDoc.DocumentElement.ChildNodes
            If ndChild.Name.ToLower = "database" Then
                dbNode = ndChild
                Exit For
            End If
        Next
        For Each oNode As XmlNode In oRelatedDoc.DocumentElement.ChildNodes
            If oNode.Name.ToLower = "linkdatabase" Then
                ' Captured before ResolveLinkDbId runs, because that call can overwrite this
                ' node's DBID with a matching main-project DBID.
                Dim imNodeDbId As String = CType(oNode, XmlElement).GetAttribute("DBID")
                If dbNode IsNot Nothing Then
                    ' A non-empty result is a new unique DBID, and a copy carrying it is imported.
                    ' An empty result means an equivalent link database already exists, and its
                    ' DBID is read back at the Else branch.
                    Dim oNodeDbId As String = ResolveLinkDbId(oDoc, oNode)
                    Dim nNode As XmlNode = oNode
                    If Not String.IsNullOrEmpty(oNodeDbId) Then
                        ' The attribute is set on the deep copy, so the related node itself keeps
                        ' its DBID.
                        nNode = oDoc.ImportNode(oNode, True)
                        oDoc.DocumentElement.AppendChild(nNode)
                        CType(nNode, XmlElement).SetAttribute("DBID", oNodeDbId)
                    Else
                        oNodeDbId = CType(oNode, XmlElement).GetAttribute("DBID") ' Get existing DBID
                    End If
                    ' Tables inside this LinkDatabase node, the imported copy when there is one,
                    ' are retargeted here when their LinkDBID matched the old DBID.
                    If oNodeDbId <> imNodeDbId Then
                        ' Example: the related node has DBID "DB1" and the main project has a
                        ' different "DB1"; it is imported as "DB12", and "DB1" maps to "DB12".
                        linkDbIds(imNodeDbId) = oNodeDbId
                        ' Update link table DBID
                        For Each ndChild As XmlNode In nNode.ChildNodes
                            If ndChild.Name.ToLower = "table" Then
                                Dim linkDbId As String = CType(ndChild, XmlElement).GetAttribute("LinkDBID")
                                If imNodeDbId = linkDbId Then
                                    CType(ndChild, XmlElement).SetAttribute("LinkDBID", oNodeDbId)
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        Next
        ' Link tables under the Database element are imported below, so they are retargeted first.
        For Each ndChild As XmlNode In oRelatedDoc.SelectNodes("/Project/Database/Table[@LinkDBID]")
            Dim linkDbId As String = CType(ndChild, XmlElement).GetAttribute("LinkDBID")
            ' Tables whose LinkDBID is not in the map keep their value.
            If linkDbIds.ContainsKey(linkDbId) Then CType(ndChild, XmlElement).SetAttribute("LinkDBID", linkDbIds(linkDbId))
        Next
        For Each oNode As XmlNode In oRelatedDoc.DocumentElement.ChildNodes
            If oNode.Name.ToLower = "database" Then
                For Each ndChild As XmlNode In oNode.ChildNodes
                    If ndChild.Name.ToLower = "table" Then
                        Dim sTblName As String = CType(ndChild, XmlElement).GetAttribute("TblName")
                        Dim sTblType As String = CType(ndChild, XmlElement).GetAttribute("TblType")
                        Dim sTblLoaded As String = CType(ndChild, XmlElement).GetAttribute("TblLoaded")
                        Dim sTblGen As String = CType(ndChild, XmlElement).GetAttribute("TblGen")
                        Dim sTblReportType As String = CType(ndChild, XmlElement).GetAttribute("TblReportType")
                        ' VB And binds tighter than Or, so this reads TblLoaded "0", or else
                        ' TblGen "0" on a table that is neither REPORT nor LINKTABLE. An unloaded
                        ' report or link table is therefore checked too.
                        If sTblLoaded = "0" Or sTblGen = "0" And sTblType <> "REPORT" And sTblType <> "LINKTABLE" Then
                            ' Not include table which is not loaded or not generated
                            ' unless a generated report uses it as source
                            Dim hasReport As Boolean = True
                            Dim otNodeList As XmlNodeList = oRelatedDoc.SelectNodes("/Project/Database/Table[@TblRptSrc='" & sTblName & "']")
                            For Each otn As XmlNode In otNodeList
                                Dim oTblType As String = CType(otn, XmlElement).GetAttribute("TblType")
                                Dim oTblGen As String = CType(otn, XmlElement).GetAttribute("TblGen")
                                If oTblGen = "1" And oTblType = "REPORT" Then
                                    hasReport = False
                                    Exit For
                                End If
                            Next
                            If hasReport Then
                                Continue For
                            End If
                        End If
                        If dbNode IsNot Nothing Then
                            ' Empty means an ordinary table with this name already exists, and it
                            ' is not imported. Reports and link tables always come back with a
                            ' unique name.
                            Dim newTblName As String = ResolveTblNode(oDoc, ndChild)
                            If Not String.IsNullOrEmpty(newTblName) Then
                                ' Menu items are resolved before the node is imported and renamed,
                                ' with the old and new names passed explicitly.
                                ResolveMenuItem(oDoc, sTblName, newTblName) ' Resolve menu item
                                Dim nNode As XmlNode = oDoc.ImportNode(ndChild, True)
                                dbNode.AppendChild(nNode)
                                CType(nNode, XmlElement).SetAttribute("TblName", newTblName) ' Resolved table name
                                ' Renames references in the related document, so later tables and
                                ' scripts from it see the new name.
                                RenameRelatedNodes(oRelatedDoc, sTblName, newTblName) ' Rename related tables
                                ' Update report type for gantt chart
                                If sTblReportType = "gantt" Then
                                    CType(nNode, XmlElement).SetAttribute("TblType", "REPORT")
                                    CType(nNode, XmlElement).SetAttribute("TblReportType", "summary")
                                End If
                            End If
                            ' Remove menu item
                            If UpdateReportProject = "1" Then
                                ' Remove import report project from menu item if update report project checked
                                CleanMenuItem(oDoc, sTblName)
                            End If
                        End If
                    End If
                Next
            End If
        Next
        ' A related script is imported only when no main-project script matches all six
        ' identifying attributes, so an existing main script is kept.
        For Each oNode As XmlNode In oRelatedDoc.DocumentElement.ChildNodes
            If oNode.Name.ToLower = "customscript" Then
                If dbNode IsNot Nothing Then
                    Dim stType As String = CType(oNode, XmlElement).GetAttribute("ScriptType")
                    Dim stCodeType As String = CType(oNode, XmlElement).GetAttribute("ScriptCodeType")
                    Dim stName As String = CType(oNode, XmlElement).GetAttribute("ScriptName")
                    Dim stCtrlId As String = CType(oNode, XmlElement).GetAttribute("ScriptCtrlID")
                    Dim stL1Key As String = CType(oNode, XmlElement).GetAttribute("ScriptL1Key")
                    Dim stL2Key As String = CType(oNode, XmlElement).GetAttribute("ScriptL2Key")
                    Dim ndScript As XmlNode = oDoc.SelectSingleNode("/Project/CustomScript[@ScriptType='" & stType & "' and @ScriptCodeType = '" & stCodeType & "' and @ScriptName = '" & stName & "' and @ScriptCtrlID = '" & stCtrlId & "' and @ScriptL1Key = '" & stL1Key & "' and @ScriptL2Key = '" & stL2Key & "']")
                    If ndScript Is Nothing Then
                        ' Import script
                        Dim nNode As XmlNode = oDoc.ImportNode(oNode, True)
                        oDoc.DocumentElement.AppendChild(nNode)
                    End If
                End If
            End If
        Next
        ' Without updating the report project, menu cleanup runs once for all items, signalled by
        ' an empty table name, instead of once per table.
        If UpdateReportProject <> "1" Then
            ' Remove import report project from all menu items
            CleanMenuItem(oDoc, "")
        End If
    End Sub

    ' Sync related project
    Private Sub SyncRelatedProject(ByVal oImportDoc As XmlDocument, ByVal oSaveDoc As XmlDocument)
        ' Walks generated tables in the save copy. When the merged import copy has a table of the
        ' same name that is also generated, the saved table is marked not generated and its menu
        ' item is hidden.
        For Each oNode As XmlNode In oSaveDoc.DocumentElement.ChildNodes
            If oNode.Name.ToLower = "database" Then
                For Each ndChild As XmlNode In oNode.ChildNodes
                    If ndChild.Name.ToLower = "table" Then
                        Dim sTblName As String = CType(ndChild, XmlElement).GetAttribute("TblName")
                        Dim sTblType As String = CType(ndChild, XmlElement).GetAttribute("TblType")
                        Dim sTblLoaded As String = CType(ndChild, XmlElement).GetAttribute("TblLoaded")
                        Dim sTblGen As String = CType(ndChild, XmlElement).GetAttribute("TblGen")
                        Dim sTblReportType As String = CType(ndChild, XmlElement).GetAttribute("TblReportType")
                        If sTblGen = "1" Then
                            ' SelectSingleNode uses only the first table with this name.
                            Dim tn As XmlNode = oImportDoc.SelectSingleNode("/Project/Database/Table[@TblName='" & sTblName & "']")
                            Dim isGen As Boolean = False
                            If tn IsNot Nothing Then
                                Dim oTblGen As String = CType(tn, XmlElement).GetAttribute("TblGen")
                                If oTblGen = "1" Then
                                    isGen = True
                                End If
                            End If
                            If isGen Then
                                ' Change to not generated
                                CType(ndChild, XmlElement).SetAttribute("TblGen", "0")
                                ' Update menu item if exists
                                Dim mn As XmlNode = oSaveDoc.SelectSingleNode("/Project/Menu[@MenuUrl='" & sTblName & "']")
                                If mn IsNot Nothing Then
                                    ' Turn off menu item
                                    CType(mn, XmlElement).SetAttribute("MenuShow", "0")
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Next
    End Sub

    ' Resolve table node, returns resolved table name
    Private Function ResolveTblNode(ByVal oDoc As XmlDocument, ByVal TblNode As XmlNode) As String
        ' Returns the name the node should have in the main project, or "" when it should not be
        ' imported.
        Dim sTblName As String = CType(TblNode, XmlElement).GetAttribute("TblName")
        Dim sTblType As String = CType(TblNode, XmlElement).GetAttribute("TblType")
        ' Reports and link tables are always imported, renamed when their name is already taken.
        If sTblType = "REPORT" Or sTblType = "LINKTABLE" Then
            Return ResolveTblName(oDoc, sTblName)
        Else
            Dim tn As XmlNode = oDoc.SelectSingleNode("/Project/Database/Table[@TblName='" & sTblName & "']")
            If tn IsNot Nothing Then
                ' Same table name
                Return String.Empty
            Else
                ' New table name
                Return sTblName
            End If
        End If
    End Function

    ' Resolve object name
    Private Function ResolveTblName(ByVal oDoc As XmlDocument, ByVal TblName As String) As String
        ' The first suffix tried is 2; for example, with "Sales" and "Sales2" taken, the result is
        ' "Sales3". A free name is returned unchanged.
        Dim gid As Integer = 1
        Dim sName As String = TblName
        Dim tn As XmlNode = oDoc.SelectSingleNode("/Project/Database/Table[@TblName='" & sName & "']")
        Do While tn IsNot Nothing
            ' Duplicate names
            gid += 1
            sName = TblName & gid
            tn = oDoc.SelectSingleNode("/Project/Database/Table[@TblName='" & sName & "']")
        Loop
        Return sName
    End Function

    ' Resolve DB ID for related LinkDatabase
    ' Returns new DBID if no matching link database exists, empty string if a matching one exists
    Private Function ResolveLinkDbId(ByVal oDoc As XmlDocument, ByVal oNode As XmlNode) As String
        Dim dbId As String = CType(oNode, XmlElement).GetAttribute("DBID")
        Dim dbName As String = CType(oNode, XmlElement).GetAttribute("DBName")
        Dim dbType As String = CType(oNode, XmlElement).GetAttribute("DBType")
        Dim dbPath As String = CType(oNode, XmlElement).GetAttribute("DBPhyPath")
        Dim dbMethod As String = CType(oNode, XmlElement).GetAttribute("DBConnectionMethod")
        Dim dbURL As String = CType(oNode, XmlElement).GetAttribute("DBURL")
        Dim dbHost As String = CType(oNode, XmlElement).GetAttribute("DBHost")
        Dim dbPort As String = CType(oNode, XmlElement).GetAttribute("DBPort")
        Dim dbUID As String = CType(oNode, XmlElement).GetAttribute("DBUID")
        Dim dbPwd As String = CType(oNode, XmlElement).GetAttribute("DBPwd")
        Dim dbConnstr As String = CType(oNode, XmlElement).GetAttribute("DBConnstr")
        Dim dbSchema As String = CType(oNode, XmlElement).GetAttribute("DBSchema")
        ' Candidates are LinkDatabase elements with the same DBName; the remaining connection
        ' attributes must then all be equal, compared case-insensitively under Option Compare
        ' Text.
        Dim nodelist As XmlNodeList = oDoc.SelectNodes("/Project/LinkDatabase[@DBName='" & dbName & "']")
        For Each nDoc As XmlNode In nodelist
            Dim ndbId As String = CType(nDoc, XmlElement).GetAttribute("DBID")
            Dim ndbType As String = CType(nDoc, XmlElement).GetAttribute("DBType")
            Dim ndbPath As String = CType(nDoc, XmlElement).GetAttribute("DBPhyPath")
            Dim ndbMethod As String = CType(nDoc, XmlElement).GetAttribute("DBConnectionMethod")
            Dim ndbURL As String = CType(nDoc, XmlElement).GetAttribute("DBURL")
            Dim ndbHost As String = CType(nDoc, XmlElement).GetAttribute("DBHost")
            Dim ndbPort As String = CType(nDoc, XmlElement).GetAttribute("DBPort")
            Dim ndbUID As String = CType(nDoc, XmlElement).GetAttribute("DBUID")
            Dim ndbPwd As String = CType(nDoc, XmlElement).GetAttribute("DBPwd")
            Dim ndbConnstr As String = CType(nDoc, XmlElement).GetAttribute("DBConnstr")
            Dim ndbSchema As String = CType(nDoc, XmlElement).GetAttribute("DBSchema")
            ' On the first full match, the related node is given the existing DBID and "" is
            ' returned, so the caller reuses that database and imports no copy.
            If dbType = ndbType AndAlso
                dbPath = ndbPath AndAlso
                dbMethod = ndbMethod AndAlso
                dbURL = ndbURL AndAlso
                dbHost = ndbHost AndAlso
                dbPort = ndbPort AndAlso
                dbUID = ndbUID AndAlso
                dbPwd = ndbPwd AndAlso
                dbConnstr = ndbConnstr AndAlso
                dbSchema = ndbSchema Then
                If dbId <> ndbId Then
                    CType(oNode, XmlElement).SetAttribute("DBID", ndbId)
                End If
                Return String.Empty
            End If
        Next
        ' With no equivalent found, a unique DBID is built the same way as table names: "DB1"
        ' taken becomes "DB12", then "DB13", and so on.
        Dim i = 1
        Dim strName As String = dbId
        Dim ldNode As XmlNode = oDoc.SelectSingleNode("/Project/LinkDatabase[@DBID='" & strName & "']")
        Do While ldNode IsNot Nothing
            i += 1
            strName = dbId & i
            ldNode = oDoc.SelectSingleNode("/Project/LinkDatabase[@DBID='" & strName & "']")
        Loop
        Return strName
    End Function
End Class
End Namespace

' Upgrades a project XML tree during product or version conversion by rewriting attributes on the
' Project element and its Database, Table and Field children. It also has small helpers for
' building file paths from registry values, inserting PHP lines into entity script text,
' normalising view IDs, appending CDATA and stripping quotes. Each Process routine walks
' ProjNode's children itself and acts only when its gate passes. A gate combines
' m_UpgradeRequired, m_AllowUpgrade, a source and target integer-version bound, and a product name
' or product type. Option Compare Text makes every = and <> string test here case-insensitive, but
' not Replace, StartsWith, EndsWith or IndexOf.
Option Compare Text

Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Microsoft.Win32
Imports Newtonsoft.Json

Namespace PelleNoer
Partial Public Class Converter

    '/// <summary>
    '/// Source internal version number
    '/// </summary>
    '/// <summary>
    '/// Target internal version number
    '/// </summary>
    '/// <summary>
    '/// Target Product Type
    '/// </summary>
    '/// <summary>
    '/// Allow upgrade only, default is false
    '/// </summary>
    '/// <summary>
    '/// Upgrade required
    '/// </summary>
    '/// <summary>
    '/// Converted to target product
    '/// </summary>

#Region "Functions"

    '/// <summary>
    '/// Get file path for custom JS / CSS files
    '/// </summary>
    '/// <param name="path">The root folder (will be appended with relative path for syscode files)</param>
    '/// <param name="fileName">The file name</param>
    Private Function GetAppDataFilePath(ByVal path As String, ByVal fileName As String) As String
        ' For dev
        Dim gitPath = LoadRegistry("General", "GitPath")
        ' When a GitPath registry value exists, it wins and path is used literally, so "syscode"
        ' is not remapped. For example, ("syscode", "x.js") gives GitPath\syscode\x.js here, but
        ' AppDataPath\node_modules/@phpmaker/core\x.js below.
        If Not String.IsNullOrEmpty(gitPath) Then
            Return System.IO.Path.Combine(gitPath, path, fileName)
        End If
        Dim appDataPath As String = LoadRegistry("General", "AppDataPath")
        ' Under Option Compare Text this also matches "SysCode" or "SYSCODE".
        If path = "syscode" Then
            path = "node_modules/@phpmaker/core"
        End If
        Return System.IO.Path.Combine(appDataPath, path, fileName)
    End Function

    '/// <summary>
    '/// Convert Base Entity file
    '/// </summary>
    Private Function ConvertBaseEntityScript(ByVal scriptCodes As String, ByVal names As List(Of String)) As String
        ' A lone "{" is read by the regex engine as a literal brace, so this pattern matches the
        ' first opening brace of the script.
        Dim re As Regex = New Regex("{")
        Dim arrays As String = ""
        For Each name As String In names
            ' Each name yields one tab-indented PHP line; for example, "$items" becomes "\t$items
            ' = $items?->toArray();" followed by CRLF.
            arrays += vbTab + name + " = " + name + "?->toArray();" + vbCrLf
        Next name
        ' The count argument 1 limits the insertion to the first brace. With no brace the text is
        ' returned unchanged, and with an empty names list the brace only gains a line break.
        scriptCodes = re.Replace(scriptCodes, "{" + vbCrLf + arrays, 1)
        Return scriptCodes
    End Function

    '/// <summary>
    '/// Convert view ID to lowercase
    '/// </summary>
    '/// <param name="Value">View ID</param>
    Private Function ConvertCtrlID(ByVal Value As String) As String
        ' Lowercasing comes first because Replace is case-sensitive; "ChangePwd" becomes
        ' "changepwd" and then "changepassword". Any substring match is replaced too, so
        ' "forgotpwdx" becomes "resetpasswordx".
        Return Value.ToLowerInvariant().Replace("changepwd", "changepassword").Replace("forgotpwd", "resetpassword")
    End Function

    '/// <summary>
    '/// Alternative of XmlElement.SetAttribute() for Classic ASP
    '/// </summary>
    Private Sub SaveAttribute(ByRef Node As XmlElement, ByVal Name As String, ByVal Value As String)
        Node.SetAttribute(Name, Value)
    End Sub

    '/// <summary>
    '/// Alternative of XmlElement.AppendChild() for Classic ASP
    '/// </summary>
    Private Sub SaveCData(ByRef Node As XmlElement, ByVal Value As String)
        ' The CDATA node is created by currentXmlDoc, so Node must belong to that same document or
        ' AppendChild throws.
        Dim c As XmlCDataSection = currentXmlDoc.CreateCDataSection(Value)
        Node.AppendChild(c)
    End Sub

    '/// <summary>
    '/// Remove quotation marks 
    '/// </summary>
    Private Function RemoveQuote(ByVal val As String) As String
        ' The length test rules out a lone quote character, which both starts and ends with a
        ' quote. Without it, Substring(1, -1) would throw. For example, "\"abc\"" returns abc.
        If val.StartsWith("""") AndAlso val.EndsWith("""") AndAlso val.Length >= 2 Then
            Return val.Substring(1, val.Length - 2)
        End If
        Return val
    End Function

#End Region

#Region "Process Data"

    '/// <summary>
    '/// Process User Level settings from version 4 to 5
    '/// </summary>
    '/// <param name="ProjNode">Project Node</param>
    Private Sub ProcessUserLevels(ByRef ProjNode As XmlElement)
        ' AllowView is reused for the table's anonymous rights and again for each security entry,
        ' and is reassigned before every read.
        Dim AllowView As Boolean
        ' Runs only for product type 1 when crossing from below version 5 to 5 or above.
        If m_UpgradeRequired And m_AllowUpgrade And _
            m_SourceIntVer < 5 And m_TargetIntVer >= 5 And m_TargetPrdType = 1 Then
            ' Set no user level menu 
            Dim noUserLevelCompat As String = ProjNode.GetAttribute("NoUserLevelCompat")
            ' GetAttribute returns an empty string for a missing attribute, so an absent or blank
            ' value is set to "0" and an existing value is kept.
            If String.IsNullOrEmpty(noUserLevelCompat) Then
                ProjNode.SetAttribute("NoUserLevelCompat", "0")
            End If

            ' Only direct children named Database (in any letter case) are scanned, and within
            ' them only Table children.
            For Each dbNode As XmlNode In ProjNode.ChildNodes
                If dbNode.Name.ToLower() = "database" Then
                    For Each tableNode As XmlNode In dbNode.ChildNodes
                        If tableNode.Name.ToLower() = "table" Then
                            Dim Loaded As String = DirectCast(tableNode, XmlElement).GetAttribute("TblLoaded")
                            ' Tables not marked loaded keep both TblAnonymous and TblSecurity
                            ' untouched.
                            If Loaded = "1" Then
                                Dim Anonymous As String = DirectCast(tableNode, XmlElement).GetAttribute("TblAnonymous")
                                Dim uplvl As Integer
                                ' The rights value is treated as a bitmask; when bit 8 is set,
                                ' bits 32 and 64 are added. For example, 9 becomes 9 Or 32 Or 64 =
                                ' 105. Non-numeric text is left as it is.
                                If Integer.TryParse(Anonymous, uplvl) Then
                                    ' If view allowed, add anonymous view and anonymous list
                                    AllowView = (uplvl And 8) = 8
                                    If AllowView Then
                                        Anonymous = Convert.ToString(uplvl Or 32 Or 64)
                                        DirectCast(tableNode, XmlElement).SetAttribute("TblAnonymous", Anonymous)
                                    End If
                                End If
                                Dim security As String = DirectCast(tableNode, XmlElement).GetAttribute("TblSecurity")
                                Dim newSecurity As String = ""
                                If Not String.IsNullOrEmpty(security) Then
                                    ' TblSecurity holds semicolon-separated entries of the form
                                    ' id,level,rights, and the list is rebuilt entry by entry into
                                    ' newSecurity.
                                    Dim arrTemp As String() = security.Split(";"c)
                                    For i As Integer = 0 To arrTemp.GetUpperBound(0)
                                        Dim arr As String() = arrTemp(i).Split(","c)
                                        ' Entries with three or more parts are rebuilt from their
                                        ' first three parts only. For example, "p,Admin,8" becomes
                                        ' "p,Admin,104", while "p,User,1" keeps its rights.
                                        If arr.GetUpperBound(0) >= 2 Then
                                            Dim a1 As String = arr(0) ' Project ID
                                            Dim a2 As String = arr(1) ' User Level
                                            Dim a3 As String = arr(2) ' Rights
                                            ' An entry is appended only when its rights part
                                            ' parses as an integer, so an entry whose third part
                                            ' is not numeric is not carried into newSecurity.
                                            If Integer.TryParse(a3, uplvl) Then
                                                AllowView = (uplvl And 8) = 8
                                                If AllowView Then
                                                    a3 = Convert.ToString(uplvl Or 32 Or 64)
                                                End If
                                                If Not String.IsNullOrEmpty(newSecurity) Then
                                                    newSecurity += ";"
                                                End If
                                                newSecurity += a1 & "," & a2 & "," & a3
                                            End If
                                        Else
                                            If Not String.IsNullOrEmpty(newSecurity) Then
                                                newSecurity += ";"
                                            End If
                                            newSecurity += arrTemp(i)
                                        End If
                                    Next
                                End If
                                ' The attribute is written even when newSecurity is empty, so a
                                ' table with no TblSecurity ends up with an empty one.
                                DirectCast(tableNode, XmlElement).SetAttribute("TblSecurity", newSecurity)
                            End If
                        End If
                    Next
                End If
            Next
        End If
    End Sub

    '/// <summary>
    '/// Process project ID
    '/// </summary>
    '/// <param name="ProjNode">Project Node</param>
    Private Sub ProcessProjectID(ByRef ProjNode As XmlElement)
        ' Process project ID
        Dim ProjID As String = ProjNode.GetAttribute("ProjID")
        ' A project without an ID gets a new GUID in "B" format, which is the braced, hyphenated
        ' form.
        If String.IsNullOrEmpty(ProjID) Then
            Dim id As Guid = Guid.NewGuid()
            ProjNode.SetAttribute("ProjID", id.ToString("B"))
        End If
        Dim relProj As String = ProjNode.GetAttribute("AppRelatedProject")
        ' AppRelatedProject is passed to XmlDocument.Load as a file path. When it is set, that
        ' document's ProjID is copied into this project's menus.
        If Not String.IsNullOrEmpty(relProj) Then
            ' Any failure here, such as a missing file, bad XML or a failed write, is swallowed.
            ' Menu entries already updated before the failure keep their new values.
            Try
                Dim relDoc As XmlDocument = New XmlDocument
                relDoc.Load(relProj)
                Dim relNode As XmlElement = relDoc.DocumentElement
                ' The root must be named project in any letter case; otherwise nothing is changed.
                If relNode.Name.ToLower = "project" Then
                    ProjID = relNode.GetAttribute("ProjID")
                    ' If the related project has no ID, one is generated and the related file is
                    ' overwritten in UTF-8, so both projects share that ID from then on.
                    If String.IsNullOrEmpty(ProjID) Then
                        ProjID = Guid.NewGuid().ToString("B")
                        relNode.SetAttribute("ProjID", ProjID)
                        Using sw As New StreamWriter(relProj, False, Encoding.UTF8)
                            relDoc.Save(sw)
                        End Using
                    End If
                    If Not String.IsNullOrEmpty(ProjID) Then
                        ' Update report projects
                        Dim nodes As XmlNodeList = ProjNode.SelectNodes("Menu")
                        For Each menuNode As XmlNode In nodes
                            Dim v As String = DirectCast(menuNode, XmlElement).GetAttribute("MenuSource")
                            ' EndsWith is case-sensitive here, so only MenuSource values ending
                            ' exactly in "ReportMaker" are pointed at the related project's ID.
                            If Not String.IsNullOrEmpty(v) AndAlso v.EndsWith("ReportMaker") Then
                                DirectCast(menuNode, XmlElement).SetAttribute("MenuSource", ProjID)
                            End If
                        Next
                    End If
                End If
                relNode = Nothing
                relDoc = Nothing
            Catch ex As Exception
            End Try
        End If
    End Sub

    '/// <summary>
    '/// Process table settings
    '/// </summary>
    '/// <param name="ProjNode">Project Node</param>
    Private Sub ProcessTableSetting(ByRef ProjNode As XmlElement)
        ' SecTbl names the table whose TblVar is captured during the loop and then used after it
        ' for RegisterReturnPage.
        Dim CurUserTbl As String = ProjNode.GetAttribute("SecTbl")
        Dim UserTblVar As String = ""
        ' These project-level values are read once and copied onto qualifying tables in the
        ' version-9 block below.
        Dim InlineDelete = ProjNode.GetAttribute("InlineDelete")
        Dim ModalSearch = ProjNode.GetAttribute("ModalSearch")
        For Each dbNode As XmlNode In ProjNode.ChildNodes
            If dbNode.Name.ToLower() = "database" Then
                For Each tableNode As XmlNode In dbNode.ChildNodes
                    If tableNode.Name.ToLower() = "table" Then
                        ' TblGenList is cleared on every table, whatever the upgrade flags are.
                        DirectCast(tableNode, XmlElement).SetAttribute("TblGenList", String.Empty)
                        If m_UpgradeRequired And m_AllowUpgrade And _
                            m_TargetIntVer >= 3 And (m_TargetProduct = "DBAPP") Then
                            ' For DBAPP targets this forces TblUseGlobal to "0" before the
                            ' version-9 block below reads it in the same pass, so that block then
                            ' skips the table.
                            DirectCast(tableNode, XmlElement).SetAttribute("TblUseGlobal", "0")
                        End If
                        ' Page name changed => update return page for version lower than 5
                        If m_UpgradeRequired And m_AllowUpgrade And _
                            m_SourceIntVer < 5 And m_TargetIntVer >= 5 And m_TargetProduct = "PHP" Then
                            Dim tblName As String = DirectCast(tableNode, XmlElement).GetAttribute("TblName")
                            Dim tblVar As String = DirectCast(tableNode, XmlElement).GetAttribute("TblVar")
                            If String.IsNullOrEmpty(tblVar) Then
                                ' Continue For moves on to the next table, so a table with no
                                ' TblVar also skips every later block for that table, not only the
                                ' return-page rewrite.
                                Continue For
                            Else
                                ' The name test ignores case, and if several tables match, the
                                ' last one's TblVar is kept.
                                If tblName = CurUserTbl Then UserTblVar = tblVar
                            End If
                            Dim s As String = DirectCast(tableNode, XmlElement).GetAttribute("TblAddReturnPage")
                            If Not String.IsNullOrEmpty(s) Then
                                ' Rewrites table-variable references to $this. For example, with
                                ' tblVar "orders", "$orders->getUrl()" becomes "$this->getUrl()";
                                ' the Replace is case-sensitive.
                                s = s.Replace("$" & tblVar & "->", "$this->")
                                DirectCast(tableNode, XmlElement).SetAttribute("TblAddReturnPage", s)
                            End If
                            s = DirectCast(tableNode, XmlElement).GetAttribute("TblEditReturnPage")
                            If Not String.IsNullOrEmpty(s) Then
                                s = s.Replace("$" & tblVar & "->", "$this->")
                                DirectCast(tableNode, XmlElement).SetAttribute("TblEditReturnPage", s)
                            End If
                            Dim Loaded As String = DirectCast(tableNode, XmlElement).GetAttribute("TblLoaded")
                            ' Field link prefixes and suffixes are rewritten only for loaded
                            ' tables, using the same $tblVar-> to $this-> rule.
                            If Loaded = "1" Then
                                For Each fieldNode As XmlNode In tableNode.ChildNodes
                                    If fieldNode.Name.ToLower() = "field" Then
                                        s = DirectCast(fieldNode, XmlElement).GetAttribute("FldTagAPrefix")
                                        If Not String.IsNullOrEmpty(s) Then
                                            s = s.Replace("$" & tblVar & "->", "$this->")
                                            DirectCast(fieldNode, XmlElement).SetAttribute("FldTagAPrefix", s)
                                        End If
                                        s = DirectCast(fieldNode, XmlElement).GetAttribute("FldTagASuffix")
                                        If Not String.IsNullOrEmpty(s) Then
                                            s = s.Replace("$" & tblVar & "->", "$this->")
                                            DirectCast(fieldNode, XmlElement).SetAttribute("FldTagASuffix", s)
                                        End If
                                    End If
                                Next fieldNode
                            End If
                        End If

                        ' ReportMaker import
                        If m_UpgradeRequired And m_AllowUpgrade And _
                            m_SourceIntVer < 5 And m_TargetIntVer >= 5 And _
                            (m_TargetProduct = "PHR" Or m_TargetProduct = "ASR") Then
                            Dim v1 As String = DirectCast(tableNode, XmlElement).GetAttribute("TblType")
                            Dim v2 As String = DirectCast(tableNode, XmlElement).GetAttribute("TblRptShowDetails")
                            ' Non-report tables whose TblRptShowDetails is exactly "0" switch to
                            ' "1"; an empty value is left as is.
                            If v1 <> "REPORT" And v2 = "0" Then
                                DirectCast(tableNode, XmlElement).SetAttribute("TblRptShowDetails", "1")
                            End If
                        End If

                        ' Product type 2 tables crossing to version 9 get the compact summary
                        ' footer turned on unconditionally.
                        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 9 And m_TargetIntVer >= 9 And m_TargetPrdType = 2 Then
                            DirectCast(tableNode, XmlElement).SetAttribute("ShowCompactSummaryFooter", "1")
                        End If

                        If m_UpgradeRequired And m_AllowUpgrade And _
                            m_SourceIntVer < 7 And m_TargetIntVer >= 7 And m_TargetProduct = "PHP" Then
                            Dim v1 As String = DirectCast(tableNode, XmlElement).GetAttribute("TblType")
                            ' REPORT tables get TblReportType cleared. If the version-12 summary
                            ' block below also applies to the same table, it sees this empty value
                            ' and sets "summary".
                            If v1 = "REPORT" Then
                                DirectCast(tableNode, XmlElement).SetAttribute("TblReportType", "")
                            End If
                        End If

                        ' Applies when going to ASPX version 7 or above from below 7, or to PHP
                        ' version 8 or above from below 8.
                        If m_UpgradeRequired And m_AllowUpgrade And _
                            ((m_SourceIntVer < 7 And m_TargetIntVer >= 7 And m_TargetProduct = "ASPX") Or _
                            (m_SourceIntVer < 8 And m_TargetIntVer >= 8 And m_TargetProduct = "PHP")) Then
                            ' Flash Uploads > Swf uploads
                            For Each fieldNode As XmlNode In tableNode.ChildNodes
                                If fieldNode.Name.ToLower() = "field" Then
                                    Dim FlashUpload As String = DirectCast(fieldNode, XmlElement).GetAttribute("FldViewTemplate")
                                    If Not String.IsNullOrEmpty(FlashUpload) Then
                                        ' Continue For here skips to the next field. Only view
                                        ' templates containing the JSON fragment "id":"FlashFiles"
                                        ' are cleared, and that match is case-sensitive.
                                        If FlashUpload.IndexOf("""id"":""FlashFiles""") < 0 Then Continue For
                                        DirectCast(fieldNode, XmlElement).SetAttribute("FldViewTemplate", "")
                                    End If
                                End If
                            Next fieldNode
                        End If

                        If m_UpgradeRequired And m_AllowUpgrade And _
                            (m_SourceIntVer < 8 And m_TargetIntVer >= 8 And m_TargetProduct = "ASPX") Then
                            ' Inline script updated
                            For Each fieldNode As XmlNode In tableNode.ChildNodes
                                If fieldNode.Name.ToLower() = "field" Then
                                    Dim v As String = DirectCast(fieldNode, XmlElement).GetAttribute("FldTagAPrefix")
                                    If Not String.IsNullOrEmpty(v) Then
                                        Dim ip As Integer = v.IndexOf("<%")
                                        ' Inline expressions are converted to brace syntax. For
                                        ' example, "<%=Url%>" becomes "{Url}".
                                        If ip >= 0 Then
                                            v = v.Replace("<%=", "{")
                                            v = v.Replace("%>", "}")
                                            DirectCast(fieldNode, XmlElement).SetAttribute("FldTagAPrefix", v)
                                        End If
                                    End If
                                    v = DirectCast(fieldNode, XmlElement).GetAttribute("FldTagASuffix")
                                    If Not String.IsNullOrEmpty(v) Then
                                        Dim ip As Integer = v.IndexOf("<%")
                                        If ip >= 0 Then
                                            v = v.Replace("<%=", "{")
                                            v = v.Replace("%>", "}")
                                            DirectCast(fieldNode, XmlElement).SetAttribute("FldTagASuffix", v)
                                        End If
                                    End If
                                End If
                            Next fieldNode
                        End If

                        ' Product types 1 and 2 crossing to version 9 copy the project-wide
                        ' inline-delete and modal-search choices onto non-report tables whose
                        ' TblUseGlobal is "1".
                        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 9 And m_TargetIntVer >= 9 And (m_TargetPrdType = 1 Or m_TargetPrdType = 2) Then
                            ' Import "Display table as popup/inline on list page"/"Show search form by panel/window" to "Inline Delete"/"Modal Search"
                            Dim gridOnList = DirectCast(tableNode, XmlElement).GetAttribute("TblUseGlobal")
                            Dim v = DirectCast(tableNode, XmlElement).GetAttribute("TblType")
                            If v <> "REPORT" And gridOnList = "1" Then
                                ' Any project value other than "1", including empty, becomes "0".
                                ' IIf returns Object, hence ToString.
                                DirectCast(tableNode, XmlElement).SetAttribute("TblInlineDelete", IIf(InlineDelete = "1", "1", "0").ToString)
                                DirectCast(tableNode, XmlElement).SetAttribute("TblModalSearch", IIf(ModalSearch = "1", "1", "0").ToString)
                            End If
                        End If

                        ' ReportMaker Summary Type
                        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 12 And m_TargetIntVer >= 12 And m_TargetPrdType = 1 Then
                            Dim v2 As String = DirectCast(tableNode, XmlElement).GetAttribute("TblReportType")
                            Dim v1 As String = DirectCast(tableNode, XmlElement).GetAttribute("TblType")
                            ' Report tables with no report type default to "summary" when a type-1
                            ' product crosses to version 12.
                            If v1 = "REPORT" And String.IsNullOrEmpty(v2) Then
                                DirectCast(tableNode, XmlElement).SetAttribute("TblReportType", "summary")
                            End If
                        End If


                        ' Pager style
                        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 26 And m_TargetIntVer >= 26 And m_TargetProduct = "PHP" Then
                            Dim v As String = DirectCast(tableNode, XmlElement).GetAttribute("TblPagerStyle")
                            ' A value of "1" maps to "2"; every other value, including empty, maps
                            ' to "0".
                            If (v = "1") Then ' Current page / total pages
                                v = "2" ' Show with text
                            Else '2 - Text pager links only
                                v = "0" ' Show with buttons
                            End If
                            DirectCast(tableNode, XmlElement).SetAttribute("TblPagerStyle", v)
                        End If
                    End If
                Next tableNode
            End If
        Next dbNode

        ' After the loop, UserTblVar holds the captured TblVar, or stays empty if no table
        ' matching SecTbl was reached with a TblVar. In that case the search text becomes "$->".
        If m_UpgradeRequired And m_AllowUpgrade And _
            m_SourceIntVer < 5 And m_TargetIntVer >= 5 And m_TargetProduct = "PHP" Then
            ' Page name changed => update return page for version lower than 5
            Dim s As String = ProjNode.GetAttribute("RegisterReturnPage")
            If Not String.IsNullOrEmpty(s) Then
                s = s.Replace("$" & UserTblVar & "->", "$this->")
                ProjNode.SetAttribute("RegisterReturnPage", s)
            End If
        End If
    End Sub

    '/// <summary>
    '/// Import detail add/edit on view from add/edit grid settings
    '/// </summary>
    '/// <param name="ProjNode">Project Node</param>
    Private Sub ProcessDetailAddEditView(ByRef ProjNode As XmlElement)
        ' For type-1 products crossing to version 5, detail add and edit mirror grid add and edit,
        ' normalised so that anything but "1" becomes "0". For example, TblGridAdd "1" and an
        ' empty TblGridEdit give "1" and "0". No TblLoaded check is made.
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 5 And m_TargetIntVer >= 5 And m_TargetPrdType = 1 Then
            For Each dbNode As XmlNode In ProjNode.ChildNodes
                If dbNode.Name.ToLower() = "database" Then
                    For Each tableNode As XmlNode In dbNode.ChildNodes
                        If tableNode.Name.ToLower() = "table" Then
                            ' Detail Add
                            Dim Value As String = DirectCast(tableNode, XmlElement).GetAttribute("TblGridAdd")
                            If Value <> "1" Then Value = "0"
                            Dim Value2 As String = DirectCast(tableNode, XmlElement).GetAttribute("TblGridEdit")
                            If Value2 <> "1" Then Value2 = "0"
                            DirectCast(tableNode, XmlElement).SetAttribute("TblDetailAdd", Value)
                            DirectCast(tableNode, XmlElement).SetAttribute("TblDetailEdit", Value2)
                        End If
                    Next tableNode
                End If
            Next dbNode
        End If
        ' This is a separate pass. A source below 5 with a target of 6 or above runs both blocks,
        ' and every table then gets TblDetailView "1".
        If m_UpgradeRequired And m_AllowUpgrade And _
            m_SourceIntVer < 6 And m_TargetIntVer >= 6 And m_TargetPrdType = 1 Then
            For Each dbNode As XmlNode In ProjNode.ChildNodes
                If dbNode.Name.ToLower() = "database" Then
                    For Each tableNode As XmlNode In dbNode.ChildNodes
                        If tableNode.Name.ToLower() = "table" Then
                            ' Detail View
                            DirectCast(tableNode, XmlElement).SetAttribute("TblDetailView", "1")
                        End If
                    Next tableNode
                End If
            Next dbNode
        End If
    End Sub

    '/// <summary>
    '/// Convert crosstab from ReportMaker to Report Designer
    '/// </summary>
    '/// <param name="ProjNode">Project Node</param>
    Private Sub ProcessCrosstab(ByRef ProjNode As XmlElement)
        ' Runs only for product type 2 crossing from below version 8 to 8 or above.
        If m_UpgradeRequired And m_AllowUpgrade And _
            m_SourceIntVer < 8 And m_TargetIntVer >= 8 And m_TargetPrdType = 2 Then
            For Each dbNode As XmlNode In ProjNode.ChildNodes
                If dbNode.Name.ToLower() = "database" Then
                    For Each tableNode As XmlNode In dbNode.ChildNodes
                        If tableNode.Name.ToLower() = "table" Then
                            Dim TblReportType As String = DirectCast(tableNode, XmlElement).GetAttribute("TblReportType")
                            ' Under Option Compare Text this also matches "Crosstab" or
                            ' "CROSSTAB".
                            If TblReportType = "crosstab" Then
                                Dim CrosstabSummaryFields As String = ""
                                Dim CrosstabSummaryTypes As String = ""
                                For Each fieldNode As XmlNode In tableNode.ChildNodes
                                    If fieldNode.Name.ToLower() = "field" Then
                                        Dim FieldSummaryID As String = DirectCast(fieldNode, XmlElement).GetAttribute("FldSummaryID")
                                        Dim FieldSummaryType As String = DirectCast(fieldNode, XmlElement).GetAttribute("FldSummaryType")
                                        ' Only the first field with FldSummaryID "1" is used, and
                                        ' Exit For leaves the field loop. If no field matches,
                                        ' both crosstab attributes are written as empty strings.
                                        If FieldSummaryID = "1" Then
                                            CrosstabSummaryFields = DirectCast(fieldNode, XmlElement).GetAttribute("FldName")
                                            CrosstabSummaryTypes = FieldSummaryType
                                            Exit For
                                        End If
                                    End If
                                Next fieldNode
                                DirectCast(tableNode, XmlElement).SetAttribute("CrosstabSummaryFields", CrosstabSummaryFields)
                                DirectCast(tableNode, XmlElement).SetAttribute("CrosstabSummaryTypes", CrosstabSummaryTypes)
                            End If
                        End If
                    Next tableNode
                End If
            Next dbNode
        End If
    End Sub

#End Region

End Class
End Namespace

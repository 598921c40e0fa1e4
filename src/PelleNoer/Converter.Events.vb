Option Compare Text

Imports System.Data.Common
Imports System.IO
Imports System.Xml
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq
Imports Microsoft.ClearScript
Imports Microsoft.ClearScript.V8

Namespace PelleNoer
Partial Public Class Converter

    ''' <summary>
    ''' Upgrades every CustomScript child of ProjNode in place, one block per product version
    ''' crossed. Each block runs only when the source version is below its number and the target is
    ''' at or above it, so a step runs at most once per call. Later blocks look for the exact text
    ''' earlier blocks write (the v26 PHP Row_Inserting header is the one the v25 block produces,
    ''' which in turn starts from the v4 header). Changing one replacement string or reordering
    ''' blocks breaks the steps after it.
    ''' </summary>
    Private Sub ProcessEvents(ByRef ProjNode As XmlElement)
        ' Every block below shares these locals. Each loop reloads them from the attributes and
        ' first child of the CustomScript it is visiting, so inside one iteration they describe
        ' that node only. The values read after a loop has ended are sScriptLanguage and the two
        ' chart accumulators, and they hold whatever the last iteration left in them.
        Dim sScriptType As String
        Dim sScriptCodeType As String
        Dim sScriptCode As String
        Dim sScriptName As String
        Dim sCtrlID As String
        Dim sL1Key As String
        Dim sChartRenderedCode As String
        Dim sChartRenderingCode As String
        ' Starts empty so that the ASRX merge after the v5 loop has a defined value to test even
        ' if no iteration assigned it. The v4 and v5 loops overwrite it with each CustomScript's
        ' ScriptLanguage attribute. GetAttribute gives an empty string for a missing attribute, so
        ' the value is never Nothing.
        Dim sScriptLanguage As String = "" ' PHP
        ' One variable is reused for every global chart element created after the v5 loop. Each
        ' CreateElement call points it at a fresh element, so the SaveAttribute calls that follow
        ' never touch an element that has already been appended.
        Dim oChartScript As XmlElement

        ' Moving a DBAPP project across version 2 drops every direct CustomScript child of
        ' ProjNode rather than converting it.
        If (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 2 And m_TargetIntVer >= 2 And m_TargetProduct = "DBAPP") Then
            ' The relative XPath "CustomScript" selects only element children of ProjNode with
            ' exactly that name, because XPath name tests are case-sensitive. The loops further
            ' down instead compare Name.ToLower() under Option Compare Text, so they also accept
            ' other casings of the element name.
            Dim objNodes As XmlNodeList = ProjNode.SelectNodes("CustomScript")
            For Each objNode As XmlNode In objNodes
                ' Once detached, these nodes are gone from ProjNode.ChildNodes, so no later block
                ' in this method visits or converts them.
                ProjNode.RemoveChild(objNode)
            Next
        End If
        ' Runs for product type 1 only. Each rule below rewrites a header only when the exact old
        ' header text is present.
        If (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 4 And m_TargetIntVer >= 4 And m_TargetPrdType = 1) Then
            ' ProjNode.ChildNodes also yields text, whitespace and comment nodes. Their Name
            ' values, such as "#text" or "#comment", fail the test on the next line, so the CType
            ' casts to XmlElement below only ever meet elements.
            For Each objChildNode As XmlNode In ProjNode.ChildNodes
                If objChildNode.Name.ToLower() = "customscript" Then
                    ' ScriptType, ScriptCodeType and ScriptName decide which rules apply.
                    ' ScriptLanguage matters only in the ASPX branches, where a value equal to
                    ' "VB" picks the VB rules and any other value, including an empty one, picks
                    ' the C# rules.
                    sScriptType = CType(objChildNode, XmlElement).GetAttribute("ScriptType")
                    sScriptCodeType = CType(objChildNode, XmlElement).GetAttribute("ScriptCodeType")
                    sScriptName = CType(objChildNode, XmlElement).GetAttribute("ScriptName")
                    sScriptLanguage = CType(objChildNode, XmlElement).GetAttribute("ScriptLanguage")
                    ' ChildNodes(0) is taken as the node holding the script text, here and in
                    ' every loop below. For a CustomScript element with no child node it returns
                    ' Nothing, and reading InnerText then throws.
                    sScriptCode = objChildNode.ChildNodes(0).InnerText
                    ' Under Option Compare Text, = and <> on strings ignore case, so these ToLower
                    ' calls change nothing and the later plain tests such as sScriptType =
                    ' "Server" ignore case too. String.Replace, IndexOf, Contains and Regex are
                    ' not affected by that option and still match case exactly. GetAttribute
                    ' returns an empty string for a missing attribute, never Nothing.
                    If sScriptType?.ToLower() = "server" And sScriptCodeType?.ToLower() = "table" Then
                        ' PHP headers. Row_Inserting and Row_Inserted gain a leading $rsold
                        ' parameter, and a new line "$rs =& $rsnew;" binds the old name $rs to
                        ' $rsnew, so body code that uses $rs still finds it. The three update
                        ' events only lose the & on $rsold. Example: "Function
                        ' Row_Updating(&$rsold, &$rsnew) {" becomes "Function Row_Updating($rsold,
                        ' &$rsnew) {".
                        If m_TargetProduct = "PHP" Then
                            ' The old header must match character for character, including spaces
                            ' and "&". A script written with different spacing is left unchanged.
                            If sScriptName?.ToLower() = "row_inserting" AndAlso sScriptCode?.IndexOf("Function Row_Inserting(&$rs) {") >= 0 Then _
                                sScriptCode = sScriptCode.Replace("Function Row_Inserting(&$rs) {", "Function Row_Inserting($rsold, &$rsnew) {" & Environment.NewLine & "$rs =& $rsnew;" & Environment.NewLine)
                            ' Each rule pairs a ScriptName test with an IndexOf test on the exact
                            ' old header. The single-line If makes the Replace depend on both, so
                            ' a script whose name matches but whose header was already changed is
                            ' left as it is.
                            If sScriptName?.ToLower() = "row_inserted" AndAlso sScriptCode?.IndexOf("Function Row_Inserted(&$rs) {") >= 0 Then _
                                sScriptCode = sScriptCode.Replace("Function Row_Inserted(&$rs) {", "Function Row_Inserted($rsold, &$rsnew) {" & Environment.NewLine & "$rs =& $rsnew;" & Environment.NewLine)
                            If sScriptName?.ToLower() = "row_updating" AndAlso sScriptCode?.IndexOf("Function Row_Updating(&$rsold, &$rsnew) {") >= 0 Then _
                                sScriptCode = sScriptCode.Replace("Function Row_Updating(&$rsold, &$rsnew) {", "Function Row_Updating($rsold, &$rsnew) {")
                            If sScriptName?.ToLower() = "row_updated" AndAlso sScriptCode?.IndexOf("Function Row_Updated(&$rsold, &$rsnew) {") >= 0 Then _
                                sScriptCode = sScriptCode.Replace("Function Row_Updated(&$rsold, &$rsnew) {", "Function Row_Updated($rsold, &$rsnew) {")
                            If sScriptName?.ToLower() = "row_updateconflict" AndAlso sScriptCode?.IndexOf("Function Row_UpdateConflict(&$rsold, &$rsnew) {") >= 0 Then _
                                sScriptCode = sScriptCode.Replace("Function Row_UpdateConflict(&$rsold, &$rsnew) {", "Function Row_UpdateConflict($rsold, &$rsnew) {")
                        End If
                        ' The ASP rules search with CurrentCultureIgnoreCase, but String.Replace
                        ' then matches case exactly. A header found only in a different casing
                        ' passes the test and is still left unchanged. For each header that does
                        ' match, rsold and rsnew are added, and the old rs is declared and Set to
                        ' rsnew on the lines that follow.
                        If m_TargetProduct = "ASP" Then
                            If sScriptName?.ToLower() = "row_inserting" AndAlso sScriptCode?.IndexOf("Function Row_Inserting(rs)", StringComparison.CurrentCultureIgnoreCase) >= 0 Then _
                                sScriptCode = sScriptCode.Replace("Function Row_Inserting(rs)", "Function Row_Inserting(rsold, rsnew)" & Environment.NewLine & "Dim rs" & Environment.NewLine & "Set rs = rsnew" & Environment.NewLine)
                            If sScriptName?.ToLower() = "row_inserted" AndAlso sScriptCode?.IndexOf("Sub Row_Inserted(rs)", StringComparison.CurrentCultureIgnoreCase) >= 0 Then _
                                sScriptCode = sScriptCode.Replace("Sub Row_Inserted(rs)", "Sub Row_Inserted(rsold, rsnew)" & Environment.NewLine & "Dim rs" & Environment.NewLine & "Set rs = rsnew" & Environment.NewLine)
                        End If
                        ' The ASPX rules split on ScriptLanguage. In VB, a local "Dim rs As
                        ' OrderedDictionary = rsnew" follows the new header. In C#,
                        ' "OrderedDictionary rs = rsnew;" follows the opening brace. Either way,
                        ' body code that refers to rs still finds a variable of that name.
                        If m_TargetProduct = "ASPX" Then
                            If sScriptLanguage = "VB" Then
                                If sScriptName?.ToLower() = "row_inserting" AndAlso sScriptCode?.IndexOf("Function Row_Inserting(ByRef rs As OrderedDictionary) As Boolean", StringComparison.CurrentCultureIgnoreCase) >= 0 Then _
                                    sScriptCode = sScriptCode.Replace("Function Row_Inserting(ByRef rs As OrderedDictionary) As Boolean", "Function Row_Inserting(rsold As OrderedDictionary, ByRef rsnew As OrderedDictionary) As Boolean" & Environment.NewLine & "Dim rs As OrderedDictionary = rsnew" & Environment.NewLine)
                                If sScriptName?.ToLower() = "row_inserted" AndAlso sScriptCode?.IndexOf("Sub Row_Inserted(rs As OrderedDictionary)", StringComparison.CurrentCultureIgnoreCase) >= 0 Then _
                                    sScriptCode = sScriptCode.Replace("Sub Row_Inserted(rs As OrderedDictionary)", "Sub Row_Inserted(rsold As OrderedDictionary, rsnew As OrderedDictionary)" & Environment.NewLine & "Dim rs As OrderedDictionary = rsnew" & Environment.NewLine)
                            Else
                                ' The C# search text leaves out the access modifier and return
                                ' type. Whatever stands before "Row_Inserting(" on the header line
                                ' does not affect the match; only the parameter list and the
                                ' opening brace have to be exact.
                                If sScriptName?.ToLower() = "row_inserting" AndAlso sScriptCode?.IndexOf("Row_Inserting(ref OrderedDictionary rs) {", StringComparison.CurrentCultureIgnoreCase) >= 0 Then _
                                    sScriptCode = sScriptCode.Replace("Row_Inserting(ref OrderedDictionary rs) {", "Row_Inserting(OrderedDictionary rsold, ref OrderedDictionary rsnew) {" & Environment.NewLine & "OrderedDictionary rs = rsnew;" & Environment.NewLine)
                                If sScriptName?.ToLower() = "row_inserted" AndAlso sScriptCode?.IndexOf("Row_Inserted(OrderedDictionary rs) {", StringComparison.CurrentCultureIgnoreCase) >= 0 Then _
                                    sScriptCode = sScriptCode.Replace("Row_Inserted(OrderedDictionary rs) {", "Row_Inserted(OrderedDictionary rsold, OrderedDictionary rsnew) {" & Environment.NewLine & "OrderedDictionary rs = rsnew;" & Environment.NewLine)
                            End If
                        End If
                    End If
                    ' These PHP rules sit outside the table-only test above. They therefore run
                    ' for any server script with a matching name, whether it is a global or a
                    ' table-level script.
                    If m_TargetProduct = "PHP" Then
                        If sScriptType?.ToLower() = "server" And (sScriptName?.ToLower() = "user_validated" Or sScriptName?.ToLower() = "user_passwordexpired" Or _
                            sScriptName?.ToLower() = "row_selected") Then _
                            sScriptCode = Regex.Replace(sScriptCode, "\$rs->fields\(([^\)]+)\)", "$rs[$1]")
                        If sScriptType?.ToLower() = "server" And sScriptName?.ToLower() = "message_showing" Then
                            ' Only the exact header, including &$msg and the opening brace,
                            ' triggers this rule. When it matches, the header gains $type and an
                            ' If ($type == "") { line is inserted after it. Then "}" and a newline
                            ' are appended after the whole replaced text.
                            If sScriptCode?.IndexOf("Function Message_Showing(&$msg) {") >= 0 Then _
                                sScriptCode = sScriptCode.Replace("Function Message_Showing(&$msg) {", "Function Message_Showing(&$msg, $type) {" & Environment.NewLine & "If ($type == """") {" & Environment.NewLine) & "}" & Environment.NewLine
                        End If
                        If sScriptType?.ToLower() = "server" And sScriptName?.ToLower() = "user_loggingin" Then
                            ' Adding & makes $pwd a PHP reference parameter in the rewritten
                            ' header. The body is not changed.
                            If sScriptCode?.IndexOf("Function User_LoggingIn($usr, $pwd) {") >= 0 Then _
                                sScriptCode = sScriptCode.Replace("Function User_LoggingIn($usr, $pwd) {", "Function User_LoggingIn($usr, &$pwd) {")
                        End If
                    End If

                    If m_TargetProduct = "ASP" Then
                        If sScriptType?.ToLower() = "server" And sScriptName?.ToLower() = "message_showing" Then
                            ' Both tests use a case-sensitive IndexOf, so the script must hold the
                            ' exact header and an "End Sub". Without "End Sub" nothing is
                            ' rewritten, so the If inserted after the header is never left without
                            ' the End If added on the following line.
                            If sScriptCode?.IndexOf("Sub Message_Showing(msg)") >= 0 AndAlso sScriptCode?.IndexOf("End Sub") >= 0 Then
                                sScriptCode = sScriptCode.Replace("Sub Message_Showing(msg)", "Sub Message_Showing(msg, typ)" & Environment.NewLine & "If typ = """" Then" & Environment.NewLine)
                                ' "End If" goes before every "End Sub" in the script, to pair with
                                ' the If opened after the header. This only works when the script
                                ' holds just this one Sub.
                                sScriptCode = sScriptCode.Replace("End Sub", "End If" & Environment.NewLine & "End Sub")
                            End If
                        End If
                    End If

                    If m_TargetProduct = "ASPX" Then
                        If sScriptLanguage = "VB" Then
                            If sScriptType?.ToLower() = "server" And sScriptName?.ToLower() = "message_showing" Then
                                ' The new parameter is called type here and typ in the ASP rule.
                                ' Each inserted If line tests the name that its own rewritten
                                ' header declares.
                                If sScriptCode?.IndexOf("Sub Message_Showing(ByRef msg As String)") >= 0 AndAlso sScriptCode?.IndexOf("End Sub") >= 0 Then
                                    sScriptCode = sScriptCode.Replace("Sub Message_Showing(ByRef msg As String)", "Sub Message_Showing(ByRef msg As String, type As String)" & Environment.NewLine & "If type = """" Then" & Environment.NewLine)
                                    ' As in the ASP rule, every "End Sub" gets an "End If", so the
                                    ' script must hold a single Sub.
                                    sScriptCode = sScriptCode.Replace("End Sub", "End If" & Environment.NewLine & "End Sub")
                                End If
                            End If
                        Else
                            If sScriptType?.ToLower() = "server" And sScriptName?.ToLower() = "message_showing" Then
                                ' The C# header is matched without its access modifier or return
                                ' type. When found, it gains a String type parameter and is
                                ' followed by If (type == "") {. Then "}" and a newline go after
                                ' the whole replaced text.
                                If sScriptCode?.IndexOf("Message_Showing(ref String msg) {") >= 0 Then _
                                    sScriptCode = sScriptCode.Replace("Message_Showing(ref String msg) {", "Message_Showing(ref String msg, String type) {" & Environment.NewLine & "If (type == """") {" & Environment.NewLine) & "}" & Environment.NewLine
                            End If
                        End If
                    End If

                    ' The text is written back for every CustomScript visited, whether or not a
                    ' rule changed it.
                    objChildNode.ChildNodes(0).InnerText = sScriptCode
                End If
            Next
        End If

        ' Update
        sChartRenderingCode = ""
        ' These two accumulators collect the bodies of all table-level Chart_Rendering and
        ' Chart_Rendered scripts across the whole loop. Each body is wrapped in a TblVar test, so
        ' one global function can serve every table.
        sChartRenderedCode = ""
        ' Unlike the v4 block, this one has no product-type condition. Each product's rules sit in
        ' their own If below, and a target product not named in any of them passes through the
        ' loop unchanged.
        If (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 5 And m_TargetIntVer >= 5) Then
            ' Nodes to drop are collected here and removed only after the For Each ends. Removing
            ' a child while enumerating ProjNode.ChildNodes would disturb the enumeration.
            Dim arrRemoveNodes As New List(Of XmlNode)
            ' Only CustomScript children present before the loop are visited. The global chart
            ' elements are appended after it, and the chart scripts collected here stay in
            ' ChildNodes until the removal loop below runs.
            For Each objChildNode As XmlNode In ProjNode.ChildNodes
                If objChildNode.Name.ToLower() = "customscript" Then
                    sScriptType = CType(objChildNode, XmlElement).GetAttribute("ScriptType")
                    sScriptCodeType = CType(objChildNode, XmlElement).GetAttribute("ScriptCodeType")
                    sScriptName = CType(objChildNode, XmlElement).GetAttribute("ScriptName")
                    sScriptLanguage = CType(objChildNode, XmlElement).GetAttribute("ScriptLanguage")
                    sScriptCode = objChildNode.ChildNodes(0).InnerText
                    ' For PHP the write-back sits inside this If. Each product's text is written
                    ' only by its own branch, and nodes that no branch handles keep their stored
                    ' text.
                    If m_TargetProduct = "PHP" Then
                        ' Example: "$x = CurrentTable()->Field;" in a table-level server script
                        ' becomes "$x = $this->Field;". This is a plain text replace, so every
                        ' occurrence in the script changes, including ones inside strings or
                        ' comments.
                        If sScriptType?.ToLower() = "server" And sScriptCodeType?.ToLower() = "table" Then
                            ' Only table-level server scripts are rewritten; global scripts keep
                            ' CurrentTable().
                            sScriptCode = sScriptCode.Replace("CurrentTable()", "$this")
                        End If
                        objChildNode.ChildNodes(0).InnerText = sScriptCode
                    End If
                    If m_TargetProduct = "ASPX" Then
                        ' Under Option Compare Text, a ScriptLanguage of "VB" in any casing picks
                        ' the VB renames. Every other value, the empty string included, takes the
                        ' C# branch.
                        If sScriptLanguage = "VB" Then
                            ' Applied to every VB script of the project, not just to one event.
                            sScriptCode = sScriptCode.Replace("Args As Hashtable", "Args As Object")
                            ' VB example: a script from "Public Sub User_RecoverPassword(...)" to
                            ' "End Sub" ends as "Public Boolean Function
                            ' User_RecoverPassword(...)", then a "Return True" line, then "End
                            ' Function". Every "End Sub" in the script is rewritten this way,
                            ' whether or not the header text was found.
                            If sScriptType?.ToLower() = "server" And sScriptName?.ToLower() = "user_recoverpassword" Then ' Convert Sub -> Function
                                sScriptCode = sScriptCode.Replace("Public Sub User_RecoverPassword", "Public Boolean Function User_RecoverPassword")
                                sScriptCode = sScriptCode.Replace("End Sub", "Return True" & Environment.NewLine & "End Function")
                            End If
                            ' Only the exact text "Public Shared Sub Page_Unloaded" loses Shared.
                            ' String.Replace is case-sensitive, so any other spelling stays as
                            ' written.
                            If sScriptType?.ToLower() = "server" And sScriptName?.ToLower() = "page_unloaded" Then _
                                sScriptCode = sScriptCode.Replace("Public Shared Sub Page_Unloaded", "Public Sub Page_Unloaded")
                        Else
                            ' This type rename applies wherever "Hashtable Args" occurs in a C#
                            ' script, so "ref Hashtable Args" becomes "ref dynamic Args". The ASRX
                            ' rule further down differs: it replaces the whole "ref Hashtable
                            ' Args".
                            sScriptCode = sScriptCode.Replace("Hashtable Args", "dynamic Args")
                            If sScriptType?.ToLower() = "server" And sScriptName?.ToLower() = "user_recoverpassword" Then ' Convert Sub -> Function
                                ' The header is matched with "Public" capitalised as written here.
                                ' Replace is case-sensitive, so a header spelled "public void
                                ' User_RecoverPassword" is not changed by this line. The body cut
                                ' below still runs for every script of this name.
                                sScriptCode = sScriptCode.Replace("Public void User_RecoverPassword", "Public bool User_RecoverPassword")
                                ' The last "}" and anything after it are replaced by a return line
                                ' and a new closing brace.
                                If sScriptCode.LastIndexOf("}") >= 0 Then
                                    ' Example: "void X() {" CRLF "a;" CRLF "}" CRLF is cut to the
                                    ' text before the last brace, and the next line appends CRLF
                                    ' "Return True;" CRLF "}". Anything that followed the old
                                    ' closing brace, such as a trailing newline, is dropped.
                                    sScriptCode = sScriptCode.Substring(0, sScriptCode.LastIndexOf("}"))
                                    sScriptCode += Environment.NewLine & "Return True;" & Environment.NewLine & "}"
                                End If
                            End If
                            If sScriptType?.ToLower() = "server" And sScriptName?.ToLower() = "page_unloaded" Then _
                                sScriptCode = sScriptCode.Replace("Public Static void Page_Unloaded", "Public void Page_Unloaded")
                        End If
                        ' These renames apply to every ASPX script, whatever its type or name.
                        sScriptCode = sScriptCode.Replace("ParentPage.", "")
                        ' Example: "Foo(Page.Bar)" becomes "Foo(Bar)". This runs after
                        ' "ParentPage." has been removed, so text that had "(ParentPage.X" has
                        ' already become "(X" by the time it gets here.
                        sScriptCode = sScriptCode.Replace("(Page.", "(")
                        ' Only "Page." after "(" or a space is stripped. "Page." after a tab or at
                        ' the very start of the script stays.
                        sScriptCode = sScriptCode.Replace(" Page.", " ")
                        ' This is a plain text rename with no word boundary. Any text that
                        ' contains "Conn.GetTempDataReader(", including a longer identifier ending
                        ' in Conn, is renamed as well.
                        sScriptCode = sScriptCode.Replace("Conn.GetTempDataReader(", "Conn.OpenDataReader(")
                        ' Only the call text is removed; whatever follows it on the line stays.
                        sScriptCode = sScriptCode.Replace("Conn.CloseTempDataReader()", "")
                        ' The "Session..." forms must be replaced before the shorter names. If
                        ' "BasicSearchKeyword" went first, "SessionBasicSearchKeyword" would
                        ' become "SessionBasicSearch.Keyword" and the longer rule would no longer
                        ' match.
                        sScriptCode = sScriptCode.Replace("SessionBasicSearchKeyword", "BasicSearch.Keyword")
                        sScriptCode = sScriptCode.Replace("BasicSearchKeyword", "BasicSearch.Keyword")
                        ' Same ordering rule as for the keyword pair above.
                        sScriptCode = sScriptCode.Replace("SessionBasicSearchType", "BasicSearch.Type")
                        sScriptCode = sScriptCode.Replace("BasicSearchType", "BasicSearch.Type")
                        ' The ASPX text is written back once, after every rename above has been
                        ' applied to the local copy.
                        objChildNode.ChildNodes(0).InnerText = sScriptCode
                    End If
                    ' PHR and ASR follow the same three steps. First they rename prefixes in
                    ' table-level server scripts. Then they rename the Filters_Load and
                    ' Cell_Rendered headers. Finally they cut out chart bodies to merge them. Only
                    ' the header syntax and the way the body is cut differ between the two
                    ' products.
                    If m_TargetProduct = "PHR" Then
                        If sScriptType?.ToLower() = "server" And sScriptCodeType?.ToLower() = "table" Then
                            ' This must run before the generic prefix rename. Otherwise
                            ' "ewrpt_RegisterCustomFilter" would become "ewr_RegisterCustomFilter"
                            ' and this specific rename would never match.
                            sScriptCode = sScriptCode.Replace("ewrpt_RegisterCustomFilter", "ewr_RegisterFilter")
                            ' Example: "ewrpt_ShowMessage()" becomes "ewr_ShowMessage()". The
                            ' replace has no boundary, so the prefix also changes inside longer
                            ' names and inside strings.
                            sScriptCode = sScriptCode.Replace("ewrpt_", "ewr_")
                        End If
                        If sScriptType?.ToLower() = "server" And sScriptCodeType?.ToLower() = "table" And sScriptName?.ToLower() = "filters_load" Then
                            ' The attribute is renamed together with the function, so the stored
                            ' event name and the header agree.
                            CType(objChildNode, XmlElement).SetAttribute("ScriptName", "Page_FilterLoad")
                            ' The header must match exactly, including "Function", the empty
                            ' parameter list and " {". If the header differs, the function keeps
                            ' its old name even though the ScriptName attribute was changed on the
                            ' line above.
                            sScriptCode = sScriptCode.Replace("Function Filters_Load() {", "Function Page_FilterLoad() {")
                        End If
                        If sScriptType?.ToLower() = "server" And sScriptCodeType?.ToLower() = "table" And sScriptName?.ToLower() = "cell_rendered" Then
                            ' Appends &$LinkAttrs to the exact old six-parameter header. A header
                            ' with other spacing or other parameter names is left as written.
                            sScriptCode = sScriptCode.Replace("Function Cell_Rendered(&$Field, $CurrentValue, &$ViewValue, &$ViewAttrs, &$CellAttrs, &$HrefValue) {", "Function Cell_Rendered(&$Field, $CurrentValue, &$ViewValue, &$ViewAttrs, &$CellAttrs, &$HrefValue, &$LinkAttrs) {")
                        End If
                        ' The renamed full script is saved on the node before sScriptCode is cut
                        ' down to its body below. The node keeps the full function unless it is
                        ' merged and removed.
                        objChildNode.ChildNodes(0).InnerText = sScriptCode
                        If sScriptType?.ToLower() = "server" And sScriptCodeType?.ToLower() = "table" Then ' Table level event
                            ' ScriptL1Key names the table this event belongs to. Its value becomes
                            ' the TblVar string in the If wrapper built for the merged function.
                            sL1Key = CType(objChildNode, XmlElement).GetAttribute("ScriptL1Key")
                            ' The body is the text between the first "{" and the last "}".
                            ' Example: "f() {ab}" gives iPos1 = 4, iPos2 = 7 and Substring(5, 2) =
                            ' "ab".
                            Dim iPos1 As Integer = sScriptCode.IndexOf("{"c)
                            Dim iPos2 As Integer = sScriptCode.LastIndexOf("}"c)
                            ' A script with no braces, or whose last "}" comes before its first
                            ' "{", is neither merged nor removed.
                            If iPos1 >= 0 And iPos2 >= 0 And iPos2 > iPos1 Then
                                sScriptCode = sScriptCode.Substring(iPos1 + 1, iPos2 - iPos1 - 1)
                                ' The merged global Chart_Rendering built below has no parameters,
                                ' so references to $chart are turned into $this.
                                sScriptCode = sScriptCode.Replace("$chart->", "$this->")
                                sScriptCode = sScriptCode.Replace("$chart)", "$this)")
                                ' Only Chart_Rendering and Chart_Rendered bodies are merged, and
                                ' only their nodes are queued for removal. Other table-level
                                ' events were cut down only in the local copy; their nodes keep
                                ' the full text written back above.
                                If sScriptName?.ToLower() = "chart_rendering" Then
                                    ' Example for ScriptL1Key "orders": If ($this->TblVar ==
                                    ' "orders") { body }. The key is placed between the double
                                    ' quotes as it is.
                                    sChartRenderingCode &= Environment.NewLine & "If ($this->TblVar == """ & sL1Key & """) {" & Environment.NewLine & sScriptCode & Environment.NewLine & "}" & Environment.NewLine
                                    ' From here the body also lives in sChartRenderingCode. The
                                    ' node itself still holds the full function until the removal
                                    ' loop after this For Each.
                                    arrRemoveNodes.Add(objChildNode)
                                ElseIf sScriptName?.ToLower() = "chart_rendered" Then
                                    ' Example: tables "a" and "b" that each have a Chart_Rendered
                                    ' script give two successive blocks, If ($this->TblVar == "a")
                                    ' { … } and then the same for "b". They appear in ChildNodes
                                    ' order, each with its own leading and trailing newline.
                                    sChartRenderedCode &= Environment.NewLine & "If ($this->TblVar == """ & sL1Key & """) {" & Environment.NewLine & sScriptCode & Environment.NewLine & "}" & Environment.NewLine
                                    arrRemoveNodes.Add(objChildNode)
                                End If
                            End If
                        End If
                    End If
                    ' ASR follows the PHR steps, but with VBScript Sub headers in place of PHP
                    ' Function headers, and with If … Then … End If wrappers around the merged
                    ' bodies.
                    If m_TargetProduct = "ASR" Then
                        If sScriptType?.ToLower() = "server" And sScriptCodeType?.ToLower() = "table" Then
                            ' Same ordering as the PHR rename: the specific name must come before
                            ' the "ewrpt_" prefix.
                            sScriptCode = sScriptCode.Replace("ewrpt_RegisterCustomFilter", "ewr_RegisterFilter")
                            sScriptCode = sScriptCode.Replace("ewrpt_", "ewr_")
                        End If
                        If sScriptType?.ToLower() = "server" And sScriptCodeType?.ToLower() = "table" And sScriptName?.ToLower() = "filters_load" Then
                            CType(objChildNode, XmlElement).SetAttribute("ScriptName", "Page_FilterLoad")
                            ' The VBScript header "Sub Filters_Load()" is matched without a
                            ' Function keyword or brace. The ScriptName attribute is renamed on
                            ' the line above whether or not this text is found.
                            sScriptCode = sScriptCode.Replace("Sub Filters_Load()", "Sub Page_FilterLoad()")
                        End If
                        If sScriptType?.ToLower() = "server" And sScriptCodeType?.ToLower() = "table" And sScriptName?.ToLower() = "cell_rendered" Then
                            ' Adds LinkAttrs as a seventh parameter, but only when the exact old
                            ' six-parameter header text is present.
                            sScriptCode = sScriptCode.Replace("Sub Cell_Rendered(Field, CurrentValue, ViewValue, ViewAttrs, CellAttrs, HrefValue)", "Sub Cell_Rendered(Field, CurrentValue, ViewValue, ViewAttrs, CellAttrs, HrefValue, LinkAttrs)")
                        End If
                        objChildNode.ChildNodes(0).InnerText = sScriptCode
                        If sScriptType?.ToLower() = "server" And sScriptCodeType?.ToLower() = "table" Then ' Table level event
                            sL1Key = CType(objChildNode, XmlElement).GetAttribute("ScriptL1Key")
                            ' The VBScript body runs from just after the first ")" (the end of the
                            ' Sub's parameter list) to the last "End Sub". Example: "Sub X()" +
                            ' CRLF + "A" + CRLF + "End Sub" gives iPos1 = 6, iPos2 = 12 and
                            ' Substring(7, 5) = CRLF + "A" + CRLF.
                            Dim iPos1 As Integer = sScriptCode.IndexOf(")"c)
                            Dim iPos2 As Integer = sScriptCode.LastIndexOf("End Sub")
                            If iPos1 >= 0 And iPos2 >= 0 And iPos2 > iPos1 Then
                                sScriptCode = sScriptCode.Substring(iPos1 + 1, iPos2 - iPos1 - 1)
                                If sScriptName?.ToLower() = "chart_rendering" Then
                                    ' VBScript wrapper example for key "t": If TblVar = "t" Then,
                                    ' the body, End If. m_TargetProduct holds a single value, so
                                    ' only one of the PHR, ASR and ASRX branches runs in a call,
                                    ' and the shared accumulators never mix syntaxes.
                                    sChartRenderingCode &= Environment.NewLine & "If TblVar = """ & sL1Key & """ Then" & Environment.NewLine & sScriptCode & Environment.NewLine & "End If" & Environment.NewLine
                                    arrRemoveNodes.Add(objChildNode)
                                ElseIf sScriptName?.ToLower() = "chart_rendered" Then
                                    sChartRenderedCode &= Environment.NewLine & "If TblVar = """ & sL1Key & """ Then" & Environment.NewLine & sScriptCode & Environment.NewLine & "End If" & Environment.NewLine
                                    arrRemoveNodes.Add(objChildNode)
                                End If
                            End If
                        End If
                    End If
                    ' Here ASRX only renames the Email_Sending argument type. Further ASRX
                    ' Email_Sending renames happen in the v10 block.
                    If m_TargetProduct = "ASRX" Then
                        If sScriptLanguage = "VB" Then
                            If sScriptType?.ToLower() = "server" And sScriptName?.ToLower() = "email_sending" Then  ' Replace Arg as Hashtable
                                sScriptCode = sScriptCode.Replace("Args As Hashtable", "Args As Object")
                            End If
                        Else
                            If sScriptType?.ToLower() = "server" And sScriptName?.ToLower() = "email_sending" Then  ' Replace Arg as Hashtable
                                ' Example: "ref Hashtable Args" becomes "dynamic Args", so ref
                                ' goes away along with the old type. The VB rule above changes
                                ' only the type and keeps the rest of the parameter declaration.
                                sScriptCode = sScriptCode.Replace("ref Hashtable Args", "dynamic Args")
                            End If
                        End If
                        objChildNode.ChildNodes(0).InnerText = sScriptCode
                        If sScriptType?.ToLower() = "server" And sScriptCodeType?.ToLower() = "table" Then ' Table level event
                            sL1Key = CType(objChildNode, XmlElement).GetAttribute("ScriptL1Key")
                            ' ASRX picks the cut by the script's own language: VB takes the text
                            ' between ")" and "End Sub", C# the text between the braces.
                            If sScriptLanguage = "VB" Then
                                Dim iPos1 As Integer = sScriptCode.IndexOf(")"c)
                                Dim iPos2 As Integer = sScriptCode.LastIndexOf("End Sub")
                                If iPos1 >= 0 And iPos2 >= 0 And iPos2 > iPos1 Then
                                    sScriptCode = sScriptCode.Substring(iPos1 + 1, iPos2 - iPos1 - 1)
                                    If sScriptName?.ToLower() = "chart_rendering" Then
                                        sChartRenderingCode &= Environment.NewLine & "If TblVar = """ & sL1Key & """ Then" & Environment.NewLine & sScriptCode & Environment.NewLine & "End If" & Environment.NewLine
                                        arrRemoveNodes.Add(objChildNode)
                                    ElseIf sScriptName?.ToLower() = "chart_rendered" Then
                                        sChartRenderedCode &= Environment.NewLine & "If TblVar = """ & sL1Key & """ Then" & Environment.NewLine & sScriptCode & Environment.NewLine & "End If" & Environment.NewLine
                                        arrRemoveNodes.Add(objChildNode)
                                    End If
                                End If
                            Else
                                ' The C# cut uses the braces, as in the PHR rule. The wrapper
                                ' built around each body uses C# comparison syntax, TblVar ==
                                ' "key", in braces.
                                Dim iPos1 As Integer = sScriptCode.IndexOf("{"c)
                                Dim iPos2 As Integer = sScriptCode.LastIndexOf("}"c)
                                If iPos1 >= 0 And iPos2 >= 0 And iPos2 > iPos1 Then
                                    sScriptCode = sScriptCode.Substring(iPos1 + 1, iPos2 - iPos1 - 1)
                                    If sScriptName?.ToLower() = "chart_rendering" Then
                                        sChartRenderingCode &= Environment.NewLine & "If (TblVar == """ & sL1Key & """) {" & Environment.NewLine & sScriptCode & Environment.NewLine & "}" & Environment.NewLine
                                        arrRemoveNodes.Add(objChildNode)
                                    ElseIf sScriptName?.ToLower() = "chart_rendered" Then
                                        sChartRenderedCode &= Environment.NewLine & "If (TblVar == """ & sL1Key & """) {" & Environment.NewLine & sScriptCode & Environment.NewLine & "}" & Environment.NewLine
                                        arrRemoveNodes.Add(objChildNode)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            For Each objChildNode As XmlNode In arrRemoveNodes
                ' Only chart scripts that were merged are removed. Their bodies now live in the
                ' global functions built below.
                ProjNode.RemoveChild(objChildNode)
            Next
            If m_TargetProduct = "PHR" Then
                ' The new global elements are appended after the loop, so the loop above never
                ' sees them, but every later block in this method does.
                If Not String.IsNullOrEmpty(sChartRenderingCode) Then
                    ' Example for one table "t": the comment line, "Function Chart_Rendering() {",
                    ' then the If ($this->TblVar == "t") { … } block, each block carrying its own
                    ' leading and trailing newlines, then the final "}".
                    sChartRenderingCode = "// Chart Rendering Event" & Environment.NewLine & _
                    "Function Chart_Rendering() {" & Environment.NewLine & _
                    sChartRenderingCode & Environment.NewLine & _
                    "}"
                    ' currentXmlDoc must be the document that owns ProjNode. AppendChild throws if
                    ' the new element belongs to another document.
                    oChartScript = currentXmlDoc.CreateElement("CustomScript")
                    ' Every generated element gets the same attribute set in the same order.
                    ' ScriptType is Server and ScriptCodeType is Global, and ScriptCtrlID and both
                    ' key attributes are empty, since the merged function is tied to no single
                    ' table.
                    SaveAttribute(oChartScript, "ScriptType", "Server")
                    SaveAttribute(oChartScript, "ScriptCodeType", "Global")
                    SaveAttribute(oChartScript, "ScriptName", "Chart_Rendering")
                    SaveAttribute(oChartScript, "ScriptCtrlID", "")
                    SaveAttribute(oChartScript, "ScriptL1Key", "")
                    SaveAttribute(oChartScript, "ScriptL2Key", "")
                    SaveCData(oChartScript, sChartRenderingCode)
                    ' AppendChild places the new element after every existing child of ProjNode.
                    ' Loops in later blocks of this method therefore visit it last.
                    ProjNode.AppendChild(oChartScript)
                End If
                ' sChartRenderedCode starts as "" and is only ever appended to. Comparing it with
                ' "" therefore gives the same result as the IsNullOrEmpty test used for the
                ' rendering code.
                If sChartRenderedCode <> "" Then
                    ' The PHR rendered function takes &$chartxml by reference. The merged bodies
                    ' keep whatever names they used for that argument, since the v5 loop only
                    ' rewrote "$chart->" and "$chart)".
                    sChartRenderedCode = "// Chart Rendered Event" & Environment.NewLine & _
                    "Function Chart_Rendered(&$chartxml) {" & Environment.NewLine & _
                    sChartRenderedCode & Environment.NewLine & _
                    "}"
                    oChartScript = currentXmlDoc.CreateElement("CustomScript")
                    SaveAttribute(oChartScript, "ScriptType", "Server")
                    SaveAttribute(oChartScript, "ScriptCodeType", "Global")
                    SaveAttribute(oChartScript, "ScriptName", "Chart_Rendered")
                    SaveAttribute(oChartScript, "ScriptCtrlID", "")
                    SaveAttribute(oChartScript, "ScriptL1Key", "")
                    SaveAttribute(oChartScript, "ScriptL2Key", "")
                    SaveCData(oChartScript, sChartRenderedCode)
                    ProjNode.AppendChild(oChartScript)
                End If
            End If
            If m_TargetProduct = "ASR" Then
                If Not String.IsNullOrEmpty(sChartRenderingCode) Then
                    ' ASR builds VBScript Subs. Chart_Rendering takes no parameters and
                    ' Chart_Rendered takes chartxml. The bodies inside them are the If TblVar
                    ' blocks gathered by the ASR branch of the loop.
                    sChartRenderingCode = "' Chart Rendering event" & Environment.NewLine & _
                    "Sub Chart_Rendering()" & Environment.NewLine & _
                    sChartRenderingCode & Environment.NewLine & _
                    "End Sub"
                    oChartScript = currentXmlDoc.CreateElement("CustomScript")
                    SaveAttribute(oChartScript, "ScriptType", "Server")
                    SaveAttribute(oChartScript, "ScriptCodeType", "Global")
                    SaveAttribute(oChartScript, "ScriptName", "Chart_Rendering")
                    SaveAttribute(oChartScript, "ScriptCtrlID", "")
                    SaveAttribute(oChartScript, "ScriptL1Key", "")
                    SaveAttribute(oChartScript, "ScriptL2Key", "")
                    SaveCData(oChartScript, sChartRenderingCode)
                    ProjNode.AppendChild(oChartScript)
                End If
                If Not String.IsNullOrEmpty(sChartRenderedCode) Then
                    sChartRenderedCode = "' Chart Rendered event" & Environment.NewLine & _
                    "Sub Chart_Rendered(chartxml)" & Environment.NewLine & _
                    sChartRenderedCode & Environment.NewLine & _
                    "End Sub"
                    oChartScript = currentXmlDoc.CreateElement("CustomScript")
                    SaveAttribute(oChartScript, "ScriptType", "Server")
                    SaveAttribute(oChartScript, "ScriptCodeType", "Global")
                    SaveAttribute(oChartScript, "ScriptName", "Chart_Rendered")
                    SaveAttribute(oChartScript, "ScriptCtrlID", "")
                    SaveAttribute(oChartScript, "ScriptL1Key", "")
                    SaveAttribute(oChartScript, "ScriptL2Key", "")
                    SaveCData(oChartScript, sChartRenderedCode)
                    ProjNode.AppendChild(oChartScript)
                End If
            End If
            ' Unlike the PHR and ASR elements, the ASRX elements also get a ScriptLanguage
            ' attribute. Both ASRX elements test the same leftover sScriptLanguage, so when both
            ' are created they share one language.
            If m_TargetProduct = "ASRX" Then
                If Not String.IsNullOrEmpty(sChartRenderingCode) Then
                    oChartScript = currentXmlDoc.CreateElement("CustomScript")
                    ' sScriptLanguage still holds the ScriptLanguage of the last CustomScript the
                    ' loop read. The merged ASRX functions take that language, not one taken from
                    ' the chart scripts.
                    If sScriptLanguage = "VB" Then
                        SaveAttribute(oChartScript, "ScriptLanguage", "VB")
                        ' The VB form is a Public Sub taking chart As crChart and wrapping the
                        ' collected If blocks. The bodies were cut according to each chart
                        ' script's own language, so a VB wrapper can contain blocks cut from C#
                        ' scripts, and the reverse.
                        sChartRenderingCode = "' Chart Rendering event" & Environment.NewLine & _
                        "Public Sub Chart_Rendering(chart As crChart)" & Environment.NewLine & _
                        sChartRenderingCode & Environment.NewLine & _
                        "End Sub"
                    Else
                        SaveAttribute(oChartScript, "ScriptLanguage", "C#")
                        sChartRenderingCode = "// Chart Rendering event" & Environment.NewLine & _
                        "public void Chart_Rendering(crChart chart) {" & Environment.NewLine & _
                        sChartRenderingCode & Environment.NewLine & _
                        "}"
                    End If
                    SaveAttribute(oChartScript, "ScriptType", "Server")
                    SaveAttribute(oChartScript, "ScriptCodeType", "Global")
                    SaveAttribute(oChartScript, "ScriptName", "Chart_Rendering")
                    SaveAttribute(oChartScript, "ScriptCtrlID", "")
                    SaveAttribute(oChartScript, "ScriptL1Key", "")
                    SaveAttribute(oChartScript, "ScriptL2Key", "")
                    SaveCData(oChartScript, sChartRenderingCode)
                    ProjNode.AppendChild(oChartScript)
                End If
                If sChartRenderedCode <> "" Then
                    oChartScript = currentXmlDoc.CreateElement("CustomScript")
                    If sScriptLanguage = "VB" Then
                        SaveAttribute(oChartScript, "ScriptLanguage", "VB")
                        ' The rendered variant takes chartxml by reference in both languages,
                        ' ByRef in VB and ref in C#, alongside the chart object.
                        sChartRenderedCode = "' Chart Rendered event" & Environment.NewLine & _
                        "Public Sub Chart_Rendered(chart As crChart, ByRef chartxml As String)" & Environment.NewLine & _
                        sChartRenderedCode & Environment.NewLine & _
                        "End Sub"
                    Else
                        SaveAttribute(oChartScript, "ScriptLanguage", "C#")
                        sChartRenderedCode = "// Chart Rendered event" & Environment.NewLine & _
                        "public void Chart_Rendered(crChart chart, ref string chartxml) {" & Environment.NewLine & _
                        sChartRenderedCode & Environment.NewLine & _
                        "}"
                    End If
                    SaveAttribute(oChartScript, "ScriptType", "Server")
                    SaveAttribute(oChartScript, "ScriptCodeType", "Global")
                    SaveAttribute(oChartScript, "ScriptName", "Chart_Rendered")
                    SaveAttribute(oChartScript, "ScriptCtrlID", "")
                    SaveAttribute(oChartScript, "ScriptL1Key", "")
                    SaveAttribute(oChartScript, "ScriptL2Key", "")
                    SaveCData(oChartScript, sChartRenderedCode)
                    ProjNode.AppendChild(oChartScript)
                End If
            End If
        End If

        ' v6.0: Script ctrl ID set to the table's report type
        If (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 6 And m_TargetIntVer >= 6 And m_TargetPrdType = 2) Then
            ' Applies to product type 2 only. GetAttribute gives "" for a missing ScriptCtrlID, so
            ' the IsNullOrEmpty test below treats a missing attribute and an empty one alike.
            For Each objChildNode As XmlNode In ProjNode.ChildNodes
                If objChildNode.Name.ToLower() = "customscript" Then
                    sScriptType = CType(objChildNode, XmlElement).GetAttribute("ScriptType")
                    sScriptCodeType = CType(objChildNode, XmlElement).GetAttribute("ScriptCodeType")
                    sScriptName = CType(objChildNode, XmlElement).GetAttribute("ScriptName")
                    sCtrlID = CType(objChildNode, XmlElement).GetAttribute("ScriptCtrlID")
                    sL1Key = CType(objChildNode, XmlElement).GetAttribute("ScriptL1Key")
                    ' Only table-level server scripts with an empty ScriptCtrlID and a non-empty
                    ' table key get a value. Existing IDs are kept.
                    If sScriptType?.ToLower() = "server" And sScriptCodeType?.ToLower() = "table" And String.IsNullOrEmpty(sCtrlID) And Not String.IsNullOrEmpty(sL1Key) Then
                        ' The value is the TblReportType attribute of the table named by
                        ' ScriptL1Key.
                        CType(objChildNode, XmlElement).SetAttribute("ScriptCtrlID", GetTableAtt(ProjNode, sL1Key, "TblReportType"))
                    End If
                End If
            Next
        End If

        ' v8.0 (webapp)
        If (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 8 And m_TargetIntVer >= 8 And m_TargetProduct = "ASP") Then
            ' Only the ASP target is handled here. DirectCast works because every node that passes
            ' the name test on the next line is an XmlElement.
            For Each objChildNode As XmlNode In ProjNode.ChildNodes
                If objChildNode.Name.ToLower() = "customscript" Then
                    sScriptType = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptType")
                    sScriptCodeType = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptCodeType")
                    sScriptName = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptName")
                    sCtrlID = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptCtrlID")
                    sL1Key = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptL1Key")
                    sScriptCode = objChildNode.ChildNodes(0).InnerText

                    If sScriptType?.ToLower() = "server" And sScriptCodeType?.ToLower() = "global" Then
                        If sScriptName?.ToLower() = "user_validated" Then
                            ' Turns the Sub into a Function. The "User_Validated = True" inserted
                            ' before every "End Sub" sets the return value, so the default result
                            ' is True.
                            sScriptCode = sScriptCode.Replace("Sub User_Validated(rs)", "Function User_Validated(rs)")
                            ' Example: a body ending in CRLF and "End Sub" ends in CRLF,
                            ' "User_Validated = True", CRLF, "End Function". The header and the
                            ' footer are replaced independently, so a script that has only one of
                            ' them changes only that one.
                            sScriptCode = sScriptCode.Replace("End Sub", "User_Validated = True" & Environment.NewLine & "End Function")
                        End If
                    End If

                    objChildNode.ChildNodes(0).InnerText = sScriptCode
                End If
            Next
        End If

        ' Update
        If (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 10 And m_TargetIntVer >= 10 And _
        (m_TargetProduct = "ASPX" Or m_TargetProduct = "ASRX")) Then
            ' v10 covers ASPX and ASRX together. The ScriptType converters run for both, and the
            ' name rules then split by product. Each name test uses "=", so under Option Compare
            ' Text the stored ScriptName may be in any casing.
            For Each objChildNode As XmlNode In ProjNode.ChildNodes
                If objChildNode.Name.ToLower() = "customscript" Then
                    sScriptType = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptType")
                    sScriptCodeType = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptCodeType")
                    sScriptName = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptName")
                    sCtrlID = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptCtrlID")
                    sL1Key = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptL1Key")
                    sScriptCode = objChildNode.ChildNodes(0).InnerText

                    ' Under Option Compare Text this test ignores case. A ScriptType other than
                    ' Server, Client or Template is not converted.
                    If sScriptType = "Server" Then
                        ' The converter's output is the text the name rules below search. Their
                        ' header patterns must therefore match the converted text, not the text
                        ' stored in the node.
                        sScriptCode = ConvertAspNetServerFn(sScriptCode, m_TargetProduct)
                    ElseIf sScriptType = "Client" Then
                        sScriptCode = ConvertAspNetClientFn(sScriptCode, m_TargetProduct)
                    ElseIf sScriptType = "Template" Then
                        sScriptCode = ConvertAspNetTemplateFn(sScriptCode, m_TargetProduct)
                    End If

                    If m_TargetProduct = "ASPX" Then
                        If sScriptName = "Database_Connecting" Then
                            ' The header replace and the whole-word regex overlap. After the
                            ' header's Connstr has become connstr, the regex on the next line
                            ' renames the remaining uses in the body.
                            sScriptCode = sScriptCode.Replace("Database_Connecting(ref string Connstr)", "Database_Connecting(ref string connstr)")
                            ' Regex is case-sensitive and \b limits it to whole words. "Connstr"
                            ' becomes "connstr", while "ConnstrX" or an existing "connstr" is
                            ' untouched.
                            sScriptCode = Regex.Replace(sScriptCode, "\bConnstr\b", "connstr")
                        ElseIf sScriptName = "Database_Connected" Then
                            sScriptCode = sScriptCode.Replace("Database_Connected(DbConnection Cnn)", "Database_Connected(DbConnection conn)")
                            ' Example: "Cnn.Open()" becomes "conn.Open()". "CnnString" is left
                            ' alone, because \b needs a boundary right after "Cnn".
                            sScriptCode = Regex.Replace(sScriptCode, "\bCnn\b", "conn")
                        ElseIf sScriptName = "ContentType_Mapping" Then
                            sScriptCode = sScriptCode.Replace("ContentType_Mapping(IDictionary<string, string> Mappings)", "ContentType_Mapping(IDictionary<string, string> mappings)")
                            ' Example: "Mappings.Add(" becomes "mappings.Add(". "MappingsList" is
                            ' not renamed, because the closing \b fails before "L".
                            sScriptCode = Regex.Replace(sScriptCode, "\bMappings\b", "mappings")
                        ElseIf sScriptName = "User_Validated" Then
                            ' Only the return type in the header changes here. The regex on the
                            ' next line supplies the return statement the new bool type needs.
                            sScriptCode = sScriptCode.Replace("void User_Validated(DbDataReader rs)", "bool User_Validated(DbDataReader rs)")
                            ' "}\s*$" matches only the last closing brace plus trailing
                            ' whitespace, so the return lands just before the end of the method.
                            ' Example: "...}" + CRLF ends as "..." + CRLF + Tab + "return true;" +
                            ' CRLF + "}".
                            sScriptCode = Regex.Replace(sScriptCode, "}\s*$", vbCrLf & vbTab & "return true;" & vbCrLf & "}")
                        ElseIf sScriptName = "MenuItem_Adding" Then
                            ' The header loses ref and the c prefix on the type. Every whole-word
                            ' "Item" then becomes "item". "MenuItem" and "cMenuItem" are not
                            ' touched, since there is no boundary before their "Item".
                            sScriptCode = sScriptCode.Replace("MenuItem_Adding(ref cMenuItem Item)", "MenuItem_Adding(MenuItem item)")
                            sScriptCode = Regex.Replace(sScriptCode, "\bItem\b", "item")
                        ElseIf sScriptName = "Menu_Rendering" Then
                            ' Same pattern for Menu: "Menu.AddItem(" becomes "menu.AddItem(",
                            ' while "MenuBase" and "cMenuBase" keep their case.
                            sScriptCode = sScriptCode.Replace("Menu_Rendering(cMenuBase Menu)", "Menu_Rendering(MenuBase menu)")
                            sScriptCode = Regex.Replace(sScriptCode, "\bMenu\b", "menu")
                        ElseIf sScriptName = "AuditTrail_Inserting" Then
                            sScriptCode = sScriptCode.Replace("AuditTrail_Inserting(OrderedDictionary rsnew)", "AuditTrail_Inserting(Dictionary<string, object> rsnew)")
                            ' Dictionary(Of TKey, TValue) offers ContainsKey, not Contains.
                            ' "\bContains\b" does not match inside "ContainsKey", so code already
                            ' using ContainsKey is left as is.
                            sScriptCode = Regex.Replace(sScriptCode, "\bContains\b", "ContainsKey")
                        ElseIf sScriptName = "Routes_Add" Then
                            ' The whole Routes_Add script is commented out. The v13 step further
                            ' down then wraps this text in a Route_Action method.
                            sScriptCode = "/*" & vbCrLf & sScriptCode & vbCrLf & "*/"
                        ElseIf sScriptName = "Email_Sending" Then
                            ' Order matters. This lowercases every whole-word "Email" except one
                            ' followed by the parameter name "email". "cEmail" and "Email_Sending"
                            ' are skipped because \b needs a non-word character on each side. The
                            ' next line then turns "ref cEmail" into the type "Email". Example:
                            ' "ref cEmail Email" → "ref cEmail email" → "Email email". Run the
                            ' other way round, the lookahead is case-sensitive and would not
                            ' protect the type, so the result would be "email email".
                            sScriptCode = Regex.Replace(sScriptCode, "\bEmail(?!\s+email)\b", "email")
                            sScriptCode = Regex.Replace(sScriptCode, "\bref\s+cEmail\b", "Email")
                            ' Example: Args["to"] becomes args["to"]. "ArgsList" is untouched,
                            ' because the closing \b fails before "L".
                            sScriptCode = Regex.Replace(sScriptCode, "\bArgs\b", "args")
                        ElseIf sScriptName = "Form_CustomValidate" Then
                            sScriptCode = sScriptCode.Replace("Form_CustomValidate(ref string CustomError)", "Form_CustomValidate(ref string customError)")
                            sScriptCode = Regex.Replace(sScriptCode, "\bCustomError\b", "customError")
                        ElseIf sScriptName = "Lookup_Selecting" Then
                            ' Only the parameter type changes, from cField to DbField. The
                            ' parameter names and the body stay as they were.
                            sScriptCode = sScriptCode.Replace("Lookup_Selecting(cField fld, ref string filter)", "Lookup_Selecting(DbField fld, ref string filter)")
                        ElseIf sScriptName = "Row_Selected" Then
                            ' Example: od["ID"] becomes row["ID"]. \bod\b does not match inside
                            ' words such as "Method" or "code", because a word character stands
                            ' next to "od" in each.
                            sScriptCode = sScriptCode.Replace("Row_Selected(ref OrderedDictionary od)", "Row_Selected(Dictionary<string, object> row)")
                            sScriptCode = Regex.Replace(sScriptCode, "\bod\b", "row")
                            sScriptCode = Regex.Replace(sScriptCode, "\bContains\b", "ContainsKey")
                        ElseIf sScriptName = "Row_Inserting" Then
                            ' ref on rsnew is dropped together with the type change. The v14 block
                            ' later matches exactly this output to add ? to rsold.
                            sScriptCode = sScriptCode.Replace("Row_Inserting(OrderedDictionary rsold, ref OrderedDictionary rsnew)", "Row_Inserting(Dictionary<string, object> rsold, Dictionary<string, object> rsnew)")
                            ' This regex renames every whole-word Contains in the script, not just
                            ' calls on the event's dictionary. The same pairing of header change
                            ' and ContainsKey rename repeats for each dictionary-based event
                            ' below.
                            sScriptCode = Regex.Replace(sScriptCode, "\bContains\b", "ContainsKey")
                        ElseIf sScriptName = "Row_Inserted" Then
                            ' The v14 block later matches exactly this header to mark rsold as
                            ' nullable.
                            sScriptCode = sScriptCode.Replace("Row_Inserted(OrderedDictionary rsold, OrderedDictionary rsnew)", "Row_Inserted(Dictionary<string, object> rsold, Dictionary<string, object> rsnew)")
                            sScriptCode = Regex.Replace(sScriptCode, "\bContains\b", "ContainsKey")
                        ElseIf sScriptName = "Row_Updating" Then
                            sScriptCode = sScriptCode.Replace("Row_Updating(OrderedDictionary rsold, ref OrderedDictionary rsnew)", "Row_Updating(Dictionary<string, object> rsold, Dictionary<string, object> rsnew)")
                            sScriptCode = Regex.Replace(sScriptCode, "\bContains\b", "ContainsKey")
                        ElseIf sScriptName = "Row_Updated" Then
                            sScriptCode = sScriptCode.Replace("Row_Updated(OrderedDictionary rsold, OrderedDictionary rsnew)", "Row_Updated(Dictionary<string, object> rsold, Dictionary<string, object> rsnew)")
                            sScriptCode = Regex.Replace(sScriptCode, "\bContains\b", "ContainsKey")
                        ElseIf sScriptName = "Row_UpdateConflict" Then
                            sScriptCode = sScriptCode.Replace("Row_UpdateConflict(OrderedDictionary rsold, ref OrderedDictionary rsnew)", "Row_UpdateConflict(Dictionary<string, object> rsold, Dictionary<string, object> rsnew)")
                            sScriptCode = Regex.Replace(sScriptCode, "\bContains\b", "ContainsKey")
                        ElseIf sScriptName = "Grid_Inserted" Then
                            sScriptCode = sScriptCode.Replace("Grid_Inserted(List<OrderedDictionary> rsnew)", "Grid_Inserted(List<Dictionary<string, object>> rsnew)")
                            sScriptCode = Regex.Replace(sScriptCode, "\bContains\b", "ContainsKey")
                        ElseIf sScriptName = "Grid_Updating" Then
                            sScriptCode = sScriptCode.Replace("Grid_Updating(List<OrderedDictionary> rsold)", "Grid_Updating(List<Dictionary<string, object>> rsold)")
                            sScriptCode = Regex.Replace(sScriptCode, "\bContains\b", "ContainsKey")
                        ElseIf sScriptName = "Grid_Updated" Then
                            sScriptCode = sScriptCode.Replace("Grid_Updated(List<OrderedDictionary> rsold, List<OrderedDictionary> rsnew)", "Grid_Updated(List<Dictionary<string, object>> rsold, List<Dictionary<string, object>> rsnew)")
                            sScriptCode = Regex.Replace(sScriptCode, "\bContains\b", "ContainsKey")
                        ElseIf sScriptName = "Row_Deleting" Then
                            sScriptCode = sScriptCode.Replace("Row_Deleting(OrderedDictionary rs)", "Row_Deleting(Dictionary<string, object> rs)")
                            sScriptCode = Regex.Replace(sScriptCode, "\bContains\b", "ContainsKey")
                        ElseIf sScriptName = "Row_Deleted" Then
                            sScriptCode = sScriptCode.Replace("Row_Deleted(OrderedDictionary rs)", "Row_Deleted(Dictionary<string, object> rs)")
                            sScriptCode = Regex.Replace(sScriptCode, "\bContains\b", "ContainsKey")
                        ElseIf sScriptName = "User_Registered" Then
                            ' Only the header's capitalised Rs is lowered here. Uses of Rs in the
                            ' body keep their case, whereas the User_ChangePassword rule below
                            ' renames every whole-word Rs.
                            sScriptCode = sScriptCode.Replace("User_Registered(OrderedDictionary Rs)", "User_Registered(Dictionary<string, object> rs)")
                            sScriptCode = Regex.Replace(sScriptCode, "\bContains\b", "ContainsKey")
                        ElseIf sScriptName = "User_Activated" Then
                            sScriptCode = sScriptCode.Replace("User_Activated(OrderedDictionary Rs)", "User_Activated(Dictionary<string, object> rs)")
                            sScriptCode = Regex.Replace(sScriptCode, "\bContains\b", "ContainsKey")
                        ElseIf sScriptName = "User_RecoverPassword" Then
                            sScriptCode = sScriptCode.Replace("User_RecoverPassword(OrderedDictionary Rs)", "User_RecoverPassword(Dictionary<string, object> rs)")
                            sScriptCode = Regex.Replace(sScriptCode, "\bContains\b", "ContainsKey")
                        ElseIf sScriptName = "User_ChangePassword" Then
                            sScriptCode = sScriptCode.Replace("User_ChangePassword(OrderedDictionary Rs, string usr, string oldpwd, ref string newpwd)", "User_ChangePassword(Dictionary<string, object> rs, string usr, string oldpwd, ref string newpwd)")
                            ' Example: Rs["Email"] becomes rs["Email"], so body uses follow the
                            ' lower-case parameter set by the header replace above.
                            sScriptCode = Regex.Replace(sScriptCode, "\bRs\b", "rs")
                            sScriptCode = Regex.Replace(sScriptCode, "\bContains\b", "ContainsKey")
                        ElseIf sScriptName = "Row_CustomAction" Then
                            sScriptCode = sScriptCode.Replace("Row_CustomAction(string action, OrderedDictionary row)", "Row_CustomAction(string action, Dictionary<string, object> row)")
                            sScriptCode = Regex.Replace(sScriptCode, "\bContains\b", "ContainsKey")
                        End If
                    ElseIf m_TargetProduct = "ASRX" Then
                        ' The ASRX rules: Email_Sending uses the same two-step order as ASPX.
                        ' Cell_Rendered and MenuItem_Adding change their headers and then lower
                        ' every whole-word Item.
                        If sScriptName = "Email_Sending" Then
                            ' Same two-step order as the ASPX Email rule, with crEmail as the old
                            ' type.
                            sScriptCode = Regex.Replace(sScriptCode, "\bEmail(?!\s+email)\b", "email")
                            sScriptCode = Regex.Replace(sScriptCode, "\bref\s+crEmail\b", "Email")
                            sScriptCode = Regex.Replace(sScriptCode, "\bArgs\b", "args")
                        ElseIf sScriptName = "Cell_Rendered" Then
                            ' The parameter list is matched without the function name or return
                            ' type. Only this exact run of parameter declarations is rewritten:
                            ' ViewValue and HrefValue become ref object, and the three
                            ' dictionaries become Attributes.
                            sScriptCode = sScriptCode.Replace("object CurrentValue, ref string ViewValue, Dictionary<string, string> ViewAttrs, Dictionary<string, string> CellAttrs, ref string HrefValue, Dictionary<string, string> LinkAttrs", "object CurrentValue, ref object ViewValue, Attributes ViewAttrs, Attributes CellAttrs, ref object HrefValue, Attributes LinkAttrs")
                            sScriptCode = Regex.Replace(sScriptCode, "\bItem\b", "item")
                        ElseIf sScriptName = "MenuItem_Adding" Then
                            sScriptCode = sScriptCode.Replace("ref cMenuItem Item", "MenuItem item")
                            sScriptCode = Regex.Replace(sScriptCode, "\bItem\b", "item")
                        End If
                    End If
                    objChildNode.ChildNodes(0).InnerText = sScriptCode
                End If
            Next
        End If

        ' Convert syntax for all codes
        For Each objChildNode As XmlNode In ProjNode.ChildNodes
            ' This loop has no version guard of its own, so every call visits every CustomScript,
            ' including the global chart elements appended in v5. Each step inside has its own
            ' guard. When none applies, the text is written back unchanged.
            If objChildNode.Name.ToLower() = "customscript" Then
                sScriptType = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptType")
                sScriptCodeType = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptCodeType")
                sScriptName = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptName")
                sCtrlID = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptCtrlID")
                sL1Key = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptL1Key")
                sScriptCode = objChildNode.ChildNodes(0).InnerText

                ' v11.0 (PHP and PHR)
                If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 11 And m_TargetIntVer >= 11 And (m_TargetProduct = "PHP" Or m_TargetProduct = "PHR") Then
                    ' This dispatch mirrors the v10 one but uses the PHP converters. A script of
                    ' any other ScriptType skips conversion but still gets the name rules below.
                    If sScriptType = "Server" Then
                        sScriptCode = ConvertPhpServerFn(sScriptCode, m_TargetProduct)
                    ElseIf sScriptType = "Client" Then
                        sScriptCode = ConvertPhpClientFn(sScriptCode, m_TargetProduct)
                    ElseIf sScriptType = "Template" Then
                        sScriptCode = ConvertPhpTemplateFn(sScriptCode, m_TargetProduct)
                    End If

                    If m_TargetProduct = "PHP" Then
                        ' The whole EditTemplate script is replaced by a fixed colorpicker
                        ' template only when all three markers are present. Any other code in it
                        ' is dropped.
                        If sScriptName = "EditTemplate" And sScriptCode.Contains("{{{old_tag}}}") And sScriptCode.Contains("{{{id}}}") And sScriptCode.Contains(".colorpicker(") Then
                            ' The replacement is fixed text: a leading CRLF, the {{{old_tag}}}
                            ' macro, and a script block that calls colorpicker with hex format on
                            ' the element whose id is {{{id}}}, skipping ids that contain
                            ' $rowindex$.
                            sScriptCode = vbCrLf & "{{{old_tag}}}" & vbCrLf & "<script>" & vbCrLf & "$(""[id='{{{id}}}']:not([id*='$rowindex$'])"").colorpicker({ format: ""hex"" });" & vbCrLf & "</script>" & vbCrLf
                        ElseIf sScriptName = "MenuItem_Adding" Then
                            ' The header loses & and its parameter is lowercased. The regex then
                            ' lowercases whole-word "Item", so "$Item->Text" becomes
                            ' "$item->Text", because "$" is a non-word character and counts as a
                            ' boundary.
                            sScriptCode = sScriptCode.Replace("MenuItem_Adding(&$Item)", "MenuItem_Adding($item)")
                            sScriptCode = Regex.Replace(sScriptCode, "\bItem\b", "item")
                        ElseIf sScriptName = "Menu_Rendering" Then
                            sScriptCode = sScriptCode.Replace("Menu_Rendering(&$Menu)", "Menu_Rendering($menu)")
                            sScriptCode = Regex.Replace(sScriptCode, "\bMenu\b", "menu")
                        ElseIf sScriptName = "Menu_Rendered" Then
                            sScriptCode = sScriptCode.Replace("Menu_Rendered(&$Menu)", "Menu_Rendered($menu)")
                            sScriptCode = Regex.Replace(sScriptCode, "\bMenu\b", "menu")
                        ElseIf sScriptName = "Email_Sending" Then
                            ' The header keeps & on $args only. The regexes then lowercase
                            ' whole-word Email and Args everywhere, so body uses follow the new
                            ' header. The v24 block later expects exactly "Email_Sending($email,
                            ' &$args)".
                            sScriptCode = sScriptCode.Replace("Email_Sending(&$Email, &$Args)", "Email_Sending($email, &$args)")
                            sScriptCode = Regex.Replace(sScriptCode, "\bEmail\b", "email")
                            sScriptCode = Regex.Replace(sScriptCode, "\bArgs\b", "args")
                        End If
                        ' These class renames apply to every PHP server script, whatever its name.
                        ' They run after the name rules above, on the text those rules produced.
                        If sScriptType = "Server" Then
                            ' \b on both ends means "\bcListAction\b" never matches inside
                            ' "cListActions", so these renames do not depend on their order.
                            sScriptCode = Regex.Replace(sScriptCode, "\bcListActions\b", "ListActions")
                            sScriptCode = Regex.Replace(sScriptCode, "\bcListAction\b", "ListAction")
                            sScriptCode = Regex.Replace(sScriptCode, "\bcListOptions\b", "ListOptions")
                            sScriptCode = Regex.Replace(sScriptCode, "\bcListOption\b", "ListOption")
                            sScriptCode = Regex.Replace(sScriptCode, "\bcSubPages\b", "SubPages")
                            sScriptCode = Regex.Replace(sScriptCode, "\bcSubPage\b", "SubPage")
                            ' cLdap becomes LdapConn, not Ldap. The other c-prefixed names in this
                            ' list simply lose the prefix.
                            sScriptCode = Regex.Replace(sScriptCode, "\bcLdap\b", "LdapConn")
                            sScriptCode = Regex.Replace(sScriptCode, "\bcAdvancedSecurity\b", "AdvancedSecurity")
                            sScriptCode = Regex.Replace(sScriptCode, "\bcUserProfile\b", "UserProfile")
                            sScriptCode = Regex.Replace(sScriptCode, "\bcEmail\b", "Email")
                            ' This pattern has no closing \b, so it also renames the prefix of
                            ' longer names: "cExportCsv" becomes "ExportCsv".
                            sScriptCode = Regex.Replace(sScriptCode, "\bcExport", "Export")
                            sScriptCode = Regex.Replace(sScriptCode, "\bgsExportFile\b", "ExportFileName")
                            ' Two globals get new names, ExportFileName and CurrentLanguage. The
                            ' \b on both sides keeps longer identifiers such as gsLanguageId
                            ' unchanged.
                            sScriptCode = Regex.Replace(sScriptCode, "\bgsLanguage\b", "CurrentLanguage")
                        End If
                    ElseIf m_TargetProduct = "PHR" Then
                        ' PHR repeats the PHP menu and email rules and then renames the
                        ' cr-prefixed classes. It has no colorpicker template rule.
                        If sScriptName = "MenuItem_Adding" Then
                            sScriptCode = sScriptCode.Replace("MenuItem_Adding(&$Item)", "MenuItem_Adding($item)")
                            sScriptCode = Regex.Replace(sScriptCode, "\bItem\b", "item")
                        ElseIf sScriptName = "Menu_Rendering" Then
                            sScriptCode = sScriptCode.Replace("Menu_Rendering(&$Menu)", "Menu_Rendering($menu)")
                            sScriptCode = Regex.Replace(sScriptCode, "\bMenu\b", "menu")
                        ElseIf sScriptName = "Menu_Rendered" Then
                            sScriptCode = sScriptCode.Replace("Menu_Rendered(&$Menu)", "Menu_Rendered($menu)")
                            sScriptCode = Regex.Replace(sScriptCode, "\bMenu\b", "menu")
                        ElseIf sScriptName = "Email_Sending" Then
                            sScriptCode = sScriptCode.Replace("Email_Sending(&$Email, &$Args)", "Email_Sending($email, &$args)")
                            sScriptCode = Regex.Replace(sScriptCode, "\bEmail\b", "email")
                            sScriptCode = Regex.Replace(sScriptCode, "\bArgs\b", "args")
                        End If
                        If sScriptType = "Server" Then
                            sScriptCode = Regex.Replace(sScriptCode, "\bcrLanguage\b", "Language")
                            sScriptCode = Regex.Replace(sScriptCode, "\bcrListOptions\b", "ListOptions")
                            sScriptCode = Regex.Replace(sScriptCode, "\bcrListOption\b", "ListOption")
                            sScriptCode = Regex.Replace(sScriptCode, "\bcrLdap\b", "LdapConn")
                            sScriptCode = Regex.Replace(sScriptCode, "\bcrAdvancedSecurity\b", "AdvancedSecurity")
                            sScriptCode = Regex.Replace(sScriptCode, "\bcrUserProfile\b", "UserProfile")
                            sScriptCode = Regex.Replace(sScriptCode, "\bcrEmail\b", "Email")
                            ' grLanguage becomes CurrentLanguage, the same target name the PHP
                            ' branch gives gsLanguage.
                            sScriptCode = Regex.Replace(sScriptCode, "\bgrLanguage\b", "CurrentLanguage")
                        End If
                    End If
                End If

                ' v13.0 (PHP and ASPX)
                If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 13 And m_TargetIntVer >= 13 Then
                    ' There is no product test around v13 as a whole. The server renames below are
                    ' product-specific, but the Template macro rewrite and the ScriptCtrlID
                    ' conversion run for every target product.
                    If sScriptType = "Server" Then
                        If m_TargetProduct = "PHP" Then
                            ' "_" is a word character, so "\bSMTP_SERVER\b" leaves
                            ' "SMTP_SERVER_PORT" for its own rule. "." is a boundary, so running
                            ' this first rule again would match inside "SMTP.PHPMAILER_MAILER" and
                            ' add a second prefix. The version guard limits the step to one run.
                            sScriptCode = Regex.Replace(sScriptCode, "\bPHPMAILER_MAILER\b", "SMTP.PHPMAILER_MAILER")
                            sScriptCode = Regex.Replace(sScriptCode, "\bSMTP_SERVER\b", "SMTP.SERVER")
                            sScriptCode = Regex.Replace(sScriptCode, "\bSMTP_SERVER_PORT\b", "SMTP.SERVER_PORT")
                            sScriptCode = Regex.Replace(sScriptCode, "\bSMTP_SECURE_OPTION\b", "SMTP.SECURE_OPTION")
                            sScriptCode = Regex.Replace(sScriptCode, "\bSMTP_SERVER_USERNAME\b", "SMTP.SERVER_USERNAME")
                            sScriptCode = Regex.Replace(sScriptCode, "\bSMTP_SERVER_PASSWORD\b", "SMTP.SERVER_PASSWORD")
                            ' The API_ settings move under JWT. The closing \b keeps a longer name
                            ' such as API_SECRET_KEY_2 out of every rule, since "_" is a word
                            ' character.
                            sScriptCode = Regex.Replace(sScriptCode, "\bAPI_SECRET_KEY\b", "JWT.SECRET_KEY")
                            sScriptCode = Regex.Replace(sScriptCode, "\bAPI_ALGORITHM\b", "JWT.ALGORITHM")
                            sScriptCode = Regex.Replace(sScriptCode, "\bAPI_AUTH_HEADER\b", "JWT.AUTH_HEADER")
                            sScriptCode = Regex.Replace(sScriptCode, "\bAPI_NOT_BEFORE_TIME\b", "JWT.NOT_BEFORE_TIME")
                            sScriptCode = Regex.Replace(sScriptCode, "\bAPI_EXPIRE_TIME\b", "JWT.EXPIRE_TIME")
                        ElseIf m_TargetProduct = "ASPX" Then
                            If sScriptName = "Routes_Add" Then
                                ' Indents the old body. A CRLF is put in front, and each CRLF
                                ' becomes CRLF + Tab. Example: "a" CRLF "b" → CRLF Tab "a" CRLF
                                ' Tab "b". Lines split by a bare LF are not indented. TrimEnd
                                ' drops trailing whitespace before the closing brace.
                                sScriptCode = "// Route Action" & Environment.NewLine & "public bool Route_Action(IEndpointRouteBuilder endpoints) {" & Regex.Replace(vbCrLf & sScriptCode, vbCrLf, vbCrLf & vbTab).TrimEnd() & Environment.NewLine & "}" & Environment.NewLine
                                ' The attribute is renamed so the stored event name matches the
                                ' new method. The v14 step in this same pass and the later blocks
                                ' look for "Route_Action".
                                CType(objChildNode, XmlElement).SetAttribute("ScriptName", "Route_Action")
                                sScriptName = "Route_Action"
                            ElseIf sScriptName = "ApiController_Action" Then
                                ' ApiController_Action only gets a new ScriptName here; its code
                                ' is not changed. The v26 block later moves scripts named
                                ' Api_Action.
                                CType(objChildNode, XmlElement).SetAttribute("ScriptName", "Api_Action")
                            End If
                        End If
                    ElseIf sScriptType = "Template" Then ' Convert from curly braces in unescaped macros {a} to {{{a}}}
                        ' The lookbehind skips "{{" that is already part of "{{{", so macros
                        ' already in that form are not matched again.
                        sScriptCode = Regex.Replace(sScriptCode, "(?<!{){{[:>]\s*(\w+)\s*}}", AddressOf ConvertPhpTemplateMacro)
                    End If
                    ' ScriptCtrlID is written only when ConvertCtrlID returns a different value.
                    Dim sCtrlId2 As String = ConvertCtrlID(sCtrlID)
                    If sCtrlId2 <> sCtrlID Then
                        CType(objChildNode, XmlElement).SetAttribute("ScriptCtrlID", sCtrlId2)
                    End If
                End If

                ' v14.0 (ASPX)
                If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 14 And m_TargetIntVer >= 14 Then
                    ' v14 here only affects ASPX Route_Action. The header's endpoints parameter
                    ' becomes app, and whole-word endpoints references in the body follow it. It
                    ' matches the header the v13 wrapper writes, so both steps can take effect in
                    ' the same iteration. Example: "endpoints.MapGet(" becomes "app.MapGet(".
                    If sScriptType = "Server" Then
                        If m_TargetProduct = "ASPX" Then
                            If sScriptName = "Route_Action" Then
                                sScriptCode = Regex.Replace(sScriptCode.Replace("Route_Action(IEndpointRouteBuilder endpoints)", "Route_Action(IEndpointRouteBuilder app)"), "\bendpoints.", "app.")
                            End If
                        End If
                    End If
                End If

                ' The v11, v13 and v14 changes for one script are applied in that order to the
                ' same string and written back once here.
                objChildNode.ChildNodes(0).InnerText = sScriptCode
            End If
        Next

        ' v11.0 (ASPX and ASRX)
        If (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 11 And m_TargetIntVer >= 11 And
            (m_TargetProduct = "ASPX" Or m_TargetProduct = "ASRX")) Then
            ' Runs after the all-codes loop. The Menu_Rendering header it looks for, "MenuBase
            ' menu", is the one the v10 block wrote.
            For Each objChildNode As XmlNode In ProjNode.ChildNodes
                If objChildNode.Name.ToLower() = "customscript" Then
                    sScriptType = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptType")
                    sScriptCodeType = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptCodeType")
                    sScriptName = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptName")
                    sCtrlID = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptCtrlID")
                    sL1Key = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptL1Key")
                    sScriptCode = objChildNode.ChildNodes(0).InnerText

                    If m_TargetProduct = "ASPX" Then
                        If sScriptName = "Menu_Rendering" Then
                            sScriptCode = sScriptCode.Replace("Menu_Rendering(MenuBase menu)", "Menu_Rendering()")
                            ' Example: "menu.AddItem(x)" becomes "AddItem(x)". Whole-word menu and
                            ' the character after it are removed.
                            sScriptCode = Regex.Replace(sScriptCode, "\bmenu.", "")
                        ElseIf sScriptName = "Menu_Rendered" Then
                            ' Menu_Rendered switches its parameter from the menu object to a
                            ' string json passed by ref. The v24 ASPX block later replaces this
                            ' same header text, but in LoadCodeBase output.
                            sScriptCode = sScriptCode.Replace("Menu_Rendered(MenuBase menu)", "Menu_Rendered(ref string json)")
                            sScriptCode = Regex.Replace(sScriptCode, "\bmenu.", "")
                        End If
                    ElseIf m_TargetProduct = "ASRX" Then
                    End If

                    objChildNode.ChildNodes(0).InnerText = sScriptCode
                End If
            Next
        End If

        ' v12.0 (PHP)
        If (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 12 And m_TargetIntVer >= 12 And m_TargetProduct = "PHP") Then
            ' v12 PHP changes only Chart_Rendered scripts. The old body is commented out line by
            ' line, while the header line and the last line stay active.
            For Each objChildNode As XmlNode In ProjNode.ChildNodes
                If objChildNode.Name.ToLower() = "customscript" Then
                    sScriptType = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptType")
                    sScriptCodeType = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptCodeType")
                    sScriptName = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptName")
                    sCtrlID = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptCtrlID")
                    sL1Key = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptL1Key")
                    sScriptCode = objChildNode.ChildNodes(0).InnerText

                    'v12.0 now Chart_Rendered in Global section
                    If sScriptName = "Chart_Rendered" Then
                        Dim sOldCode As String = "function Chart_Rendered(&$data) {"
                        ' Split on CRLF only, after Trim. A script with bare LF line breaks is a
                        ' single line and is left unchanged unless that line is the header.
                        Dim aLines As String() = sScriptCode.Trim().Split(New String() {vbCrLf}, StringSplitOptions.None)
                        Dim bComment As Boolean = False
                        ' Every line after the old header is commented except the last, which is
                        ' kept as the closing brace. The header itself stays, because the flag is
                        ' set only after its own line is tested. Example: header, "x;", "}" →
                        ' header, "//x;", "}".
                        For j As Integer = 0 To UBound(aLines)
                            If bComment And j < UBound(aLines) Then
                                aLines(j) = "//" & aLines(j)
                            End If
                            ' Under Option Compare Text this comparison ignores case, so a header
                            ' spelled "Function Chart_Rendered(&$data) {" matches too.
                            If aLines(j).Trim() = sOldCode Then
                                bComment = True
                            End If
                        Next
                        ' The rejoined text has lost the leading and trailing whitespace removed
                        ' by Trim. Every remaining line, commented or not, is joined back with
                        ' CRLF.
                        sScriptCode = String.Join(vbCrLf, aLines)
                    End If

                    objChildNode.ChildNodes(0).InnerText = sScriptCode
                End If
            Next
        End If

        ' v14.0
        If (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 14 And m_TargetIntVer >= 14 And m_TargetProduct = "ASPX") Then
            ' v14 ASPX. Container_Build moves from IUnityContainer to ContainerBuilder, with the
            ' old body commented out. The other branches only add nullable ? markers to headers
            ' that earlier blocks produced.
            For Each objChildNode As XmlNode In ProjNode.ChildNodes
                If objChildNode.Name.ToLower() = "customscript" Then
                    sScriptType = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptType")
                    sScriptCodeType = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptCodeType")
                    sScriptName = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptName")
                    sCtrlID = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptCtrlID")
                    sL1Key = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptL1Key")
                    sScriptCode = objChildNode.ChildNodes(0).InnerText
                    If sScriptName = "Container_Build" Then
                        Dim sOldCode As String = "Container_Build(IUnityContainer container)"
                        Dim aLines As String() = sScriptCode.Trim().Split(New String() {vbCrLf}, StringSplitOptions.None)
                        Dim bComment As Boolean = False
                        For j As Integer = 0 To UBound(aLines)
                            ' Unlike v12, the header line is found with Contains. Text before or
                            ' after the header on the same line, such as an access modifier or "
                            ' {", does not stop the match.
                            If bComment And j < UBound(aLines) Then
                                aLines(j) = "//" & aLines(j)
                            End If
                            ' Contains matches case exactly, unlike the "=" test in the v12 block.
                            ' The header line gets the new parameter, and the lines after it
                            ' except the last are commented.
                            If aLines(j).Contains(sOldCode) Then
                                aLines(j) = aLines(j).Replace("(IUnityContainer container)", "(ContainerBuilder builder)")
                                bComment = True
                            End If
                        Next
                        sScriptCode = String.Join(vbCrLf, aLines)
                    ElseIf sScriptName = "User_Validated" Then
                        ' Matches the header after the v10 rules. Only the parameter type gains ?,
                        ' and whatever return type precedes the name stays.
                        sScriptCode = sScriptCode.Replace("User_Validated(DbDataReader rs)", "User_Validated(DbDataReader? rs)")
                    ElseIf sScriptName = "Cell_Rendered" Then
                        ' The search text keeps the mixed-case CellAttrs exactly as written. The
                        ' v25 ASPX block later lowers CellAttrs separately.
                        sScriptCode = sScriptCode.Replace("Cell_Rendered(ReportField field, object currentValue, ref object viewValue, Attributes viewAttrs, Attributes CellAttrs, ref object hrefValue, Attributes linkAttrs)", "Cell_Rendered(ReportField field, object? currentValue, ref object? viewValue, Attributes viewAttrs, Attributes CellAttrs, ref object? hrefValue, Attributes linkAttrs)")
                    ElseIf sScriptName = "Email_Sending" Then
                        ' Adds ? to the dynamic args parameter. The v24 ASPX block then matches
                        ' this output to change the type Email to EmailBase.
                        sScriptCode = sScriptCode.Replace("Email_Sending(Email email, dynamic args)", "Email_Sending(Email email, dynamic? args)")
                    ElseIf sScriptName = "Row_Inserting" Then
                        ' The v25 ASPX block later matches this header with "bool " in front of
                        ' it.
                        sScriptCode = sScriptCode.Replace("Row_Inserting(Dictionary<string, object> rsold, Dictionary<string, object> rsnew)", "Row_Inserting(Dictionary<string, object>? rsold, Dictionary<string, object> rsnew)")
                    ElseIf sScriptName = "Row_Inserted" Then
                        sScriptCode = sScriptCode.Replace("Row_Inserted(Dictionary<string, object> rsold, Dictionary<string, object> rsnew)", "Row_Inserted(Dictionary<string, object>? rsold, Dictionary<string, object> rsnew)")
                    End If
                    objChildNode.ChildNodes(0).InnerText = sScriptCode
                End If
            Next
        End If

        ' v15 (PHP)
        If (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 15 And m_TargetIntVer >= 15 And m_TargetProduct = "PHP") Then
            ' v15 PHP. The export events receive the document as a parameter instead of reading
            ' $this->ExportDoc. Import events whose body still uses $reader after the header
            ' rewrite are rebuilt from LoadCodeBase output, with the old code passed to
            ' CommentCodes.
            For Each objChildNode As XmlNode In ProjNode.ChildNodes
                If objChildNode.Name.ToLower() = "customscript" Then
                    sScriptType = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptType")
                    sScriptCodeType = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptCodeType")
                    sScriptName = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptName")
                    sCtrlID = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptCtrlID")
                    sL1Key = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptL1Key")
                    sScriptCode = objChildNode.ChildNodes(0).InnerText

                    Dim sScriptCodeNew As String = ""
                    If sScriptName = "Page_Exporting" Then
                        sScriptCode = sScriptCode.Replace("Page_Exporting()", "Page_Exporting(&$doc)")
                        ' Example: "$this->ExportDoc->ExportHeader()" becomes
                        ' "$doc->ExportHeader()".
                        sScriptCode = sScriptCode.Replace("$this->ExportDoc", "$doc")
                    ElseIf sScriptName = "Row_Export" Then
                        sScriptCode = sScriptCode.Replace("Row_Export($rs)", "Row_Export($doc, $row)")
                        sScriptCode = sScriptCode.Replace("$this->ExportDoc", "$doc")
                        ' Example: $rs["ID"] becomes $row["ID"]. "$rsnew" is left alone, because
                        ' \b fails between "s" and "n".
                        sScriptCode = Regex.Replace(sScriptCode, "\$rs\b", "$row")
                    ElseIf sScriptName = "Page_Exported" Then
                        sScriptCode = sScriptCode.Replace("Page_Exported()", "Page_Exported($doc)")
                        sScriptCode = sScriptCode.Replace("$this->ExportDoc", "$doc")
                    ElseIf sScriptName = "Page_Importing" Then
                        ' The attempt is built in sScriptCodeNew. sScriptCode keeps the original,
                        ' so if the attempt is rejected, CommentCodes receives the unmodified
                        ' script.
                        sScriptCodeNew = sScriptCode.Replace("var_dump($reader)", "var_dump($builder)")
                        sScriptCodeNew = sScriptCodeNew.Replace("Page_Importing($reader, &$options)", "Page_Importing(&$builder, &$options)")
                        ' If "$reader" still occurs after both header replacements, the body
                        ' cannot be carried over. The script becomes the LoadCodeBase output for
                        ' this event followed by the old script passed through CommentCodes.
                        If sScriptCodeNew.Contains("$reader") Then
                            sScriptCode = LoadCodeBase(sScriptType, sScriptCodeType, sScriptName) & CommentCodes(sScriptCode)
                        Else
                            sScriptCode = sScriptCodeNew
                        End If
                    ElseIf sScriptName = "Page_Imported" Then
                        ' Same test for Page_Imported, with $obj as the new name. Here too it is
                        ' the original text, not the partly converted one, that goes to
                        ' CommentCodes.
                        sScriptCodeNew = sScriptCode.Replace("var_dump($reader)", "var_dump($obj)")
                        sScriptCodeNew = sScriptCodeNew.Replace("Page_Imported($reader, $results)", "Page_Imported($obj, $results)")
                        If sScriptCodeNew.Contains("$reader") Then
                            sScriptCode = LoadCodeBase(sScriptType, sScriptCodeType, sScriptName) & CommentCodes(sScriptCode)
                        Else
                            sScriptCode = sScriptCodeNew
                        End If
                    End If

                    objChildNode.ChildNodes(0).InnerText = sScriptCode
                End If
            Next
        End If
        If (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 15 And m_TargetIntVer >= 15 And m_TargetProduct = "ASPX") Then
            ' v15 ASPX. The Config constants are renamed in every script, and then the export
            ' events get an explicit doc parameter in place of ExportDoc.
            For Each objChildNode As XmlNode In ProjNode.ChildNodes
                If objChildNode.Name.ToLower() = "customscript" Then
                    sScriptType = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptType")
                    sScriptCodeType = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptCodeType")
                    sScriptName = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptName")
                    sCtrlID = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptCtrlID")
                    sL1Key = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptL1Key")
                    sScriptCode = objChildNode.ChildNodes(0).InnerText

                    ' No closing \b here: "Config.AllowAdd" becomes "Allow.Add", and in the next
                    ' line "Config.DataTypeString" becomes "DataType.String".
                    sScriptCode = Regex.Replace(sScriptCode, "\bConfig\.Allow", "Allow.")
                    sScriptCode = Regex.Replace(sScriptCode, "\bConfig\.DataType", "DataType.")
                    ' Example: "Config.RowTypeView" becomes "RowType.View".
                    sScriptCode = Regex.Replace(sScriptCode, "\bConfig\.RowType", "RowType.")
                    ' The two RowTotal patterns take disjoint suffix sets, so a name never passes
                    ' through both.
                    sScriptCode = Regex.Replace(sScriptCode, "\bConfig\.RowTotal(Header|Footer|Sum|Avg|Min|Max|Count)\b", "RowTotal.$1")
                    sScriptCode = Regex.Replace(sScriptCode, "\bConfig\.RowTotal(Detail|Group|Page|Grand)\b", "RowSummary.$1")

                    If sScriptName = "Page_Exporting" Then
                        sScriptCode = sScriptCode.Replace("Page_Exporting()", "Page_Exporting(ref dynamic doc)")
                        ' Example: "ExportDoc.Table" becomes "doc.Table". ExportDoc must be a
                        ' whole word, so "ExportDocType" is left alone.
                        sScriptCode = Regex.Replace(sScriptCode, "\bExportDoc\b", "doc")
                    ElseIf sScriptName = "Row_Export" Then
                        ' Row_Export gains doc as a new first parameter. rs keeps its name here;
                        ' the v25 ASPX block renames it to dr and matches this exact header.
                        sScriptCode = sScriptCode.Replace("Row_Export(DbDataReader rs)", "Row_Export(dynamic doc, DbDataReader rs)")
                        sScriptCode = Regex.Replace(sScriptCode, "\bExportDoc\b", "doc")
                    ElseIf sScriptName = "Page_Exported" Then
                        sScriptCode = sScriptCode.Replace("Page_Exported()", "Page_Exported(dynamic doc)")
                        sScriptCode = Regex.Replace(sScriptCode, "\bExportDoc\b", "doc")
                    End If

                    objChildNode.ChildNodes(0).InnerText = sScriptCode
                End If
            Next
        End If

        ' v24 (PHP)
        If (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 24 And m_TargetIntVer >= 24 And m_TargetProduct = "PHP") Then
            ' Change constants to class constants
            For Each objChildNode As XmlNode In ProjNode.ChildNodes
                If objChildNode.Name.ToLower() = "customscript" Then
                    sScriptType = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptType")
                    sScriptCodeType = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptCodeType")
                    sScriptName = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptName")
                    sCtrlID = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptCtrlID")
                    sL1Key = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptL1Key")
                    sScriptCode = objChildNode.ChildNodes(0).InnerText

                    ' Example: "ALLOW_EDIT" becomes "Allow::EDIT". A name outside the list is left
                    ' as it was, and the closing \b keeps longer names such as "ALLOW_ADD_X" from
                    ' matching.
                    sScriptCode = Regex.Replace(sScriptCode, "\bALLOW_(ADD|DELETE|EDIT|LIST|ADMIN|VIEW|SEARCH|IMPORT|LOOKUP|PUSH|EXPORT|ALL)\b", "Allow::$1")

                    ' Example: "DATATYPE_STRING" becomes "DataType::STRING".
                    sScriptCode = Regex.Replace(sScriptCode, "\bDATATYPE_(NUMBER|DATE|STRING|BOOLEAN|MEMO|BLOB|TIME|GUID|XML|BIT|OTHER)\b", "DataType::$1")

                    ' "PREVIEW" is tried before "PREVIEW_FIELD", but the closing \b fails on "_",
                    ' so the regex backtracks to the longer name. The Replace then drops the
                    ' underscore: ROWTYPE_PREVIEW_FIELD → RowType::PREVIEW_FIELD →
                    ' RowType::PREVIEWFIELD.
                    sScriptCode = Regex.Replace(sScriptCode, "\bROWTYPE_(HEADER|VIEW|ADD|EDIT|SEARCH|MASTER|AGGREGATEINIT|AGGREGATE|DETAIL|TOTAL|PREVIEW|PREVIEW_FIELD)\b", "RowType::$1").Replace("RowType::PREVIEW_FIELD", "RowType::PREVIEWFIELD")

                    ' The suffix is kept as written, so ROWTOTAL_CNT becomes RowTotal::CNT.
                    sScriptCode = Regex.Replace(sScriptCode, "\bROWTOTAL_(HEADER|FOOTER|SUM|AVG|MIN|MAX|CNT)\b", "RowTotal::$1")
                    ' Example: "ROWTOTAL_GRAND" becomes "RowSummary::GRAND".
                    sScriptCode = Regex.Replace(sScriptCode, "\bROWTOTAL_(DETAIL|GROUP|PAGE|GRAND)\b", "RowSummary::$1")

                    ' Change function parameters for event functions with "&"
                    If sScriptName = "Database_Connected" Then
                        ' Each rule in this chain removes & from a reference parameter in the
                        ' exact old header. The bodies are not touched.
                        sScriptCode = sScriptCode.Replace("Database_Connected(&$conn)", "Database_Connected($conn)")
                    ElseIf sScriptName = "User_Validated" Then
                        sScriptCode = sScriptCode.Replace("User_Validated(&$rs)", "User_Validated($rs)")
                    ElseIf sScriptName = "User_ChangePassword" Then
                        ' Only the start of the header, up to $rs, is matched, so the remaining
                        ' parameters keep their form. The v25 block then expects the full
                        ' "User_ChangePassword($rs, $usr, $oldpwd, &$newpwd)".
                        sScriptCode = sScriptCode.Replace("User_ChangePassword(&$rs", "User_ChangePassword($rs")
                    ElseIf sScriptName = "User_Registered" Then
                        sScriptCode = sScriptCode.Replace("User_Registered(&$rs)", "User_Registered($rs)")
                    ElseIf sScriptName = "User_Activated" Then
                        sScriptCode = sScriptCode.Replace("User_Activated(&$rs)", "User_Activated($rs)")
                    ElseIf sScriptName = "User_RecoverPassword" Then
                        sScriptCode = sScriptCode.Replace("User_RecoverPassword(&$rs)", "User_RecoverPassword($rs)")
                    ElseIf sScriptName = "Email_Sending" Then
                        ' Matches the header written by the v11 Email_Sending rule and drops its
                        ' last &. The result is the "Email_Sending($email, $args)" form the v25
                        ' block looks for.
                        sScriptCode = sScriptCode.Replace("Email_Sending($email, &$args)", "Email_Sending($email, $args)")
                    ElseIf sScriptName = "User_PasswordExpired" Then
                        sScriptCode = sScriptCode.Replace("User_PasswordExpired(&$rs)", "User_PasswordExpired($rs)")
                    ElseIf sScriptName = "PersonalData_Downloading" Then
                        sScriptCode = sScriptCode.Replace("PersonalData_Downloading(&$row)", "PersonalData_Downloading($row)")
                    ElseIf sScriptName = "Recordset_Selected" Then
                        sScriptCode = sScriptCode.Replace("Recordset_Selected(&$rs)", "Recordset_Selected($rs)")
                    ElseIf sScriptName = "Row_Deleted" Then
                        sScriptCode = sScriptCode.Replace("Row_Deleted(&$rs)", "Row_Deleted($rs)")
                    ElseIf sScriptName = "Row_Updated" Then
                        ' Row_Updated and Row_Inserted start here from headers the v4 block
                        ' produced. The v25 block then expects "($rsold, $rsnew)" without any &.
                        sScriptCode = sScriptCode.Replace("Row_Updated($rsold, &$rsnew)", "Row_Updated($rsold, $rsnew)")
                    ElseIf sScriptName = "Row_Inserted" Then
                        sScriptCode = sScriptCode.Replace("Row_Inserted($rsold, &$rsnew)", "Row_Inserted($rsold, $rsnew)")
                    ElseIf sScriptName = "MenuItem_Adding" Then
                        sScriptCode = sScriptCode.Replace("MenuItem_Adding(&$item)", "MenuItem_Adding($item)")
                        ' Change return true to set Allowed
                        sScriptCode = Regex.Replace(sScriptCode, "\s*return true;\s*}\s*", vbCrLf & "}")
                        ' Every remaining whole-word return becomes an assignment, so "return
                        ' false;" becomes "$item->Allowed = false;". "$i" is not a .NET
                        ' substitution, so "$item" is written literally.
                        sScriptCode = Regex.Replace(sScriptCode, "\breturn\b", "$item->Allowed =")
                    ElseIf sScriptName = "Menu_Rendering" Then
                        sScriptCode = sScriptCode.Replace("Menu_Rendering(&$menu)", "Menu_Rendering($menu)")
                        ' Two steps, so both the older "&$menu" header and the plain "$menu" one
                        ' end as Menu_Rendering().
                        sScriptCode = sScriptCode.Replace("Menu_Rendering($menu)", "Menu_Rendering()")
                        ' "$this" in a .NET replacement string stays literal, because "$t" is not
                        ' a substitution.
                        sScriptCode = Regex.Replace(sScriptCode, "\$menu\b", "$this")
                    ElseIf sScriptName = "Menu_Rendered" Then
                        sScriptCode = sScriptCode.Replace("Menu_Rendered(&$menu)", "Menu_Rendered($menu)")
                        sScriptCode = sScriptCode.Replace("Menu_Rendered($menu)", "Menu_Rendered()")
                        sScriptCode = Regex.Replace(sScriptCode, "\$menu\b", "$this")
                    End If

                    ' Remove XSS
                    If sScriptType = "Server" Then
                        ' Comments out a line holding "Raw = ...;" from its start to the first
                        ' ";". Text after that ";" stays behind the added note. The match needs a
                        ' CRLF before the line, so the first line of a script, or a line after a
                        ' bare LF, is left alone. Example: CRLF + "$f->Raw = true;" → CRLF +
                        ' "//$f->Raw = true; // Please set up in RemoveXss extension".
                        sScriptCode = Regex.Replace(sScriptCode, "\r\n((.*?)\bRaw\s*=\s*(.*?);)", vbCrLf & "//$1" & " // Please set up in RemoveXss extension")
                    End If

                    objChildNode.ChildNodes(0).InnerText = sScriptCode
                End If
            Next
        End If
        If (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 24 And m_TargetIntVer >= 24 And m_TargetProduct = "ASPX") Then
            ' v24 ASPX. Three parameter types are renamed, Menu_Rendered is rebuilt from
            ' LoadCodeBase output, and Raw assignments in server scripts are commented out.
            For Each objChildNode As XmlNode In ProjNode.ChildNodes
                If objChildNode.Name.ToLower() = "customscript" Then
                    sScriptType = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptType")
                    sScriptCodeType = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptCodeType")
                    sScriptName = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptName")
                    sCtrlID = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptCtrlID")
                    sL1Key = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptL1Key")
                    sScriptCode = objChildNode.ChildNodes(0).InnerText

                    If sScriptName = "Email_Sending" Then
                        sScriptCode = sScriptCode.Replace("Email_Sending(Email email, dynamic? args)", "Email_Sending(EmailBase email, dynamic? args)")
                    ElseIf sScriptName = "User_PasswordExpired" Then
                        ' The v25 ASPX block matches this output when it turns the parameter into
                        ' ApplicationUser user.
                        sScriptCode = sScriptCode.Replace("User_PasswordExpired(DbDataReader rs)", "User_PasswordExpired(Dictionary<string, object> rs)")
                    ElseIf sScriptName = "User_Validated" Then
                        ' Matches the header as left by v10 and v14, which added ? to
                        ' DbDataReader.
                        sScriptCode = sScriptCode.Replace("User_Validated(DbDataReader? rs)", "User_Validated(Dictionary<string, object>? rs)")
                    ElseIf sScriptName = "Menu_Rendered" Then
                        ' Menu_Rendered is always rebuilt from the LoadCodeBase output with its
                        ' header rewritten, followed by the old script through CommentCodes.
                        sScriptCode = LoadCodeBase(sScriptType, sScriptCodeType, sScriptName).Replace("Menu_Rendered(ref string json)", "Menu_Rendered()") & CommentCodes(sScriptCode)
                    ElseIf sScriptName = "Chart_Rendered" Then
                        ' Only the renderer's type changes; the parameter name renderer stays.
                        sScriptCode = sScriptCode.Replace("Chart_Rendered(ChartJsRenderer renderer)", "Chart_Rendered(IChartRenderer renderer)")
                    End If

                    ' Remove XSS
                    If sScriptType = "Server" Then
                        ' This variant anchors on LF alone, so it also covers CRLF text; the CR
                        ' stays at the end of the previous line.
                        sScriptCode = Regex.Replace(sScriptCode, "\n((.*?)\bRaw\s*=\s*(.*?);)", vbLf & "//$1" & " // Please set up in RemoveXss extension")
                    End If

                    objChildNode.ChildNodes(0).InnerText = sScriptCode
                End If
            Next
        End If

        ' v25 
        If (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 25 And m_TargetIntVer >= 25 And m_TargetProduct = "PHP") Then
            ' v25 PHP adds type declarations and return types to each event header by exact text
            ' replacement. It also renames parameters in the body with \b-bounded regexes and
            ' moves or renames a few events. A header that differs in any character keeps its old
            ' form, while the body renames still run.
            For Each objChildNode As XmlNode In ProjNode.ChildNodes
                If objChildNode.Name.ToLower() = "customscript" Then
                    sScriptType = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptType")
                    sScriptCodeType = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptCodeType")
                    sScriptName = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptName")
                    sCtrlID = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptCtrlID")
                    sL1Key = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptL1Key")
                    sScriptCode = objChildNode.ChildNodes(0).InnerText

                    ' Example: "ACTION_AJAX" becomes "ActionType::AJAX". This applies to every
                    ' script the loop visits, whatever its name or type.
                    sScriptCode = Regex.Replace(sScriptCode, "\bACTION_(POSTBACK|AJAX|MULTIPLE|SINGLE|CUSTOM)\b", "ActionType::$1")

                    If sScriptName = "Database_Connecting" Then
                        ' Adds array and : void, and keeps the &, so $info remains a reference
                        ' parameter.
                        sScriptCode = sScriptCode.Replace("Database_Connecting(&$info)", "Database_Connecting(array &$info): void")
                    ElseIf sScriptName = "Database_Connected" Then
                        sScriptCode = sScriptCode.Replace("Database_Connected($conn)", "Database_Connected(Connection $conn, array $info): void")
                        ' Example: $conn->info["host"] becomes $info["host"], pointing the body at
                        ' the new $info parameter.
                        sScriptCode = Regex.Replace(sScriptCode, "\$conn->info\b", "$info")
                    ElseIf sScriptName = "Language_Load" Then
                        ' The no-argument events in this chain differ only in the ": void" suffix.
                        ' Each Replace needs the exact "Name()" text, so a header written with a
                        ' space inside the parentheses stays as it is.
                        sScriptCode = sScriptCode.Replace("Language_Load()", "Language_Load(): void")
                    ElseIf sScriptName = "Route_Action" Then
                        sScriptCode = sScriptCode.Replace("Route_Action($app)", "Route_Action(RouteCollectorProxyInterface $app): void")
                    ElseIf sScriptName = "Api_Action" Then
                        sScriptCode = sScriptCode.Replace("Api_Action($app)", "Api_Action(RouteCollectorProxyInterface $app): void")
                    ElseIf sScriptName = "Container_Build" Then
                        sScriptCode = sScriptCode.Replace("Container_Build($builder)", "Container_Build(ContainerBuilder $builder): void")
                    ElseIf sScriptName = "Page_Loading" Then
                        sScriptCode = sScriptCode.Replace("Page_Loading()", "Page_Loading(): void")
                    ElseIf sScriptName = "Page_Rendering" Then
                        sScriptCode = sScriptCode.Replace("Page_Rendering()", "Page_Rendering(): void")
                    ElseIf sScriptName = "Page_Unloaded" Then
                        sScriptCode = sScriptCode.Replace("Page_Unloaded()", "Page_Unloaded(): void")
                    ElseIf sScriptName = "User_CustomValidate" Then
                        ' The two-parameter header collapses to a single string &$userName. The
                        ' regex then renames every $usr in the body.
                        sScriptCode = sScriptCode.Replace("User_CustomValidate(&$usr, &$pwd)", "User_CustomValidate(string &$userName): bool")
                        sScriptCode = Regex.Replace(sScriptCode, "\$usr\b", "$userName")
                    ElseIf sScriptName = "User_Validated" Then
                        ' Whitespace between ")" and "{" is allowed, and the brace is moved to its
                        ' own line. The added "$rs = $user->toArray();" keeps old references to
                        ' $rs in the body working.
                        sScriptCode = Regex.Replace(sScriptCode, "\bUser_Validated\(\$rs\)\s*{", "User_Validated(UserInterface $user): void" & vbCrLf & "{" & vbCrLf & vbTab & "$rs = $user->toArray();" & vbCrLf)
                    ElseIf sScriptName = "Ldap_Validated" Then
                    ElseIf sScriptName = "User_Activated" Then
                        ' The header swaps $rs for UserInterface $user. The regex below rewrites
                        ' bracket reads on $rs.
                        sScriptCode = sScriptCode.Replace("User_Activated($rs)", "User_Activated(UserInterface $user): void")
                        ' Only bracket access is rewritten: $rs["Name"] → $user->get("Name"), with
                        ' the index running to the first "]". A bare $rs is left as is.
                        sScriptCode = Regex.Replace(sScriptCode, "\$rs\[([^\]]+)\]", "$user->get($1)")
                        ' User_Activated moves from table level to the global section.
                        CType(objChildNode, XmlElement).SetAttribute("ScriptCodeType", "Global")
                    ElseIf sScriptName = "UserLevel_Loaded" Then
                        sScriptCode = sScriptCode.Replace("UserLevel_Loaded()", "UserLevel_Loaded(): void")
                    ElseIf sScriptName = "UserID_Loading" Then
                        sScriptCode = sScriptCode.Replace("UserID_Loading()", "UserID_Loading(): void")
                    ElseIf sScriptName = "UserID_Loaded" Then
                        sScriptCode = sScriptCode.Replace("UserID_Loaded()", "UserID_Loaded(): void")
                    ElseIf sScriptName = "TablePermission_Loading" Then
                        sScriptCode = sScriptCode.Replace("TablePermission_Loading()", "TablePermission_Loading(): void")
                    ElseIf sScriptName = "TablePermission_Loaded" Then
                        sScriptCode = sScriptCode.Replace("TablePermission_Loaded()", "TablePermission_Loaded(): void")
                    ElseIf sScriptName = "MenuItem_Adding" Then
                        sScriptCode = sScriptCode.Replace("MenuItem_Adding($item)", "MenuItem_Adding(MenuItem $item): void")
                    ElseIf sScriptName = "Menu_Rendering" Then
                        sScriptCode = sScriptCode.Replace("Menu_Rendering()", "Menu_Rendering(): void")
                    ElseIf sScriptName = "Menu_Rendered" Then
                        sScriptCode = sScriptCode.Replace("Menu_Rendered()", "Menu_Rendered(): void")
                    ElseIf sScriptName = "User_PasswordExpired" Then
                        sScriptCode = sScriptCode.Replace("User_PasswordExpired($rs)", "User_PasswordExpired(UserInterface $user): void")
                        ' Same bracket rewrite as User_Activated: $rs["x"] becomes
                        ' $user->get("x"), and the index text is copied unchanged.
                        sScriptCode = Regex.Replace(sScriptCode, "\$rs\[([^\]]+)\]", "$user->get($1)")
                    ElseIf sScriptName = "AuditTrail_Inserting" Then
                        sScriptCode = sScriptCode.Replace("AuditTrail_Inserting(&$rsnew)", "AuditTrail_Inserting(array &$row): bool")
                        ' Example: $rsnew["Action"] becomes $row["Action"]. The header keeps &, so
                        ' $row is still a reference parameter.
                        sScriptCode = Regex.Replace(sScriptCode, "\$rsnew\b", "$row")
                    ElseIf sScriptName = "PersonalData_Downloading" Then
                        sScriptCode = sScriptCode.Replace("PersonalData_Downloading($row)", "PersonalData_Downloading(UserInterface $user): void")
                        ' Bracket reads on $row become $user->get(...) calls. A bare $row is left
                        ' as is.
                        sScriptCode = Regex.Replace(sScriptCode, "\$row\[([^\]]+)\]", "$user->get($1)")
                    ElseIf sScriptName = "PersonalData_Deleted" Then
                        sScriptCode = sScriptCode.Replace("PersonalData_Deleted($row)", "PersonalData_Deleted(UserInterface $user): void")
                        sScriptCode = Regex.Replace(sScriptCode, "\$row\[([^\]]+)\]", "$user->get($1)")
                    ElseIf sScriptName = "Chart_Rendered" Then
                        ' Example: "$chart->Title" becomes "$renderer->Title", so the body uses
                        ' the same new name as the header.
                        sScriptCode = sScriptCode.Replace("Chart_Rendered($chart)", "Chart_Rendered(ChartRendererInterface $renderer): void")
                        sScriptCode = Regex.Replace(sScriptCode, "\$chart\b", "$renderer")
                    ElseIf sScriptName = "Otp_Sending" Then
                        ' Otp_Sending is rebuilt whatever its content. LoadCodeBase supplies the
                        ' new text, and CommentCodes receives the whole old script; none of it is
                        ' converted.
                        sScriptCode = LoadCodeBase(sScriptType, sScriptCodeType, sScriptName) & CommentCodes(sScriptCode)
                    ElseIf sScriptName = "Page_Load" Then
                        sScriptCode = sScriptCode.Replace("Page_Load()", "Page_Load(): void")
                    ElseIf sScriptName = "Page_Render" Then
                        sScriptCode = sScriptCode.Replace("Page_Render()", "Page_Render(): void")
                    ElseIf sScriptName = "Page_Unload" Then
                        sScriptCode = sScriptCode.Replace("Page_Unload()", "Page_Unload(): void")
                    ElseIf sScriptName = "Page_Redirecting" Then
                        sScriptCode = sScriptCode.Replace("Page_Redirecting(&$url)", "Page_Redirecting(string &$url): void")
                    ElseIf sScriptName = "Message_Showing" Then
                        sScriptCode = sScriptCode.Replace("Message_Showing(&$msg, $type)", "Message_Showing(string &$message, string $type): void")
                        sScriptCode = Regex.Replace(sScriptCode, "\$msg\b", "$message")
                    ElseIf sScriptName = "Page_DataRendering" Then
                        sScriptCode = sScriptCode.Replace("Page_DataRendering(&$header)", "Page_DataRendering(string &$header): void")
                    ElseIf sScriptName = "Page_DataRendered" Then
                        sScriptCode = sScriptCode.Replace("Page_DataRendered(&$footer)", "Page_DataRendered(string &$footer): void")
                    ElseIf sScriptName = "Form_CustomValidate" Then
                        sScriptCode = sScriptCode.Replace("Form_CustomValidate(&$customError)", "Form_CustomValidate(string &$customError): bool")
                    ElseIf sScriptName = "Table_Load" Then
                        sScriptCode = sScriptCode.Replace("Table_Load()", "Table_Load(): void")
                    ElseIf sScriptName = "Recordset_Selecting" Then
                        sScriptCode = sScriptCode.Replace("Recordset_Selecting(&$filter)", "Records_Selecting(string &$filter): void")
                        ' The attribute is renamed with the function, so later blocks that test
                        ' ScriptName see the new name.
                        CType(objChildNode, XmlElement).SetAttribute("ScriptName", "Records_Selecting")
                    ElseIf sScriptName = "Recordset_Selected" Then
                        ' Records_Selected takes Result $result in place of $rs. The attribute
                        ' rename below is what makes the v26 block's Records_Selected branch match
                        ' this script.
                        sScriptCode = sScriptCode.Replace("Recordset_Selected($rs)", "Records_Selected(Result $result): void")
                        sScriptCode = Regex.Replace(sScriptCode, "\$rs\b", "$result")
                        CType(objChildNode, XmlElement).SetAttribute("ScriptName", "Records_Selected")
                    ElseIf sScriptName = "Recordset_Searching" Then
                        sScriptCode = sScriptCode.Replace("Recordset_Searching(&$filter)", "Records_Searching(string &$filter): void")
                        CType(objChildNode, XmlElement).SetAttribute("ScriptName", "Records_Searching")
                    ElseIf sScriptName = "Recordset_SearchValidated" Then
                        sScriptCode = sScriptCode.Replace("Recordset_SearchValidated()", "Records_SearchValidated(): void")
                        CType(objChildNode, XmlElement).SetAttribute("ScriptName", "Records_SearchValidated")
                    ElseIf sScriptName = "Row_Deleting" Then
                        ' Row_Deleting keeps & and gains a nullable bool return type. The v26
                        ' block matches "Row_Deleting(array &$row)" in this output.
                        sScriptCode = sScriptCode.Replace("Row_Deleting(&$rs)", "Row_Deleting(array &$row): ?bool")
                        sScriptCode = Regex.Replace(sScriptCode, "\$rs\b", "$row")
                    ElseIf sScriptName = "Row_Deleted" Then
                        sScriptCode = sScriptCode.Replace("Row_Deleted($rs)", "Row_Deleted(array $row): void")
                        sScriptCode = Regex.Replace(sScriptCode, "\$rs\b", "$row")
                    ElseIf sScriptName = "Row_Inserting" Then
                        ' The header written by the v4 block becomes "Row_Inserting(?array
                        ' $oldRow, array &$newRow): ?bool", and every $rsold and $rsnew in the
                        ' body follows. The v26 block replaces only the part before ": ?bool".
                        sScriptCode = sScriptCode.Replace("Row_Inserting($rsold, &$rsnew)", "Row_Inserting(?array $oldRow, array &$newRow): ?bool")
                        sScriptCode = Regex.Replace(sScriptCode, "\$rsold\b", "$oldRow")
                        sScriptCode = Regex.Replace(sScriptCode, "\$rsnew\b", "$newRow")
                    ElseIf sScriptName = "Row_Inserted" Then
                        sScriptCode = sScriptCode.Replace("Row_Inserted($rsold, $rsnew)", "Row_Inserted(?array $oldRow, array $newRow): void")
                        sScriptCode = Regex.Replace(sScriptCode, "\$rsold\b", "$oldRow")
                        sScriptCode = Regex.Replace(sScriptCode, "\$rsnew\b", "$newRow")
                    ElseIf sScriptName = "Row_Rendering" Then
                        sScriptCode = sScriptCode.Replace("Row_Rendering()", "Row_Rendering(): void")
                    ElseIf sScriptName = "Row_Rendered" Then
                        sScriptCode = sScriptCode.Replace("Row_Rendered()", "Row_Rendered(): void")
                    ElseIf sScriptName = "Row_Selecting" Then
                        sScriptCode = sScriptCode.Replace("Row_Selecting(&$filter)", "Row_Selecting(string &$filter): void")
                    ElseIf sScriptName = "Row_Selected" Then
                        sScriptCode = sScriptCode.Replace("Row_Selected(&$rs)", "Row_Selected(array &$row): void")
                        sScriptCode = Regex.Replace(sScriptCode, "\$rs\b", "$row")
                    ElseIf sScriptName = "Row_Updating" Then
                        ' Unlike Row_Inserting, $oldRow is not nullable here. The v26 block
                        ' matches "Row_Updating(array $oldRow, array &$newRow)".
                        sScriptCode = sScriptCode.Replace("Row_Updating($rsold, &$rsnew)", "Row_Updating(array $oldRow, array &$newRow): ?bool")
                        sScriptCode = Regex.Replace(sScriptCode, "\$rsold\b", "$oldRow")
                        sScriptCode = Regex.Replace(sScriptCode, "\$rsnew\b", "$newRow")
                    ElseIf sScriptName = "Row_Updated" Then
                        ' The header keeps $rsold and $rsnew here. The two regex passes below
                        ' rename them in the header as well as the body, giving "array $oldRow,
                        ' array $newRow", the form the v26 block expects.
                        sScriptCode = sScriptCode.Replace("Row_Updated($rsold, $rsnew)", "Row_Updated(array $rsold, array $rsnew): void")
                        sScriptCode = Regex.Replace(sScriptCode, "\$rsold\b", "$oldRow")
                        sScriptCode = Regex.Replace(sScriptCode, "\$rsnew\b", "$newRow")
                    ElseIf sScriptName = "Row_UpdateConflict" Then
                        sScriptCode = sScriptCode.Replace("Row_UpdateConflict($rsold, &$rsnew)", "Row_UpdateConflict(array $oldRow, array &$newRow): bool")
                        sScriptCode = Regex.Replace(sScriptCode, "\$rsold\b", "$oldRow")
                        sScriptCode = Regex.Replace(sScriptCode, "\$rsnew\b", "$newRow")
                    ElseIf sScriptName = "Grid_Inserting" Then
                        sScriptCode = sScriptCode.Replace("Grid_Inserting()", "Grid_Inserting(): bool")
                    ElseIf sScriptName = "Grid_Inserted" Then
                        ' Example: $rsnew[0] becomes $rows[0]. Grid_Inserted and Grid_Updating
                        ' both end up with $rows, taken from $rsnew and $rsold respectively.
                        sScriptCode = sScriptCode.Replace("Grid_Inserted($rsnew)", "Grid_Inserted(array $rows): void")
                        sScriptCode = Regex.Replace(sScriptCode, "\$rsnew\b", "$rows")
                    ElseIf sScriptName = "Grid_Updating" Then
                        sScriptCode = sScriptCode.Replace("Grid_Updating($rsold)", "Grid_Updating(array $rows): bool")
                        sScriptCode = Regex.Replace(sScriptCode, "\$rsold\b", "$rows")
                    ElseIf sScriptName = "Grid_Updated" Then
                        sScriptCode = sScriptCode.Replace("Grid_Updated($rsold, $rsnew)", "Grid_Updated(array $oldRows, array $newRows): void")
                        sScriptCode = Regex.Replace(sScriptCode, "\$rsold\b", "$oldRows")
                        sScriptCode = Regex.Replace(sScriptCode, "\$rsnew\b", "$newRows")
                    ElseIf sScriptName = "Email_Sending" Then
                        sScriptCode = sScriptCode.Replace("Email_Sending($email, $args)", "Email_Sending(Email $email, array $args): bool")
                        ' Both quote styles of the old key end as the double-quoted new key:
                        ' $args['rs'] and $args["rs"] both become $args["row"].
                        sScriptCode = Regex.Replace(sScriptCode, "\$args\[""rs""\]", "$args[""row""]")
                        sScriptCode = Regex.Replace(sScriptCode, "\$args\['rs'\]", "$args[""row""]")
                        sScriptCode = Regex.Replace(sScriptCode, "\$args\[""rsnew""\]", "$args[""new""]")
                        sScriptCode = Regex.Replace(sScriptCode, "\$args\['rsnew'\]", "$args[""new""]")
                        sScriptCode = Regex.Replace(sScriptCode, "\$args\[""rsold""\]", "$args[""old""]")
                        sScriptCode = Regex.Replace(sScriptCode, "\$args\['rsold'\]", "$args[""old""]")
                    ElseIf sScriptName = "UserID_Filtering" Then
                        sScriptCode = sScriptCode.Replace("UserID_Filtering(&$filter)", "UserID_Filtering(string &$filter): void")
                    ElseIf sScriptName = "Lookup_Selecting" Then
                        ' Example: "$fld->Name" becomes "$field->Name". "$fldName" is not renamed,
                        ' because \b fails before "N".
                        sScriptCode = sScriptCode.Replace("Lookup_Selecting($fld, &$filter)", "Lookup_Selecting(DbField $field, string &$filter): void")
                        sScriptCode = Regex.Replace(sScriptCode, "\$fld\b", "$field")
                    ElseIf sScriptName = "ListOptions_Load" Then
                        sScriptCode = sScriptCode.Replace("ListOptions_Load()", "ListOptions_Load(): void")
                    ElseIf sScriptName = "ListOptions_Rendering" Then
                        sScriptCode = sScriptCode.Replace("ListOptions_Rendering()", "ListOptions_Rendering(): void")
                    ElseIf sScriptName = "ListOptions_Rendered" Then
                        sScriptCode = sScriptCode.Replace("ListOptions_Rendered()", "ListOptions_Rendered(): void")
                    ElseIf sScriptName = "Row_CustomAction" Then
                        sScriptCode = sScriptCode.Replace("Row_CustomAction($action, $row)", "Row_CustomAction(string $action, array $row): bool")
                    ElseIf sScriptName = "Page_Exporting" Then
                        sScriptCode = sScriptCode.Replace("Page_Exporting(&$doc)", "Page_Exporting(object &$doc): bool")
                    ElseIf sScriptName = "Row_Export" Then
                        ' The older "&$doc" header is folded into the plain one first, so the full
                        ' replacement below meets only one form.
                        sScriptCode = sScriptCode.Replace("Row_Export(&$doc, $rs)", "Row_Export($doc, $rs)") ' then replace further
                        sScriptCode = sScriptCode.Replace("Row_Export($doc, $rs)", "Row_Export(object $doc, array $row): void")
                        ' $rs in the body becomes $row, matching the new array $row parameter.
                        sScriptCode = Regex.Replace(sScriptCode, "\$rs\b", "$row")
                    ElseIf sScriptName = "Page_Exported" Then
                        sScriptCode = sScriptCode.Replace("Page_Exported(&$doc)", "Page_Exported($doc)") ' then replace further
                        sScriptCode = sScriptCode.Replace("Page_Exported($doc)", "Page_Exported(object $doc): void")
                    ElseIf sScriptName = "Page_Importing" Then
                        ' Matches the Page_Importing header that the v15 block writes and adds the
                        ' object and array types.
                        sScriptCode = sScriptCode.Replace("Page_Importing(&$builder, &$options)", "Page_Importing(object &$builder, array &$options): bool")
                    ElseIf sScriptName = "Row_Import" Then
                        sScriptCode = sScriptCode.Replace("Row_Import(&$row, $cnt)", "Row_Import(array &$row, int $count): bool")
                        sScriptCode = Regex.Replace(sScriptCode, "\$cnt\b", "$count")
                    ElseIf sScriptName = "Page_Imported" Then
                        ' Matches the v15 Page_Imported header. The regex then renames $obj,
                        ' leaving "$object" from the header alone, because \b fails before "e".
                        sScriptCode = sScriptCode.Replace("Page_Imported($obj, $results)", "Page_Imported(object $object, array $results): void")
                        sScriptCode = Regex.Replace(sScriptCode, "\$obj\b", "$object")
                    ElseIf sScriptName = "Event_Adding" Then
                        sScriptCode = sScriptCode.Replace("Event_Adding(&$event)", "Event_Adding(array &$event): bool")
                    ElseIf sScriptName = "Page_FilterLoad" Then
                        sScriptCode = sScriptCode.Replace("Page_FilterLoad()", "Page_FilterLoad(): void")
                    ElseIf sScriptName = "Page_Selecting" Then
                        sScriptCode = sScriptCode.Replace("Page_Selecting(&$filter)", "Page_Selecting(string &$filter): void")
                    ElseIf sScriptName = "Page_FilterValidated" Then
                        sScriptCode = sScriptCode.Replace("Page_FilterValidated()", "Page_FilterValidated(): void")
                    ElseIf sScriptName = "Page_Filtering" Then
                        ' The long header is matched as one exact string, default values included.
                        ' Each short parameter name is then renamed throughout the script.
                        sScriptCode = sScriptCode.Replace("Page_Filtering(&$fld, &$filter, $typ, $opr = """", $val = """", $cond = """", $opr2 = """", $val2 = """")", "Page_Filtering(ReportField &$field, string &$filter, string $type, string $operator = """", string $value = """", string $condition = """", string $operator2 = """", $value2 = """"): void")
                        ' Each pattern ends in \b, so "\$opr\b" does not touch "$opr2", and
                        ' "\$val\b" touches neither "$val2" nor an already renamed "$value". These
                        ' lines can run in any order.
                        sScriptCode = Regex.Replace(sScriptCode, "\$fld\b", "$field")
                        sScriptCode = Regex.Replace(sScriptCode, "\$typ\b", "$type")
                        sScriptCode = Regex.Replace(sScriptCode, "\$opr\b", "$operator")
                        sScriptCode = Regex.Replace(sScriptCode, "\$val\b", "$value")
                        sScriptCode = Regex.Replace(sScriptCode, "\$cond\b", "$condition")
                        sScriptCode = Regex.Replace(sScriptCode, "\$opr2\b", "$operator2")
                        sScriptCode = Regex.Replace(sScriptCode, "\$val2\b", "$value2")
                    ElseIf sScriptName = "Page_Breaking" Then
                        sScriptCode = sScriptCode.Replace("Page_Breaking(&$break, &$content)", "Page_Breaking(bool &$break, string &$content): void")
                    ElseIf sScriptName = "Cell_Rendered" Then
                        ' Matches the seven-parameter header ending in &$LinkAttrs and lowers
                        ' every parameter name. The field parameter's type becomes the union
                        ' SummaryField|ReportField.
                        sScriptCode = sScriptCode.Replace("Cell_Rendered(&$Field, $CurrentValue, &$ViewValue, &$ViewAttrs, &$CellAttrs, &$HrefValue, &$LinkAttrs)", "Cell_Rendered(SummaryField|ReportField &$field, mixed $currentValue, mixed &$viewValue, mixed &$viewAttrs, mixed &$cellAttrs, mixed &$hrefValue, mixed &$linkAttrs): void")
                        ' Regex is case-sensitive, so "$Field" is renamed while an existing
                        ' "$field" is not matched.
                        sScriptCode = Regex.Replace(sScriptCode, "\$Field\b", "$field")
                        sScriptCode = Regex.Replace(sScriptCode, "\$CurrentValue\b", "$currentValue")
                        sScriptCode = Regex.Replace(sScriptCode, "\$ViewValue\b", "$viewValue")
                        sScriptCode = Regex.Replace(sScriptCode, "\$ViewAttrs\b", "$viewAttrs")
                        sScriptCode = Regex.Replace(sScriptCode, "\$CellAttrs\b", "$cellAttrs")
                        sScriptCode = Regex.Replace(sScriptCode, "\$HrefValue\b", "$hrefValue")
                        sScriptCode = Regex.Replace(sScriptCode, "\$LinkAttrs\b", "$linkAttrs")
                    ElseIf sScriptName = "User_LoggingIn" Then
                        ' The password parameter keeps &, and both names are spelled out. The
                        ' regexes rename $usr and $pwd wherever they appear in the body.
                        sScriptCode = sScriptCode.Replace("User_LoggingIn($usr, &$pwd)", "User_LoggingIn(string $userName, string &$password): bool")
                        sScriptCode = Regex.Replace(sScriptCode, "\$usr\b", "$userName")
                        sScriptCode = Regex.Replace(sScriptCode, "\$pwd\b", "$password")
                    ElseIf sScriptName = "User_LoggedIn" Then
                        sScriptCode = sScriptCode.Replace("User_LoggedIn($usr)", "User_LoggedIn(string $userName): void")
                        sScriptCode = Regex.Replace(sScriptCode, "\$usr\b", "$userName")
                    ElseIf sScriptName = "User_LoginError" Then
                        sScriptCode = sScriptCode.Replace("User_LoginError($usr, $pwd)", "User_LoginError(string $userName, string $password): void")
                        sScriptCode = Regex.Replace(sScriptCode, "\$usr\b", "$userName")
                        sScriptCode = Regex.Replace(sScriptCode, "\$pwd\b", "$password")
                    ElseIf sScriptName = "User_LoggingOut" Then
                        sScriptCode = sScriptCode.Replace("User_LoggingOut($usr)", "User_LoggingOut(string $userName): bool")
                        sScriptCode = Regex.Replace(sScriptCode, "\$usr\b", "$userName")
                    ElseIf sScriptName = "User_LoggedOut" Then
                        sScriptCode = sScriptCode.Replace("User_LoggedOut($usr)", "User_LoggedOut(string $userName): void")
                        sScriptCode = Regex.Replace(sScriptCode, "\$usr\b", "$userName")
                    ElseIf sScriptName = "User_Registered" Then
                        sScriptCode = sScriptCode.Replace("User_Registered($rs)", "User_Registered(array $row): void")
                        sScriptCode = Regex.Replace(sScriptCode, "\$rs\b", "$row")
                    ElseIf sScriptName = "User_ChangePassword" Then
                        ' User_ChangePassword combines both kinds of rewrite: bracket reads on $rs
                        ' become $user->get(...), and the three short names are spelled out.
                        sScriptCode = sScriptCode.Replace("User_ChangePassword($rs, $usr, $oldpwd, &$newpwd)", "User_ChangePassword(UserInterface $user, string $userName, string $oldPassword, string &$newPassword): bool")
                        sScriptCode = Regex.Replace(sScriptCode, "\$rs\[([^\]]+)\]", "$user->get($1)")
                        sScriptCode = Regex.Replace(sScriptCode, "\$usr\b", "$userName")
                        sScriptCode = Regex.Replace(sScriptCode, "\$oldpwd\b", "$oldPassword")
                        sScriptCode = Regex.Replace(sScriptCode, "\$newpwd\b", "$newPassword")
                    ElseIf sScriptName = "User_RecoverPassword" Then
                        sScriptCode = sScriptCode.Replace("User_RecoverPassword($rs)", "User_RecoverPassword(UserInterface $user): bool")
                        sScriptCode = Regex.Replace(sScriptCode, "\$rs\[([^\]]+)\]", "$user->get($1)")
                    End If
                    objChildNode.ChildNodes(0).InnerText = sScriptCode
                End If
            Next
        End If

        ' v25 (ASPX)
        If (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 25 And m_TargetIntVer >= 25 And m_TargetProduct = "ASPX") Then
            ' v25 ASPX. Parameters are renamed to match new C# signatures, several user events are
            ' rebuilt from LoadCodeBase output with the old code passed to CommentCodes, and the
            ' Recordset events become Records events.
            For Each objChildNode As XmlNode In ProjNode.ChildNodes
                If objChildNode.Name.ToLower() = "customscript" Then
                    sScriptType = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptType")
                    sScriptCodeType = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptCodeType")
                    sScriptName = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptName")
                    sCtrlID = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptCtrlID")
                    sL1Key = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptL1Key")
                    sScriptCode = objChildNode.ChildNodes(0).InnerText
                    If sScriptName = "Otp_Sending" Then
                    ElseIf sScriptName = "Email_Sending" Then
                        ' The old "rs" key maps to "old" in reset_password scripts and to "new" in
                        ' change_password scripts. Other ScriptCtrlID values keep it.
                        If sCtrlID = "reset_password" Then
                            ' Example: args["rs"] becomes args["old"]. The leading \b keeps a
                            ' longer name ending in args from matching.
                            sScriptCode = Regex.Replace(sScriptCode, "\bargs\[""rs""]", "args[""old""]")
                        ElseIf sCtrlID = "change_password" Then
                            sScriptCode = Regex.Replace(sScriptCode, "\bargs\[""rs""]", "args[""new""]")
                        End If
                    ElseIf sScriptName = "Class_Init" Then
                        ' There is no leading \b, so "ItemEventHandler" becomes "ItemEvent", just
                        ' as "EventHandler" becomes "Event".
                        sScriptCode = Regex.Replace(sScriptCode, "EventHandler\b", "Event")
                    ElseIf sScriptName = "Page_Loading" Then
                        ' Only Page_Loading scripts using Email.Mailer are rebuilt from
                        ' LoadCodeBase output with the old code through CommentCodes; the rest are
                        ' left alone.
                        If sScriptCode.Contains("Email.Mailer") Then
                            sScriptCode = LoadCodeBase(sScriptType, sScriptCodeType, sScriptName) & CommentCodes(sScriptCode)
                        End If
                    ElseIf sScriptName = "User_PasswordExpired" Then
                        ' ApplicationUser user replaces the dictionary rs in the header, and the
                        ' regex then renames the remaining uses.
                        sScriptCode = sScriptCode.Replace("User_PasswordExpired(Dictionary<string, object> rs)", "User_PasswordExpired(ApplicationUser user)")
                        ' Every whole-word "rs" is renamed, including inside strings and comments.
                        sScriptCode = Regex.Replace(sScriptCode, "\brs\b", "user")
                    ElseIf sScriptName = "User_Activated" Then
                        sScriptCode = sScriptCode.Replace("User_Activated(Dictionary<string, object> rs)", "User_Activated(ApplicationUser user)")
                        sScriptCode = Regex.Replace(sScriptCode, "\brs\b", "user")
                    ElseIf sScriptName = "User_Registered" Then
                        sScriptCode = sScriptCode.Replace("User_Registered(Dictionary<string, object> rs)", "User_Registered(Dictionary<string, object?> row)")
                        sScriptCode = Regex.Replace(sScriptCode, "\brs\b", "row")
                    ElseIf sScriptName = "User_Validated" Then
                        ' The header of the base code is rewritten; the user's script survives
                        ' only through CommentCodes.
                        sScriptCode = LoadCodeBase(sScriptType, sScriptCodeType, sScriptName).Replace("User_Validated(Dictionary<string, object>? rs)", "User_Validated(IAdvancedUser user)") & CommentCodes(sScriptCode)
                    ElseIf sScriptName = "User_ChangePassword" Then
                        sScriptCode = LoadCodeBase(sScriptType, sScriptCodeType, sScriptName).Replace("User_ChangePassword(Dictionary<string, object> rs, string usr, string oldpwd, ref string newpwd)", "User_ChangePassword(IAdvancedUser user, string usr, string oldpwd, ref string newpwd)") & CommentCodes(sScriptCode)
                    ElseIf sScriptName = "User_RecoverPassword" Then
                        sScriptCode = LoadCodeBase(sScriptType, sScriptCodeType, sScriptName).Replace("User_RecoverPassword(Dictionary<string, object> rs)", "User_RecoverPassword(ApplicationUser user)") & CommentCodes(sScriptCode)
                    ElseIf sScriptName = "PersonalData_Downloading" Then
                        sScriptCode = LoadCodeBase(sScriptType, sScriptCodeType, sScriptName).Replace("PersonalData_Downloading(Dictionary<string, object> row)", "PersonalData_Downloading(ApplicationUser user)") & CommentCodes(sScriptCode)
                    ElseIf sScriptName = "PersonalData_Deleted" Then
                        sScriptCode = LoadCodeBase(sScriptType, sScriptCodeType, sScriptName).Replace("PersonalData_Deleted(Dictionary<string, object> row)", "PersonalData_Deleted(ApplicationUser user)") & CommentCodes(sScriptCode)
                    ElseIf sScriptName = "Recordset_Selecting" Then
                        ' Records_Selecting keeps its ref string filter parameter. Only the name
                        ' changes, both in the code here and in the ScriptName attribute.
                        sScriptCode = sScriptCode.Replace("Recordset_Selecting(ref string filter)", "Records_Selecting(ref string filter)")
                        CType(objChildNode, XmlElement).SetAttribute("ScriptName", "Records_Selecting")
                    ElseIf sScriptName = "Recordset_Selected" Then
                        sScriptCode = sScriptCode.Replace("Recordset_Selected(DbDataReader rs)", "Records_Selected(DbDataReader dr)")
                        ' Example: rs["ID"] becomes dr["ID"], following the header's switch to
                        ' DbDataReader dr.
                        sScriptCode = Regex.Replace(sScriptCode, "\brs\b", "dr")
                        CType(objChildNode, XmlElement).SetAttribute("ScriptName", "Records_Selected")
                    ElseIf sScriptName = "Row_Deleting" Then
                        ' The search text includes the bool return type, because the new signature
                        ' changes it to bool?.
                        sScriptCode = sScriptCode.Replace("bool Row_Deleting(Dictionary<string, object> rs)", "bool? Row_Deleting(Dictionary<string, object?> row)")
                        sScriptCode = Regex.Replace(sScriptCode, "\brs\b", "row")
                    ElseIf sScriptName = "Row_Deleted" Then
                        sScriptCode = sScriptCode.Replace("Row_Deleted(Dictionary<string, object> rs)", "Row_Deleted(Dictionary<string, object?> row)")
                        sScriptCode = Regex.Replace(sScriptCode, "\brs\b", "row")
                    ElseIf sScriptName = "Row_Inserting" Then
                        ' The "bool " prefix is part of the search text, matching v14's nullable
                        ' rsold form with the return type in front. rsold and rsnew in the body
                        ' become oldRow and newRow.
                        sScriptCode = sScriptCode.Replace("bool Row_Inserting(Dictionary<string, object>? rsold, Dictionary<string, object> rsnew)", "bool? Row_Inserting(Dictionary<string, object?>? oldRow, Dictionary<string, object?> newRow)")
                        sScriptCode = Regex.Replace(sScriptCode, "\brsold\b", "oldRow")
                        sScriptCode = Regex.Replace(sScriptCode, "\brsnew\b", "newRow")
                    ElseIf sScriptName = "Row_Inserted" Then
                        sScriptCode = sScriptCode.Replace("Row_Inserted(Dictionary<string, object>? rsold, Dictionary<string, object> rsnew)", "Row_Inserted(Dictionary<string, object?>? oldRow, Dictionary<string, object?> newRow)")
                        sScriptCode = Regex.Replace(sScriptCode, "\brsold\b", "oldRow")
                        sScriptCode = Regex.Replace(sScriptCode, "\brsnew\b", "newRow")
                    ElseIf sScriptName = "Row_Selected" Then
                        ' Row_Selected only gets nullable values. The name row, set in v10, stays.
                        sScriptCode = sScriptCode.Replace("Row_Selected(Dictionary<string, object> row)", "Row_Selected(Dictionary<string, object?> row)")
                    ElseIf sScriptName = "Row_Updating" Then
                        sScriptCode = sScriptCode.Replace("bool Row_Updating(Dictionary<string, object> rsold, Dictionary<string, object> rsnew)", "bool? Row_Updating(Dictionary<string, object?> oldRow, Dictionary<string, object?> newRow)")
                        sScriptCode = Regex.Replace(sScriptCode, "\brsold\b", "oldRow")
                        sScriptCode = Regex.Replace(sScriptCode, "\brsnew\b", "newRow")
                    ElseIf sScriptName = "Row_Updated" Then
                        sScriptCode = sScriptCode.Replace("Row_Updated(Dictionary<string, object> rsold, Dictionary<string, object> rsnew)", "Row_Updated(Dictionary<string, object?> oldRow, Dictionary<string, object?> newRow)")
                        sScriptCode = Regex.Replace(sScriptCode, "\brsold\b", "oldRow")
                        sScriptCode = Regex.Replace(sScriptCode, "\brsnew\b", "newRow")
                    ElseIf sScriptName = "Row_UpdateConflict" Then
                        sScriptCode = sScriptCode.Replace("Row_UpdateConflict(Dictionary<string, object> rsold, Dictionary<string, object> rsnew)", "Row_UpdateConflict(Dictionary<string, object?> oldRow, Dictionary<string, object?> newRow)")
                        sScriptCode = Regex.Replace(sScriptCode, "\brsold\b", "oldRow")
                        sScriptCode = Regex.Replace(sScriptCode, "\brsnew\b", "newRow")
                    ElseIf sScriptName = "Grid_Inserted" Then
                        sScriptCode = sScriptCode.Replace("Grid_Inserted(List<Dictionary<string, object>> rsnew)", "Grid_Inserted(List<Dictionary<string, object?>> rows)")
                        sScriptCode = Regex.Replace(sScriptCode, "\brsnew\b", "rows")
                    ElseIf sScriptName = "Grid_Updating" Then
                        sScriptCode = sScriptCode.Replace("Grid_Updating(List<Dictionary<string, object>> rsold)", "Grid_Updating(List<Dictionary<string, object?>> rows)")
                        sScriptCode = Regex.Replace(sScriptCode, "\brsold\b", "rows")
                    ElseIf sScriptName = "Grid_Updated" Then
                        sScriptCode = sScriptCode.Replace("Grid_Updated(List<Dictionary<string, object>> rsold, List<Dictionary<string, object>> rsnew)", "Grid_Updated(List<Dictionary<string, object?>> oldRows, List<Dictionary<string, object?>> newRows)")
                        sScriptCode = Regex.Replace(sScriptCode, "\brsold\b", "oldRows")
                        sScriptCode = Regex.Replace(sScriptCode, "\brsnew\b", "newRows")
                    ElseIf sScriptName = "Row_Export" Then
                        sScriptCode = sScriptCode.Replace("Row_Export(dynamic doc, DbDataReader rs)", "Row_Export(dynamic doc, DbDataReader dr)")
                        sScriptCode = Regex.Replace(sScriptCode, "\brs\b", "dr")
                    ElseIf sScriptName = "Cell_Rendered" Then
                        ' The header replace lowers only "Attributes CellAttrs". The regexes then
                        ' lower ViewValue, ViewAttrs and CellAttrs throughout, so the last one
                        ' only meets uses in the body.
                        sScriptCode = sScriptCode.Replace("Attributes CellAttrs", "Attributes cellAttrs")
                        sScriptCode = Regex.Replace(sScriptCode, "\bViewValue\b", "viewValue")
                        sScriptCode = Regex.Replace(sScriptCode, "\bViewAttrs\b", "viewAttrs")
                        sScriptCode = Regex.Replace(sScriptCode, "\bCellAttrs\b", "cellAttrs")
                    End If
                    objChildNode.ChildNodes(0).InnerText = sScriptCode
                End If
            Next
        End If

        ' v26 (PHP)
        If (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 26 And m_TargetIntVer >= 26 And m_TargetProduct = "PHP") Then
            ' Load JavaScript engine
            Dim engine As New V8ScriptEngine(V8ScriptEngineFlags.MarshalUnsafeLongAsBigInt)
            ' GetAppDataFilePath receives a folder name and the bundle's file name. File.Exists
            ' then decides whether the engine runs any script at all.
            Dim scriptPath As String = GetAppDataFilePath("syscode", "slim-to-symfony-bundle.js")
            Dim slimToSymfony As Object = Nothing
            ' If the file is missing or fails to run, slimToSymfony stays Nothing, and the route
            ' scripts below are moved without conversion.
            If File.Exists(scriptPath) Then
                Dim slimToSymfonyScript As String = File.ReadAllText(scriptPath)
                Try
                    engine.Execute(slimToSymfonyScript)
                    ' engine.Script exposes the engine's global object. Reading SlimToSymfony from
                    ' it is late-bound, and the result is kept as Object for the late-bound
                    ' parseRoutes calls below.
                    slimToSymfony = engine.Script.SlimToSymfony
                Catch ex As Exception
                End Try
            End If
            ' Set namespace (for PHP product only)
            Dim sNamespace As String = GetProjectProperty(ProjNode, "ProjectNamespace")
            If String.IsNullOrEmpty(sNamespace) Then
                ' Example: with m_TargetMjVer = 26 the default is p_prodname & "2026\" & the
                ' project name.
                sNamespace = p_prodname & "20" & CStr(m_TargetMjVer) & "\" & GetProjectProperty(ProjNode, "ProjName")
            End If
            ' Handle action routes
            Dim arrDeleteNodes As New List(Of XmlNode)
            Dim dbNode As XmlNode = Nothing ' Receives the new tables
            ' One pass over ProjNode's children does three things for each CustomScript. It
            ' converts syntax and event headers, queues container scripts for removal, and moves
            ' Route_Action and Api_Action code into new controller tables under the Database
            ' element.
            For Each objChildNode As XmlNode In ProjNode.ChildNodes
                ' The first "database" child becomes the parent of the new controller tables. It
                ' is found inside this same loop, so a Route_Action or Api_Action script that
                ' comes before it is not moved.
                If dbNode Is Nothing Then
                    If objChildNode.Name.ToLower() = "database" Then
                        dbNode = objChildNode
                    End If
                End If
                If objChildNode.Name.ToLower() = "customscript" Then
                    sScriptType = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptType")
                    sScriptCodeType = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptCodeType")
                    sScriptName = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptName")
                    sCtrlID = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptCtrlID")
                    sL1Key = DirectCast(objChildNode, XmlElement).GetAttribute("ScriptL1Key")
                    sScriptCode = objChildNode.ChildNodes(0).InnerText

                    ' Convert class constants
                    sScriptCode = Regex.Replace(sScriptCode, "->CustomMsg\b", "->CustomMessage")
                    ' The captured prefix is written back unchanged, so only "::NAME" changes:
                    ' "Foo::NAME" → "Foo::class". [^:]+ can span spaces and line breaks, but that
                    ' text is also written back as it was.
                    sScriptCode = Regex.Replace(sScriptCode, "\b([^:]+)::NAME\b", "$1::class")

                    ' Convert event functions
                    If sScriptName = "Database_Connected" Then
                        ' If "$info["id"]" is used, the script is rebuilt from LoadCodeBase output
                        ' with the old code through CommentCodes. The header and call replacements
                        ' below then apply to that rebuilt text.
                        If sScriptCode.Contains("$info[""id""]") Then
                            sScriptCode = LoadCodeBase(sScriptType, sScriptCodeType, sScriptName) & CommentCodes(sScriptCode)
                        End If
                        ' Runs whether or not the script was rebuilt above, so either text gets
                        ' the ConnectionInterface header and the query and exec call names.
                        sScriptCode = sScriptCode.Replace("Database_Connected(Connection $conn, array $info)", "Database_Connected(ConnectionInterface $conn, array $info)")
                        sScriptCode = sScriptCode.Replace("$conn->executeQuery", "$conn->query")
                        sScriptCode = sScriptCode.Replace("$conn->executeStatement", "$conn->exec")
                    ElseIf sScriptName = "Page_Redirecting" Then
                        sScriptCode = sScriptCode.Replace("Page_Redirecting(string &$url)", "Page_Redirecting(?string &$url)")
                    ElseIf sScriptName = "User_LoggingIn" Then
                        sScriptCode = sScriptCode.Replace("User_LoggingIn(string $userName, string &$password)", "User_LoggingIn(string $userName, ?string &$password)")
                    ElseIf sScriptName = "User_LoginError" Then
                        sScriptCode = sScriptCode.Replace("User_LoginError(string $userName, string $password)", "User_LoginError(string $userName, ?string $password)")
                    ElseIf sScriptName = "Row_Selected" Then
                        ' The v25 header is matched up to its ")", so ": void" stays after the new
                        ' BaseEntity parameter. The same holds for the other Row_ headers below.
                        sScriptCode = sScriptCode.Replace("Row_Selected(array &$row)", "Row_Selected(BaseEntity $row)")
                    ElseIf sScriptName = "Row_Inserting" Then
                        sScriptCode = sScriptCode.Replace("Row_Inserting(?array $oldRow, array &$newRow)", "Row_Inserting(?BaseEntity $oldRow, BaseEntity $newRow)")
                    ElseIf sScriptName = "Row_Inserted" Then
                        sScriptCode = sScriptCode.Replace("Row_Inserted(?array $oldRow, array $newRow)", "Row_Inserted(?BaseEntity $oldRow, BaseEntity $newRow)")
                    ElseIf sScriptName = "Row_Updating" Then
                        sScriptCode = sScriptCode.Replace("Row_Updating(array $oldRow, array &$newRow)", "Row_Updating(BaseEntity $oldRow, BaseEntity $newRow)")
                    ElseIf sScriptName = "Row_Updated" Then
                        sScriptCode = sScriptCode.Replace("Row_Updated(array $oldRow, array $newRow)", "Row_Updated(BaseEntity $oldRow, BaseEntity $newRow)")
                    ElseIf sScriptName = "Row_UpdateConflict" Then
                        sScriptCode = sScriptCode.Replace("Row_UpdateConflict(array $oldRow, array &$newRow)", "Row_UpdateConflict(BaseEntity $oldRow, BaseEntity $newRow)")
                    ElseIf sScriptName = "Row_Deleting" Then
                        sScriptCode = sScriptCode.Replace("Row_Deleting(array &$row)", "Row_Deleting(BaseEntity $row)")
                    ElseIf sScriptName = "Row_Deleted" Then
                        sScriptCode = sScriptCode.Replace("Row_Deleted(array $row)", "Row_Deleted(BaseEntity $row)")
                    ElseIf sScriptName = "Records_Selected" Then
                        ' This branch is reached because v25 renamed the ScriptName attribute.
                        ' $result in the body is not renamed to $rows.
                        sScriptCode = sScriptCode.Replace("Records_Selected(Result $result)", "Records_Selected(array $rows)")
                    ElseIf sScriptName = "Row_CustomAction" Then
                        sScriptCode = sScriptCode.Replace("Row_CustomAction(string $action, array $row)", "Row_CustomAction(string $action, BaseEntity $row)")
                    ElseIf sScriptName = "Row_Import" Then
                        ' The search text includes ": bool" because the only change here is the
                        ' return type becoming ?bool.
                        sScriptCode = sScriptCode.Replace("Row_Import(array &$row, int $count): bool", "Row_Import(array &$row, int $count): ?bool")
                    ElseIf sScriptName = "Row_Export" Then
                        sScriptCode = sScriptCode.Replace("Row_Export(object $doc, array $row)", "Row_Export(object $doc, BaseEntity $row)")
                    ElseIf sScriptName = "Message_Showing" Then
                        ' Message type changed from failure to danger
                        Dim pattern As String = "\$type\s*==\s*(['""])failure\1"
                        ' Example: $type == 'failure' becomes $type == 'danger'. The \1
                        ' backreference requires the same quote on both sides, and $1 writes that
                        ' quote back.
                        Dim replacement As String = "$type == $1danger$1"
                        sScriptCode = Regex.Replace(sScriptCode, pattern, replacement)
                    ElseIf sScriptName = "User_Registered" Then
                        sScriptCode = sScriptCode.Replace("User_Registered(array $row)", "User_Registered(BaseEntity $row)")
                    ElseIf sScriptName = "User_LoggingOut" Then
                        ' Only the return type changes, from bool to void, on the header the v25
                        ' block wrote.
                        sScriptCode = sScriptCode.Replace("User_LoggingOut(string $userName): bool", "User_LoggingOut(string $userName): void")
                    ElseIf sScriptName = "Services_Config" Then
                        ' Only the parameter type changes, from ServicesConfigurator to
                        ' AbstractConfigurator.
                        sScriptCode = sScriptCode.Replace("Services_Config(ServicesConfigurator $services)", "Services_Config(AbstractConfigurator $services)")
                    ElseIf sScriptType = "Template" And sScriptName = "Content" And sCtrlID = "custom" Then
                        ' Change "write" to "echo"
                        sScriptCode = Regex.Replace(sScriptCode, "\bWrite\b", "echo")
                    ElseIf sScriptType = "Client" Then
                        ' Any loadjs call other than loadjs.ready makes the whole client script
                        ' commented out, since only the ready form has a replacement.
                        If Regex.IsMatch(sScriptCode, "\bloadjs\.(?!ready)") Then
                            ' CommentCodes receives the whole client script. Once any other loadjs
                            ' call appears, no part of the script is converted.
                            sScriptCode = CommentCodes(sScriptCode)
                        Else
                            ' The array form goes first because the generic pattern below would
                            ' also match it. Example: loadjs.ready(["a", "b"], function() { →
                            ' ew.on("dom", function() {. The greedy (.*) runs to the last "]" on
                            ' the same line.
                            sScriptCode = Regex.Replace(sScriptCode, "\bloadjs.ready\(\[(.*)\]\s*,", "ew.on(""dom"",")
                            ' Example: loadjs.ready("load", function() { → ew.on("dom", function()
                            ' {. The greedy (.*) runs to the last comma on that line.
                            sScriptCode = Regex.Replace(sScriptCode, "\bloadjs.ready\((.*),", "ew.on(""dom"",")
                        End If
                    End If
                    ' This write-back happens before the container queueing and the route move, so
                    ' a moved script starts from the converted text.
                    objChildNode.ChildNodes(0).InnerText = sScriptCode

                    ' Queue container nodes
                    If sScriptName = "Container_Build" Or sScriptName = "Container_Built" Then
                        ' Their text has just been converted and written back, but the nodes are
                        ' dropped after the loop in any case.
                        arrDeleteNodes.Add(objChildNode)
                    End If

                    ' Convert actions to the Content script of a new custom table
                    If sScriptName = "Route_Action" And dbNode IsNot Nothing Then
                        ' Each Route_Action script adds its own Table element. Nothing checks for
                        ' an existing RouteActionController.php table.
                        Dim routeNode As XmlElement = ProjNode.OwnerDocument.CreateElement("Table")
                        routeNode.SetAttribute("TblName", "RouteActionController.php")
                        routeNode.SetAttribute("TblType", "REPORT")
                        routeNode.SetAttribute("TblReportType", "custom")
                        routeNode.SetAttribute("IncludeFiles", "0")
                        routeNode.SetAttribute("OutputFolder", "controllers/")
                        routeNode.SetAttribute("TblGen", "1")
                        routeNode.SetAttribute("TblList", "1")
                        ' The element comes from ProjNode.OwnerDocument, the document dbNode
                        ' belongs to, so AppendChild accepts it.
                        dbNode.AppendChild(routeNode)
                        ' The script node itself is repurposed as a table-level Template named
                        ' Content with ScriptCtrlID custom. That is the combination the Template
                        ' Content branch above tests, but that branch has already run for this
                        ' iteration.
                        DirectCast(objChildNode, XmlElement).SetAttribute("ScriptType", "Template")
                        DirectCast(objChildNode, XmlElement).SetAttribute("ScriptCodeType", "Table")
                        DirectCast(objChildNode, XmlElement).SetAttribute("ScriptName", "Content")
                        DirectCast(objChildNode, XmlElement).SetAttribute("ScriptCtrlID", "custom")
                        ' ScriptL1Key equals the new table's TblName, which ties the Content
                        ' template to that table.
                        DirectCast(objChildNode, XmlElement).SetAttribute("ScriptL1Key", "RouteActionController.php")
                        If slimToSymfony IsNot Nothing Then
                            Try
                                ' Late-bound call into the JavaScript function. A script error
                                ' leaves the route code commented out rather than half converted.
                                ' With no engine loaded, the code is kept as written.
                                sScriptCode = slimToSymfony.parseRoutes(sScriptCode)
                            Catch ex As Exception
                                sScriptCode = CommentCodes(sScriptCode)
                            End Try
                        End If
                        ' The text is written back a second time, now holding the parseRoutes
                        ' output or the commented code. Without an engine, the text from the first
                        ' write-back stays.
                        objChildNode.ChildNodes(0).InnerText = sScriptCode
                    End If
                    ' Same move for Api_Action, into ApiActionController.php. As above, a script
                    ' that comes before the Database element is not moved.
                    If sScriptName = "Api_Action" And dbNode IsNot Nothing Then
                        Dim routeNode As XmlElement = ProjNode.OwnerDocument.CreateElement("Table")
                        routeNode.SetAttribute("TblName", "ApiActionController.php")
                        routeNode.SetAttribute("TblType", "REPORT")
                        routeNode.SetAttribute("TblReportType", "custom")
                        routeNode.SetAttribute("IncludeFiles", "0")
                        routeNode.SetAttribute("OutputFolder", "controllers/")
                        routeNode.SetAttribute("TblGen", "1")
                        routeNode.SetAttribute("TblList", "1")
                        dbNode.AppendChild(routeNode)
                        DirectCast(objChildNode, XmlElement).SetAttribute("ScriptType", "Template")
                        DirectCast(objChildNode, XmlElement).SetAttribute("ScriptCodeType", "Table")
                        DirectCast(objChildNode, XmlElement).SetAttribute("ScriptName", "Content")
                        DirectCast(objChildNode, XmlElement).SetAttribute("ScriptCtrlID", "custom")
                        DirectCast(objChildNode, XmlElement).SetAttribute("ScriptL1Key", "ApiActionController.php")
                        ' The Api_Action conversion uses the same engine and the same fallback to
                        ' CommentCodes when the script raises an error.
                        If slimToSymfony IsNot Nothing Then
                            Try
                                sScriptCode = slimToSymfony.parseRoutes(sScriptCode)
                            Catch ex As Exception
                                sScriptCode = CommentCodes(sScriptCode)
                            End Try
                        End If
                        objChildNode.ChildNodes(0).InnerText = sScriptCode
                    End If
                End If
            Next
            ' Remove container nodes since they are replaced by "Container_Build(ContainerBuilder $builder): void"
            For Each objChildNode As XmlNode In arrDeleteNodes
                ' Removal happens here, after the loop, so enumeration of ProjNode.ChildNodes is
                ' not disturbed.
                ProjNode.RemoveChild(objChildNode)
            Next
            ' Dispose runs once, after every route script in the loop has had its chance to use
            ' the engine.
            engine.Dispose()
        End If
    End Sub

End Class
End Namespace

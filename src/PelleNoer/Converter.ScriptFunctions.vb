' Rewrites script text and project XML for this Converter when a project moves between product
' versions. The script converters apply ordered chains of regex renames for a product code: ASPX
' or ASRX for the ConvertAspNet functions, PHP or PHR for the ConvertPhp functions. MatchEvaluator
' helpers build Config names and client-side ew. names. PHP client conversion sends embedded <?php
' ?> blocks back through server conversion first. ProcessMultiPage and ProcessTblSrchType walk
' database and table elements and change attributes only when the m_ upgrade flags and version
' fields allow it. Option Compare Text makes every = string test below case-insensitive, but Regex
' patterns stay case-sensitive.
Option Compare Text

Imports System.Text.RegularExpressions
Imports System.Xml

Namespace PelleNoer
Partial Public Class Converter

    ''' <summary>
    ''' Builds a Config member name from an EW_ or EWR_ match. Because \w+ is greedy and includes
    ''' underscores, group 1 holds everything up to the last underscore and group 2 holds the last
    ''' segment. For example, EW_TABLE_NAME gives the groups TABLE and NAME and returns
    ''' Config.TableName.
    ''' </summary>
    Private Function ConvertConfig(ByVal m As Match) As String
        Dim sVar = m.Groups(1).Value.ToLowerInvariant()
        ' These two names keep an inner capital that TitleCase would lose, so EWR_DATATYPE_NUMBER
        ' becomes Config.DataTypeNumber and not Config.DatatypeNumber. The test ignores case under
        ' Option Compare Text.
        If sVar = "datatype" Then
            sVar = "DataType"
        ElseIf sVar = "rowtype" Then
            sVar = "RowType"
        Else
            ' Only the first character is raised and inner underscores stay, so the group
            ' BASIC_SEARCH gives Basic_search.
            sVar = TitleCase(sVar)
        End If
        Dim sName = TitleCase(m.Groups(2).Value)
        Return "Config." & sVar & sName
    End Function

    ''' <summary>
    ''' Raises the first character and lowers the rest, so PATTERN becomes Pattern. Substring(0, 1)
    ''' throws on an empty string, but the regex groups that ConvertConfig passes in always hold at
    ''' least one character.
    ''' </summary>
    Private Function TitleCase(ByVal sVal As String) As String
        Return sVal.Substring(0, 1).ToUpperInvariant() & sVal.Substring(1).ToLowerInvariant()
    End Function

    ' Convert ASPX/ASRX server-side functions to C#
    Private Function ConvertAspNetServerFn(sScript As String, ByVal sProduct As String) As String
        ' A null or empty script, or a product code other than ASPX or ASRX, is returned
        ' unchanged. Each Replace sees the output of the ones before it, which is why specific
        ' renames come ahead of the generic prefix rules. EW_ and ew_ are distinct prefixes
        ' because the regex matching is case-sensitive.
        Dim Output As String = sScript
        ' One evaluator serves the config rule in both product branches.
        Dim cfgEvaluator As New MatchEvaluator(AddressOf ConvertConfig)
        If Not String.IsNullOrEmpty(Output) Then
            ' The product code comparison ignores case under Option Compare Text, so aspx also
            ' takes this branch.
            If sProduct = "ASPX" Then
                ' These must run before the generic EW_ rule below. That rule would otherwise
                ' turn such names into Config members like Config.Basic_search_ignorePattern.
                Output = Regex.Replace(Output, "\bEW_BASIC_SEARCH_IGNORE_PATTERN\b", "Config.BasicSearchIgnorePattern") ' Replace special settings
                Output = Regex.Replace(Output, "\bEW_P_CS_PRECEDES\b", "CurrencySymbolPrecedesPositive") ' Replace EW_P_CS_PRECEDES
                Output = Regex.Replace(Output, "\bEW_P_SEP_BY_SPACE\b", "CurrencySymbolSpacePositive") ' Replace EW_P_SEP_BY_SPACE
                Output = Regex.Replace(Output, "\bEW_N_CS_PRECEDES\b", "CurrencySymbolPrecedesNegative") ' Replace EW_N_CS_PRECEDES
                Output = Regex.Replace(Output, "\bEW_N_SEP_BY_SPACE\b", "CurrencySymbolSpaceNegative") ' Replace EW_N_SEP_BY_SPACE
                Output = Regex.Replace(Output, "\bEW_P_SIGN_POSN\b", "PositiveSignPosition") ' Replace EW_P_SIGN_POSN
                Output = Regex.Replace(Output, "\bEW_N_SIGN_POSN\b", "NegativeSignPosition") ' Replace EW_N_SIGN_POSN
                Output = Regex.Replace(Output, "\bEW_DATE_SEPARATOR\b", "DateSeparator") ' Replace EW_DATE_SEPARATOR
                Output = Regex.Replace(Output, "\bEW_TIME_SEPARATOR\b", "TimeSeparator") ' Replace EW_TIME_SEPARATOR
                ' The closing \b does not match before _ID, because an underscore is a word
                ' character, so this rule leaves EW_DATE_FORMAT_ID for the next line.
                Output = Regex.Replace(Output, "\bEW_DATE_FORMAT\b", "DateFormat") ' Replace EW_DATE_FORMAT
                Output = Regex.Replace(Output, "\bEW_DATE_FORMAT_ID\b", "DateFormatId") ' Replace EW_DATE_FORMAT_ID
                ' Every EW_ name that still has at least one more underscore after the prefix goes
                ' through ConvertConfig. A name with no further underscore after EW_ is left as it
                ' is.
                Output = Regex.Replace(Output, "\bEW_(\w+)_(\w+)\b", cfgEvaluator) ' Replace config settings
                ' The specific ew_ renames must run before the prefix strip at the end of this
                ' branch; otherwise ew_SameStr would become SameStr and not SameString.
                Output = Regex.Replace(Output, "\bew_Env\b", "Environment") ' Replace Environment
                Output = Regex.Replace(Output, "\bew_GetConn\b", "GetConnection") ' Replace GetConnection
                ' A call such as ew_NotEmpty(x) becomes !Empty(x).
                Output = Regex.Replace(Output, "\bew_NotEmpty\b", "!Empty") ' Replace NotEmpty
                Output = Regex.Replace(Output, "\bew_ArrayToJson\b", "ConvertToJson") ' Replace ConvertToJson
                Output = Regex.Replace(Output, "\bew_SameStr\b", "SameString") ' Replace SameString
                Output = Regex.Replace(Output, "\bew_SameInt\b", "SameInteger") ' Replace SameInteger
                Output = Regex.Replace(Output, "\bew_StrToFloat\b", "ConvertToFloatString") ' Replace ConvertToFloatString
                Output = Regex.Replace(Output, "\bew_VarPrint\b", "VarDump") ' Replace VarDump
                Output = Regex.Replace(Output, "\bew_CurrentUserIP\b", "CurrentUserIpAddress") ' Replace CurrentUserIpAddress
                ' This must run before the next rule, or foreach (OrderedDictionary item would
                ' become foreach (Dictionary<string, object> item. Running it first gives foreach
                ' (var item.
                Output = Regex.Replace(Output, "\bforeach\s+\(OrderedDictionary\b", "foreach (var") ' Replace foreach
                ' The optional ref belongs to the match, so ref OrderedDictionary d becomes
                ' Dictionary<string, object> d and the ref is dropped.
                Output = Regex.Replace(Output, "\b(ref\s+)?OrderedDictionary\b", "Dictionary<string, object>") ' Replace OrderedDictionary
                Output = Regex.Replace(Output, "\bnew\s+OrderedDictionary\b", "new Dictionary<string, object>") ' Replace OrderedDictionary
                Output = Regex.Replace(Output, "\bCustomMsg\b", "CustomMessage") ' Replace CustomMsg
                Output = Regex.Replace(Output, ".TableCaption\b", ".Caption") ' Replace TableCaption
                Output = Regex.Replace(Output, ".FldName\b", ".Name") ' Replace FldName
                Output = Regex.Replace(Output, ".FldCaption\b", ".Caption") ' Replace FldCaption
                Output = Regex.Replace(Output, ".FldIsDetailKey\b", ".IsDetailKey") ' Replace FldIsDetailKey
                Output = Regex.Replace(Output, "\bFldErrMsg\b", "ErrorMessage") ' Replace FldErrMsg
                Output = Regex.Replace(Output, "\bObjForm\b", "CurrentForm") ' Replace ObjForm
                Output = Regex.Replace(Output, "\bBreadcrumb\b", "CurrentBreadcrumb") ' Replace Breadcrumb
                Output = Regex.Replace(Output, "\bgsLanguage\b", "CurrentLanguage") ' Replace gsLanguage
                Output = Regex.Replace(Output, "\bgbSkipHeaderFooter\b", "SkipHeaderFooter") ' Replace gbSkipHeaderFooter
                Output = Regex.Replace(Output, "\bgsFormError\b", "FormError") ' Replace gsFormError
                Output = Regex.Replace(Output, "\bgsSearchError\b", "SearchError") ' Replace gsSearchError
                Output = Regex.Replace(Output, "\bgsExport\b", "ExportType") ' Replace gsExport
                Output = Regex.Replace(Output, "\bgsExportFile\b", "ExportFileName") ' Replace gsExportFile
                Output = Regex.Replace(Output, "\bgsCustomExport\b", "CustomExportType") ' Replace gsCustomExport
                Output = Regex.Replace(Output, "\bgsEmailErrDesc\b", "EmailError") ' Replace gsEmailErrDesc
                Output = Regex.Replace(Output, "\bgsDebugMsg\b", "DebugMessage") ' Replace gsDebugMsg
                Output = Regex.Replace(Output, "\bgsToken\b", "CurrentToken") ' Replace gsToken
                Output = Regex.Replace(Output, "\bgTmpImages\b", "TempImages") ' Replace gTmpImages
                Output = Regex.Replace(Output, "\bLoadTxt\b", "LoadText") ' Replace LoadTxt
                Output = Regex.Replace(Output, "\bcListOption\b", "ListOption") ' Replace ListOption
                ' Replace Post/Get
                Output = Regex.Replace(Output, "\bPost(?!\()\b", "_Post")
                Output = Regex.Replace(Output, "\bGet(?!\()\b", "_Get")
                ' This runs last and strips the prefix from any ew_ name that no earlier rule
                ' renamed, so ew_Foo becomes Foo.
                Output = Regex.Replace(Output, "\bew_", "") ' Replace ew_ prefix
            ElseIf sProduct = "ASRX" Then
                ' This branch mirrors ASPX with the EWR_ and ewr_ prefixes. It has no special-case
                ' settings and no Post/Get rule, and the crField rename appears only here.
                Output = Regex.Replace(Output, "\bEWR_(\w+)_(\w+)\b", cfgEvaluator) ' Replace config settings
                Output = Regex.Replace(Output, "\bewr_Env\b", "Environment") ' Replace Environment
                Output = Regex.Replace(Output, "\bewr_GetConn\b", "GetConnection") ' Replace GetConnection
                Output = Regex.Replace(Output, "\bewr_NotEmpty\b", "!Empty") ' Replace NotEmpty
                Output = Regex.Replace(Output, "\bewr_ArrayToJson\b", "ConvertToJson") ' Replace ConvertToJson
                Output = Regex.Replace(Output, "\bewr_SameStr\b", "SameString") ' Replace SameString
                Output = Regex.Replace(Output, "\bewr_SameInt\b", "SameInteger") ' Replace SameInteger
                Output = Regex.Replace(Output, "\bewr_StrToFloat\b", "ConvertToFloatString") ' Replace ConvertToFloatString
                Output = Regex.Replace(Output, "\bewr_VarPrint\b", "VarDump") ' Replace VarDump
                Output = Regex.Replace(Output, "\bewr_CurrentUserIP\b", "CurrentUserIpAddress") ' Replace CurrentUserIpAddress
                Output = Regex.Replace(Output, "\bforeach\s+\(OrderedDictionary\b", "foreach (var") ' Replace foreach
                Output = Regex.Replace(Output, "\b(ref\s+)?OrderedDictionary\b", "Dictionary<string, object>") ' Replace OrderedDictionary
                Output = Regex.Replace(Output, "\bnew\s+OrderedDictionary\b", "new Dictionary<string, object>") ' Replace OrderedDictionary
                Output = Regex.Replace(Output, ".TableCaption\b", ".Caption") ' Replace TableCaption
                Output = Regex.Replace(Output, ".FldName\b", ".Name") ' Replace FldName
                Output = Regex.Replace(Output, ".FldCaption\b", ".Caption") ' Replace FldCaption
                Output = Regex.Replace(Output, "\bFldErrMsg\b", "ErrorMessage") ' Replace FldErrMsg
                Output = Regex.Replace(Output, "\bgsLanguage\b", "CurrentLanguage") ' Replace gsLanguage
                Output = Regex.Replace(Output, "\bgbSkipHeaderFooter\b", "SkipHeaderFooter") ' Replace gbSkipHeaderFooter
                Output = Regex.Replace(Output, "\bgsFormError\b", "FormError") ' Replace gsFormError
                Output = Regex.Replace(Output, "\bgsSearchError\b", "SearchError") ' Replace gsSearchError
                Output = Regex.Replace(Output, "\bgsExport\b", "ExportType") ' Replace gsExport
                Output = Regex.Replace(Output, "\bgsExportFile\b", "ExportFileName") ' Replace gsExportFile
                Output = Regex.Replace(Output, "\bgsCustomExport\b", "CustomExportType") ' Replace gsCustomExport
                Output = Regex.Replace(Output, "\bcrField\b", "ReportField") ' Replace crField
                ' Kept last for the same reason as the ew_ strip in the ASPX branch.
                Output = Regex.Replace(Output, "\bewr_", "") ' Replace ewr_ prefix
            End If
        End If
        Return Output
    End Function

    Private Function ConvertAspNetClientFn(sScript As String, ByVal sProduct As String) As String
        ' Client scripts get no generic prefix strip, so ew_ names not listed here pass through
        ' unchanged. The @ rule has no word anchor, so @ew_Anything becomes @Anything.
        Dim Output As String = sScript
        If Not String.IsNullOrEmpty(Output) Then
            If sProduct = "ASPX" Then
                Output = Regex.Replace(Output, "\bew_ExecuteScalar\b", "ExecuteScalar") ' Replace ew_ExecuteScalar
                Output = Regex.Replace(Output, "\bew_RemoveHtml\b", "RemoveHtml") ' Replace ew_RemoveHtml
                Output = Regex.Replace(Output, "\bew_JsEncode2\b", "JsEncode") ' Replace ew_JsEncode2
                Output = Regex.Replace(Output, "@ew_", "@") ' Replace @ew_
                Output = Regex.Replace(Output, ".TableCaption\b", ".Caption") ' Replace TableCaption
                Output = Regex.Replace(Output, ".FldCaption\b", ".Caption") ' Replace FldCaption
                Output = Regex.Replace(Output, "\bgsLanguage\b", "CurrentLanguage") ' Replace gsLanguage
                Output = Regex.Replace(Output, "\bCustomMsg\b", "CustomMessage") ' Replace CustomMsg
            ElseIf sProduct = "ASRX" Then
                Output = Regex.Replace(Output, "\bewr_ExecuteScalar\b", "ExecuteScalar") ' Replace ewr_ExecuteScalar
                Output = Regex.Replace(Output, "\bewr_JsEncode2\b", "JsEncode") ' Replace ewr_JsEncode2
                Output = Regex.Replace(Output, "@ewr_", "@") ' Replace @ewr_
                Output = Regex.Replace(Output, ".TableCaption\b", ".Caption") ' Replace TableCaption
                Output = Regex.Replace(Output, ".FldCaption\b", ".Caption") ' Replace FldCaption
                Output = Regex.Replace(Output, "\bgsLanguage\b", "CurrentLanguage") ' Replace gsLanguage
            End If
        End If
        Return Output
    End Function

    Private Function ConvertAspNetTemplateFn(sScript As String, ByVal sProduct As String) As String
        ' Template text gets the smallest rule set of the three ASPX/ASRX converters. Null, empty
        ' or unknown-product input is returned as given.
        Dim Output As String = sScript
        If Not String.IsNullOrEmpty(Output) Then
            If sProduct = "ASPX" Then
                Output = Regex.Replace(Output, "@ew_", "@") ' Replace @ew_
                Output = Regex.Replace(Output, ".TableCaption\b", ".Caption") ' Replace TableCaption
                Output = Regex.Replace(Output, ".FldCaption\b", ".Caption") ' Replace FldCaption
                ' Here CustomMsg is renamed only after a dot. The server and client converters
                ' also rename it as a bare word.
                Output = Regex.Replace(Output, ".CustomMsg\b", ".CustomMessage") ' Replace CustomMsg
            ElseIf sProduct = "ASRX" Then
                Output = Regex.Replace(Output, "@ewr_", "@") ' Replace @ewr_
                Output = Regex.Replace(Output, ".TableCaption\b", ".Caption") ' Replace TableCaption
                Output = Regex.Replace(Output, ".FldCaption\b", ".Caption") ' Replace FldCaption
            End If
        End If
        Return Output
    End Function

    ' Convert PHP server-side functions
    Private Function ConvertPhpServerFn(sScript As String, ByVal sProduct As String) As String
        ' Renames PHP or PHR server code, mostly by dropping the upper- and lower-case prefixes.
        ' It is also called through the two evaluator wrappers below for each embedded <?php ?>
        ' block in client script.
        Dim Output As String = sScript
        If Not String.IsNullOrEmpty(Output) Then
            If sProduct = "PHP" Then
                ' This must precede the prefix strip on the next line; otherwise EW_TOKEN would
                ' end up as TOKEN.
                Output = Regex.Replace(Output, "\bEW_TOKEN\b", "ANTIFORGERY_TOKEN") ' Replace EW_TOKEN
                ' Strips only the upper-case prefix, so EW_SOME_SETTING becomes SOME_SETTING. The
                ' next line handles lower-case ew_.
                Output = Regex.Replace(Output, "\bEW_", "") ' Replace EW_ prefix
                Output = Regex.Replace(Output, "\bew_", "") ' Replace ew_ prefix
                Output = Regex.Replace(Output, "\bPage_Terminate\b", "terminate") ' Replace Page_Terminate
            ElseIf sProduct = "PHR" Then
                Output = Regex.Replace(Output, "\bEWR_TOKEN\b", "ANTIFORGERY_TOKEN") ' Replace EWR_TOKEN
                Output = Regex.Replace(Output, "\bEWR_", "") ' Replace EWR_ prefix
                Output = Regex.Replace(Output, "\bewr_", "") ' Replace ewr_ prefix
                ' \b before -> needs a word character right before the arrow, as in $this->TblVar.
                Output = Regex.Replace(Output, "\b->TblVar\b", "->TableVar") ' Replace TblVar
                Output = Regex.Replace(Output, "\b->FldName\b", "->Name") ' Replace FldName
                ' The leading backslash makes PHP resolve DOMDocument from the global namespace.
                Output = Regex.Replace(Output, "\bnew\s+DOMDocument\b", "new \DOMDocument") ' Replace new DOMDocument
                Output = Regex.Replace(Output, "\bPage_Terminate\b", "terminate") ' Replace Page_Terminate
            End If
        End If
        Return Output
    End Function

    Private Function ConvertPhpClientFn(sScript As String, ByVal sProduct As String) As String
        Dim Output As String = sScript
        If Not String.IsNullOrEmpty(Output) Then
            If sProduct = "PHP" Then
                ' Each <?php ... ?> block, tags included, is first run through server conversion
                ' for the same product. This strips its EW_ and ew_ names before the client rules
                ' below can turn them into ew. references. .+? is lazy, so each block ends at its
                ' first ?>. Without RegexOptions.Singleline, . does not cross a line break, so
                ' only blocks on a single line are converted.
                Output = Regex.Replace(Output, "<\?php(.+?)\?>", New MatchEvaluator(AddressOf ConvertPhpMakerServerFn)) ' Convert php code
                ' Keeps the rest of the name as written, so EW_SOME_SETTING becomes
                ' ew.SOME_SETTING.
                Output = Regex.Replace(Output, "\bEW_", "ew.") ' Replace EW_
                Output = Regex.Replace(Output, "\bewLanguage.Phrase", "ew.language.phrase") ' Replace ewLanguage.Phrase
                Output = Regex.Replace(Output, "\bewVars\b", "ew.vars") ' Replace ewVars
                Output = Regex.Replace(Output, "\bOnError\b", "onError") ' Replace OnError
                ' Both MultiPage rules must precede the plain CurrentForm rule, because once
                ' CurrentForm is lowered these patterns no longer match.
                Output = Regex.Replace(Output, "\bCurrentForm.MultiPage.Set\b", "currentForm.multiPage.set") ' Replace CurrentForm.MultiPage.Set
                Output = Regex.Replace(Output, "\bCurrentForm.MultiPage.TogglePage\b", "currentForm.multiPage.togglePage") ' Replace CurrentForm.MultiPage.TogglePage
                Output = Regex.Replace(Output, "\bCurrentPageID\b", "currentPageID") ' Replace CurrentPageID
                Output = Regex.Replace(Output, "\bCurrentForm\b", "currentForm") ' Replace CurrentForm
                Output = Regex.Replace(Output, "\bCurrentSearchForm\b", "currentSearchForm") ' Replace CurrentSearchForm
                Output = Regex.Replace(Output, "\bCurrentAdvancedSearchForm\b", "currentAdvancedSearchForm") ' Replace CurrentAdvancedSearchForm
                ' Every ew_ name still left goes to ConvertEwClientFn, which moves it under ew.
                ' with a lowered first letter.
                Output = Regex.Replace(Output, "\bew_(\w+)", New MatchEvaluator(AddressOf ConvertEwClientFn))
                ' The combined selectors are replaced first, so a pair in either order collapses
                ' to one .social-auth-links a instead of becoming that selector twice.
                Output = Regex.Replace(Output, "\.btn-google,\s*\.btn-facebook\b", ".social-auth-links a") ' Replace .btn-google
                Output = Regex.Replace(Output, "\.btn-facebook,\s*\.btn-google\b", ".social-auth-links a") ' Replace .btn-facebook
                Output = Regex.Replace(Output, "\.btn-google\b", ".social-auth-links a") ' Replace .btn-google
                Output = Regex.Replace(Output, "\.btn-facebook\b", ".social-auth-links a") ' Replace .btn-facebook
            ElseIf sProduct = "PHR" Then
                ' Mirrors the PHP branch for PHR, with the EWR_ and ewr_ prefixes and fewer
                ' renames.
                Output = Regex.Replace(Output, "<\?php(.+?)\?>", New MatchEvaluator(AddressOf ConvertPhpReportMakerServerFn)) ' Convert php code
                Output = Regex.Replace(Output, "\bEWR_", "ew.") ' Replace EWR_
                Output = Regex.Replace(Output, "\bewLanguage.Phrase", "ew.language.phrase") ' Replace ewLanguage.Phrase
                ' The PHR source name ewrVar maps to the same target as ewVars in the PHP branch.
                Output = Regex.Replace(Output, "\bewrVar\b", "ew.vars") ' Replace ewrVar
                Output = Regex.Replace(Output, "\bOnError\b", "onError") ' Replace OnError
                Output = Regex.Replace(Output, "\bCurrentPageID\b", "currentPageID") ' Replace CurrentPageID
                Output = Regex.Replace(Output, "\bCurrentForm\b", "currentForm") ' Replace CurrentForm
                Output = Regex.Replace(Output, "\bewr_(\w+)", New MatchEvaluator(AddressOf ConvertEwrClientFn))
                Output = Regex.Replace(Output, "\.btn-google,\s*\.btn-facebook\b", ".social-auth-links a") ' Replace .btn-google
                Output = Regex.Replace(Output, "\.btn-facebook,\s*\.btn-google\b", ".social-auth-links a") ' Replace .btn-facebook
                Output = Regex.Replace(Output, "\.btn-google\b", ".social-auth-links a") ' Replace .btn-google
                Output = Regex.Replace(Output, "\.btn-facebook\b", ".social-auth-links a") ' Replace .btn-facebook
            End If
        End If
        Return Output
    End Function

    ''' <summary>
    ''' MatchEvaluator wrappers that bind the product code, so the regex callback can reuse the
    ''' string-based server converter on the whole matched block.
    ''' </summary>
    Private Function ConvertPhpMakerServerFn(m As Match) As String
        Return ConvertPhpServerFn(m.ToString(), "PHP")
    End Function

    Private Function ConvertPhpReportMakerServerFn(m As Match) As String
        Return ConvertPhpServerFn(m.ToString(), "PHR")
    End Function

    ''' <summary>
    ''' The pattern matches exactly ew_ plus group 1, so Replace swaps the whole text:
    ''' ew_ShowMessage gives ew.showMessage. Group 1 can contain underscores, and only its very
    ''' first character is lowered, so ew_Foo_Bar gives ew.foo_Bar.
    ''' </summary>
    Private Function ConvertEwClientFn(ByVal m As Match) As String
        Dim sVar = m.Groups(1).Value
        Dim sVar2 = sVar.Substring(0, 1).ToLowerInvariant() & sVar.Substring(1)
        Return m.ToString().Replace("ew_" & sVar, "ew." & sVar2)
    End Function

    ''' <summary>
    ''' Same as ConvertEwClientFn for the ewr_ prefix. The result also lands under ew., so
    ''' ewr_ShowMessage gives ew.showMessage.
    ''' </summary>
    Private Function ConvertEwrClientFn(ByVal m As Match) As String
        Dim sVar = m.Groups(1).Value
        Dim sVar2 = sVar.Substring(0, 1).ToLowerInvariant() & sVar.Substring(1)
        Return m.ToString().Replace("ewr_" & sVar, "ew." & sVar2)
    End Function

    Private Function ConvertPhpTemplateFn(sScript As String, ByVal sProduct As String) As String
        ' For PHP, camel-case CSS class names become hyphenated ones. The trailing \b keeps
        ' ewTable from matching inside ewTableSeparate, so these rules do not depend on their
        ' order. The PHR branch changes nothing.
        Dim Output As String = sScript
        If Not String.IsNullOrEmpty(Output) Then
            If sProduct = "PHP" Then
                Output = Regex.Replace(Output, "\bew_ExecuteScalar\b", "ExecuteScalar") ' Replace ew_ExecuteScalar
                Output = Regex.Replace(Output, "\bewTable\b", "ew-table") ' Replace ewTable
                Output = Regex.Replace(Output, "\bewTableSeparate\b", "ew-table-separate") ' Replace ewTableSeparate
                Output = Regex.Replace(Output, "\bewRow\b", "ew-row") ' Replace ewRow
                Output = Regex.Replace(Output, "\bewCell\b", "ew-cell") ' Replace ewCell
                Output = Regex.Replace(Output, "\bewTableHeader\b", "ew-table-header") ' Replace ewTableHeader
                Output = Regex.Replace(Output, "\bewTableFooter\b", "ew-table-footer") ' Replace ewTableFooter
            ElseIf sProduct = "PHR" Then
            End If
        End If
        Return Output
    End Function

    ''' <summary>
    ''' String.Replace rewrites every occurrence of group 1 within the matched text, not only the
    ''' captured spot. For example, a match [x] with group x returns [ {{{dbvalue x}}} ], padded
    ''' with spaces.
    ''' </summary>
    Private Function ConvertPhpTemplateMacro(ByVal m As Match) As String
        Dim sVar = m.Groups(1).Value
        Return m.ToString().Replace(sVar, " {{{dbvalue " & sVar & "}}} ")
    End Function

    ''' <summary>
    ''' Edits table attributes in place over two full passes of Database and Table children,
    ''' matching element names after ToLower. Only tables whose TblLoaded is 1 are touched. The
    ''' first pass handles version 2, and the second handles versions 3 and 9 table by table.
    ''' </summary>
    Private Sub ProcessMultiPage(ByRef ProjNode As XmlElement)
        Dim ProjChildNode, DatabaseChildNode, TableChildNode As XmlNode
        Dim sTblLoaded, sFldPageIndex, sPageId, sTblMultiPageLabels As String
        Dim bFldPageBreak As Boolean
        Dim sFldPageCaption As String
        Dim arrTblCaptions() As String
        For Each ProjChildNode In ProjNode.ChildNodes
            If ProjChildNode.Name.ToLower = "database" Then ' Database
                For Each DatabaseChildNode In ProjChildNode.ChildNodes
                    If DatabaseChildNode.Name.ToLower = "table" Then ' Table
                        ' <Table TblLoaded="1">
                        sTblLoaded = CType(DatabaseChildNode, XmlElement).GetAttribute("TblLoaded")
                        If sTblLoaded = "1" Then
                            ' Check multi page settings
                            bFldPageBreak = False
                            For Each TableChildNode In DatabaseChildNode.ChildNodes
                                If TableChildNode.Name.ToLower = "field" Then ' Field
                                    '<Field FldLoaded="1" FldPageIndex="1">
                                    sFldPageIndex = CType(TableChildNode, XmlElement).GetAttribute("FldPageIndex")
                                    ' A field with no FldPageIndex yields an empty string, which
                                    ' is neither 1 nor 0, so it also sets the flag. The scan stops
                                    ' at the first such field, and non-field children are ignored.
                                    If sFldPageIndex <> "1" And sFldPageIndex <> "0" Then
                                        bFldPageBreak = True
                                        Exit For
                                    End If
                                End If
                            Next
                            ' Unlike the later version checks, this one has no target-version
                            ' test; it needs the upgrade flags, a source version below 2 and
                            ' target product type 1. The flag is computed for every loaded table
                            ' but read only here.
                            If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 2 And m_TargetPrdType = 1 Then ' Changes in version 2
                                If bFldPageBreak Then ' Add page breaks
                                    CType(DatabaseChildNode, XmlElement).SetAttribute("TblMultiPageAdd", "1")
                                    CType(DatabaseChildNode, XmlElement).SetAttribute("TblMultiPageEdit", "1")
                                    CType(DatabaseChildNode, XmlElement).SetAttribute("TblMultiPageView", "1")
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Next
        ' Get attributes
        For Each ProjChildNode In ProjNode.ChildNodes
            If ProjChildNode.Name.ToLower = "database" Then ' Database
                For Each DatabaseChildNode In ProjChildNode.ChildNodes
                    If DatabaseChildNode.Name.ToLower = "table" Then ' Table
                        ' <Table TblLoaded="1">
                        sTblLoaded = CType(DatabaseChildNode, XmlElement).GetAttribute("TblLoaded")
                        If sTblLoaded = "1" Then

                            ' Within each table the version 3 step runs before the version 9 step,
                            ' so any TblPageCaption attributes written here are visible to the
                            ' reads below.
                            If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 3 And m_TargetIntVer >= 3 And m_TargetPrdType = 1 Then ' Changes in version 3
                                ' <Table TblMultiPageLabels="&quot;Details&quot;=PAGE1,&quot;Details 2&quot;=PAGE1,&quot;Chart&quot;=PAGE2,&quot;Summary&quot;=PAGE2">
                                'Version 2 -> Version 3
                                ' Convert TblMultiPageLabels to TblPageCaption1/TblPageCaption2...
                                sTblMultiPageLabels = CType(DatabaseChildNode, XmlElement).GetAttribute("TblMultiPageLabels")
                                If Not String.IsNullOrEmpty(sTblMultiPageLabels) Then
                                    ' Each non-empty comma item is passed through UnQuote and
                                    ' split on =. The text after the first = becomes the suffix of
                                    ' a TblPageCaption attribute, and the text before it becomes
                                    ' the value. Items without = are skipped, and anything after a
                                    ' second = is ignored.
                                    arrTblCaptions = sTblMultiPageLabels.Split(","c)
                                    For i As Integer = 0 To arrTblCaptions.GetUpperBound(0)
                                        If Not String.IsNullOrEmpty(arrTblCaptions(i)) Then ' &quot;Details&quot;=PAGE1
                                            Dim arrCaptions() As String = UnQuote(arrTblCaptions(i)).Split("="c)
                                            If arrCaptions.GetUpperBound(0) >= 1 Then
                                                sPageId = arrCaptions(1)
                                                sFldPageCaption = arrCaptions(0)
                                                CType(DatabaseChildNode, XmlElement).SetAttribute("TblPageCaption" & sPageId, sFldPageCaption)
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                            ' Collects TblPageCaption1, 2, ... until the first missing or empty
                            ' index, so a gap ends the list. For example, Details and Chart 2 give
                            ' Details|"Chart 2": a caption with a space or a quote is quoted and
                            ' its quotes doubled. TblPageCaptions is written even when it is empty.
                            If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 9 And m_TargetIntVer >= 9 And m_TargetPrdType = 1 Then 'Changes in version 9
                                ' Convert TblPageCaption1/Tbl..2 to TblPageCaptions
                                Dim sCaptions As String = ""
                                Dim i As Integer = 1
                                sFldPageCaption = CType(DatabaseChildNode, XmlElement).GetAttribute("TblPageCaption" & i)
                                While Not String.IsNullOrEmpty(sFldPageCaption)
                                    If sCaptions <> "" Then sCaptions &= "|"
                                    If sFldPageCaption.Contains(" ") Or sFldPageCaption.Contains("""") Then sFldPageCaption = """" & sFldPageCaption.Replace("""", """""") & """" ' Quote
                                    sCaptions &= sFldPageCaption
                                    i += 1
                                    sFldPageCaption = CType(DatabaseChildNode, XmlElement).GetAttribute("TblPageCaption" & i)
                                End While
                                CType(DatabaseChildNode, XmlElement).SetAttribute("TblPageCaptions", sCaptions) ' Add TblPageCaptions
                            End If
                        End If

                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Removes one leading and one trailing double quote only when both are present and the length
    ''' is at least 2; inner doubled quotes are not undone. For example, "A B" with its quotes gives
    ''' A B, while a lone quote, null, or ab with only a closing quote are returned unchanged.
    ''' </summary>
    Private Function UnQuote(ByVal val As String) As String
        If Not String.IsNullOrEmpty(val) AndAlso val.Length > 1 Then
            If val.StartsWith("""") And val.EndsWith("""") Then
                Return val.Substring(1, val.Length - 2)
            Else
                Return val
            End If
        Else
            Return val
        End If
    End Function

    ''' <summary>
    ''' Replaces the single search type with three flags on every Table element. Unlike
    ''' ProcessMultiPage it does not check TblLoaded, and the original TblSrchType attribute is left
    ''' in place.
    ''' </summary>
    Private Sub ProcessTblSrchType(ByRef ProjNode As XmlElement)
        Dim ProjChildNode, DatabaseChildNode As XmlNode
        Dim sTblSrchType As String
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 4 And m_TargetIntVer >= 4 And m_TargetPrdType = 1 Then 'Changes in version 4
            ' Get attributes
            For Each ProjChildNode In ProjNode.ChildNodes
                If ProjChildNode.Name.ToLower = "database" Then ' Database
                    For Each DatabaseChildNode In ProjChildNode.ChildNodes
                        If DatabaseChildNode.Name.ToLower = "table" Then ' Table
                            sTblSrchType = CType(DatabaseChildNode, XmlElement).GetAttribute("TblSrchType") '<Table TblSrchType="BOTH">
                            ' The values ignore case under Option Compare Text. As
                            ' TblSearch/TblBasicSearch/TblExtendedBasicSearch, BASIC sets 0/1/1,
                            ' ADVANCED 1/0/0 and BOTH 1/1/1. Anything else, including a missing
                            ' attribute read as an empty string, sets 0/0/0.
                            If sTblSrchType = "BASIC" Then
                                CType(DatabaseChildNode, XmlElement).SetAttribute("TblSearch", "0")
                                CType(DatabaseChildNode, XmlElement).SetAttribute("TblBasicSearch", "1")
                                CType(DatabaseChildNode, XmlElement).SetAttribute("TblExtendedBasicSearch", "1")
                            ElseIf sTblSrchType = "ADVANCED" Then
                                CType(DatabaseChildNode, XmlElement).SetAttribute("TblSearch", "1")
                                CType(DatabaseChildNode, XmlElement).SetAttribute("TblBasicSearch", "0")
                                CType(DatabaseChildNode, XmlElement).SetAttribute("TblExtendedBasicSearch", "0")
                            ElseIf sTblSrchType = "BOTH" Then
                                CType(DatabaseChildNode, XmlElement).SetAttribute("TblSearch", "1")
                                CType(DatabaseChildNode, XmlElement).SetAttribute("TblBasicSearch", "1")
                                CType(DatabaseChildNode, XmlElement).SetAttribute("TblExtendedBasicSearch", "1")
                            Else
                                CType(DatabaseChildNode, XmlElement).SetAttribute("TblSearch", "0")
                                CType(DatabaseChildNode, XmlElement).SetAttribute("TblBasicSearch", "0")
                                CType(DatabaseChildNode, XmlElement).SetAttribute("TblExtendedBasicSearch", "0")
                            End If
                        End If
                    Next
                End If
            Next
        End If
    End Sub
End Class
End Namespace

' Converts a project XML document from one product and version to another. LoadSourceProduct and
' LoadTargetProduct fill the shared m_Source* and m_Target* fields from the m_ProdVer table and
' the input file. SetupIntVersion then derives product type, language type, internal version and
' the m_AllowUpgrade and m_UpgradeRequired flags, which the field converters read. ConvertNode
' walks database, table and field elements recursively: it applies attribute rules from m_PrpSpec
' filtered by CheckScope and CheckVersion, and it rewrites field dates, HTML tags and upload
' paths. Option Compare Text makes every = and Select Case string comparison in this file
' case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Linq
Imports System.Data.SqlClient
Imports System.Globalization
Imports Microsoft.VisualBasic.VBMath
Imports System.Math

Namespace PelleNoer
Partial Public Class Converter




#Region "Select Tables & Fields"

#Region "Menus & Related Nodes"

    ''' <summary>
    ''' Finds the first Menu whose MenuUrl equals TblName and whose MenuSource is not empty. It
    ''' turns that menu into a plain entry for NewTblName by clearing its external URL, source and
    ''' security. Other matches are left as they are, because SelectSingleNode returns only one
    ''' node.
    ''' </summary>
    Private Sub ResolveMenuItem(ByVal oDoc As XmlDocument, ByVal TblName As String, ByVal NewTblName As String)
        Dim oNode As XmlNode
        oNode = oDoc.SelectSingleNode("/Project/Menu[@MenuUrl='" & TblName & "' and @MenuSource != '']")
        If (Not oNode Is Nothing) Then
            CType(oNode, XmlElement).SetAttribute("MenuText", NewTblName)
            CType(oNode, XmlElement).SetAttribute("MenuUrl", NewTblName)
            CType(oNode, XmlElement).SetAttribute("MenuExtUrl", "")
            CType(oNode, XmlElement).SetAttribute("MenuSource", "")
            CType(oNode, XmlElement).SetAttribute("MenuSecurity", "")
        End If
    End Sub

    ''' <summary>
    ''' Deletes Menu elements that have a non-empty MenuSource. An empty MenuUrl removes all of
    ''' them; otherwise only those whose MenuUrl matches are removed.
    ''' </summary>
    Private Sub CleanMenuItem(ByVal oDoc As XmlDocument, ByVal MenuUrl As String)
        Dim oNode As XmlNode
        Dim oNodes As XmlNodeList
        Dim strFilter As String

        strFilter = "@MenuSource != ''"

        If MenuUrl <> "" Then
            strFilter = strFilter & " and @MenuUrl = '" & MenuUrl & "'"
        End If

        oNodes = oDoc.SelectNodes("/Project/Menu[" & strFilter & "]")
        ' The matches are copied into a list before removal, so deleting nodes does not disturb
        ' the enumeration of the query result.
        For Each oNode In oNodes.Cast(Of XmlNode).ToList()
            oNode.ParentNode.RemoveChild(oNode)
        Next
    End Sub

    ''' <summary>
    ''' Moves extension table entries and custom scripts keyed by the old table name over to the new
    ''' name, so they stay attached after a table rename.
    ''' </summary>
    Private Sub RenameRelatedNodes(ByVal oDoc As XmlDocument, ByVal TblName As String, ByVal NewTblName As String)
        Dim oNode As XmlNode
        Dim oNodes As XmlNodeList

        ' Under Option Compare Text, names that differ only in letter case count as equal, so a
        ' case-only rename does nothing here.
        If TblName = NewTblName Then Exit Sub

        'Rename Proc
        oNodes = oDoc.SelectNodes("/Project/Extension/ExtProject/ExtDatabase/ExtTable[@TblName='" & TblName & "']")
        For Each oNode In oNodes
            CType(oNode, XmlElement).SetAttribute("TblName", NewTblName)
        Next

        'Rename CustomScript
        oNodes = oDoc.SelectNodes("/Project/CustomScript[@ScriptL1Key='" & TblName & "']")
        For Each oNode In oNodes
            CType(oNode, XmlElement).SetAttribute("ScriptL1Key", NewTblName)
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Picks the source product by matching the file extension against m_ProdVer, starting at index
    ''' 1. The loop does not exit on a match, so the last matching entry wins. If nothing matches,
    ''' the m_Source* fields keep their earlier values.
    ''' </summary>
    Private Sub LoadSourceProduct(ByVal sFile As String, ByVal oNode As XmlElement)
        Dim strExt As String

        'Load Source Product from input file
        strExt = System.IO.Path.GetExtension(sFile)

        For intIdx As Integer = 1 To Me.m_ProdVer.GetUpperBound(0)
            With Me.m_ProdVer(intIdx)
                ' GetExtension includes the dot, for example ".abc", so the table's extension is
                ' prefixed with "." before comparing.
                If strExt.ToLower = "." & .ewProdExtension Then
                    m_SourceProduct = .ewProdCode
                    m_SourceName = .ewProdName
                    m_SourceIntName = .ewProdIntName
                    m_SourceLogo = .ewProdLogo
                End If
            End With
        Next

        'Load Source Version from input file
        If oNode.HasAttribute("Version") Then
            Dim arrVer() As String
            Dim strVer As String

            strVer = oNode.GetAttribute("Version")
            ' For example, "12.3.1" gives major 12 and minor 3, and m_SourceVersion becomes
            ' "12.3". A part that fails to parse is set to 0 by TryParse.
            arrVer = strVer.Split(".")

            ' A version with no dot, such as "12", leaves the major, minor and version fields
            ' unchanged.
            If arrVer.GetUpperBound(0) >= 1 Then

                Integer.TryParse(arrVer(0).Trim, m_SourceMjVer)
                Integer.TryParse(arrVer(1).Trim, m_SourceMnVer)

                m_SourceVersion = m_SourceMjVer & "." & m_SourceMnVer
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps each product code to a product type (1, 2 or 5), a language type and an internal
    ''' version, for example ASP 8 → 3, PHP 10 → 6, PHP 24 → 24, ASPX 9 → 4, ASPX 3 → 1. An unlisted
    ''' code leaves that side's fields unchanged. Afterward, m_AllowUpgrade is true when both types
    ''' are equal or both are among 1, 2 and 5. m_UpgradeRequired is true when the target internal
    ''' version is higher or the types differ.
    ''' </summary>
    Private Sub SetupIntVersion()
        'Setup Source Product Type and Language Type
        Select Case m_SourceProduct
            Case "ASP"
                m_SourcePrdType = 1
                m_SourceLangType = 1
                If m_SourceMjVer >= 6 Then
                    m_SourceIntVer = m_SourceMjVer - 5
                Else
                    m_SourceIntVer = 0
                End If
            Case "PHP"
                m_SourcePrdType = 1
                m_SourceLangType = 2
                If m_SourceMjVer >= 24 Then
                    m_SourceIntVer = m_SourceMjVer
                ElseIf m_SourceMjVer >= 5 Then
                    m_SourceIntVer = m_SourceMjVer - 4
                Else
                    m_SourceIntVer = 0
                End If
            Case "ASPX"
                m_SourcePrdType = 1
                m_SourceLangType = 3
                If m_SourceMjVer >= 24 Then
                    m_SourceIntVer = m_SourceMjVer
                ElseIf m_SourceMjVer >= 7 Then
                    m_SourceIntVer = m_SourceMjVer - 5
                ElseIf m_SourceMjVer = 3 Then
                    ' Major version 3 is a special case here. Majors 4 to 6 fall through to 0.
                    m_SourceIntVer = 1
                Else
                    m_SourceIntVer = 0
                End If
            Case "ASR"
                m_SourcePrdType = 2
                m_SourceLangType = 1
                If m_SourceMjVer >= 2 Then
                    m_SourceIntVer = m_SourceMjVer - 1
                Else
                    m_SourceIntVer = 0
                End If
            Case "PHR"
                m_SourcePrdType = 2
                m_SourceLangType = 2
                If m_SourceMjVer >= 2 Then
                    m_SourceIntVer = m_SourceMjVer - 1
                Else
                    m_SourceIntVer = 0
                End If
            Case "ASRX"
                m_SourcePrdType = 2
                m_SourceLangType = 3
                If m_SourceMjVer >= 2 Then
                    m_SourceIntVer = m_SourceMjVer - 1
                Else
                    m_SourceIntVer = 0
                End If
            Case "DBAPP"
                m_SourcePrdType = 5
                m_SourceLangType = 5
                If m_SourceMjVer >= 2 Then
                    m_SourceIntVer = m_SourceMjVer - 1
                Else
                    m_SourceIntVer = 0
                End If
        End Select

        'Setup Target Product Type and Language Type
        Select Case m_TargetProduct
            ' The target side uses the same mapping as the source side, so both sides' internal
            ' versions can be compared directly when the flags are computed.
            Case "ASP"
                m_TargetPrdType = 1
                m_TargetLangType = 1
                If m_TargetMjVer >= 6 Then
                    m_TargetIntVer = m_TargetMjVer - 5
                Else
                    m_TargetIntVer = 0
                End If
            Case "PHP"
                m_TargetPrdType = 1
                m_TargetLangType = 2
                If m_TargetMjVer >= 24 Then
                    m_TargetIntVer = m_TargetMjVer
                ElseIf m_TargetMjVer >= 5 Then
                    m_TargetIntVer = m_TargetMjVer - 4
                Else
                    m_TargetIntVer = 0
                End If
            Case "ASPX"
                m_TargetPrdType = 1
                m_TargetLangType = 3
                If m_TargetMjVer >= 24 Then
                    m_TargetIntVer = m_TargetMjVer
                ElseIf m_TargetMjVer >= 7 Then
                    m_TargetIntVer = m_TargetMjVer - 5
                ElseIf m_TargetMjVer = 3 Then
                    m_TargetIntVer = 1
                Else
                    m_TargetIntVer = 0
                End If
            Case "ASR"
                m_TargetPrdType = 2
                m_TargetLangType = 1
                If m_TargetMjVer >= 2 Then
                    m_TargetIntVer = m_TargetMjVer - 1
                Else
                    m_TargetIntVer = 0
                End If
            Case "PHR"
                m_TargetPrdType = 2
                m_TargetLangType = 2
                If m_TargetMjVer >= 2 Then
                    m_TargetIntVer = m_TargetMjVer - 1
                Else
                    m_TargetIntVer = 0
                End If
            Case "ASRX"
                m_TargetPrdType = 2
                m_TargetLangType = 3
                If m_TargetMjVer >= 2 Then
                    m_TargetIntVer = m_TargetMjVer - 1
                Else
                    m_TargetIntVer = 0
                End If
            Case "DBAPP"
                m_TargetPrdType = 5
                m_TargetLangType = 5
                If m_TargetMjVer >= 2 Then
                    m_TargetIntVer = m_TargetMjVer - 1
                Else
                    m_TargetIntVer = 0
                End If
        End Select

        'Set AllowUpgrade flag
        m_AllowUpgrade = (m_SourcePrdType = m_TargetPrdType) Or ((m_SourcePrdType = 1 Or m_SourcePrdType = 2 Or m_SourcePrdType = 5) And (m_TargetPrdType = 1 Or m_TargetPrdType = 2 Or m_TargetPrdType = 5))

        'True if target version is newer than source version
        m_UpgradeRequired = (m_TargetIntVer > m_SourceIntVer) Or (Not m_SourcePrdType = m_TargetPrdType)
    End Sub

    ''' <summary>
    ''' Looks up the display and internal names for the target product code, case-insensitively. The
    ''' last matching m_ProdVer entry wins, and sTargetProduct is not changed.
    ''' </summary>
    Private Sub LoadTargetProduct(ByRef sTargetProduct As String)

        'Load Target Product
        For intIdx As Integer = 1 To Me.m_ProdVer.GetUpperBound(0)
            With Me.m_ProdVer(intIdx)
                If sTargetProduct.ToLower = .ewProdCode.ToLower Then
                    m_TargetIntName = .ewProdIntName
                    m_TargetName = .ewProdName
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Builds the output path in the temp directory using the target product's extension. For
    ''' example, "C:\p\proj.abc" with extension "xyz" gives the temp path followed by "proj.xyz".
    ''' The first matching entry is used. If none matches, m_OutExt keeps its previous value.
    ''' </summary>
    Private Function LoadTargetFileName(ByRef sFile As String) As String
        Dim intIdx As Integer
        Dim strTmpFile As String = ""
        Dim strTmpDir As String

        For intIdx = 1 To Me.m_ProdVer.GetUpperBound(0)
            With Me.m_ProdVer(intIdx)
                If Me.m_TargetProduct.ToLower = .ewProdCode.ToLower Then
                    m_OutExt = .ewProdExtension
                    Exit For
                End If
            End With
        Next

        strTmpFile = System.IO.Path.GetFileNameWithoutExtension(sFile)
        ' GetTempPath returns a path ending in a directory separator, so plain concatenation
        ' produces a valid file path.
        strTmpDir = System.IO.Path.GetTempPath

        Return strTmpDir & strTmpFile & "." & m_OutExt
    End Function

#Region "Convert Element"

    ''' <summary>
    ''' Applies every m_PrpSpec rule whose level equals the node type and whose scope fits the
    ''' target. A missing attribute is added with the rule's default value. When the override flag
    ''' is set, the current value is replaced by the PropertyOverride result. Every path returns
    ''' True.
    ''' </summary>
    Private Function ConvertAttributes(ByRef oNode As XmlElement, ByVal sNodeType As String) As Boolean
        Dim strOrg As String
        Dim strNew As String
        Dim strAttrib As String
        Dim blnNew As Boolean

        'Browse for matched schema with matched product (extension/version)
        'No scope has been specified - no scope check, load convert value
        'Scope check with target product
        For intIdx As Integer = 1 To m_PrpSpec.GetUpperBound(0)
            With m_PrpSpec(intIdx)
                If .ewPrpLevel.ToLower = sNodeType.ToLower And CheckScope(.ewPrpScope) Then
                    strAttrib = .ewPrpName
                    ' The default is computed for every matching rule, but it is only written when
                    ' the attribute is missing.
                    strNew = LoadValue(m_PrpSpec(intIdx))
                    blnNew = True

                    'Check the existance of the attribute
                    For Each oAttr As XmlAttribute In oNode.Attributes
                        If .ewPrpName.ToLower = oAttr.Name.ToLower Then
                            blnNew = False
                            ' The existing attribute's own spelling is kept, so a case-insensitive
                            ' match is updated in place rather than duplicated.
                            strAttrib = oAttr.Name
                            Exit For
                        End If
                    Next

                    'Add missing attribute with the specified value
                    If blnNew Then
                        strOrg = strNew
                        oNode.SetAttribute(strAttrib, strNew)
                    End If

                    'Convert 
                    If .ewPrpOverride Then
                        ' When the attribute was just added, the override starts from the default
                        ' value written above.
                        strOrg = oNode.GetAttribute(strAttrib)
                        strNew = PropertyOverride(oNode, m_PrpSpec(intIdx), strOrg)
                        oNode.SetAttribute(strAttrib, strNew)
                    End If
                End If
            End With
        Next

        Return True
    End Function

    ''' <summary>
    ''' Called for date-typed fields only. For an ASR target, an invalid format is replaced by
    ''' p_DefaultDateFormat, and FldValidate and FldFmtType are derived from it. For example, a
    ''' default of "6" gives USDATE with "Date/Time". For an XML target, format 9 becomes 12.
    ''' </summary>
    Private Sub ConvertFieldDate(ByRef oNode As XmlElement)
        Dim strDateFmt As String
        Dim strValidate As String
        Dim strFmtType As String

        If m_TargetProduct = "ASR" Then

            strDateFmt = oNode.GetAttribute("FldDtFormat")
            strValidate = oNode.GetAttribute("FldValidate")
            strFmtType = oNode.GetAttribute("FldFmtType")

            If Not ValidDateFormat(strDateFmt) Then
                ' A valid existing format is left as is, together with its validation and format
                ' type, because this whole block is skipped.
                strDateFmt = p_DefaultDateFormat
                oNode.SetAttribute("FldDtFormat", strDateFmt)

                Select Case strDateFmt
                    Case "5", "9"
                        strValidate = "DATE"
                    Case "6", "10"
                        strValidate = "USDATE"
                    Case "7", "11"
                        strValidate = "EURODATE"
                    Case Else
                        strValidate = ""
                End Select

                oNode.SetAttribute("FldValidate", strValidate)
                strFmtType = "Date/Time"
                oNode.SetAttribute("FldFmtType", strFmtType)
            End If

        ElseIf m_TargetProduct = "XML" Then
            strDateFmt = oNode.GetAttribute("FldDtFormat")

            If strDateFmt = "9" Then
                strDateFmt = "12" 'ISO8601:1988
                oNode.SetAttribute("FldDtFormat", strDateFmt)
            End If

        End If
    End Sub
#End Region


#End Region

#Region "Convert Node HTML tags"
    ''' <summary>
    ''' Runs independent upgrade steps, each gated by the shared flags and versions from
    ''' SetupIntVersion. Any exception is swallowed, which can leave the node with only some of its
    ''' changes applied.
    ''' </summary>
    Private Sub ConvertFieldHtmlTag(ByRef oNode As XmlElement)
        Try

            'ASP 1.x --> ASR 2.x
            If m_AllowUpgrade And m_UpgradeRequired And m_SourceIntVer < 2 And m_TargetPrdType = 2 Then

                Dim strFldHtmlTag As String
                Dim strFldFilterDropDown As String

                strFldFilterDropDown = oNode.GetAttribute("FldFilterDropDown")
                If strFldFilterDropDown = "1" Then oNode.SetAttribute("FldHtmlTag", "SELECT")

                ' This read happens after the drop-down rewrite, so a field with FldFilterDropDown
                ' "1" is seen as SELECT at this point.
                strFldHtmlTag = oNode.GetAttribute("FldHtmlTag")
                If strFldHtmlTag = "NO" Then oNode.SetAttribute("FldHtmlTag", "")

                If strFldHtmlTag = "FILE" Then oNode.SetAttribute("FldViewTag", "IMAGE")
            End If

            'ASP 1.x/2.0 --> ASR 3.0
            If m_AllowUpgrade And m_UpgradeRequired And m_SourceIntVer < 3 And m_TargetPrdType = 2 Then

                ' This block also covers internal versions below 2, so the FILE-to-IMAGE step can
                ' run twice, which gives the same result.
                Dim strFldHtmlTag As String

                strFldHtmlTag = oNode.GetAttribute("FldHtmlTag")
                If strFldHtmlTag = "FILE" Then oNode.SetAttribute("FldViewTag", "IMAGE")
            End If

            'ANY --> DBAPP 1.0.9 - Remove DropDown Tables if Child of Select
            If m_UpgradeRequired And m_AllowUpgrade And m_TargetIntVer >= 3 And m_TargetProduct = "DBAPP" Then
                ' Applies only to a DBAPP target with internal version 3 or higher, which means
                ' major version 4 or higher.
                Dim strFldHtmlTag As String
                Dim strFldType As String
                Dim strNativeDataType As String
                Dim strTagValues As String
                Dim strParentSelectTbl As String
                Dim strSuffix As String
                Dim blnCheckboxTrueFalse As Boolean


                strFldHtmlTag = oNode.GetAttribute("FldHtmlTag")

                strFldType = oNode.GetAttribute("FldType")
                strNativeDataType = oNode.GetAttribute("NativeDataType")
                strTagValues = oNode.GetAttribute("FldTagValues")

                'ASR 3.1 #3004 - only allowing text boxes for fields marked as Hidden
                If strFldHtmlTag = "HIDDEN" Then
                    ' The hidden field stays visible as a text box but is excluded from add and
                    ' edit.
                    oNode.SetAttribute("FldHtmlTag", "TEXT")
                    oNode.SetAttribute("FldAdd", "0")
                    oNode.SetAttribute("FldEdit", "0")
                End If

                'ASR 3.1 #3001 - only allowing dropdown list when field is a checkbox and options are ("Y/N"="N/Y"), ("N/Y"="Y/N") (0/1 and 1/0 also allowed as Y/N
                'case-insensitive
                If strFldHtmlTag = "CHECKBOX" Then

                    ' A checkbox stays a checkbox only for FldType 11, or for native type 247 tag
                    ' values forming exactly two opposite Y/N or 1/0 pairs. For example,
                    ' "Y,Yes|N,No|" loses its trailing pipe, splits into "Y,Yes" and "N,No",
                    ' compares Y with N and keeps the checkbox. Anything else becomes a
                    ' multi-select SELECT.
                    blnCheckboxTrueFalse = False

                    If strFldType = "11" Then 'boolean data type
                        blnCheckboxTrueFalse = True
                    End If

                    If strNativeDataType = "247" And Not String.IsNullOrEmpty(strTagValues) Then 'text data type

                        If strTagValues.EndsWith("|") Then
                            ' Without removing the trailing pipe, Split would produce an empty
                            ' third element and the two-pair check would fail.
                            strTagValues = strTagValues.Substring(0, strTagValues.Length() - 1)
                        End If

                        Dim arrValues() As String = strTagValues.Split("|")
                        If arrValues.Length() = 2 Then

                            Dim arrFirst() As String = arrValues(0).Split(",")
                            Dim arrSecond() As String = arrValues(1).Split(",")

                            Dim value1 As String
                            Dim value2 As String

                            If arrFirst.Length() = 2 And arrSecond.Length() = 2 Then

                                value1 = RemoveQuote(arrFirst(0))
                                value2 = RemoveQuote(arrSecond(0))

                                ' Because comparison is case-insensitive, the lower-case
                                ' alternatives match exactly what the upper-case ones do.
                                If (value1 = "Y" And value2 = "N") Or (value1 = "N" And value2 = "Y") Or (value1 = "y" And value2 = "n") Or (value1 = "n" And value2 = "y") Or (value1 = "1" And value2 = "0") Or (value1 = "0" And value2 = "1") Then
                                    blnCheckboxTrueFalse = True
                                End If

                            End If
                        End If
                    End If


                    If blnCheckboxTrueFalse = False Then
                        oNode.SetAttribute("FldHtmlTag", "SELECT")
                        oNode.SetAttribute("FldSelectMultiple", "1")
                    End If


                End If

                ' Checks the four parent-select slots, with suffixes "", "2", "3" and "4". It
                ' clears the table, parent and filter field of each slot that names a table.
                For intParentSelectTblCount As Integer = 1 To 4
                    If intParentSelectTblCount = 1 Then
                        strSuffix = ""
                    Else
                        strSuffix = CStr(intParentSelectTblCount)
                    End If

                    strParentSelectTbl = oNode.GetAttribute("FldParentSelectTbl" & strSuffix)
                    If Not String.IsNullOrEmpty(strParentSelectTbl) Then
                        oNode.SetAttribute("FldParentSelectTbl" & strSuffix, "")
                        oNode.SetAttribute("FldParentSelect" & strSuffix, "")
                        oNode.SetAttribute("FldSelectFilterFld" & strSuffix, "")
                    End If
                Next

            End If

        Catch ex As Exception
            'Ignore
        End Try
    End Sub
#End Region

#Region "Convert Node FldUploadPath"
    ''' <summary>
    ''' For a type 1 target upgraded from internal version below 3, a non-empty upload path is
    ''' wrapped in double quotes. For example, uploads/ becomes "uploads/". Running this again on
    ''' the same node adds another pair of quotes.
    ''' </summary>
    Private Sub ConvertFieldUploadPath(ByRef oNode As XmlElement)
        Try

            If m_AllowUpgrade And m_UpgradeRequired And m_SourceIntVer < 3 And m_TargetPrdType = 1 Then

                Dim strFldUploadPath As String

                strFldUploadPath = oNode.GetAttribute("FldUploadPath")
                If Not String.IsNullOrEmpty(strFldUploadPath) Then oNode.SetAttribute("FldUploadPath", """" & strFldUploadPath & """")
            End If

        Catch ex As Exception
            'Ignore
        End Try
    End Sub
#End Region

#Region "Compare Scope"

    ''' <summary>
    ''' A scope is a comma-separated list of entries in the forms product, product_min or
    ''' product_min_max. The first entry matching the target returns True. For example, "ASP_6_8"
    ''' with target ASP version "7.1" passes because 7.1 ≥ 6 and 8 ≥ 7.1. An empty scope or "all"
    ''' matches everything.
    ''' </summary>
    Private Function CheckScope(ByRef sScope As String) As Boolean
        Dim arrScope As String()
        Dim arrVer() As String
        Dim strVer As String = ""
        Dim dMaxVer As Double
        Dim dMinVer As Double

        'Return True if the scope value is null or specifies All
        If sScope.ToLower = "all" Or sScope = "" Then Return True

        'If scope has been specified, check for match with target product and version
        arrScope = sScope.Split(",")
        For Each strScope As String In arrScope

            'Check if a Version value has been specified
            arrVer = strScope.Split("_")

            If arrVer.GetUpperBound(0) >= 2 Then
                'Check Scope for specified product, version between and including min version and max version
                If Double.TryParse(arrVer(1), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture.NumberFormat, dMinVer) And Double.TryParse(arrVer(2), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture.NumberFormat, dMaxVer) Then
                    strVer = m_TargetVersion
                    If arrVer(0).ToLower = m_TargetProduct.ToLower And CheckVersion(strVer, arrVer(1)) And CheckVersion(arrVer(2), strVer) Then
                        Return True
                    End If
                End If
            ElseIf arrVer.GetUpperBound(0) >= 1 Then
                'Check Scope for specified product, version greater then and including min version
                If Double.TryParse(arrVer(1), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture.NumberFormat, dMinVer) Then
                    strVer = m_TargetVersion
                    If arrVer(0).ToLower = m_TargetProduct.ToLower And CheckVersion(strVer, arrVer(1)) Then
                        Return True
                    End If
                End If
            Else
                'Check if Target Product match specified product and return true if a match found
                If arrVer(0).ToLower = m_TargetProduct.ToLower Then
                    Return True
                End If
            End If

        Next

        'Product and version specified do not match target product and version - return false
        Return False

    End Function

    ''' <summary>
    ''' Returns True when s1 ≥ s2, comparing dot-separated integer parts from left to right. For
    ''' example, "7.1" vs "6" is True, "6" vs "6.0" is True because the extra parts are zero, and
    ''' "6" vs "6.1" is False. A non-integer part makes CInt throw, and the catch leaves the initial
    ''' False.
    ''' </summary>
    Private Function CheckVersion(ByRef s1 As String, ByRef s2 As String) As Boolean
        Dim arrV1() As String
        Dim arrV2() As String


        Dim blnCheck As Boolean = False

        arrV1 = s1.Split(".")
        arrV2 = s2.Split(".")

        Dim intMax As Integer = arrV1.GetUpperBound(0)

        ' Only the common prefix is compared part by part. Any remaining parts are handled below.
        If intMax > arrV2.GetUpperBound(0) Then intMax = arrV2.GetUpperBound(0)

        Try
            'Compare values between the current target version and the min/max version
            For intIdx As Integer = 0 To intMax
                'if product is greater then return true
                If CInt(arrV1(intIdx)) > CInt(arrV2(intIdx)) Then Return True
                'if product is less than return false
                If CInt(arrV1(intIdx)) < CInt(arrV2(intIdx)) Then Return False
            Next

            'If values are equal between versions then compare version length
            'if product target version starts with min/max version then return true
            If arrV1.GetUpperBound(0) >= arrV2.GetUpperBound(0) Then
                blnCheck = True
            Else
                'if rest of min/max version greater than 0 then return false
                'else return true
                For intIdx As Integer = intMax + 1 To arrV2.GetUpperBound(0)
                    If CInt(arrV2(intIdx)) > 0 Then Return False
                Next
                blnCheck = True
            End If
        Catch ex As Exception
        End Try

        Return blnCheck
    End Function

#End Region

#Region "Converting Nodes"

    ''' <summary>
    ''' Recurses through database and table children and converts each field. A table records
    ''' m_CurTable and loads its table and field info before its children are visited. Child
    ''' elements with other names, and non-element nodes, are skipped. A False result from any level
    ''' returns False all the way up.
    ''' </summary>
    Private Function ConvertNode(ByRef oNode As XmlElement) As Boolean
        Dim intFldType As Integer

        For Each oChildNode As XmlNode In oNode.ChildNodes
            ' m_NodeType is a shared field that nested calls overwrite, so it is reassigned for
            ' every child before use.
            m_NodeType = oChildNode.Name.ToLower

            Select Case m_NodeType
                Case "database", "table"
                    If Not ConvertAttributes(CType(oChildNode, XmlElement), m_NodeType) Then GoTo E_Safe
                    If m_NodeType = "table" Then
                        m_CurTable = CType(oChildNode, XmlElement).GetAttribute("TblName")
                        GetTableInfo(CType(oChildNode, XmlElement))
                        GetFieldInfo(CType(oChildNode, XmlElement))
                    End If
                    ' The table's own attributes are converted before its children, so field rules
                    ' see the table already converted.
                    If Not ConvertNode(CType(oChildNode, XmlElement)) Then GoTo E_Safe
                Case "field"
                    m_CurField = CType(oChildNode, XmlElement).GetAttribute("FldName")
                    intFldType = System.Convert.ToInt32(CType(oChildNode, XmlElement).GetAttribute("FldType"))
                    'If source and target are both XML, or both ASR with source before version 2, then convert dates
                    If (m_TargetProduct = "ASR" And m_SourceProduct = "ASR" And m_SourceMjVer < 2) Or (m_TargetProduct = "XML" And m_SourceProduct = "XML") Then
                        ' Only these four type codes are treated as dates for the date conversion.
                        If intFldType = 7 Or intFldType = 133 Or intFldType = 134 Or intFldType = 135 Then
                            ConvertFieldDate(CType(oChildNode, XmlElement))
                        End If
                    End If
                    ConvertFieldHtmlTag(CType(oChildNode, XmlElement))
                    ConvertFieldUploadPath(CType(oChildNode, XmlElement))
                    ' The attribute rules run after the date, tag and upload rewrites, so
                    ' overrides receive the already rewritten values.
                    If Not ConvertAttributes(CType(oChildNode, XmlElement), m_NodeType) Then GoTo E_Safe
            End Select
        Next


        Return True

E_Safe:
        Return False
    End Function

#End Region

    ''' <summary>
    ''' Returns a new GUID as 32 upper-case hex digits with hyphens, wrapped in braces, which is the
    ''' "B" format.
    ''' </summary>
    Private Function NewGuid() As String
        Return System.Guid.NewGuid().ToString("B").ToUpperInvariant()
    End Function


End Class
End Namespace

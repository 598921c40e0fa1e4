' Upgrades a project XML document in place when it is converted from an older source version to a
' newer target version or product. ProcessFieldSettings first rewrites a few project-level
' attributes, then walks the database, table and field elements. For each loaded table and each of
' its fields it applies a series of gated rewrites: attribute renames, server-function
' conversions, date-format mapping, view and edit template JSON changes, and clearing of settings
' a target product does not accept. Every step needs both m_UpgradeRequired and m_AllowUpgrade,
' plus its own version and product test. The project's old default date format, read at the start,
' is carried into each field's date-format mapping, and some steps add or remove CustomScript
' children of the project node. Option Compare Text makes every = and <> string comparison here
' case-insensitive, while List.Contains, EndsWith, StartsWith and Regex keep their own
' case-sensitive rules.
Option Compare Text

Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Security.Cryptography
Imports Newtonsoft.Json.Linq

Namespace PelleNoer
Partial Public Class Converter

    ''' <summary>
    ''' Mutates ProjNode and its descendants directly and returns nothing. The upgrade steps inside
    ''' the field loop run in source order, and several depend on that order: later steps read
    ''' attributes that earlier steps may already have rewritten. Every gate joins its tests with
    ''' And rather than AndAlso, so all operands are evaluated even when the first is False. Each
    ''' test only reads member fields, so the outcome is the same either way.
    ''' </summary>
    Private Sub ProcessFieldSettings(ByRef ProjNode As XmlElement)
        Dim sTblLoaded As String
        Dim sTblName As String
        Dim sFldName As String
        Dim sFldDefault As String
        Dim sFldTagValues As String

        Dim astrTagValues(), astrTagValue() As String
        Dim sTagValue, sTagCaption As String
        Dim ii As Integer
        Dim nFldVirtualLookup As String
        ' Starts empty rather than Nothing so that the later field-level comparisons work on a
        ' string. It only receives the project value when the version 9 gate below is true, and
        ' the field-level date mapping uses exactly the same gate, so that mapping always sees the
        ' project value.
        Dim nPrevAspDatefmt As String = String.Empty
        Dim sRegisterReturnPage As String
        Dim sFldSort As String
        Dim nFldDateTimeFormat As String
        Dim sFldValidate As String
        Dim sFldEditTemplate As String
        Dim sFldViewTemplate As String
        Dim jsonViewTemplate As Object
        Dim viewTemplate As Newtonsoft.Json.Linq.JObject
        Dim sFldTemplateID As String
        Dim elem As XmlElement
        Dim editTemplate As Newtonsoft.Json.Linq.JObject
        Dim webContentFolder As String
        Dim jsonLink As String
        Dim jsonSettingsXmlDoc As XmlDocument
        Dim jsonSettingsXmlListNodes As XmlNodeList
        Dim jsonSettingsXmlNode As XmlNode
        Dim jsonSettingsName As String
        Dim jsonSettingsDefault As String
        Dim newJavaScripts As List(Of String)
        Dim newStyleSheets As List(Of String)
        Dim JavaScripts As String, StyleSheets As String

        ' migrate default date format
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 9 And m_TargetIntVer >= 9 And (m_TargetPrdType = PrdType.ASPNET Or m_TargetPrdType = PrdType.PHP) Then
            ' GetAttribute returns an empty string when the attribute is absent, so a project
            ' without the old setting yields "" here.
            nPrevAspDatefmt = ProjNode.GetAttribute("defaultDateFormat")
            ' XML attribute names are case-sensitive, so defaultDateFormat and DefaultDateFormat
            ' are separate attributes. The old lowercase one must be removed explicitly, or it
            ' would stay beside the new one.
            ProjNode.RemoveAttribute("defaultDateFormat")
            ' The project default is reset to "0" and the separator is cleared. The old value
            ' survives only in nPrevAspDatefmt, for the per-field mapping further down.
            ProjNode.SetAttribute("DefaultDateFormat", "0")
            ProjNode.SetAttribute("DateSeparator", "")
        End If
        ' convert register return page
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 10 And m_TargetIntVer >= 10 And m_TargetProduct = "ASPX" Then
            ' Only the ASPX product takes part in this step, and only on a crossing from below
            ' version 10 to 10 or later.
            sRegisterReturnPage = ProjNode.GetAttribute("RegisterReturnPage")
            If Not String.IsNullOrEmpty(sRegisterReturnPage) Then
                ' ConvertAspNetServerFn receives the stored expression and the target product, and
                ' its result replaces the attribute. Empty values are skipped, so no attribute is
                ' created where none existed.
                sRegisterReturnPage = ConvertAspNetServerFn(sRegisterReturnPage, m_TargetProduct)
                ProjNode.SetAttribute("RegisterReturnPage", sRegisterReturnPage)
            End If
        End If

        ' Nodes are filtered by name before any cast to XmlElement. Comment and text nodes have
        ' names beginning with "#", so they never reach the casts. Thanks to Option Compare Text,
        ' the name test is case-insensitive.
        For Each child0 As XmlNode In ProjNode.ChildNodes
            If child0.Name.ToLower = "database" Then
                For Each child1 As XmlNode In child0.ChildNodes
                    If child1.Name.ToLower = "table" Then
                        sTblLoaded = CType(child1, XmlElement).GetAttribute("TblLoaded")
                        sTblName = CType(child1, XmlElement).GetAttribute("TblName")
                        ' Only tables whose TblLoaded is exactly "1" are upgraded. Every other
                        ' table, and all of its fields, is left untouched.
                        If sTblLoaded = "1" Then
                            If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 10 And m_TargetIntVer >= 10 Then
                                sFldDefault = CType(child1, XmlElement).GetAttribute("TblFilter")
                                ' TblFilter is converted for both ASPX and ASRX, whereas the two
                                ' return-page attributes below are converted for ASPX only.
                                If Not String.IsNullOrEmpty(sFldDefault) And (m_TargetProduct = "ASPX" Or m_TargetProduct = "ASRX") Then
                                    sFldDefault = ConvertAspNetServerFn(sFldDefault, m_TargetProduct)
                                    CType(child1, XmlElement).SetAttribute("TblFilter", sFldDefault)
                                End If
                                sFldDefault = CType(child1, XmlElement).GetAttribute("TblAddReturnPage")
                                If Not String.IsNullOrEmpty(sFldDefault) And m_TargetProduct = "ASPX" Then
                                    sFldDefault = ConvertAspNetServerFn(sFldDefault, m_TargetProduct)
                                    CType(child1, XmlElement).SetAttribute("TblAddReturnPage", sFldDefault)
                                End If
                                sFldDefault = CType(child1, XmlElement).GetAttribute("TblEditReturnPage")
                                If Not String.IsNullOrEmpty(sFldDefault) And m_TargetProduct = "ASPX" Then
                                    sFldDefault = ConvertAspNetServerFn(sFldDefault, m_TargetProduct)
                                    CType(child1, XmlElement).SetAttribute("TblEditReturnPage", sFldDefault)
                                End If
                            End If
                            ' Everything inside this loop works on a single field element, child2.
                            ' sTblName and sFldName identify it when CustomScript elements are
                            ' created or matched.
                            For Each child2 As XmlNode In child1.ChildNodes
                                If child2.Name.ToLower = "field" Then
                                    sFldName = CType(child2, XmlElement).GetAttribute("FldName")
                                    ' There is no target version test here, so this step runs for
                                    ' any ASP.NET target whenever the source is below 3.
                                    ' FldDefault is copied into FldDbDefault and kept as it is.
                                    If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 3 And m_TargetPrdType = PrdType.ASPNET Then
                                        sFldDefault = CType(child2, XmlElement).GetAttribute("FldDefault")
                                        If Not String.IsNullOrEmpty(sFldDefault) Then
                                            CType(child2, XmlElement).SetAttribute("FldDbDefault", sFldDefault)
                                        End If
                                    End If
                                    ' The old single tag-values string becomes numbered pairs. For
                                    ' example, 1,'Yes'|0,'No'| loses its trailing pipe and splits
                                    ' into two entries. These yield FldTagValue0/FldTagCaption0
                                    ' and FldTagValue1/FldTagCaption1, with each part passed
                                    ' through RemoveQuote.
                                    If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 4 And m_TargetIntVer >= 4 And m_TargetPrdType = PrdType.ASPNET Then
                                        sFldTagValues = CType(child2, XmlElement).GetAttribute("FldTagValues")
                                        If Not String.IsNullOrEmpty(sFldTagValues) Then
                                            ' The trailing pipe is dropped first. Otherwise Split
                                            ' would give an empty last entry, which would only be
                                            ' skipped later by the empty-value test.
                                            If sFldTagValues.EndsWith("|") Then
                                                sFldTagValues = sFldTagValues.Substring(0, sFldTagValues.Length - 1)
                                            End If
                                            astrTagValues = sFldTagValues.Split("|")
                                            For ii = 0 To astrTagValues.GetUpperBound(0)
                                                ' Only the text before the first comma becomes the
                                                ' value, and only the text between the first and
                                                ' second comma becomes the caption. Anything after a
                                                ' second comma is not used.
                                                astrTagValue = astrTagValues(ii).Split(",")
                                                sTagValue = RemoveQuote(astrTagValue(0))
                                                If astrTagValue.GetUpperBound(0) >= 1 Then
                                                    sTagCaption = RemoveQuote(astrTagValue(1))
                                                Else
                                                    ' An entry without a comma uses its value as its
                                                    ' caption, so "A" produces value A and caption A.
                                                    sTagCaption = sTagValue
                                                End If
                                                ' The attribute suffix is the entry's position ii,
                                                ' not a count of kept pairs. If an entry is skipped
                                                ' because its value or caption is empty, its index
                                                ' is missing from the numbering.
                                                If Not String.IsNullOrEmpty(sTagValue) And Not String.IsNullOrEmpty(sTagCaption) Then
                                                    CType(child2, XmlElement).SetAttribute("FldTagValue" & ii, sTagValue)
                                                    CType(child2, XmlElement).SetAttribute("FldTagCaption" & ii, sTagCaption)
                                                End If
                                            Next
                                        End If
                                        'fix virtual loookup search bug
                                        nFldVirtualLookup = CType(child2, XmlElement).GetAttribute("FldVirtualLookup")
                                        ' Only a field with FldVirtualLookup equal to "1" gets
                                        ' FldVirtualLookupSearch set. Other fields keep whatever
                                        ' that attribute held.
                                        If nFldVirtualLookup = "1" Then
                                            CType(child2, XmlElement).SetAttribute("FldVirtualLookupSearch", "1")
                                        End If
                                    End If
                                    ' The page qualifier is stripped from the select filter. For
                                    ' example, Id = CurrentPage.X AND Y IN (Page.Z) becomes Id = X
                                    ' AND Y IN (Z). Page. is removed only after "(" or a space, so
                                    ' Page. at the very start of the text stays.
                                    If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 5 And m_TargetIntVer >= 5 And m_TargetProduct = "ASPX" Then
                                        sFldDefault = CType(child2, XmlElement).GetAttribute("FldSelectFilter")
                                        If Not String.IsNullOrEmpty(sFldDefault) Then
                                            sFldDefault = Replace(sFldDefault, "CurrentPage.", "")
                                            sFldDefault = Replace(sFldDefault, "(Page.", "(")
                                            sFldDefault = Replace(sFldDefault, " Page.", " ")
                                            CType(child2, XmlElement).SetAttribute("FldSelectFilter", sFldDefault)
                                        End If
                                    End If
                                    'set default sort order
                                    If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 9 And m_TargetIntVer >= 9 And (m_TargetPrdType = PrdType.ASPNET Or m_TargetPrdType = PrdType.PHP) Then
                                        sFldSort = CType(child2, XmlElement).GetAttribute("FldSort")
                                        If String.IsNullOrEmpty(sFldSort) Then
                                            CType(child2, XmlElement).SetAttribute("FldSort", "1")
                                        End If
                                    End If
                                    'convert datetime format
                                    If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 9 And m_TargetIntVer >= 9 And (m_TargetPrdType = PrdType.ASPNET Or m_TargetPrdType = PrdType.PHP) Then
                                        ' This mapping relies on nPrevAspDatefmt having been
                                        ' filled by the project-level step under the identical
                                        ' gate.
                                        nFldDateTimeFormat = CType(child2, XmlElement).GetAttribute("FldDtFormat")
                                        ' migrate date format
                                        If nFldDateTimeFormat = nPrevAspDatefmt Then   'date format
                                            CType(child2, XmlElement).SetAttribute("FldDtFormat", "0")
                                        ElseIf (nPrevAspDatefmt = "5" And nFldDateTimeFormat = "9") Or (nPrevAspDatefmt = "6" And nFldDateTimeFormat = "10") _
                                        Or (nPrevAspDatefmt = "7" And nFldDateTimeFormat = "11") Or (nPrevAspDatefmt = "12" And nFldDateTimeFormat = "15") _
                                        Or (nPrevAspDatefmt = "13" And nFldDateTimeFormat = "16") Or (nPrevAspDatefmt = "14" And nFldDateTimeFormat = "17") Then
                                            CType(child2, XmlElement).SetAttribute("FldDtFormat", "1")
                                        End If
                                        sFldValidate = CType(child2, XmlElement).GetAttribute("FldValidate")
                                        ' Both legacy date validators are folded into the single
                                        ' DATE validator. The date format has already been mapped
                                        ' above.
                                        If sFldValidate = "USDATE" Or sFldValidate = "EURODATE" Then
                                            CType(child2, XmlElement).SetAttribute("FldValidate", "DATE")
                                        End If
                                    End If
                                    'Convert Legacy Date to new Date
                                    If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 10 And m_TargetIntVer >= 10 And (m_TargetPrdType = PrdType.ASPNET Or m_TargetPrdType = PrdType.PHP) Then
                                        ' If the source is below 9, the block above has already
                                        ' turned USDATE or EURODATE into DATE, so this test fails
                                        ' and FldDtFormat keeps its mapped value. Only a version 9
                                        ' source reaches this block with a legacy validator and
                                        ' has its format forced to "0".
                                        sFldValidate = CType(child2, XmlElement).GetAttribute("FldValidate")
                                        If sFldValidate = "USDATE" Or sFldValidate = "EURODATE" Then
                                            CType(child2, XmlElement).SetAttribute("FldValidate", "DATE")
                                            CType(child2, XmlElement).SetAttribute("FldDtFormat", "0")
                                        End If
                                    End If
                                    ' sFldViewTemplate stays at this value for the version 10 and
                                    ' 11 steps. Later steps re-read the attribute when they need
                                    ' what earlier steps wrote.
                                    sFldViewTemplate = CType(child2, XmlElement).GetAttribute("FldViewTemplate")
                                    If Not String.IsNullOrEmpty(sFldViewTemplate) Then
                                        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 10 And m_TargetIntVer >= 10 And (m_TargetPrdType = PrdType.ASPNET Or m_TargetPrdType = PrdType.PHP) Then  'convert old viewtemplate to new format
                                            ' A successful parse leaves the attribute unchanged.
                                            ' Only text that is not a JSON object takes the Catch
                                            ' path.
                                            Try
                                                jsonViewTemplate = Newtonsoft.Json.Linq.JObject.Parse(sFldViewTemplate)
                                            Catch jex As Exception
                                                ' Not json
                                                CType(child2, XmlElement).SetAttribute("FldViewTemplate", "{}")
                                                elem = currentXmlDoc.CreateElement("CustomScript")
                                                SaveAttribute(elem, "ScriptType", "Template")
                                                SaveAttribute(elem, "ScriptCodeType", "Field")
                                                SaveAttribute(elem, "ScriptName", "ViewTemplate")
                                                SaveAttribute(elem, "ScriptCtrlID", "")
                                                SaveAttribute(elem, "ScriptL1Key", sTblName)
                                                SaveAttribute(elem, "ScriptL2Key", sFldName)
                                                SaveCData(elem, sFldViewTemplate)
                                                ' The new element is appended at the end of the
                                                ' project node's children. The outer loop may
                                                ' therefore reach it, but skips it because its name
                                                ' is not database.
                                                ProjNode.AppendChild(elem)
                                            End Try
                                        End If
                                        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 11 And m_TargetIntVer >= 11 And (m_TargetPrdType = PrdType.ASPNET Or m_TargetPrdType = PrdType.PHP) Then
                                            ' When GoogleMaps template is used in viewTemplate reset the apikey to blank
                                            Try
                                                ' This block parses sFldViewTemplate as read above;
                                                ' the version 14 block below parses the attribute,
                                                ' so it keeps what this block wrote.
                                                viewTemplate = Newtonsoft.Json.Linq.JObject.Parse(sFldViewTemplate)
                                                ' Reading Item on a missing key gives Nothing, so
                                                ' calling ToString on it throws. The empty Catch
                                                ' then leaves the field unchanged. AndAlso ensures
                                                ' apikey is read only after the id matches.
                                                If viewTemplate.Item("id").ToString = "GoogleMaps" AndAlso viewTemplate.Item("apikey").ToString = "YOUR_GOOGLE_MAPS_API_KEY" Then
                                                    viewTemplate.Item("apikey") = ""
                                                    ' ToString(0) passes Formatting.None, so the JSON is
                                                    ' written back on one line without indentation. The
                                                    ' other rewrites below do the same.
                                                    CType(child2, XmlElement).SetAttribute("FldViewTemplate", viewTemplate.ToString(0))
                                                End If
                                            Catch ex As Exception

                                            End Try
                                        End If
                                        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 14 And m_TargetIntVer >= 14 And m_TargetPrdType = PrdType.ASPNET Then ' Convert old template ID 
                                            Try
                                                viewTemplate = Newtonsoft.Json.Linq.JObject.Parse(CType(child2, XmlElement).GetAttribute("FldViewTemplate"))
                                                sFldTemplateID = viewTemplate.Item("id").ToString
                                                ' The id test ignores case, so custom and CUSTOM are
                                                ' also left alone. An empty id is skipped as well.
                                                If Not String.IsNullOrEmpty(sFldTemplateID) AndAlso Not sFldTemplateID.Equals("Custom", StringComparison.OrdinalIgnoreCase) Then
                                                    ' The new id is "@", a product prefix chosen by
                                                    ' m_TargetProduct, a slash, and the old id in
                                                    ' lowercase. For example, Chart becomes
                                                    ' @prefix/chart. ASPX gets the first prefix and any
                                                    ' other target product gets the second. The name is
                                                    ' then set to the same value.
                                                    viewTemplate.Item("id") = "@" & If(m_TargetProduct = "ASPX", "aspnetmaker", "phpmaker") & "/" & viewTemplate.Item("id").ToString.ToLowerInvariant
                                                    viewTemplate.Item("name") = viewTemplate.Item("id")
                                                    CType(child2, XmlElement).SetAttribute("FldViewTemplate", viewTemplate.ToString(0))
                                                End If
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    End If
                                    If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 10 And m_TargetIntVer >= 10 And m_TargetProduct = "ASPX" Then
                                        sFldDefault = CType(child2, XmlElement).GetAttribute("FldDefault")
                                        If Not String.IsNullOrEmpty(sFldDefault) Then
                                            sFldDefault = ConvertAspNetServerFn(sFldDefault, m_TargetProduct)
                                            CType(child2, XmlElement).SetAttribute("FldDefault", sFldDefault)
                                        End If
                                        sFldDefault = CType(child2, XmlElement).GetAttribute("FldSearchDefault")
                                        If Not String.IsNullOrEmpty(sFldDefault) Then
                                            sFldDefault = ConvertAspNetServerFn(sFldDefault, m_TargetProduct)
                                            CType(child2, XmlElement).SetAttribute("FldSearchDefault", sFldDefault)
                                        End If
                                        sFldDefault = CType(child2, XmlElement).GetAttribute("FldSearchDefault2")
                                        If Not String.IsNullOrEmpty(sFldDefault) Then
                                            sFldDefault = ConvertAspNetServerFn(sFldDefault, m_TargetProduct)
                                            CType(child2, XmlElement).SetAttribute("FldSearchDefault2", sFldDefault)
                                        End If
                                        sFldDefault = CType(child2, XmlElement).GetAttribute("FldAutoUpdateValue")
                                        If Not String.IsNullOrEmpty(sFldDefault) Then
                                            sFldDefault = ConvertAspNetServerFn(sFldDefault, m_TargetProduct)
                                            CType(child2, XmlElement).SetAttribute("FldAutoUpdateValue", sFldDefault)
                                        End If
                                        sFldDefault = CType(child2, XmlElement).GetAttribute("FldSelectFilter")
                                        If Not String.IsNullOrEmpty(sFldDefault) Then
                                            sFldDefault = ConvertAspNetServerFn(sFldDefault, m_TargetProduct)
                                            CType(child2, XmlElement).SetAttribute("FldSelectFilter", sFldDefault)
                                        End If
                                    End If
                                    If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 11 And m_TargetIntVer >= 11 And m_TargetProduct = "PHP" Then
                                        sFldDefault = CType(child2, XmlElement).GetAttribute("FldDefault")
                                        If Not String.IsNullOrEmpty(sFldDefault) Then
                                            sFldDefault = ConvertPhpServerFn(sFldDefault, m_TargetProduct)
                                            CType(child2, XmlElement).SetAttribute("FldDefault", sFldDefault)
                                        End If
                                        sFldDefault = CType(child2, XmlElement).GetAttribute("FldSearchDefault")
                                        If Not String.IsNullOrEmpty(sFldDefault) Then
                                            sFldDefault = ConvertPhpServerFn(sFldDefault, m_TargetProduct)
                                            CType(child2, XmlElement).SetAttribute("FldSearchDefault", sFldDefault)
                                        End If
                                        sFldDefault = CType(child2, XmlElement).GetAttribute("FldSearchDefault2")
                                        If Not String.IsNullOrEmpty(sFldDefault) Then
                                            sFldDefault = ConvertPhpServerFn(sFldDefault, m_TargetProduct)
                                            CType(child2, XmlElement).SetAttribute("FldSearchDefault2", sFldDefault)
                                        End If
                                        sFldDefault = CType(child2, XmlElement).GetAttribute("FldAutoUpdateValue")
                                        If Not String.IsNullOrEmpty(sFldDefault) Then
                                            sFldDefault = ConvertPhpServerFn(sFldDefault, m_TargetProduct)
                                            CType(child2, XmlElement).SetAttribute("FldAutoUpdateValue", sFldDefault)
                                        End If
                                        sFldDefault = CType(child2, XmlElement).GetAttribute("FldSelectFilter")
                                        If Not String.IsNullOrEmpty(sFldDefault) Then
                                            sFldDefault = ConvertPhpServerFn(sFldDefault, m_TargetProduct)
                                            CType(child2, XmlElement).SetAttribute("FldSelectFilter", sFldDefault)
                                        End If
                                    End If
                                    ' Convert EditTemplate - Move ColorPicker and MultiLingual to Dist, Set templateId and Name ('@phpmaker/xxx' or '@aspnetmaker/xxx'), remove from JavaScripts and StyleSheets, remove CustomScripts
                                    If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 14 And m_TargetIntVer >= 14 And m_TargetPrdType = PrdType.ASPNET Then
                                        sFldEditTemplate = CType(child2, XmlElement).GetAttribute("FldEditTemplate")
                                        If Not String.IsNullOrEmpty(sFldEditTemplate) Then
                                            ' Any exception in this block abandons the rest of it
                                            ' for this field: a parse failure, a missing id, or a
                                            ' failure to load the settings file. Changes made
                                            ' before the exception stay in place.
                                            Try
                                                Dim templateName As String = "colorpicker"
                                                editTemplate = Newtonsoft.Json.Linq.JObject.Parse(sFldEditTemplate)
                                                ' With Option Compare Text this matches ColorPicker
                                                ' as well as colorpicker. Edit templates with any
                                                ' other id get no rewrite in this block.
                                                If editTemplate.Item("id").ToString = templateName Then ' Copy ColorPicker folder to "Dist" folder
                                                    ' Retrieve the 'ExtensionsFolder' from the 'Extensions' key.
                                                    webContentFolder = LoadRegValue("HKCU", "Software\" & p_prodname & "\" & p_ver & "\Extensions", "ExtensionsFolder")
                                                    ' The path is the folder, then a colorpicker
                                                    ' subfolder, then colorpicker.xml. If the file does
                                                    ' not exist, the default-copying step is skipped,
                                                    ' but the id rewrite below still happens.
                                                    jsonLink = Path.Combine(webContentFolder, templateName, templateName & ".xml")
                                                    If File.Exists(jsonLink) Then
                                                        jsonSettingsXmlDoc = New XmlDocument
                                                        jsonSettingsXmlDoc.Load(jsonLink)
                                                        ' The XPath is relative to the root element, so it
                                                        ' selects Attribute elements under Project children
                                                        ' of the root, in document order.
                                                        jsonSettingsXmlListNodes = jsonSettingsXmlDoc.DocumentElement.SelectNodes("Project/Attribute")
                                                        For Each jsonSettingsXmlNode In jsonSettingsXmlListNodes
                                                            jsonSettingsName = CType(jsonSettingsXmlNode, XmlElement).GetAttribute("name")
                                                            jsonSettingsDefault = CType(jsonSettingsXmlNode, XmlElement).GetAttribute("default")
                                                            ' Each attribute with a non-empty name and default
                                                            ' forces that default into the template JSON. An
                                                            ' existing key is overwritten and a missing key is
                                                            ' added. The value is always stored as a JSON
                                                            ' string, even when it looks numeric.
                                                            If Not String.IsNullOrEmpty(jsonSettingsName) And Not String.IsNullOrEmpty(jsonSettingsDefault) Then
                                                                If editTemplate.ContainsKey(jsonSettingsName) Then
                                                                    editTemplate.Item(jsonSettingsName) = jsonSettingsDefault
                                                                Else
                                                                    editTemplate.Add(jsonSettingsName, jsonSettingsDefault)
                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                    ' The id is built as in the view template step:
                                                    ' product prefix, slash, and the lowercased old id.
                                                    ' Name mirrors id, and the result is written back in
                                                    ' compact form.
                                                    editTemplate.Item("id") = "@" & If(m_TargetProduct = "ASPX", "aspnetmaker", "phpmaker") & "/" & editTemplate.Item("id").ToString.ToLowerInvariant
                                                    editTemplate.Item("name") = editTemplate.Item("id")
                                                    CType(child2, XmlElement).SetAttribute("FldEditTemplate", editTemplate.ToString(0)) 'save new value

                                                    ' Remove JavaScript - ColorPicker & MultiLingual
                                                    JavaScripts = ProjNode.GetAttribute("JavaScripts") '"~Content/Dist/ace/ace.js|~/Content/Dist/tinymce/tinymce.min.js|~/Content//Dist/colorpicker/colorpicker.js"
                                                    If Not String.IsNullOrEmpty(JavaScripts) Then
                                                        ' Each pipe-separated entry ending in
                                                        ' /colorpicker/colorpicker.js is dropped and the
                                                        ' rest are joined again in their original order. For
                                                        ' example, a.js|x/colorpicker/colorpicker.js becomes
                                                        ' a.js. EndsWith here is case-sensitive.
                                                        newJavaScripts = JavaScripts.Split("|").ToList
                                                        newJavaScripts = newJavaScripts.Where(Function(script) Not script.EndsWith("/" & templateName & "/" & templateName & ".js")).ToList
                                                        ProjNode.SetAttribute("JavaScripts", String.Join("|", newJavaScripts.ToArray()))
                                                    End If

                                                    ' Remove StyleSheets - ColorPicker & MultiLingual
                                                    StyleSheets = ProjNode.GetAttribute("StyleSheets") '"~Content/Dist/colorpicker/colorpicker.css"
                                                    If Not String.IsNullOrEmpty(StyleSheets) Then
                                                        ' The stylesheet list is filtered the same way,
                                                        ' keyed on the /colorpicker/colorpicker.css suffix.
                                                        newStyleSheets = StyleSheets.Split("|").ToList
                                                        newStyleSheets = newStyleSheets.Where(Function(stylesheet) Not stylesheet.EndsWith("/" & templateName & "/" & templateName & ".css")).ToList
                                                        ProjNode.SetAttribute("StyleSheets", String.Join("|", newStyleSheets.ToArray()))
                                                    End If

                                                    ' Remove the field's EditTemplate custom scripts
                                                    Dim customScriptElements As XmlNodeList = ProjNode.SelectNodes("CustomScript")
                                                    For Each customScriptElement As XmlNode In customScriptElements
                                                        Dim scriptType As String = CType(customScriptElement, XmlElement).GetAttribute("ScriptType")
                                                        Dim scriptCodeType As String = CType(customScriptElement, XmlElement).GetAttribute("ScriptCodeType")
                                                        Dim scriptName As String = CType(customScriptElement, XmlElement).GetAttribute("ScriptName")
                                                        Dim scriptL1Key As String = CType(customScriptElement, XmlElement).GetAttribute("ScriptL1Key")
                                                        Dim scriptL2Key As String = CType(customScriptElement, XmlElement).GetAttribute("ScriptL2Key")
                                                        ' A script is removed only if all five keys match
                                                        ' this field's edit template entry. Because of
                                                        ' Option Compare Text, these comparisons ignore
                                                        ' case.
                                                        If scriptType = "Template" And scriptCodeType = "Field" And scriptName = "EditTemplate" And scriptL1Key = sTblName And scriptL2Key = sFldName Then
                                                            ProjNode.RemoveChild(customScriptElement)
                                                        End If
                                                    Next
                                                End If
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    End If
                                    ' This step runs only when the target is exactly 25, not
                                    ' later. The null-conditional chain yields Nothing when name
                                    ' is missing, and If treats that as False.
                                    If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 25 And m_TargetIntVer = 25 And m_TargetPrdType = PrdType.ASPNET Then
                                        sFldViewTemplate = CType(child2, XmlElement).GetAttribute("FldViewTemplate")
                                        If Not String.IsNullOrEmpty(sFldViewTemplate) Then
                                            Try
                                                Dim viewTemplateJson As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(sFldViewTemplate)
                                                Dim templateName = "/leaflet"
                                                If viewTemplateJson("name")?.ToString().EndsWith(templateName) Then
                                                    ' Replace puts the year before every occurrence of
                                                    ' /leaflet. For example, @abc/leaflet becomes
                                                    ' @abc2025/leaflet. The name is then set to the same
                                                    ' value.
                                                    viewTemplateJson("id") = viewTemplateJson("name")?.ToString().Replace(templateName, "2025" & templateName)
                                                    viewTemplateJson("name") = viewTemplateJson("id")
                                                    CType(child2, XmlElement).SetAttribute("FldViewTemplate", viewTemplateJson.ToString(0))
                                                End If
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    End If
                                    ' Convert alignment and validation settings
                                    If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 26 And m_TargetIntVer >= 26 And m_TargetProduct = "PHP" Then
                                        Dim sFldAlign As String = CType(child2, XmlElement).GetAttribute("FldAlign")
                                        ' Only left and right map to start and end. Every other
                                        ' value, including center or an empty value, becomes an
                                        ' empty string. The attribute is always written, even if
                                        ' the field never had it.
                                        If sFldAlign = "left" Then
                                            sFldAlign = "start"
                                        ElseIf sFldAlign = "right" Then
                                            sFldAlign = "end"
                                        Else
                                            sFldAlign = ""
                                        End If
                                        CType(child2, XmlElement).SetAttribute("FldAlign", sFldAlign)
                                        Dim sFldType As String = CType(child2, XmlElement).GetAttribute("FldType")
                                        Dim sFldTypeName As String = CType(child2, XmlElement).GetAttribute("FldTypeName")
                                        ' FldValidate and the server arguments are read before any
                                        ' change, so the assert handling below uses the original
                                        ' values.
                                        Dim sValidate As String = CType(child2, XmlElement).GetAttribute("FldValidate")
                                        Dim sServerValidateArgs As String = CType(child2, XmlElement).GetAttribute("FldServerValidateArgs")
                                        ' The quotes are part of the compared text. Only arguments
                                        ' that are exactly a quoted /^[10]+$/ pattern, on an
                                        ' enum-typed field, clear both validation attributes.
                                        If (sFldType = "11" Or sFldTypeName = "enum") And sServerValidateArgs = """/^[10]+$/""" Then
                                            CType(child2, XmlElement).SetAttribute("FldValidate", "")
                                            CType(child2, XmlElement).SetAttribute("FldServerValidateArgs", "")
                                        End If
                                        If sValidate = "ASSERT" Then
                                            ' Arguments wrapped in square brackets map to
                                            ' Assert\All, and the arguments are kept as they are.
                                            If Regex.IsMatch(sServerValidateArgs, "^\[[\s\S]+\]$") Then
                                                CType(child2, XmlElement).SetAttribute("FldValidate", "Assert\All")
                                            Else
                                                ' The pattern captures a class path starting with
                                                ' Assert\ and the text inside its parentheses. For
                                                ' example, Assert\Length(5, 10) gives the validator
                                                ' Assert\Length and the arguments 5, 10. The match
                                                ' is unanchored and case-sensitive, and if nothing
                                                ' matches, both attributes stay unchanged.
                                                Dim assertMatch As Match = Regex.Match(sServerValidateArgs, "(Assert\\[\s\S]+)\(([\s\S]+)\)")
                                                If assertMatch.Success Then
                                                    CType(child2, XmlElement).SetAttribute("FldValidate", assertMatch.Groups(1).Value)
                                                    CType(child2, XmlElement).SetAttribute("FldServerValidateArgs", assertMatch.Groups(2).Value)
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' This step runs only when the target is exactly 26. Unlike
                                    ' the version 25 step, it discards the old prefix and sets a
                                    ' fixed id: PHP gets one product prefix and every other
                                    ' product the other, each followed by /leaflet.
                                    If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 26 And m_TargetIntVer = 26 And m_TargetPrdType = PrdType.ASPNET Then
                                        sFldViewTemplate = CType(child2, XmlElement).GetAttribute("FldViewTemplate")
                                        If Not String.IsNullOrEmpty(sFldViewTemplate) Then
                                            Try
                                                Dim viewTemplateJson As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(sFldViewTemplate)
                                                Dim templateName = "/leaflet"
                                                If viewTemplateJson("name")?.ToString().EndsWith(templateName) Then
                                                    templateName = IIf(m_TargetProduct = "PHP", "@phpmaker2026", "@aspnetmaker2026") & templateName
                                                    viewTemplateJson("id") = templateName
                                                    viewTemplateJson("name") = viewTemplateJson("id")
                                                    CType(child2, XmlElement).SetAttribute("FldViewTemplate", viewTemplateJson.ToString(0))
                                                End If
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    End If
                                    'ASPNET Timestamp to DBAPP
                                    If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 2 And m_TargetIntVer >= 2 And m_TargetProduct = "DBAPP" Then
                                        ' For these upgrades the sort flag is forced off and the
                                        ' select filter is cleared, whatever they held before.
                                        CType(child2, XmlElement).SetAttribute("FldSort", "0")
                                        CType(child2, XmlElement).SetAttribute("FldSelectFilter", "")
                                    End If
                                    'ASPNET to DBAPP
                                    If m_UpgradeRequired And m_AllowUpgrade And m_TargetIntVer >= 3 And m_TargetProduct = "DBAPP" Then
                                        CType(child2, XmlElement).SetAttribute("FldOptionTemplate", "")
                                        If m_SourceProduct <> "PHP" Then
                                            ' A PHP source keeps its date format and link field.
                                            ' Any other source has them reset.
                                            CType(child2, XmlElement).SetAttribute("FldDtFormat", "0")
                                        End If
                                        sFldDefault = CType(child2, XmlElement).GetAttribute("FldStrFunc")
                                        If Not String.IsNullOrEmpty(sFldDefault) Then
                                            ' Upper- and lower-case string functions from either
                                            ' source language become pipe names. Any other
                                            ' function leaves FldPipe unchanged.
                                            If sFldDefault = "strtoupper" Or sFldDefault = ".ToUpper()" Then
                                                CType(child2, XmlElement).SetAttribute("FldPipe", "uppercase")
                                            ElseIf sFldDefault = "strtolower" Or sFldDefault = ".ToLower()" Then
                                                CType(child2, XmlElement).SetAttribute("FldPipe", "lowercase")
                                            End If
                                        End If
                                        CType(child2, XmlElement).SetAttribute("FldViewCustomAttributes", "")
                                        CType(child2, XmlElement).SetAttribute("FldTagACustomAttributes", "")
                                        CType(child2, XmlElement).SetAttribute("FldEditCustomAttributes", "")
                                        If m_SourceProduct <> "PHP" Then
                                            CType(child2, XmlElement).SetAttribute("FldHrefFld", "")
                                        End If
                                        CType(child2, XmlElement).SetAttribute("FldTagAPrefix", "")
                                        CType(child2, XmlElement).SetAttribute("FldTagASuffix", "")
                                        sFldDefault = CType(child2, XmlElement).GetAttribute("FldTagATarget")
                                        ' List.Contains is case-sensitive and is not affected by
                                        ' Option Compare Text. A non-empty target that is not
                                        ' exactly one of these values, _BLANK for example, is
                                        ' cleared.
                                        Dim TagATargetAllowValues As New List(Of String) From {"_target", "_self", "_blank", "system"}
                                        If Not String.IsNullOrEmpty(sFldDefault) AndAlso Not TagATargetAllowValues.Contains(sFldDefault) Then
                                            CType(child2, XmlElement).SetAttribute("FldTagATarget", "")
                                        End If
                                        sFldDefault = CType(child2, XmlElement).GetAttribute("FldAutoUpdateValue")
                                        Dim AutoUpdateValueAllowValues As New List(Of String) From {"CurrentUserName()", "CurrentUserID()", "CurrentParentUserID()", "CurrentUserLevel()", "CurrentUserIP()", "CurrentDate()", "CurrentTime()", "CurrentDateTime()"}
                                        ' An auto-update value is kept only if it is exactly one
                                        ' of the listed calls or begins with date(. Any other
                                        ' non-empty value is cleared.
                                        If Not String.IsNullOrEmpty(sFldDefault) AndAlso Not AutoUpdateValueAllowValues.Contains(sFldDefault) AndAlso Not sFldDefault.StartsWith("date(") Then
                                            CType(child2, XmlElement).SetAttribute("FldAutoUpdateValue", "")
                                        End If
                                        sFldDefault = CType(child2, XmlElement).GetAttribute("FldDefault")
                                        ' A default is kept only if IsNumeric accepts it or it is
                                        ' wrapped in matching double or single quotes. For
                                        ' example, 0 and 'abc' are kept, while Now() is cleared.
                                        If Not String.IsNullOrEmpty(sFldDefault) AndAlso Not IsNumeric(sFldDefault) AndAlso Not ((sFldDefault.StartsWith("""") And sFldDefault.EndsWith("""")) Or (sFldDefault.StartsWith("'") And sFldDefault.EndsWith("'"))) Then
                                            ' not quoted, remove default
                                            CType(child2, XmlElement).SetAttribute("FldDefault", "")
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            End If
        Next
    End Sub
End Class
End Namespace

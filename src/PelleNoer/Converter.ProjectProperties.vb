' Reads, writes and upgrades the settings of a project held as an XmlElement. Properties live
' either as attributes on that element or as a JSON array of AGProperty objects in the CDATA text
' of a Properties child. The property helpers check the attribute first and rewrite the whole JSON
' text after every change. ConvertBootstrap3 renames stylesheet variables in a string. The Process
' routines walk the Database, Table and Field children, act only on tables whose TblLoaded is 1,
' and run each block only when the upgrade flags and the source and target version fields of the
' class meet its condition. Option Compare Text makes every = string comparison here
' case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Xml
Imports Newtonsoft.Json

Namespace PelleNoer
Partial Public Class Converter

    ''' <summary>
    ''' Returns True when Name is an attribute of the project or the Id of an entry in any child
    ''' named properties in any letter case. The search stops at the first match.
    ''' </summary>
    Private Function ProjectHasProperty(ByRef ProjNode As XmlElement, ByVal Name As String) As Boolean
        If ProjNode.HasAttribute(Name) Then
            Return True
        End If
        For Each Node As XmlNode In ProjNode.ChildNodes
            If Node.Name.ToLower = "properties" Then
                ' The first child must be a CDATA section. Another node type makes CType throw
                ' InvalidCastException, and an empty element leaves Nothing, so reading Data
                ' fails.
                Dim jsonText As String = CType(Node.FirstChild, XmlCDataSection).Data
                Dim propertyList As List(Of AGProperty) = JsonConvert.DeserializeObject(Of List(Of AGProperty))(jsonText)
                Dim p As AGProperty = propertyList.Find(Function(x)
                                                            ' Under Option Compare Text this match ignores case,
                                                            ' so a Name of themecolor finds an entry with Id
                                                            ' ThemeColor.
                                                            Return (x.Id = Name)
                                                        End Function)
                If p IsNot Nothing Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Only touches the JSON list, never an attribute of the same name. It removes the first
    ''' matching entry and stops. If no entry matches, every CDATA text is left exactly as it was.
    ''' </summary>
    Private Sub RemoveProjectProperty(ByRef ProjNode As XmlElement, ByVal Name As String)
        For Each Node As XmlNode In ProjNode.ChildNodes
            If Node.Name.ToLower = "properties" Then
                Dim jsonText As String = CType(Node.FirstChild, XmlCDataSection).Data
                Dim propertyList As List(Of AGProperty) = JsonConvert.DeserializeObject(Of List(Of AGProperty))(jsonText)
                Dim p As AGProperty = propertyList.Find(Function(x)
                                                            Return (x.Id = Name)
                                                        End Function)
                If Not p Is Nothing Then
                    propertyList.Remove(p)
                    ' The modified list is serialized back over the CDATA text, because the
                    ' deserialized list is a separate object from the stored string.
                    CType(Node.FirstChild, XmlCDataSection).Data = JsonConvert.SerializeObject(propertyList)
                    Return
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Drops JSON entries whose Id starts with Theme when neither theme document defines a style
    ''' with that id. Entries with other ids are kept unchanged.
    ''' </summary>
    Private Sub CleanThemeProperties(ByRef ProjNode As XmlElement, ByVal ThemeNode As XmlElement, ByVal ThemeNode2 As XmlElement)
        ' The XPath name test is case-sensitive and picks only the first child named exactly
        ' Properties, unlike the ToLower checks in the other helpers.
        Dim PropertiesNode As XmlNode = ProjNode.SelectSingleNode("Properties")
        If Not PropertiesNode Is Nothing Then
            Dim jsonText As String = CType(PropertiesNode.FirstChild, XmlCDataSection).Data
            Dim propertyList As List(Of AGProperty) = JsonConvert.DeserializeObject(Of List(Of AGProperty))(jsonText)
            Dim removeList As List(Of String) = New List(Of String)
            For Each p In propertyList
                ' StartsWith is a String method and is not governed by Option Compare Text, so an
                ' Id such as themeColor does not qualify and is always kept.
                If p.Id.StartsWith("Theme") Then
                    ' The path starts with a slash, so it is evaluated from the root of the
                    ' document that owns ThemeNode. The element passed only selects which document
                    ' is searched.
                    Dim StyleNode = ThemeNode.SelectSingleNode("/theme/style[@id='" & p.Id & "']")
                    Dim StyleNode2 = ThemeNode2.SelectSingleNode("/theme/style[@id='" & p.Id & "']")
                    ' A property survives if either theme defines the style. It is queued for
                    ' removal only when both lookups return Nothing.
                    If StyleNode Is Nothing AndAlso StyleNode2 Is Nothing Then
                        removeList.Add(p.Id)
                    End If
                End If
            Next
            ' Ids are collected first and removed in a second pass, because removing from
            ' propertyList inside the For Each over it would throw InvalidOperationException.
            For Each pid In removeList
                Dim p As AGProperty = propertyList.Find(Function(x)
                                                            Return (x.Id = pid)
                                                        End Function)
                ' Each pass removes one entry. If two entries share an Id, that Id was queued
                ' twice, so both copies go.
                propertyList.Remove(p)
            Next
            ' The JSON text is rewritten even when nothing was removed.
            CType(PropertiesNode.FirstChild, XmlCDataSection).Data = JsonConvert.SerializeObject(propertyList)
        End If
    End Sub

    ''' <summary>
    ''' Gives an attribute priority over a JSON entry of the same name. It returns String.Empty both
    ''' when the property is missing and when it is empty, so use ProjectHasProperty to tell these
    ''' cases apart.
    ''' </summary>
    Private Function GetProjectProperty(ByRef ProjNode As XmlElement, ByVal Name As String) As String
        If ProjNode.HasAttribute(Name) Then
            Return ProjNode.GetAttribute(Name)
        End If
        For Each Node As XmlNode In ProjNode.ChildNodes
            If Node.Name.ToLower = "properties" Then
                Dim jsonText As String = CType(Node.FirstChild, XmlCDataSection).Data
                Dim propertyList As List(Of AGProperty) = JsonConvert.DeserializeObject(Of List(Of AGProperty))(jsonText)
                Dim p As AGProperty = propertyList.Find(Function(x)
                                                            Return (x.Id = Name)
                                                        End Function)
                If p IsNot Nothing Then
                    ' Convert.ToString turns a Nothing value into an empty string and formats any
                    ' other value as text.
                    Return Convert.ToString(p.Value)
                End If
            End If
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Stores Name in the JSON list, creating the Properties element if needed. The result is True
    ''' on every path that does not throw.
    ''' </summary>
    Private Function SetProjectProperty(ByRef ProjNode As XmlElement, ByVal Name As String, ByVal Value As String) As Boolean
        ' The attribute must go, because GetProjectProperty and ProjectHasProperty read attributes
        ' first. A leftover attribute would hide the value written below.
        If ProjNode.HasAttribute(Name) Then
            ProjNode.RemoveAttribute(Name)
        End If
        Dim PropertiesNode As XmlNode = ProjNode.SelectSingleNode("Properties")
        If PropertiesNode Is Nothing Then
            ' A new Properties element starts with the CDATA text of an empty JSON array, so the
            ' read below can treat new and existing elements the same way.
            PropertiesNode = ProjNode.OwnerDocument.CreateNode("element", "Properties", "")
            Dim propertyList As List(Of AGProperty) = New List(Of AGProperty)
            Dim pCdata As XmlCDataSection = ProjNode.OwnerDocument.CreateCDataSection(JsonConvert.SerializeObject(propertyList))
            PropertiesNode.AppendChild(pCdata)
            ProjNode.AppendChild(PropertiesNode)
        End If
        Dim jsonText As String = CType(PropertiesNode.FirstChild, XmlCDataSection).Data
        Dim propertyList2 As List(Of AGProperty) = JsonConvert.DeserializeObject(Of List(Of AGProperty))(jsonText)
        Dim p2 As AGProperty = propertyList2.Find(Function(x)
                                                      Return (x.Id = Name)
                                                  End Function)
        If p2 IsNot Nothing Then
            ' An existing entry keeps its Type; only its Value changes.
            p2.Value = Value
        Else
            ' New entries are always given the type String.
            p2 = New AGProperty()
            p2.Id = Name
            p2.Type = "String"
            p2.Value = Value
            propertyList2.Add(p2)
        End If
        CType(PropertiesNode.FirstChild, XmlCDataSection).Data = JsonConvert.SerializeObject(propertyList2)
        Return True
    End Function

    ''' <summary>
    ''' Renames old stylesheet variables in att to the names used by the later framework and returns
    ''' the result. Nothing yields an empty string, and att itself is never changed despite ByRef.
    ''' </summary>
    Private Function ConvertBootstrap3(ByRef att As String) As String
        'http://getbootstrap.com/docs/3.0/customize/

        Dim oldValue As String = "@grayDarker,@grayDark,@grayLight,@grayLighter,@bodyBackground,@textColor,@linkColor,@linkColorHover,@sansFontFamily,@serifFontFamily,@monoFontFamily,@baseFontSize,@baseFontFamily,@baseLineHeight,@altFontFamily,@headingsFontFamily,@headingsFontWeight,@headingsColor,@fontSizeLarge,@fontSizeSmall,@fontSizeMini,@paddingLarge,@paddingSmall,@paddingMini,@baseBorderRadius,@borderRadiusLarge,@borderRadiusSmall,@btnPrimaryBackground,@navbarBackground,@navbarBackgroundHighlight,@navbarLinkColor,@navbarCollapseWidth"
        ' Both lists hold 32 comma-separated names and are paired by position. An edit to one list
        ' needs the matching edit at the same index in the other, or a name will map to the wrong
        ' replacement or the index will run past newParts.
        Dim newValue As String = "@gray-darker,@gray-dark,@gray-light,@gray-lighter,@body-bg,@text-color,@link-color,@link-hover-color,@font-family-sans-serif,@font-family-serif,@font-family-monospace,@font-size-base,@font-family-base,@line-height-computed,@font-family-serif,@headings-font-family,@headings-font-weight,@headings-color,@font-size-large,@font-size-small,@font-size-small,@padding-large-vertical,@padding-small-vertical,@padding-small-vertical,@border-radius-base,@border-radius-large,@border-radius-small,@btn-primary-bg,@navbar-Default-bg,@navbar-Default-bg,@navbar-Default-link-color,979"
        Dim ret As String = If(att, "")
        Dim oldParts() As String
        Dim newParts() As String
        oldParts = oldValue.Split(",")
        newParts = newValue.Split(",")
        Dim i As Integer
        For i = 0 To oldParts.GetUpperBound(0)
            ' The lookahead stops a name from matching the front of a longer one. For example, in
            ' @linkColorHover the earlier pattern @linkColor is followed by H and is skipped. The
            ' later pattern then turns it into @link-hover-color instead of @link-colorHover.
            ' Regex matching is case-sensitive here.
            ret = System.Text.RegularExpressions.Regex.Replace(ret, System.Text.RegularExpressions.Regex.Escape(oldParts(i)) & "(?![\w-])", newParts(i))
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Returns the valueName attribute of the first node selected by tagName, relative to Node,
    ''' whose idName attribute equals id. It returns an empty string when no node matches.
    ''' </summary>
    Private Function GetAttByTag(ByVal Node As XmlElement, ByVal tagName As String, ByVal idName As String, ByVal id As String, ByVal valueName As String) As String
        Dim ret As String = ""
        Dim xNodes As XmlNodeList = Node.SelectNodes(tagName)
        For Each xNode As XmlNode In xNodes
            ' Every selected node must be an element, or CType throws. A missing idName attribute
            ' reads as an empty string, so an empty id matches such a node.
            Dim sid As String = CType(xNode, XmlElement).GetAttribute(idName)
            If sid = id Then
                ret = CType(xNode, XmlElement).GetAttribute(valueName)
                Exit For
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Adds generated menu entries and updates icon classes on existing menus. The two blocks run
    ''' in order, and both run when the source is below 2 and the target is 11 or above.
    ''' </summary>
    Private Sub ProcessMenu(ByRef ProjNode As XmlElement)
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 2 And (m_TargetPrdType = 1 Or m_TargetPrdType = 2) Then
            ' menu system
            Dim MenuNode As XmlElement
            ' Counts only loaded tables across all database children, so menu ids stay
            ' consecutive. With tables A (loaded), B (not loaded) and C (loaded), the ids are 1
            ' and 2.
            Dim MenuIdx As Integer = 0
            For Each Node As XmlNode In ProjNode.ChildNodes
                If Node.Name.ToLower = "database" Then
                    For Each TblNode As XmlNode In Node.ChildNodes
                        If TblNode.Name.ToLower = "table" Then
                            Dim loaded As String = CType(TblNode, XmlElement).GetAttribute("TblLoaded")
                            If loaded = "1" Then
                                Dim tblname As String = CType(TblNode, XmlElement).GetAttribute("TblName")
                                Dim caption As String = CType(TblNode, XmlElement).GetAttribute("TblCaption")
                                Dim show_list As String = CType(TblNode, XmlElement).GetAttribute("TblList")
                                Dim show_gen As String = CType(TblNode, XmlElement).GetAttribute("TblGen")
                                ' currentXmlDoc must be the document that owns ProjNode, otherwise
                                ' AppendChild rejects the new element. The new Menu elements are
                                ' not named database, so the walk over ProjNode's children passes
                                ' over them.
                                MenuNode = currentXmlDoc.CreateElement("Menu")
                                ProjNode.AppendChild(MenuNode)
                                ' Each menu is top level, with parent -1 and level 0, and links to
                                ' the table name. Every menu gets display order -1.
                                MenuNode.SetAttribute("MenuID", Convert.ToString(MenuIdx + 1))
                                MenuNode.SetAttribute("MenuText", caption)
                                MenuNode.SetAttribute("MenuParentID", "-1")
                                MenuNode.SetAttribute("MenuUrl", tblname)
                                MenuNode.SetAttribute("MenuCustomUrl", "0")
                                MenuNode.SetAttribute("MenuLevel", "0")
                                ' Product type 1 takes visibility from TblList; type 2 takes it
                                ' from TblGen.
                                If m_TargetPrdType = 1 Then
                                    MenuNode.SetAttribute("MenuShow", show_list)
                                Else
                                    MenuNode.SetAttribute("MenuShow", show_gen)
                                End If
                                MenuNode.SetAttribute("MenuDisplayOrder", "-1")
                                MenuIdx += 1
                            End If
                        End If
                    Next
                End If
            Next
        End If

        ' v11 menu icon class - fa
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 11 And m_TargetIntVer >= 11 And (m_TargetPrdType = 1 Or m_TargetPrdType = 2) Then
            ' Menus created by the first block have no MenuIconClass, so this block leaves them
            ' unchanged.
            For Each Node As XmlNode In ProjNode.ChildNodes
                If Node.Name.ToLower = "menu" Then
                    Dim Value As String = CType(Node, XmlElement).GetAttribute("MenuIconClass")
                    If Not String.IsNullOrEmpty(Value) Then
                        ' Word boundaries also sit before a hyphen, so glyphicon glyphicon-home
                        ' becomes fa fa-home. A name such as myglyphicon is left alone.
                        Value = System.Text.RegularExpressions.Regex.Replace(Value, "\bglyphicon\b", "fa")
                        CType(Node, XmlElement).SetAttribute("MenuIconClass", Value)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Applies up to three version-gated export changes at project level and on each loaded table.
    ''' </summary>
    Private Sub ProcessExport(ByRef ProjNode As XmlElement)
        'rename
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 2 And m_TargetPrdType = 1 Then
            ' Only non-empty values are copied, and ExportHtml itself is kept. A project with
            ' ExportHtml 1 ends with both ExportHtml and PrinterFriendly set to 1.
            Dim ExportHTML As String = ProjNode.GetAttribute("ExportHtml")
            If Not String.IsNullOrEmpty(ExportHTML) Then
                ProjNode.SetAttribute("PrinterFriendly", ExportHTML)
            End If
            For Each Node As XmlNode In ProjNode.ChildNodes
                If Node.Name.ToLower = "database" Then
                    For Each TblNode As XmlNode In Node.ChildNodes
                        If TblNode.Name.ToLower = "table" Then
                            Dim loaded As String = CType(TblNode, XmlElement).GetAttribute("TblLoaded")
                            If loaded = "1" Then
                                ExportHTML = CType(TblNode, XmlElement).GetAttribute("TblExportHtml")
                                If Not String.IsNullOrEmpty(ExportHTML) Then
                                    CType(TblNode, XmlElement).SetAttribute("TblPrinterFriendly", ExportHTML)
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        End If
        'new
        '10.8+
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 4 And m_TargetIntVer >= 4 And m_TargetPrdType = 1 Then
            ' These four project attributes are overwritten whatever they held before.
            ProjNode.SetAttribute("ListExport", "1")
            ProjNode.SetAttribute("ExportMasterRecord", "1")
            ProjNode.SetAttribute("ExportMasterRecordForCsv", "0")
            ProjNode.SetAttribute("ShowVerticalMasterRecord", "1")
            For Each Node As XmlNode In ProjNode.ChildNodes
                If Node.Name.ToLower = "database" Then
                    For Each TblNode As XmlNode In Node.ChildNodes
                        If TblNode.Name.ToLower = "table" Then
                            Dim loaded As String = CType(TblNode, XmlElement).GetAttribute("TblLoaded")
                            If loaded = "1" Then
                                ' Only tables with TblLoaded 1 are affected; other tables keep
                                ' their settings.
                                CType(TblNode, XmlElement).SetAttribute("TblListExport", "1")
                            End If
                        End If
                    Next
                End If
            Next
        End If
        'remove
        '15.6+
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 9 And m_TargetIntVer >= 9 And m_TargetPrdType = 2 Then
            ' HTML export is switched off at project level, then on each loaded table below.
            ProjNode.SetAttribute("ExportHtml", "0")
            For Each Node As XmlNode In ProjNode.ChildNodes
                If Node.Name.ToLower = "database" Then
                    For Each TblNode As XmlNode In Node.ChildNodes
                        If TblNode.Name.ToLower = "table" Then
                            Dim loaded As String = CType(TblNode, XmlElement).GetAttribute("TblLoaded")
                            If loaded = "1" Then
                                CType(TblNode, XmlElement).SetAttribute("TblExportHtml", "0")
                            End If
                        End If
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' For text fields that look up a table and have a display field but no link field and no
    ''' parent select, copies the display field name into the link field. Fields with either value
    ''' set keep their settings.
    ''' </summary>
    Private Sub ProcessAutoSuggest(ByRef ProjNode As XmlElement)
        'v8
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 2 And m_TargetPrdType = 1 Then
            For Each Node As XmlNode In ProjNode.ChildNodes
                If Node.Name.ToLower = "database" Then
                    For Each TblNode As XmlNode In Node.ChildNodes
                        If TblNode.Name.ToLower = "table" Then
                            Dim loaded As String = CType(TblNode, XmlElement).GetAttribute("TblLoaded")
                            If loaded = "1" Then
                                For Each FldNode As XmlNode In TblNode.ChildNodes
                                    If FldNode.Name.ToLower = "field" Then
                                        Dim fieldType As String = CType(FldNode, XmlElement).GetAttribute("FldHtmlTag")
                                        Dim selectType As String = CType(FldNode, XmlElement).GetAttribute("FldSelectType")
                                        Dim lookupTable As String = CType(FldNode, XmlElement).GetAttribute("FldTagLnkTbl")
                                        Dim lookupField As String = CType(FldNode, XmlElement).GetAttribute("FldTagLnkFld")
                                        Dim lookupDisplay As String = CType(FldNode, XmlElement).GetAttribute("FldTagLnkDisplay")
                                        Dim filterField As String = CType(FldNode, XmlElement).GetAttribute("FldParentSelect")
                                        ' The comparisons ignore case, so FldHtmlTag text and
                                        ' FldSelectType table also qualify.
                                        If (fieldType = "TEXT" And selectType = "Table" And Not String.IsNullOrEmpty(lookupTable) And Not String.IsNullOrEmpty(lookupDisplay)) Then
                                            If String.IsNullOrEmpty(lookupField) And String.IsNullOrEmpty(filterField) Then
                                                CType(FldNode, XmlElement).SetAttribute("FldTagLnkFld", lookupDisplay)
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The first block marks parent fields for auto fill. The second block turns each marked
    ''' field's children into source and target lists. When the source is below 2 and the target is
    ''' 5 or above, fields marked by the first block are processed by the second in the same call.
    ''' </summary>
    Private Sub ProcessAutoFill(ByRef ProjNode As XmlElement)
        'v8
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 2 And m_TargetPrdType = 1 Then
            For Each Node As XmlNode In ProjNode.ChildNodes
                If Node.Name.ToLower = "database" Then
                    For Each TblNode As XmlNode In Node.ChildNodes
                        If TblNode.Name.ToLower = "table" Then
                            Dim loaded As String = CType(TblNode, XmlElement).GetAttribute("TblLoaded")
                            If loaded = "1" Then
                                For Each FldNode As XmlNode In TblNode.ChildNodes
                                    If FldNode.Name.ToLower = "field" Then
                                        Dim fieldType As String = CType(FldNode, XmlElement).GetAttribute("FldHtmlTag")
                                        Dim selectType As String = CType(FldNode, XmlElement).GetAttribute("FldSelectType")
                                        Dim lookupTable As String = CType(FldNode, XmlElement).GetAttribute("FldTagLnkTbl")
                                        Dim lookupField As String = CType(FldNode, XmlElement).GetAttribute("FldTagLnkFld")
                                        Dim lookupDisplay As String = CType(FldNode, XmlElement).GetAttribute("FldTagLnkDisplay")
                                        Dim parentField As String = CType(FldNode, XmlElement).GetAttribute("FldParentSelect")
                                        If (fieldType = "TEXT" And selectType = "Table" And Not String.IsNullOrEmpty(lookupTable) And Not String.IsNullOrEmpty(lookupDisplay)) Then
                                            ' The flag goes on the parent field named by
                                            ' FldParentSelect, not on the lookup field itself.
                                            If Not String.IsNullOrEmpty(parentField) Then
                                                ' Only the first sibling whose FldName matches is
                                                ' flagged. If no sibling matches, nothing is set.
                                                For Each FldNode2 As XmlNode In TblNode.ChildNodes
                                                    If FldNode2.Name.ToLower = "field" Then
                                                        Dim fldName As String = CType(FldNode2, XmlElement).GetAttribute("FldName")
                                                        If (fldName = parentField) Then
                                                            CType(FldNode2, XmlElement).SetAttribute("FldAutoFill", "1")
                                                            Exit For
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
            Next
        End If

        'v11
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 5 And m_TargetIntVer >= 5 And m_TargetPrdType = 1 Then
            For Each Node As XmlNode In ProjNode.ChildNodes
                If Node.Name.ToLower = "database" Then
                    For Each TblNode As XmlNode In Node.ChildNodes
                        If TblNode.Name.ToLower = "table" Then
                            Dim loaded As String = CType(TblNode, XmlElement).GetAttribute("TblLoaded")
                            If loaded = "1" Then
                                For Each FldNode As XmlNode In TblNode.ChildNodes
                                    If FldNode.Name.ToLower = "field" Then
                                        Dim FieldName As String = CType(FldNode, XmlElement).GetAttribute("FldName")
                                        Dim AutoFill As String = CType(FldNode, XmlElement).GetAttribute("FldAutoFill")
                                        If AutoFill = "1" Then
                                            ' The two lists are built in document order with the
                                            ' same separator, so position n in each refers to the
                                            ' same child field.
                                            Dim Source As String = ""
                                            Dim Target As String = ""
                                            For Each FldNode2 As XmlNode In TblNode.ChildNodes
                                                If FldNode2.Name.ToLower = "field" Then
                                                    Dim childName As String = CType(FldNode2, XmlElement).GetAttribute("FldName")
                                                    Dim parentName As String = CType(FldNode2, XmlElement).GetAttribute("FldParentSelect")
                                                    Dim childDisplay As String = CType(FldNode2, XmlElement).GetAttribute("FldTagLnkDisplay")
                                                    ' A child belongs to this field when its
                                                    ' FldParentSelect names it. The child's name and
                                                    ' display field are read before its attributes are
                                                    ' cleared below.
                                                    If FieldName = parentName Then
                                                        ' An empty display field still adds a slot. Children
                                                        ' City with display CityName and Zip with no display
                                                        ' give Source ||CityName... more exactly Source
                                                        ' CityName|| and Target City||Zip, which keeps the
                                                        ' two lists aligned.
                                                        If Not String.IsNullOrEmpty(Source) Then
                                                            Source = Source & "||"
                                                        End If
                                                        Source = Source & childDisplay
                                                        If Not String.IsNullOrEmpty(Target) Then
                                                            Target = Target & "||"
                                                        End If
                                                        Target = Target & childName
                                                        ' The parent link is cleared unless the child still
                                                        ' uses it as a select filter. Once cleared, a later
                                                        ' call no longer counts that child.
                                                        If String.IsNullOrEmpty(CType(FldNode2, XmlElement).GetAttribute("FldSelectFilterFld")) Then
                                                            CType(FldNode2, XmlElement).SetAttribute("FldParentSelect", "")
                                                        End If
                                                        ' Without a link field, the child's lookup table and
                                                        ' display field are cleared as well.
                                                        If String.IsNullOrEmpty(CType(FldNode2, XmlElement).GetAttribute("FldTagLnkFld")) Then
                                                            CType(FldNode2, XmlElement).SetAttribute("FldTagLnkTbl", "")
                                                            CType(FldNode2, XmlElement).SetAttribute("FldTagLnkDisplay", "")
                                                        End If
                                                    End If
                                                End If
                                            Next
                                            ' Both attributes are written even when no child was
                                            ' found, leaving them as empty strings.
                                            CType(FldNode, XmlElement).SetAttribute("FldAutoFillSourceFields", Source)
                                            CType(FldNode, XmlElement).SetAttribute("FldAutoFillTargetFields", Target)
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
            Next
        End If
    End Sub

End Class
End Namespace

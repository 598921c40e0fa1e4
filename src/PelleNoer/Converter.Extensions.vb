Option Compare Text
Option Explicit On

Imports System.Xml
Imports System.IO
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

Namespace PelleNoer
Partial Public Class Converter

    ''' <summary>
    ''' Applies a fixed chain of upgrade steps to the Extension children of the project element
    ''' oNode, in source order. Each step is an independent If gated by source and target version
    ''' numbers and by product. A later step sees the renames made by earlier ones, so an old
    ''' project can pass through several renames in one call. Some steps also require m_AllowUpgrade
    ''' and m_UpgradeRequired, and the last two steps test only the target. The sub changes oNode's
    ''' subtree in place and never assigns oNode itself.
    ''' </summary>
    Private Sub ProcessExtensions(ByRef oNode As XmlElement)
        ' These locals are shared by every step below and are not reset between steps. Each step
        ' therefore reads the name, Enabled value or template it needs from the current node
        ' before it tests it. bJSCalendar is set and read only inside the first step.
        Dim sExtName As String, sLCName As String, sTemplate As String = ""
        Dim sNewName As String = "", sElemName As String
        Dim bJSCalendar As Boolean = False
        Dim oExtension As XmlElement, oDatabase As XmlElement, oTable As XmlElement
        Dim sAttribute As String, sValue As String, sValue2 As String, sValue3 As String

        ' This first step runs only for sources below version 3 with m_TargetPrdType 1. Sources
        ' below version 2 also get old display names mapped to extension names, an XmlFile derived
        ' from Template, and Enabled "1".
        If m_AllowUpgrade And m_UpgradeRequired And m_SourceIntVer < 3 And m_TargetPrdType = 1 Then
            ' Children are matched by lower-cased element name, so only elements named Extension,
            ' in any letter case, are handled. Text, comments and other elements fall through the
            ' Select Case. Inside this loop no child of oNode is added or removed; new nodes go
            ' under the current extension, and the JSCalendar entry is appended only after the
            ' loop ends.
            For Each oChildNode As XmlNode In oNode.ChildNodes
                sLCName = oChildNode.Name.ToLower
                Select Case sLCName
                    Case "extension"
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        If m_SourceIntVer < 2 Then
                            ' Under Option Compare Text, Select Case and the = comparisons in this
                            ' file ignore letter case. For example, "popup calendar" and "Popup
                            ' Calendar" map the same way.
                            Select Case sExtName
                                Case "DHTML Editor"
                                    sTemplate = CType(oChildNode, XmlElement).GetAttribute("Template")
                                    ' Example: a Template of "tinymce.zip", in any letter case
                                    ' given text comparison, selects TinyMCE. Any other Template,
                                    ' including a missing one read as an empty string, selects
                                    ' FCKeditor.
                                    If sTemplate = "tinymce.zip" Then
                                        sNewName = "TinyMCE"
                                    Else
                                        sNewName = "FCKeditor"
                                    End If
                                Case "Popup Calendar"
                                    sNewName = "JSCalendar"
                                    bJSCalendar = True
                                Case "CAPTCHA"
                                    ' Example: a CAPTCHA entry under target "ASPX" becomes
                                    ' ASPNETCaptcha, and under "ASP" it becomes AspCaptcha. Under
                                    ' any other product, such as PHP, the name stays CAPTCHA. All
                                    ' three names are picked up again by the version 10 step.
                                    If m_TargetProduct = "ASP" Then
                                        sNewName = "AspCaptcha"
                                    ElseIf m_TargetProduct = "ASPX" Then
                                        sNewName = "ASPNETCaptcha"
                                    Else
                                        sNewName = "CAPTCHA"
                                    End If
                                Case "Container"
                                    sNewName = "YUIContainer"
                                Case "Upload"
                                    sNewName = "AspUpload"
                                Case "Image Resize"
                                    ' Image Resize follows the same product split. Under a product
                                    ' other than ASP and ASPX it becomes PHP Thumbnailer Class,
                                    ' which the version 4 steps below rename to PHP Thumb Library
                                    ' for PHP targets.
                                    If m_TargetProduct = "ASP" Then
                                        sNewName = "AspJpeg"
                                    ElseIf m_TargetProduct = "ASPX" Then
                                        sNewName = "ASPNETResize"
                                    Else
                                        sNewName = "PHP Thumbnailer Class"
                                    End If
                                Case Else
                                    sNewName = sExtName
                            End Select

                            ' Case Else writes the same name back, so every extension of these
                            ' sources gets Name, XmlFile and Enabled written.
                            CType(oChildNode, XmlElement).SetAttribute("Name", sNewName)
                            ' Template is read again because only Name was changed above. Most
                            ' branches have not read it yet, and the DHTML Editor branch read the
                            ' same value.
                            sTemplate = CType(oChildNode, XmlElement).GetAttribute("Template")
                            ' Example: Template "tinymce.zip" gives XmlFile "tinymce.xml". An
                            ' empty Template gives an empty XmlFile.
                            sTemplate = sTemplate.Replace(".zip", ".xml")
                            ' String.Replace is ordinal and replaces every occurrence in the
                            ' string. So "TINYMCE.ZIP" is copied to XmlFile unchanged, because the
                            ' upper-case extension does not match ".zip".
                            CType(oChildNode, XmlElement).SetAttribute("XmlFile", sTemplate)
                            CType(oChildNode, XmlElement).SetAttribute("Enabled", "1")

                            ' sExtName still holds the name read before renaming, so this tests
                            ' the original display name "Container", which is now stored as
                            ' YUIContainer. Under text comparison, "container" matches as well.
                            If sExtName = "Container" Then
                                ' A new ExtProject child is created on the Container entry without
                                ' looking for one already present. It is attached before any
                                ' ExtDatabase is built under it.
                                oExtension = currentXmlDoc.CreateElement("ExtProject")
                                oChildNode.AppendChild(oExtension)
                                ' The Container extension gets an ExtProject tree built from
                                ' oNode. That means one ExtDatabase per Database element, and
                                ' one ExtTable with UseDetailPreview "1" for each Table whose
                                ' TblLoaded is "1". Other tables are skipped.
                                For Each oPNode As XmlNode In oNode.ChildNodes
                                    ' This walks the same children of oNode as the outer loop,
                                    ' this time looking for Database elements. The nested loops
                                    ' only append under oExtension, so neither loop's child list
                                    ' changes while it is being enumerated.
                                    If oPNode.Name.ToLower = "database" Then
                                        oDatabase = currentXmlDoc.CreateElement("ExtDatabase")
                                        oExtension.AppendChild(oDatabase)

                                        For Each oTNode As XmlNode In oPNode.ChildNodes
                                            If oTNode.Name.ToLower = "table" Then
                                                ' Example: a Table with TblLoaded "1" and TblName
                                                ' "orders" yields an ExtTable with TblName "orders"
                                                ' and UseDetailPreview "1". A Table with TblLoaded
                                                ' "0" or no TblLoaded adds nothing, but its Database
                                                ' still gets an ExtDatabase, which carries no
                                                ' attributes.
                                                sValue = CType(oTNode, XmlElement).GetAttribute("TblLoaded")
                                                If sValue = "1" Then
                                                    sValue2 = CType(oTNode, XmlElement).GetAttribute("TblName")
                                                    oTable = currentXmlDoc.CreateElement("ExtTable")
                                                    oDatabase.AppendChild(oTable)
                                                    oTable.SetAttribute("TblName", sValue2) 'use name as ext table name
                                                    oTable.SetAttribute("UseDetailPreview", "1")
                                                End If
                                            End If
                                        Next

                                    End If
                                Next
                            End If
                        End If

                        ' sExtName still holds the name read before the renaming above. Only
                        ' entries already stored as FCKeditor are switched to CKEditor here.
                        If m_SourceIntVer < 3 And m_TargetPrdType = 1 Then
                            ' A version 1 DHTML Editor renamed to FCKeditor above is not matched
                            ' here. It keeps the FCKeditor name until the version 6 step, which
                            ' renames FCKeditor to CKEditor or folds it into an existing CKEditor,
                            ' when the target reaches version 6.
                            If sExtName.ToLower = "fckeditor" Then
                                CType(oChildNode, XmlElement).SetAttribute("Name", "CKEditor")
                                CType(oChildNode, XmlElement).SetAttribute("Template", "ckeditor.zip")
                                CType(oChildNode, XmlElement).SetAttribute("XmlFile", "ckeditor.xml")
                            End If
                        End If
                End Select
            Next

            ' When no Popup Calendar entry was renamed to JSCalendar, an enabled JSCalendar
            ' extension is appended to oNode.
            If Not bJSCalendar Then
                ' bJSCalendar is set only by the version 1 mapping. A version 2 source therefore
                ' reaches this point with it False and gets a JSCalendar appended, whether or not
                ' it already has one. The version 10 step later renames JSCalendar entries to
                ' DateTimePicker.
                oExtension = currentXmlDoc.CreateElement("Extension")
                oNode.AppendChild(oExtension)
                oExtension.SetAttribute("Name", "JSCalendar")
                oExtension.SetAttribute("Template", "jscalendar.zip")
                oExtension.SetAttribute("XmlFile", "jscalendar.xml")
                oExtension.SetAttribute("Enabled", "1")
            End If
        End If

        ' For PHP targets that cross version 4, only Name changes from PHP Thumbnailer Class to
        ' PHP Thumb Library, and Template and XmlFile keep their stored values. When the target
        ' also reaches version 8, the version 8 PHP step removes the PHP Thumb Library entry in
        ' this same call.
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 4 And m_TargetIntVer >= 4 And m_TargetProduct = "PHP" Then
            For Each oChildNode As XmlNode In oNode.ChildNodes
                sLCName = oChildNode.Name.ToLower
                Select Case sLCName
                    Case "extension"
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        If sExtName = "PHP Thumbnailer Class" Then
                            CType(oChildNode, XmlElement).SetAttribute("Name", "PHP Thumb Library")
                        End If
                End Select
            Next
        End If

        ' For ASPX and ASRX targets that cross version 5, ASPNETResize becomes WebImageResize with
        ' new Template and XmlFile, and its ExtProject settings are translated. ASPNETResize is
        ' the name the version 1 mapping gives Image Resize under ASPX. A later step removes
        ' WebImageResize when the target reaches version 8.
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 5 And m_TargetIntVer >= 5 And (m_TargetProduct = "ASPX" Or m_TargetProduct = "ASRX") Then
            For Each oChildNode As XmlNode In oNode.ChildNodes
                sLCName = oChildNode.Name.ToLower
                Select Case sLCName
                    Case "extension"
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        If sExtName = "ASPNETResize" Then
                            CType(oChildNode, XmlElement).SetAttribute("Name", "WebImageResize")
                            CType(oChildNode, XmlElement).SetAttribute("Template", "webimageresize.zip")
                            CType(oChildNode, XmlElement).SetAttribute("XmlFile", "webimageresize.xml")
                            ' Each ExtProject child of the renamed entry is translated in turn.
                            ' Attributes are only set or removed, so enumerating its children is
                            ' not disturbed.
                            For Each oPNode As XmlNode In oChildNode.ChildNodes
                                If oPNode.Name.ToLower = "extproject" Then
                                    sValue = CType(oPNode, XmlElement).GetAttribute("AlwaysKeepAspectRatio")
                                    ' GetAttribute returns an empty string for a missing
                                    ' attribute, so a missing AlwaysKeepAspectRatio becomes
                                    ' PreserveAspectRatio "0".
                                    If String.IsNullOrEmpty(sValue) Then sValue = "0"
                                    CType(oPNode, XmlElement).SetAttribute("PreserveAspectRatio", sValue)
                                    sValue = CType(oPNode, XmlElement).GetAttribute("ResizeOption")
                                    ' ResizeOption "larger" maps to PreventEnlarge "0", and any
                                    ' other value, including none, maps to "1". ResizeOption is
                                    ' then removed, while AlwaysKeepAspectRatio stays in place.
                                    If sValue.ToLower = "larger" Then
                                        sValue = "0"
                                    Else
                                        sValue = "1"
                                    End If
                                    CType(oPNode, XmlElement).SetAttribute("PreventEnlarge", sValue)
                                    CType(oPNode, XmlElement).RemoveAttribute("ResizeOption")
                                End If
                            Next
                        End If
                End Select
            Next
        End If

        ' For m_TargetPrdType 2 crossing version 4, three unrelated conversions share one pass.
        ' Each test uses the name read at the top of the iteration, and the three names differ, so
        ' one entry matches at most one of them. Only Name, Template and XmlFile change for
        ' FusionCharts Free.
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 4 And m_TargetIntVer >= 4 And m_TargetPrdType = 2 Then
            For Each oChildNode As XmlNode In oNode.ChildNodes
                sLCName = oChildNode.Name.ToLower
                Select Case sLCName
                    Case "extension"
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        If sExtName = "FusionCharts Free" Then
                            CType(oChildNode, XmlElement).SetAttribute("Name", "FusionCharts")
                            CType(oChildNode, XmlElement).SetAttribute("Template", "fusioncharts.zip")
                            CType(oChildNode, XmlElement).SetAttribute("XmlFile", "fusioncharts.xml")
                        End If
                        If sExtName = "PHP Thumbnailer Class" Then
                            CType(oChildNode, XmlElement).SetAttribute("Name", "PHP Thumb Library")
                        End If
                        ' Graphical entries keep their name in this step, and only HoverColor on
                        ' their ExtProject is touched. The version 6 step further down renames a
                        ' horizontal Graphical entry or removes it.
                        If sExtName = "Graphical" Then
                            For Each oPNode As XmlNode In oChildNode.ChildNodes
                                If oPNode.Name.ToLower = "extproject" Then
                                    sAttribute = CType(oPNode, XmlElement).GetAttribute("HoverColor")
                                    ' Only the value "#33C", in any letter case, is cleared; other
                                    ' hover colours are kept.
                                    If sAttribute = "#33C" Then
                                        CType(oPNode, XmlElement).SetAttribute("HoverColor", "")
                                    End If
                                End If
                            Next
                        End If
                End Select
            Next
        End If

        ' And binds tighter than Or, so this reads as two groups joined by Or. The first is source
        ' below 5 and target 5 or later for ASP, PHP or ASPX. The second is target 5.1 or later
        ' for ASR, PHR or ASRX, and it has no source-version test.
        If m_SourceIntVer < 5 And m_TargetIntVer >= 5 And (m_TargetProduct = "ASP" Or m_TargetProduct = "PHP" Or m_TargetProduct = "ASPX") Or (m_TargetMjVer > 5 Or (m_TargetMjVer = 5 And m_TargetMnVer >= 1)) And (m_TargetProduct = "ASR" Or m_TargetProduct = "PHR" Or m_TargetProduct = "ASRX") Then
            ' This step has two alternative conditions and no m_AllowUpgrade or m_UpgradeRequired
            ' test. Enabled is read for every extension but used only for the jQuery Library.
            ' sValue3 is reset to "0" at the start of each iteration, so no value from an earlier
            ' entry can leak into the project attribute.
            For Each oChildNode As XmlNode In oNode.ChildNodes
                sLCName = oChildNode.Name.ToLower
                Select Case sLCName
                    Case "extension"
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        sValue2 = CType(oChildNode, XmlElement).GetAttribute("Enabled")
                        sValue3 = "0"
                        If sExtName = "jQuery Library" Then
                            ' If the entry has several ExtProject children, the last one's
                            ' LocaljQueryFiles is used. If that ExtProject lacks the attribute,
                            ' GetAttribute gives an empty string, and the project attribute
                            ' receives that empty string.
                            For Each oPNode As XmlNode In oChildNode.ChildNodes
                                If oPNode.Name.ToLower = "extproject" Then
                                    sValue3 = CType(oPNode, XmlElement).GetAttribute("LocaljQueryFiles")
                                End If
                            Next
                            ' The jQuery extension becomes two project attributes. UsejQuery takes
                            ' the extension's Enabled value, and LocaljQueryFiles takes its
                            ' ExtProject setting, or "0" when there is no ExtProject. The loop
                            ' exits right after the removal instead of stepping on from a node no
                            ' longer in the list.
                            oNode.RemoveChild(oChildNode)
                            ' Example: a jQuery Library entry with Enabled "1" and an ExtProject
                            ' with LocaljQueryFiles "0" leaves the project element with UsejQuery
                            ' "1" and LocaljQueryFiles "0", and with no jQuery Library child. Only
                            ' the first such entry is handled.
                            oNode.SetAttribute("UsejQuery", sValue2)
                            oNode.SetAttribute("LocaljQueryFiles", sValue3)
                            Exit For
                        End If
                End Select
            Next
        End If

        ' This step has no m_AllowUpgrade or m_UpgradeRequired test. Its passes run in order:
        ' CKEditor lookup, FCKeditor fold, AspUpload removal, AspNetResize lookup, AspJpeg fold,
        ' then the YUIContainer and PreviewRow lookups and their merge into Preview. Every pass
        ' stops at its first match, so each handles at most one entry.
        If m_SourceIntVer < 6 And m_TargetIntVer >= 6 And m_TargetPrdType = 1 Then
            Dim oCKEditor As XmlNode = Nothing, bUseCKEditor As Boolean = False
            ' CKEditor is looked up first so the loop below can fold FCKeditor into it. When both
            ' exist, an enabled FCKeditor turns CKEditor on and FCKeditor is removed; otherwise
            ' FCKeditor is renamed to CKEditor in place.
            For Each oChildNode As XmlNode In oNode.ChildNodes
                sLCName = oChildNode.Name.ToLower
                Select Case sLCName
                    Case "extension"
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        ' Only the first CKEditor entry is remembered, and the match ignores
                        ' letter case under Option Compare Text.
                        If sExtName = "CKEditor" Then
                            bUseCKEditor = True
                            oCKEditor = oChildNode
                            Exit For
                        End If
                End Select
            Next
            For Each oChildNode As XmlNode In oNode.ChildNodes
                sLCName = oChildNode.Name.ToLower
                Select Case sLCName
                    Case "extension"
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        sValue2 = CType(oChildNode, XmlElement).GetAttribute("Enabled")
                        If sExtName = "FCKeditor" Then
                            ' Example: with CKEditor Enabled "0" and FCKeditor Enabled "1", a
                            ' single CKEditor with Enabled "1" remains. If FCKeditor was "0",
                            ' CKEditor keeps its own Enabled value, and FCKeditor is still removed
                            ' along with its children.
                            If bUseCKEditor Then
                                If sValue2 = "1" And Not IsNothing(oCKEditor) Then
                                    CType(oCKEditor, XmlElement).SetAttribute("Enabled", "1")
                                End If
                                oNode.RemoveChild(oChildNode)
                            Else
                                CType(oChildNode, XmlElement).SetAttribute("Name", "CKEditor")
                                CType(oChildNode, XmlElement).SetAttribute("Template", "ckeditor.zip")
                                CType(oChildNode, XmlElement).SetAttribute("XmlFile", "ckeditor.xml")
                            End If
                            ' Only the first FCKeditor entry is handled. On the removal path, the
                            ' exit also keeps the loop from moving on from a node that is no
                            ' longer in oNode.
                            Exit For
                        End If
                End Select
            Next
            For Each oChildNode As XmlNode In oNode.ChildNodes
                sLCName = oChildNode.Name.ToLower
                Select Case sLCName
                    Case "extension"
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        sValue2 = CType(oChildNode, XmlElement).GetAttribute("Enabled")
                        If sExtName = "AspUpload" Then
                            ' AspUpload is removed whatever its Enabled value.
                            oNode.RemoveChild(oChildNode)
                            Exit For
                        End If
                End Select
            Next
            ' AspNetResize is looked up before AspJpeg is visited, as CKEditor is above, so the
            ' AspJpeg pass can choose between folding and renaming.
            Dim oAspNetResize As XmlNode = Nothing, bAspNetResize As Boolean = False
            For Each oChildNode As XmlNode In oNode.ChildNodes
                sLCName = oChildNode.Name.ToLower
                Select Case sLCName
                    Case "extension"
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        ' Under Option Compare Text this also matches the "ASPNETResize" spelling
                        ' used elsewhere.
                        If sExtName = "AspNetResize" Then
                            bAspNetResize = True
                            oAspNetResize = oChildNode
                            Exit For
                        End If
                End Select
            Next
            ' AspJpeg is folded the same way. An enabled AspJpeg turns an existing AspNetResize on
            ' and is removed; without AspNetResize it is renamed in place.
            For Each oChildNode As XmlNode In oNode.ChildNodes
                sLCName = oChildNode.Name.ToLower
                Select Case sLCName
                    Case "extension"
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        sValue2 = CType(oChildNode, XmlElement).GetAttribute("Enabled")
                        ' Example: with AspNetResize present and AspJpeg Enabled "0", AspNetResize
                        ' keeps its own Enabled value and AspJpeg is still removed. When AspJpeg
                        ' is renamed instead, its Enabled value and its children stay with it.
                        If sExtName = "AspJpeg" Then
                            If bAspNetResize Then
                                If sValue2 = "1" And Not IsNothing(oAspNetResize) Then
                                    CType(oAspNetResize, XmlElement).SetAttribute("Enabled", "1")
                                End If
                                oNode.RemoveChild(oChildNode)
                            Else
                                CType(oChildNode, XmlElement).SetAttribute("Name", "AspNetResize")
                                CType(oChildNode, XmlElement).SetAttribute("Template", "aspnetresize.zip")
                                CType(oChildNode, XmlElement).SetAttribute("XmlFile", "aspnetresize.xml")
                            End If
                            Exit For
                        End If
                End Select
            Next

            ' The two Enabled strings start as "0". The Preview Enabled value and the
            ' PreviewOverlay and PreviewRow attributes on the tables are derived from them below.
            Dim bYUIContainer As Boolean = False, bPreviewRow As Boolean = False, sPreviewOverlay As String = "0", sPreviewRow As String = "0"
            Dim oYUIContainer As XmlNode = Nothing, oPreviewRow As XmlNode = Nothing
            For Each oChildNode As XmlNode In oNode.ChildNodes
                sLCName = oChildNode.Name.ToLower
                ' The loop exits as soon as YUIContainer is found, so in that case sPreviewOverlay
                ' holds that extension's Enabled value.
                sPreviewOverlay = CType(oChildNode, XmlElement).GetAttribute("Enabled")
                Select Case sLCName
                    Case "extension"
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        If sExtName = "YUIContainer" Then
                            bYUIContainer = True
                            oYUIContainer = oChildNode
                            Exit For
                        End If
                End Select
            Next
            For Each oChildNode As XmlNode In oNode.ChildNodes
                sLCName = oChildNode.Name.ToLower
                ' The loop exits as soon as PreviewRow is found, so in that case sPreviewRow holds
                ' that extension's Enabled value.
                sPreviewRow = CType(oChildNode, XmlElement).GetAttribute("Enabled")
                Select Case sLCName
                    Case "extension"
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        If sExtName = "PreviewRow" Then
                            bPreviewRow = True
                            oPreviewRow = oChildNode
                            Exit For
                        End If
                End Select
            Next
            ' YUIContainer and PreviewRow merge into a single Preview extension, and the
            ' PreviewRow node is the one kept when it exists. Enabled becomes "1" if either source
            ' flag was "1". Every ExtTable under the kept node receives both flags as
            ' PreviewOverlay and PreviewRow. When both extensions existed, the YUIContainer node
            ' is removed.
            If bYUIContainer Or bPreviewRow Then
                Dim oPreview As XmlElement
                ' The PreviewRow node is kept when it exists, so the tables under its ExtProject
                ' receive the flags. When both extensions exist, the tables under YUIContainer's
                ' ExtProject, such as those built from the Container entry in the first step, are
                ' dropped with that node.
                If bPreviewRow Then
                    oPreview = oPreviewRow
                Else
                    oPreview = oYUIContainer
                End If
                oPreview.SetAttribute("Name", "Preview")
                oPreview.SetAttribute("Template", "preview.zip")
                oPreview.SetAttribute("XmlFile", "preview.xml")
                ' Example: YUIContainer Enabled "1" and PreviewRow Enabled "0" give Preview
                ' Enabled "1". Each ExtTable under the kept node then gets PreviewOverlay "1" and
                ' PreviewRow "0".
                If sPreviewOverlay = "1" Or sPreviewRow = "1" Then
                    oPreview.SetAttribute("Enabled", "1")
                Else
                    oPreview.SetAttribute("Enabled", "0")
                End If
                ' The walk goes ExtProject, then ExtDatabase, then ExtTable, matching lower-cased
                ' element names. Only attributes are set, so none of the nested enumerations
                ' change.
                For Each oPChildNode As XmlNode In oPreview.ChildNodes
                    If oPChildNode.Name.ToLower = "extproject" Then
                        For Each oTChildNode As XmlNode In oPChildNode.ChildNodes
                            If oTChildNode.Name.ToLower = "extdatabase" Then
                                For Each oExtTable As XmlNode In oTChildNode.ChildNodes
                                    If oExtTable.Name.ToLower = "exttable" Then
                                        CType(oExtTable, XmlElement).SetAttribute("PreviewOverlay", sPreviewOverlay)
                                        CType(oExtTable, XmlElement).SetAttribute("PreviewRow", sPreviewRow)
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
                ' The removal happens after the table walk and outside any loop over oNode's
                ' children.
                If bYUIContainer And bPreviewRow Then oNode.RemoveChild(oYUIContainer)
            End If
        End If

        Dim bIsHorizontal As Boolean = False
        ' This step runs for product types 1 and 2 and has no m_AllowUpgrade or m_UpgradeRequired
        ' test. It consumes the Graphical entries that the version 4 step for product type 2 may
        ' have edited.
        If m_SourceIntVer < 6 And m_TargetIntVer >= 6 And (m_TargetPrdType = 1 Or m_TargetPrdType = 2) Then
            For Each oChildNode As XmlNode In oNode.ChildNodes
                sLCName = oChildNode.Name.ToLower
                Select Case sLCName
                    Case "extension"
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        If sExtName = "Graphical" Then
                            ' bIsHorizontal is reset for the Graphical entry, and only its first
                            ' ExtProject child is read. An entry with no ExtProject stays not
                            ' horizontal, so it is removed.
                            bIsHorizontal = False
                            For Each oPChildNode As XmlNode In oChildNode.ChildNodes
                                If oPChildNode.Name.ToLower = "extproject" Then
                                    ' A missing Orientation reads as an empty string, so such an
                                    ' entry counts as not horizontal.
                                    bIsHorizontal = CType(oPChildNode, XmlElement).GetAttribute("Orientation")?.ToLower = "horizontal"
                                    Exit For
                                End If
                            Next
                            ' A horizontal Graphical menu becomes HorizontalMenu, and any other
                            ' orientation removes the extension. The Exit For means only the first
                            ' Graphical entry is handled.
                            If bIsHorizontal Then
                                CType(oChildNode, XmlElement).SetAttribute("Name", "HorizontalMenu")
                                CType(oChildNode, XmlElement).SetAttribute("Template", "horizontalmenu.zip")
                                CType(oChildNode, XmlElement).SetAttribute("XmlFile", "horizontalmenu.xml")
                            Else
                                oNode.RemoveChild(oChildNode)
                            End If
                            Exit For
                        End If
                End Select
            Next
        End If

        ' This step applies only to product type 2 crossing version 6. The first Gantt Chart entry
        ' found is switched on and the loop stops.
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 6 And m_TargetIntVer >= 6 And m_TargetPrdType = 2 Then
            For Each oChildNode As XmlNode In oNode.ChildNodes
                sLCName = oChildNode.Name.ToLower
                Select Case sLCName
                    Case "extension"
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        If sExtName = "Gantt Chart" Then
                            ' The Gantt Chart extension is switched on regardless of its stored
                            ' state.
                            CType(oChildNode, XmlElement).SetAttribute("Enabled", "1")
                            Exit For
                        End If
                End Select
            Next
        End If

        ' PHP and PHR targets crossing version 8 drop the first PHP Thumb Library entry. That
        ' includes one renamed from PHP Thumbnailer Class by a version 4 step earlier in this
        ' call. Neither Upgrade flag is tested here.
        If m_SourceIntVer < 8 And m_TargetIntVer >= 8 And (m_TargetProduct = "PHP" OrElse m_TargetProduct = "PHR") Then
            For Each oChildNode As XmlNode In oNode.ChildNodes
                sLCName = oChildNode.Name.ToLower
                Select Case sLCName
                    Case "extension"
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        If sExtName = "PHP Thumb Library" Then
                            oNode.RemoveChild(oChildNode)
                            Exit For
                        End If
                End Select
            Next
        End If

        ' Both name tests use the value read at the top of the iteration. Example: an ASPNETResize
        ' entry from a version 4 source is renamed to WebImageResize by the version 5 step, when
        ' that step runs, and is then removed here.
        If m_SourceIntVer < 8 And m_TargetIntVer >= 8 And (m_TargetProduct = "ASPX" OrElse m_TargetProduct = "ASRX") Then
            For Each oChildNode As XmlNode In oNode.ChildNodes
                sLCName = oChildNode.Name.ToLower
                Select Case sLCName
                    Case "extension"
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        If sExtName = "WebImageResize" Then
                            oNode.RemoveChild(oChildNode)
                        End If
                        ' Only Name changes here; Template and XmlFile keep their stored values.
                        If sExtName = "FCKeditorFileManager" Then
                            CType(oChildNode, XmlElement).SetAttribute("Name", "FileManager")
                        End If
                End Select
            Next
        End If

        ' AndAlso and OrElse short-circuit here, unlike the And and Or in most other conditions.
        ' All operands are plain comparisons, so the outcome is the same. bUseCaptcha is
        ' recomputed for each captcha entry. bUseDateTimePicker records whether any JSCalendar or
        ' DateTimePicker entry was seen.
        If m_AllowUpgrade AndAlso m_UpgradeRequired AndAlso m_SourceIntVer < 10 AndAlso m_TargetIntVer >= 10 AndAlso (m_TargetPrdType = 1 OrElse m_TargetPrdType = 2) Then
            Dim bUseCaptcha As Boolean = False, bUseDateTimePicker As Boolean = False
            For Each oChildNode As XmlNode In oNode.ChildNodes
                sLCName = oChildNode.Name.ToLower
                Select Case sLCName
                    Case "extension"
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        ' GetAttribute gives an empty string for a missing Name. The lower-cased
                        ' name drives the Select Case below, so "AspCaptcha" and "aspcaptcha" are
                        ' handled alike.
                        sExtName = sExtName?.ToLower
                        Select Case sExtName
                            ' These three names are the ones the version 1 mapping produces from
                            ' CAPTCHA for ASP, ASPX and other targets.
                            Case "captcha", "aspcaptcha", "aspnetcaptcha"
                                sAttribute = "UseReCaptcha"
                                sValue = GetExtProjAttr(oChildNode, sAttribute)
                                ' UseReCaptcha is read and then removed from the ExtProject. A
                                ' value of "1" turns any of the three captcha variants into
                                ' reCAPTCHA.
                                bUseCaptcha = (sValue = "1")
                                RemoveExtProjAttr(oChildNode, sAttribute)
                                If bUseCaptcha Then
                                    ' All three branches assign the same values. Every product
                                    ' therefore ends with Name reCAPTCHA, Template recaptcha.zip
                                    ' and XmlFile recaptcha.xml.
                                    If m_TargetProduct = "ASP" Then
                                        sElemName = "reCAPTCHA"
                                        sTemplate = "recaptcha.zip"
                                        sValue2 = "recaptcha.xml"
                                    ElseIf m_TargetProduct = "ASPX" Then
                                        sElemName = "reCAPTCHA"
                                        sTemplate = "recaptcha.zip"
                                        sValue2 = "recaptcha.xml"
                                    Else
                                        sElemName = "reCAPTCHA"
                                        sTemplate = "recaptcha.zip"
                                        sValue2 = "recaptcha.xml"
                                    End If
                                    CType(oChildNode, XmlElement).SetAttribute("Name", sElemName)
                                    CType(oChildNode, XmlElement).SetAttribute("Template", sTemplate)
                                    CType(oChildNode, XmlElement).SetAttribute("XmlFile", sValue2)
                                ElseIf m_TargetProduct = "ASPX" Then ' Changed to built-in captcha
                                    ' Example: an ASPX ASPNETCaptcha without UseReCaptcha "1"
                                    ' becomes the built-in Captcha with captcha.zip and
                                    ' captcha.xml. For other products, such an entry keeps its
                                    ' name and files and has only lost its UseReCaptcha setting.
                                    CType(oChildNode, XmlElement).SetAttribute("Name", "Captcha")
                                    CType(oChildNode, XmlElement).SetAttribute("Template", "captcha.zip")
                                    CType(oChildNode, XmlElement).SetAttribute("XmlFile", "captcha.xml")
                                End If
                            Case "jscalendar"
                                ' JSCalendar becomes DateTimePicker, including one appended or
                                ' renamed by the first step in this call. Its Enabled value and
                                ' its children are kept.
                                CType(oChildNode, XmlElement).SetAttribute("Name", "DateTimePicker")
                                ' IIf returns Object, hence ToString. For m_TargetPrdType 2 the
                                ' Template is an empty string.
                                CType(oChildNode, XmlElement).SetAttribute("Template", IIf(m_TargetPrdType = 1, "datetimepicker.zip", "").ToString())
                                CType(oChildNode, XmlElement).SetAttribute("XmlFile", "datetimepicker.xml")
                                bUseDateTimePicker = True
                            Case "datetimepicker"
                                ' An existing DateTimePicker only sets the flag, so a second one
                                ' is not appended below.
                                bUseDateTimePicker = True
                        End Select
                End Select
            Next
            ' For m_TargetPrdType 2, an enabled DateTimePicker with an empty Template is appended
            ' when neither JSCalendar nor DateTimePicker was found.
            If Not bUseDateTimePicker AndAlso m_TargetPrdType = 2 Then
                oExtension = currentXmlDoc.CreateElement("Extension")
                oNode.AppendChild(oExtension)
                oExtension.SetAttribute("Name", "DateTimePicker")
                oExtension.SetAttribute("Template", "")
                oExtension.SetAttribute("XmlFile", "datetimepicker.xml")
                oExtension.SetAttribute("Enabled", "1")
            End If
        End If

        ' Upgrade to v11
        If m_SourceIntVer < 11 And m_TargetIntVer >= 11 And (m_TargetPrdType = 1 OrElse m_TargetPrdType = 2) Then
            ' This step runs for product types 1 and 2 without the Upgrade flags. HorizontalMenu
            ' is the name the version 6 step gives a horizontal Graphical menu, and PHPExcel is
            ' renamed here.
            For Each oChildNode As XmlNode In oNode.ChildNodes
                sLCName = oChildNode.Name.ToLower
                Select Case sLCName
                    Case "extension"
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        sValue2 = CType(oChildNode, XmlElement).GetAttribute("Enabled")
                        ' HorizontalMenu is removed whether enabled or not. Only an enabled one
                        ' marks every menu child with MenuNavbar "1" and passes Brand and
                        ' BrandHref up to the project.
                        If String.Compare(sExtName, "HorizontalMenu", True) = 0 Then
                            If sValue2 = "1" Then
                                ' Menu elements are found among oNode's direct children, the same
                                ' list the outer loop walks. Only attributes are set on them, so
                                ' the outer enumeration is not altered by this inner loop.
                                For Each oPNode As XmlNode In oNode.ChildNodes
                                    If oPNode.Name.ToLower() = "menu" Then
                                        CType(oPNode, XmlElement).SetAttribute("MenuNavbar", "1")
                                    End If
                                Next
                                ' Move brand logo to project level
                                Dim sBrand = GetExtProjAttr(oChildNode, "Brand")
                                ' Brand fills HeaderLogo only when the project has none, so an
                                ' existing project logo is kept.
                                If Not String.IsNullOrEmpty(sBrand) Then
                                    sExtName = oNode.GetAttribute("HeaderLogo")
                                    If String.IsNullOrEmpty(sExtName) Then
                                        oNode.SetAttribute("HeaderLogo", sBrand)
                                    End If
                                End If
                                Dim sBrandHref = GetExtProjAttr(oChildNode, "BrandHref")
                                ' BrandHref is copied only when the project has no BrandHref of
                                ' its own.
                                If Not String.IsNullOrEmpty(sBrandHref) Then
                                    sExtName = oNode.GetAttribute("BrandHref")
                                    If String.IsNullOrEmpty(sExtName) Then
                                        oNode.SetAttribute("BrandHref", sBrandHref)
                                    End If
                                End If
                            End If
                            oNode.RemoveChild(oChildNode)
                        End If
                        If String.Compare(sExtName, "PHPExcel", True) = 0 Then
                            ' PHPExcel matches in any letter case and becomes PhpSpreadsheet with
                            ' its own template files. The version 12 step then finds it under that
                            ' name and converts its PageOrientation values.
                            CType(oChildNode, XmlElement).SetAttribute("Name", "PhpSpreadsheet")
                            CType(oChildNode, XmlElement).SetAttribute("Template", "phpspreadsheet.zip")
                            CType(oChildNode, XmlElement).SetAttribute("XmlFile", "phpspreadsheet.xml")

                        End If
                End Select
            Next
        End If

        ' Upgrade to v12
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 12 And m_TargetIntVer >= 12 And m_TargetPrdType = 1 Then
            ' This step requires both Upgrade flags and product type 1. Every test uses the name
            ' read before any rename in this iteration. String.Compare with True ignores letter
            ' case, so "dompdf" and "DOMPDF" are treated alike.
            For Each oChildNode As XmlNode In oNode.ChildNodes
                sLCName = oChildNode.Name.ToLower
                Select Case sLCName
                    Case "extension"
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        sValue2 = CType(oChildNode, XmlElement).GetAttribute("Enabled")
                        ' FCKeditorFileManager becomes FileManager here with filemanager.zip and
                        ' filemanager.xml. The version 8 step for ASPX and ASRX changes the Name
                        ' alone.
                        If String.Compare(sExtName, "FCKeditorFileManager", True) = 0 Then
                            CType(oChildNode, XmlElement).SetAttribute("Name", "FileManager")
                            CType(oChildNode, XmlElement).SetAttribute("Template", "filemanager.zip")
                            CType(oChildNode, XmlElement).SetAttribute("XmlFile", "filemanager.xml")
                        End If
                        If String.Compare(sExtName, "DOMPDF", True) = 0 Then ' renamed "DOMPDF" to "dompdf"
                            CType(oChildNode, XmlElement).SetAttribute("Name", "dompdf")
                        End If
                        If String.Compare(sExtName, "PhpSpreadsheet", True) = 0 Then
                            ' The walk goes ExtProject, then ExtDatabase, then ExtTable, then
                            ' Properties. Only table-level Properties blocks are converted for
                            ' PhpSpreadsheet.
                            For Each oExtProjectNode As XmlNode In oChildNode.ChildNodes
                                If oExtProjectNode.Name.ToLower = "extproject" Then
                                    For Each oDatabaseNode As XmlNode In oExtProjectNode.ChildNodes
                                        If oDatabaseNode.Name.ToLower = "extdatabase" Then
                                            For Each oTableNode As XmlNode In oDatabaseNode.ChildNodes
                                                If oTableNode.Name.ToLower = "exttable" Then
                                                    For Each oPropertiesNode As XmlNode In oTableNode.ChildNodes
                                                        If oPropertiesNode.Name?.ToLower = "properties" Then
                                                            ' Each Properties element is expected to hold a
                                                            ' CDATA section as its first child containing a JSON
                                                            ' array of AGProperty, and the cast throws for any
                                                            ' other node type. The block is re-serialized
                                                            ' whenever PageOrientation exists. "portrait" and
                                                            ' "landscape" map to the constant names; any other
                                                            ' value is written back unchanged.
                                                            Dim data = CType(oPropertiesNode.FirstChild, XmlCDataSection).Data
                                                            Dim props = JsonConvert.DeserializeObject(Of List(Of AGProperty))(data)
                                                            ' The lambda compares Ids with the VB = operator,
                                                            ' which Option Compare Text makes case-insensitive.
                                                            ' So "pageorientation" is found as well. Find
                                                            ' returns only the first match.
                                                            Dim prop As AGProperty = props.Find(Function(x) x.Id = "PageOrientation")
                                                            If prop IsNot Nothing Then
                                                                ' This comparison also ignores letter case, so
                                                                ' "Portrait" maps too. Example: a Value of
                                                                ' "landscape" becomes "ORIENTATION_LANDSCAPE", and a
                                                                ' Value already stored as "ORIENTATION_PORTRAIT" is
                                                                ' written back unchanged.
                                                                If Convert.ToString(prop.Value) = "portrait" Then
                                                                    prop.Value = "ORIENTATION_PORTRAIT"
                                                                ElseIf Convert.ToString(prop.Value) = "landscape" Then
                                                                    prop.Value = "ORIENTATION_LANDSCAPE"
                                                                End If
                                                                data = JsonConvert.SerializeObject(props)
                                                                CType(oPropertiesNode.FirstChild, XmlCDataSection).Data = data
                                                            End If
                                                        End If
                                                    Next
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            Next
                        End If

                        ' The DOMPDF test uses the name read before the rename above. So an entry
                        ' just renamed to dompdf, or already stored that way, is handled here too.
                        If String.Compare(sExtName, "DOMPDF", True) = 0 Then
                            For Each oExtProjectNode As XmlNode In oChildNode.ChildNodes
                                If oExtProjectNode.Name.ToLower = "extproject" Then
                                    For Each oDatabaseNode As XmlNode In oExtProjectNode.ChildNodes
                                        If oDatabaseNode.Name.ToLower = "extdatabase" Then
                                            For Each oTableNode As XmlNode In oDatabaseNode.ChildNodes
                                                If oTableNode.Name.ToLower = "exttable" Then
                                                    For Each oPropertiesNode As XmlNode In oTableNode.ChildNodes
                                                        If oPropertiesNode.Name?.ToLower = "properties" Then
                                                            Dim data = CType(oPropertiesNode.FirstChild, XmlCDataSection).Data
                                                            Dim props = JsonConvert.DeserializeObject(Of List(Of AGProperty))(data)
                                                            Dim prop As AGProperty
                                                            ' ExportList and ExportView are added as Boolean "1"
                                                            ' only when absent. Existing entries keep their
                                                            ' values.
                                                            prop = props.Find(Function(x) x.Id = "ExportList")
                                                            If prop Is Nothing Then
                                                                prop = New AGProperty()
                                                                prop.Id = "ExportList"
                                                                prop.Type = "Boolean"
                                                                prop.Value = "1"
                                                                props.Add(prop)
                                                            End If
                                                            prop = props.Find(Function(x) x.Id = "ExportView")
                                                            If prop Is Nothing Then
                                                                prop = New AGProperty()
                                                                prop.Id = "ExportView"
                                                                prop.Type = "Boolean"
                                                                prop.Value = "1"
                                                                props.Add(prop)
                                                            End If
                                                            ' Example: a block holding only ExportList with
                                                            ' Value "0" keeps that entry and gains ExportView
                                                            ' "1" at the end. The block is re-serialized even
                                                            ' when both entries already existed and nothing was
                                                            ' added.
                                                            data = JsonConvert.SerializeObject(props)
                                                            CType(oPropertiesNode.FirstChild, XmlCDataSection).Data = data
                                                        End If
                                                    Next
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            Next
                        End If

                        ' Rename ScrollingTable to FixedHeaderTable
                        Dim projectResetHeight = GetProjectProperty(oNode, "LayoutResetHeight")
                        If String.Compare(sExtName, "ScrollingTable", True) = 0 Then
                            For Each oExtProjectNode As XmlNode In oChildNode.ChildNodes
                                If oExtProjectNode.Name.ToLower() = "extproject" Then
                                    ' A Properties child directly under ExtProject is converted at
                                    ' that level. An ExtDatabase child leads on to table-level
                                    ' Properties blocks. Both kinds are handled in one pass over
                                    ' the ExtProject's children.
                                    For Each oPropsNode As XmlNode In oExtProjectNode.ChildNodes
                                        If oPropsNode.Name?.ToLower = "properties" Then
                                            Dim data = CType(oPropsNode.FirstChild, XmlCDataSection).Data
                                            Dim props = JsonConvert.DeserializeObject(Of List(Of AGProperty))(data)
                                            Dim prop As AGProperty
                                            ' UseOverlayScrollbars takes the opposite of the
                                            ' project's LayoutResetHeight. A "1" there gives "0"
                                            ' here, and anything else, including a missing value,
                                            ' gives "1". This holds whether the property is
                                            ' updated or newly added.
                                            prop = props.Find(Function(x) x.Id = "UseOverlayScrollbars")
                                            If prop IsNot Nothing Then
                                                ' Negate old value
                                                prop.Value = IIf(projectResetHeight = "1", "0", "1")
                                            Else
                                                prop = New AGProperty()
                                                prop.Id = "UseOverlayScrollbars"
                                                prop.Type = "Boolean"
                                                ' Negate old value
                                                prop.Value = IIf(projectResetHeight = "1", "0", "1")
                                                props.Add(prop)
                                            End If
                                            ' The ExtProject-level block is re-serialized after
                                            ' UseOverlayScrollbars is updated or added. IIf
                                            ' returns Object, and that value is stored in Value as
                                            ' it is.
                                            data = JsonConvert.SerializeObject(props)
                                            CType(oPropsNode.FirstChild, XmlCDataSection).Data = data
                                        ElseIf oPropsNode.Name?.ToLower = "extdatabase" Then
                                            For Each oTableNode As XmlNode In oPropsNode.ChildNodes
                                                If oTableNode.Name?.ToLower = "exttable" Then
                                                    For Each oPropertiesNode As XmlNode In oTableNode.ChildNodes
                                                        If oPropertiesNode.Name?.ToLower = "properties" Then
                                                            Dim data = CType(oPropertiesNode.FirstChild, XmlCDataSection).Data
                                                            Dim props = JsonConvert.DeserializeObject(Of List(Of AGProperty))(data)
                                                            Dim prop As AGProperty
                                                            ' Table-level entries are renamed in place with
                                                            ' values kept: Scrollable to Enabled, ScrollWidth to
                                                            ' TableWidth, ScrollHeight to TableHeight. Find
                                                            ' renames only the first entry of each Id.
                                                            prop = props.Find(Function(x) x.Id = "Scrollable")
                                                            If prop IsNot Nothing Then
                                                                prop.Id = "Enabled"
                                                            End If
                                                            prop = props.Find(Function(x) x.Id = "ScrollWidth")
                                                            If prop IsNot Nothing Then
                                                                prop.Id = "TableWidth"
                                                            End If
                                                            prop = props.Find(Function(x) x.Id = "ScrollHeight")
                                                            If prop IsNot Nothing Then
                                                                prop.Id = "TableHeight"
                                                            End If
                                                            ' Example: entries Scrollable "1" and ScrollWidth
                                                            ' "100%" become Enabled "1" and TableWidth "100%".
                                                            ' The Id lambdas ignore letter case under Option
                                                            ' Compare Text. The block is re-serialized even when
                                                            ' none of the three Ids is present.
                                                            data = JsonConvert.SerializeObject(props)
                                                            CType(oPropertiesNode.FirstChild, XmlCDataSection).Data = data
                                                        End If
                                                    Next
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            Next
                            ' The extension is renamed only after its property blocks are
                            ' converted. Every ScrollingTable entry is converted, whether enabled
                            ' or not.
                            CType(oChildNode, XmlElement).SetAttribute("Name", "FixedHeaderTable")
                            CType(oChildNode, XmlElement).SetAttribute("Template", "fixedheadertable.zip")
                            CType(oChildNode, XmlElement).SetAttribute("XmlFile", "fixedheadertable.xml")
                        End If
                End Select
            Next
        End If

        ' Upgrade to v14
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 14 And m_TargetIntVer >= 14 And m_TargetPrdType = 1 Then
            ' Rename Extension
            For Each oChildNode As XmlNode In oNode.ChildNodes
                ' This step requires both Upgrade flags and product type 1. Each extension is
                ' first re-addressed through its XmlFile. Chartjs and Preview then have their
                ' property blocks converted, and TimePicker field settings are pruned. Finally,
                ' duplicate names are removed across the document.
                sLCName = oChildNode.Name.ToLower
                Select Case sLCName
                    Case "extension"
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        sValue2 = CType(oChildNode, XmlElement).GetAttribute("Enabled")
                        Dim sXmlFile = CType(oChildNode, XmlElement).GetAttribute("XmlFile")
                        ' A missing XmlFile gives an empty base name, which is never in the list,
                        ' so that extension is disabled below.
                        Dim sName = Path.GetFileNameWithoutExtension(sXmlFile)
                        ' The list is rebuilt for each extension entry, so the product-specific
                        ' additions below never pile up across iterations.
                        Dim arExts As List(Of String) = New List(Of String) From {
                            "audittrail",
                            "captcha",
                            "chartjs",
                            "ckeditor",
                            "datetimepicker",
                            "fieldencryption",
                            "fieldvisibility",
                            "filemanager",
                            "fixedheadertable",
                            "preview",
                            "recaptcha",
                            "timepicker",
                            "tinymce"
                        }
                        ' Every target other than ASPX gets the PHP export extensions.
                        If m_TargetProduct = "ASPX" Then
                            arExts.Add("pdfexport")
                            arExts.Add("excelexport")
                            arExts.Add("wordexport")
                        Else
                            arExts.Add("dompdf")
                            arExts.Add("phpspreadsheet")
                            arExts.Add("phpword")
                        End If

                        ' The XmlFile base name decides support. For example, "ckeditor.xml" gives
                        ' "ckeditor", which becomes "@phpmaker/ckeditor" or
                        ' "@aspnetmaker/ckeditor" in both Name and Template. List.Contains
                        ' compares ordinally, so the base name must already be lower case to
                        ' match.
                        If arExts.Contains(sName) Then ' In root folder
                            sName = "@" & If(m_TargetProduct = "ASPX", "aspnetmaker", "phpmaker") & "/" & sName
                            ' XmlFile is left as it was, and Name and Template both receive the
                            ' same prefixed string.
                            CType(oChildNode, XmlElement).SetAttribute("Name", sName)
                            CType(oChildNode, XmlElement).SetAttribute("Template", sName)
                        Else ' Not supported
                            ' Extensions outside the list stay in the project with their old Name
                            ' and Template, only switched off.
                            CType(oChildNode, XmlElement).SetAttribute("Enabled", "0")
                        End If

                        ' Convert project properties data
                        If String.Compare(sExtName, "Chartjs", True) = 0 Then
                            For Each oExtProjectNode As XmlNode In oChildNode.ChildNodes
                                If oExtProjectNode.Name.ToLower = "extproject" Then
                                    For Each oDatabaseNode As XmlNode In oExtProjectNode.ChildNodes
                                        If oDatabaseNode.Name.ToLower = "extdatabase" Then
                                            For Each oTableNode As XmlNode In oDatabaseNode.ChildNodes
                                                If oTableNode.Name.ToLower = "exttable" Then
                                                    ' Chart settings sit one level deeper than table
                                                    ' settings: ExtTable, then ExtChart, then
                                                    ' Properties.
                                                    For Each oExtChartNode As XmlNode In oTableNode.ChildNodes
                                                        If oExtChartNode.Name.ToLower = "extchart" Then
                                                            For Each oPropertiesNode As XmlNode In oExtChartNode.ChildNodes
                                                                If oPropertiesNode.Name?.ToLower = "properties" Then
                                                                    Dim data = CType(oPropertiesNode.FirstChild, XmlCDataSection).Data
                                                                    Dim props = JsonConvert.DeserializeObject(Of List(Of AGProperty))(data)
                                                                    ' FindAll returns a separate list, so props can gain
                                                                    ' and lose entries inside the loop. Examples:
                                                                    ' "options.cutoutPercentage" becomes
                                                                    ' "options.cutout", "options.legend.position"
                                                                    ' becomes "options.plugins.legend.position", and
                                                                    ' "options.tooltips.mode" becomes
                                                                    ' "options.plugins.tooltip.mode". Type and value are
                                                                    ' copied, and the renamed entries move to the end of
                                                                    ' the array.
                                                                    Dim targetProps = props.FindAll(Function(x) x.Id = "options.cutoutPercentage" OrElse
                                                                    x.Id.StartsWith("options.legend.") OrElse
                                                                    x.Id.StartsWith("options.title.") OrElse
                                                                    x.Id.StartsWith("options.tooltips."))
                                                                    ' Example: "options.title.text" becomes
                                                                    ' "options.plugins.title.text". The Replace calls
                                                                    ' run in a chain on the whole Id, and each one
                                                                    ' matches only the prefix it names.
                                                                    For Each sourceProp As AGProperty In targetProps
                                                                        Dim targetProp As New AGProperty With {
                                                                    .Id = sourceProp.Id.Replace("options.cutoutPercentage", "options.cutout").
                                                                    Replace("options.legend.", "options.plugins.legend.").
                                                                    Replace("options.title.", "options.plugins.title.").
                                                                    Replace("options.tooltips.", "options.plugins.tooltip."),
                                                                    .Type = sourceProp.Type,
                                                                    .Value = sourceProp.Value
                                                                }
                                                                        props.Add(targetProp)
                                                                        props.Remove(sourceProp)
                                                                    Next
                                                                    data = JsonConvert.SerializeObject(props)
                                                                    CType(oPropertiesNode.FirstChild, XmlCDataSection).Data = data
                                                                End If
                                                            Next
                                                        End If
                                                    Next
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            Next
                        End If

                        ' The four Preview project properties are appended without checking for
                        ' existing entries of the same Id.
                        If String.Compare(sExtName, "Preview", True) = 0 Then
                            For Each oExtProjectNode As XmlNode In oChildNode.ChildNodes
                                If oExtProjectNode.Name.ToLower = "extproject" Then
                                    For Each oPropsNode As XmlNode In oExtProjectNode.ChildNodes
                                        If oPropsNode.Name?.ToLower = "properties" Then
                                            Dim data = CType(oPropsNode.FirstChild, XmlCDataSection).Data
                                            Dim props = JsonConvert.DeserializeObject(Of List(Of AGProperty))(data)
                                            Dim prop As AGProperty
                                            ' The Icon value appended here, "fas fa-caret-right
                                            ' fa-fw", is later rewritten to the "fa-solid" form by
                                            ' the version 24 step when that step runs.
                                            prop = New AGProperty()
                                            prop.Id = "Icon"
                                            prop.Type = "String"
                                            prop.Value = "fas fa-caret-right fa-fw"
                                            props.Add(prop)
                                            prop = New AGProperty()
                                            prop.Id = "PopoverDelay"
                                            prop.Type = "String"
                                            prop.Value = "{ show: 100, hide: 500 }"
                                            props.Add(prop)
                                            prop = New AGProperty()
                                            prop.Id = "PopoverPlacement"
                                            prop.Type = "String"
                                            prop.Value = "default"
                                            props.Add(prop)
                                            prop = New AGProperty()
                                            prop.Id = "Selector"
                                            prop.Type = "String"
                                            prop.Value = ".ew-preview-btn"
                                            props.Add(prop)
                                            data = JsonConvert.SerializeObject(props)
                                            CType(oPropsNode.FirstChild, XmlCDataSection).Data = data
                                        End If
                                    Next

                                    ' Convert field property
                                    For Each oTblNode As XmlNode In oExtProjectNode.ChildNodes
                                        If oTblNode.Name.ToLower = "extdatabase" Then
                                            For Each oFldNode As XmlNode In oTblNode.ChildNodes
                                                If oFldNode.Name.ToLower = "exttable" Then
                                                    For Each oPropsNode As XmlNode In oFldNode.ChildNodes
                                                        If oPropsNode.Name?.ToLower = "properties" Then
                                                            Dim data = CType(oPropsNode.FirstChild, XmlCDataSection).Data
                                                            ' This table pass runs within the same ExtProject
                                                            ' iteration, after the ExtProject-level Properties
                                                            ' pass. It reads PreviewRow from the table's JSON
                                                            ' block, not from the ExtTable attribute set by the
                                                            ' version 6 merge.
                                                            Dim props = JsonConvert.DeserializeObject(Of List(Of AGProperty))(data)
                                                            ' Each table gets a Type property: "row" when
                                                            ' PreviewRow is "1", "popover" otherwise.
                                                            Dim prop As AGProperty = props.Find(Function(x) x.Id = "PreviewRow")
                                                            Dim prop2 As New AGProperty()
                                                            prop2.Id = "Type"
                                                            prop2.Type = "String"
                                                            prop2.Value = IIf(prop.Value.ToString() = "1", "row", "popover")
                                                            props.Add(prop2)
                                                            data = JsonConvert.SerializeObject(props)
                                                            CType(oPropsNode.FirstChild, XmlCDataSection).Data = data
                                                        End If
                                                    Next
                                                End If
                                            Next
                                        End If
                                    Next

                                End If
                            Next

                        End If

                End Select

                ' Every TimeFormat entry is removed from each ExtField property block of the
                ' TimePicker extension. The FindAll copy lets props shrink inside the loop.
                If String.Compare(sExtName, "TimePicker", True) = 0 Then
                    For Each oExtProjectNode As XmlNode In oChildNode.ChildNodes
                        If oExtProjectNode.Name.ToLower = "extproject" Then
                            For Each oTblNode As XmlNode In oExtProjectNode.ChildNodes
                                If oTblNode.Name.ToLower = "extdatabase" Then
                                    For Each oFldNode As XmlNode In oTblNode.ChildNodes
                                        If oFldNode.Name.ToLower = "exttable" Then
                                            For Each oSubFldNode As XmlNode In oFldNode.ChildNodes
                                                If oSubFldNode.Name.ToLower = "extfield" Then
                                                    For Each oPropsNode As XmlNode In oSubFldNode.ChildNodes
                                                        If oPropsNode.Name?.ToLower = "properties" Then
                                                            Dim data = CType(oPropsNode.FirstChild, XmlCDataSection).Data
                                                            Dim props = JsonConvert.DeserializeObject(Of List(Of AGProperty))(data)
                                                            ' Example: a field block holding a TimeFormat entry
                                                            ' loses it. A block without TimeFormat is
                                                            ' re-serialized with its entries unchanged. The Id
                                                            ' lambda ignores letter case under Option Compare
                                                            ' Text.
                                                            Dim targetProps As List(Of AGProperty) = props.FindAll(Function(x) x.Id = "TimeFormat")
                                                            For Each sourceProp As AGProperty In targetProps
                                                                props.Remove(sourceProp)
                                                            Next
                                                            data = JsonConvert.SerializeObject(props)
                                                            CType(oPropsNode.FirstChild, XmlCDataSection).Data = data
                                                        End If
                                                    Next
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    Next
                End If
            Next


            ' The XPath starts at the document root, so it collects Extension children of any
            ' Project element, not only those of oNode. The first entry of each Name is kept and
            ' later ones are removed. List.Contains compares ordinally, so two names that differ
            ' only in letter case are both kept.
            Dim oExtNodes As XmlNodeList = oNode.SelectNodes("//Project/Extension")
            ' aryExtNames records each Name the first time it is seen. oExtNames only holds the
            ' node currently being checked.
            Dim oExtNames As XmlNode = Nothing, aryExtNames As New List(Of String)
            For Each oChildNode As XmlNode In oExtNodes
                oExtNames = oChildNode
                Dim sDupName = CType(oExtNames, XmlElement).GetAttribute("Name")
                ' Entries that the renames above made equal, for example two extensions whose
                ' XmlFile gave the same prefixed Name, collapse to the first one in document
                ' order.
                If aryExtNames.Contains(sDupName) Then
                    oNode.RemoveChild(oExtNames)
                Else
                    aryExtNames.Add(sDupName)
                End If
            Next
        End If

        ' Upgrade to v15
        If m_SourceIntVer < 15 And m_TargetIntVer >= 15 And (m_TargetPrdType = 1 OrElse m_TargetPrdType = 2) Then
            ' This step runs for product types 1 and 2 without the Upgrade flags. It consumes the
            ' FixedHeaderTable entries produced from ScrollingTable by the version 12 step, under
            ' either their plain or prefixed name.
            For Each oChildNode As XmlNode In oNode.ChildNodes
                sLCName = oChildNode.Name.ToLower
                Select Case sLCName
                    Case "extension"
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        sValue2 = CType(oChildNode, XmlElement).GetAttribute("Enabled")
                        ' EndsWith matches both "FixedHeaderTable" and prefixed names such as
                        ' "@phpmaker/fixedheadertable". The extension is always dropped, and only
                        ' an enabled one sets the project property UseFixedHeaderTable to "1".
                        If sExtName.EndsWith("fixedheadertable", StringComparison.InvariantCultureIgnoreCase) Then
                            If sValue2 = "1" Then
                                SetProjectProperty(oNode, "UseFixedHeaderTable", "1")
                            End If
                            oNode.RemoveChild(oChildNode)
                        End If
                End Select
            Next
        End If

        ' Upgrade to v24
        If m_SourceIntVer < 24 And m_TargetIntVer >= 24 And m_TargetPrdType = 1 Then
            'Add remove xss extension
            oExtension = currentXmlDoc.CreateElement("Extension")
            ' The removexss entry is appended before the scans below, so they walk it as well. It
            ' matches none of their name tests.
            oNode.AppendChild(oExtension)
            ' Example: target ASPX gives "@aspnetmaker/removexss" for both Name and Template, and
            ' any other product gives "@phpmaker/removexss".
            Dim sName As String = "@" & If(m_TargetProduct = "ASPX", "aspnetmaker", "phpmaker") & "/removexss"
            oExtension.SetAttribute("Name", sName)
            oExtension.SetAttribute("Template", sName)
            oExtension.SetAttribute("XmlFile", "removexss.xml")
            ' Enabled mirrors the RemoveXSS project property read through GetProjectProperty. "1"
            ' gives "1", and anything else, including an empty value, gives "0".
            oExtension.SetAttribute("Enabled", If(GetProjectProperty(oNode, "RemoveXSS") = "1", "1", "0"))
            'Set TinyMCE extension to be enabled if CKEditor extension is used
            Dim oTinyMce As XmlNode = Nothing, oCKeditor As XmlNode = Nothing
            ' TinyMCE is looked up first so the CKEditor step below can tell whether to rename
            ' CKEditor or fold it into the existing TinyMCE.
            For Each oChildNode As XmlNode In oNode.ChildNodes
                sLCName = oChildNode.Name.ToLower
                Select Case sLCName
                    Case "extension"
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        ' The first entry whose Name ends with "tinymce", in any letter case, is
                        ' remembered. The test matches both "TinyMCE" and "@phpmaker/tinymce".
                        If sExtName.EndsWith("tinymce", StringComparison.InvariantCultureIgnoreCase) Then
                            oTinyMce = oChildNode
                            Exit For
                        End If
                End Select
            Next
            For Each oChildNode As XmlNode In oNode.ChildNodes
                sLCName = oChildNode.Name.ToLower
                Select Case sLCName
                    Case "extension"
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        If sExtName.EndsWith("Preview", StringComparison.InvariantCultureIgnoreCase) Then
                            ' Example: "fas fa-caret-right fa-fw" becomes "fa-solid fa-caret-right
                            ' fa-fw". An empty Icon is not written.
                            Dim iconVal = GetExtProjAttr(oChildNode, "Icon")
                            If Not String.IsNullOrEmpty(iconVal) Then
                                ' Only the "fas fa-caret-right" text is replaced, so other icon
                                ' values pass through unchanged.
                                SetExtProjAttr(oChildNode, "Icon", iconVal.Replace("fas fa-caret-right", "fa-solid fa-caret-right"), "String")
                            End If
                        End If
                        If sExtName.EndsWith("awssns", StringComparison.InvariantCultureIgnoreCase) Then
                            ' awssns becomes symfonynotifiersms in Name, Template and XmlFile. The
                            ' old Region, Key and Secret settings are left in the ExtProject.
                            CType(oChildNode, XmlElement).SetAttribute("Name", Replace(CType(oChildNode, XmlElement).GetAttribute("Name"), "awssns", "symfonynotifiersms"))
                            CType(oChildNode, XmlElement).SetAttribute("Template", Replace(CType(oChildNode, XmlElement).GetAttribute("Template"), "awssns", "symfonynotifiersms"))
                            CType(oChildNode, XmlElement).SetAttribute("XmlFile", Replace(CType(oChildNode, XmlElement).GetAttribute("XmlFile"), "awssns", "symfonynotifiersms"))
                            Dim region = GetExtProjAttr(oChildNode, "Region")
                            Dim key = GetExtProjAttr(oChildNode, "Key")
                            Dim secret = GetExtProjAttr(oChildNode, "Secret")
                            SetExtProjAttr(oChildNode, "Service", "AmazonSns", "String")
                            SetExtProjAttr(oChildNode, "Dsn", "sns://" & key & ":" & secret & "@default?region=" & region, "String")
                        End If
                        If sExtName.EndsWith("ckeditor", StringComparison.InvariantCultureIgnoreCase) Then
                            ' For PHP, the ckeditor entry stays and only its Version setting is
                            ' normalised. For ASPX it is renamed or folded into TinyMCE. Other
                            ' products leave it as it is.
                            If m_TargetProduct = "PHP" Then
                                Dim version = GetExtProjAttr(oChildNode, "Version")
                                ' Example: "dev-stable/basic" becomes "dev-full/basic" and then
                                ' "dev-full". Only a final "/" segment made of word characters is
                                ' removed.
                                version = Regex.Replace(version, "^dev-stable", "dev-full") ' Fix incorrect version
                                version = Regex.Replace(version, "/(\w*)$", "") ' Remove trailing /xxx part
                                SetExtProjAttr(oChildNode, "Version", version, "String")
                            ElseIf m_TargetProduct = "ASPX" Then
                                ' Without TinyMCE, CKEditor is renamed to tinymce in place. With
                                ' TinyMCE, TinyMCE is enabled and the CKEditor node is remembered
                                ' for removal after the loop.
                                If oTinyMce Is Nothing Then ' Do not have the TinyMCE extension
                                    ' Example: "@aspnetmaker/ckeditor" becomes
                                    ' "@aspnetmaker/tinymce", and an XmlFile of "ckeditor.xml"
                                    ' becomes "tinymce.xml". Enabled and the entry's children stay
                                    ' as they were.
                                    CType(oChildNode, XmlElement).SetAttribute("Name", Replace(CType(oChildNode, XmlElement).GetAttribute("Name"), "ckeditor", "tinymce"))
                                    CType(oChildNode, XmlElement).SetAttribute("Template", Replace(CType(oChildNode, XmlElement).GetAttribute("Template"), "ckeditor", "tinymce"))
                                    CType(oChildNode, XmlElement).SetAttribute("XmlFile", Replace(CType(oChildNode, XmlElement).GetAttribute("XmlFile"), "ckeditor", "tinymce"))
                                Else
                                    oCKeditor = oChildNode
                                    CType(oTinyMce, XmlElement).SetAttribute("Enabled", "1")
                                End If
                            End If
                        End If
                        ' Move entity class names to the table attribute EntityName
                        If sExtName.EndsWith("entity", StringComparison.InvariantCultureIgnoreCase) And m_TargetProduct = "ASPX" Then
                            For Each oProjNode As XmlNode In oChildNode.ChildNodes
                                If oProjNode.Name.ToLower = "extproject" Then
                                    For Each oDbNode As XmlNode In oProjNode.ChildNodes
                                        If oDbNode.Name.ToLower = "extdatabase" Then
                                            For Each otbl As XmlNode In oDbNode.ChildNodes
                                                If otbl.Name.ToLower = "exttable" Then
                                                    ' TblName on each ExtTable names the project table
                                                    ' that SetTableAtt gives the EntityName attribute. A
                                                    ' ClassName that is missing or empty is not copied.
                                                    Dim tblName = CType(otbl, XmlElement).GetAttribute("TblName")
                                                    For Each otblproperty As XmlNode In otbl.ChildNodes
                                                        If otblproperty.Name?.ToLower = "properties" Then
                                                            Dim data = CType(otblproperty.FirstChild, XmlCDataSection).Data
                                                            Dim props = JsonConvert.DeserializeObject(Of List(Of AGProperty))(data)
                                                            Dim prop As AGProperty = props.Find(Function(x) x.Id = "ClassName")
                                                            If prop IsNot Nothing AndAlso Not String.IsNullOrEmpty(Convert.ToString(prop.Value)) Then
                                                                Call SetTableAtt(oNode, tblName, "EntityName", Convert.ToString(prop.Value))
                                                            End If
                                                        End If
                                                    Next
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            Next
                            ' The entity entry is removed from the project once its ClassName
                            ' values have been copied onto the tables.
                            oNode.RemoveChild(oChildNode)
                        End If
                End Select
            Next
            ' The CKEditor removal waits until here so ChildNodes is not altered during the loop
            ' above.
            If m_TargetProduct = "ASPX" And oCKeditor IsNot Nothing Then
                oNode.RemoveChild(oCKeditor)
            End If
        End If

        ' Upgrade to version 2025
        If m_TargetIntVer >= 25 And m_TargetPrdType = 1 Then
            ' n2Extension will hold the first TinyMCE entry. n2TinyMce ends up holding a CKEditor
            ' entry that is removed after the scan.
            Dim n2Extension As XmlElement = Nothing, n2TinyMce As XmlNode = Nothing
            Dim sExt As String

            n2Extension = Nothing
            For Each oChildNode As XmlNode In oNode.ChildNodes
                sLCName = oChildNode.Name.ToLower
                Select Case sLCName
                    Case "extension"
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        ' The first TinyMCE found is set to Version "6". It is also the extension
                        ' enabled below when a CKEditor entry is folded into it.
                        If sExtName.EndsWith("tinymce", StringComparison.InvariantCultureIgnoreCase) Then
                            n2Extension = oChildNode
                            ' This step has no source-version test. So Version "6" is written
                            ' again each time a product type 1 project with TinyMCE is converted
                            ' to target 25 or later.
                            Call SetExtProjAttr(oChildNode, "Version", "6", "String")
                            Exit For
                        End If
                End Select
            Next
            For Each oChildNode As XmlNode In oNode.ChildNodes
                sLCName = oChildNode.Name.ToLower
                Select Case sLCName
                    Case "extension"
                        sExtName = CType(oChildNode, XmlElement).GetAttribute("Name")
                        ' Without TinyMCE, CKEditor is renamed to tinymce in place and set to
                        ' Version "6". With TinyMCE, TinyMCE is enabled and the CKEditor node is
                        ' removed after the loop.
                        If sExtName.EndsWith("ckeditor", StringComparison.InvariantCultureIgnoreCase) Then
                            ' Example: with no TinyMCE, "@phpmaker/ckeditor" becomes
                            ' "@phpmaker/tinymce" with Version "6". With TinyMCE present, TinyMCE
                            ' is enabled and the CKEditor entry is queued for removal.
                            If n2Extension Is Nothing Then ' Do not have the TinyMCE extension
                                CType(oChildNode, XmlElement).SetAttribute("Name", Replace(CType(oChildNode, XmlElement).GetAttribute("Name"), "ckeditor", "tinymce"))
                                CType(oChildNode, XmlElement).SetAttribute("Template", Replace(CType(oChildNode, XmlElement).GetAttribute("Template"), "ckeditor", "tinymce"))
                                CType(oChildNode, XmlElement).SetAttribute("XmlFile", Replace(CType(oChildNode, XmlElement).GetAttribute("XmlFile"), "ckeditor", "tinymce"))
                                Call SetExtProjAttr(oChildNode, "Version", "6", "String")
                            Else
                                n2TinyMce = oChildNode
                                n2Extension.SetAttribute("Enabled", "1")
                            End If
                        End If
                        ' Entries renamed from awssns by the version 24 step carry the
                        ' symfonynotifiersms name. For PHP targets they move on to smsnotifier and
                        ' get Version "6".
                        If m_TargetProduct = "PHP" And sExtName.EndsWith("symfonynotifiersms", StringComparison.InvariantCultureIgnoreCase) Then
                            ' Example: "@phpmaker/symfonynotifiersms" becomes
                            ' "@phpmaker/smsnotifier" in Name, Template and XmlFile.
                            CType(oChildNode, XmlElement).SetAttribute("Name", Replace(CType(oChildNode, XmlElement).GetAttribute("Name"), "symfonynotifiersms", "smsnotifier"))
                            CType(oChildNode, XmlElement).SetAttribute("Template", Replace(CType(oChildNode, XmlElement).GetAttribute("Template"), "symfonynotifiersms", "smsnotifier"))
                            CType(oChildNode, XmlElement).SetAttribute("XmlFile", Replace(CType(oChildNode, XmlElement).GetAttribute("XmlFile"), "symfonynotifiersms", "smsnotifier"))
                            Call SetExtProjAttr(oChildNode, "Version", "6", "String")
                        End If
                        ' Convert old awssns properties
                        If m_TargetProduct = "ASPX" And sExtName.EndsWith("awssns", StringComparison.InvariantCultureIgnoreCase) Then
                            For Each oPNode As XmlNode In oChildNode.ChildNodes
                                If oPNode.Name.ToLower = "extproject" Then
                                    For Each oTNode As XmlNode In oPNode.ChildNodes
                                        If oTNode.Name?.ToLower = "properties" Then
                                            Dim data = CType(oTNode.FirstChild, XmlCDataSection).Data
                                            Dim props = JsonConvert.DeserializeObject(Of List(Of AGProperty))(data)
                                            ' Only Region is rewritten, and the block is
                                            ' re-serialized only when a Region entry exists.
                                            Dim prop As AGProperty = props.Find(Function(x) x.Id = "Region")
                                            If prop IsNot Nothing Then
                                                prop.Value = ConvertRegion(CStr(prop.Value))
                                                data = JsonConvert.SerializeObject(props)
                                                CType(oTNode.FirstChild, XmlCDataSection).Data = data
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        End If
                End Select
            Next
            ' n2TinyMce holds a single node, the last one marked in the loop above.
            If n2TinyMce IsNot Nothing Then
                oNode.RemoveChild(n2TinyMce)
            End If

            ' Each list holds lower-case base names. A Name is reduced to its base by removing the
            ' unnumbered product prefix and lower-casing it, and is then checked with
            ' List.Contains.
            Dim arExts As List(Of String) = New List(Of String) From {
                "filemanager",
                "infinitescroll",
                "phpspreadsheet",
                "phpword",
                "preview",
                "recaptcha",
                "timepicker",
                "fieldencryption",
                "fieldvisibility",
                "smsnotifier",
                "chatify"
            }
            ' Only PHP targets use the first list. Example: "@phpmaker/chatify" becomes
            ' "@phpmaker2025/chatify", while "@phpmaker/tinymce" is not listed and keeps the
            ' unnumbered prefix.
            If m_TargetProduct = "PHP" And m_TargetIntVer >= 25 Then
                For Each oChildNode As XmlNode In oNode.ChildNodes
                    sLCName = oChildNode.Name.ToLower
                    Select Case sLCName
                        Case "extension"
                            ' Example: "@phpmaker/FileManager" reduces to "filemanager", which is
                            ' listed, so it becomes "@phpmaker2025/FileManager". The casing after
                            ' the prefix is kept. A listed name without the prefix matches as well
                            ' but has nothing to replace.
                            sExt = CType(oChildNode, XmlElement).GetAttribute("Name").Replace("@phpmaker/", "").ToLowerInvariant()
                            If arExts.Contains(sExt) Then
                                ' Only Name and Template get the numbered prefix, and XmlFile is
                                ' unchanged.
                                CType(oChildNode, XmlElement).SetAttribute("Name", Replace(CType(oChildNode, XmlElement).GetAttribute("Name"), "@phpmaker/", "@phpmaker2025/"))
                                CType(oChildNode, XmlElement).SetAttribute("Template", Replace(CType(oChildNode, XmlElement).GetAttribute("Template"), "@phpmaker/", "@phpmaker2025/"))
                            End If
                    End Select
                Next
            End If
            ' The ASPX list has excelexport, wordexport, awssns and chat where the PHP list has
            ' phpspreadsheet, phpword, smsnotifier and chatify.
            arExts = New List(Of String) From {
                "filemanager",
                "infinitescroll",
                "excelexport",
                "wordexport",
                "preview",
                "recaptcha",
                "timepicker",
                "fieldencryption",
                "fieldvisibility",
                "awssns",
                "chat"
            }
            If m_TargetProduct = "ASPX" And m_TargetIntVer >= 25 Then
                For Each oChildNode As XmlNode In oNode.ChildNodes
                    sLCName = oChildNode.Name.ToLower
                    Select Case sLCName
                        Case "extension"
                            ' Example: "@aspnetmaker/Preview" reduces to "preview" and becomes
                            ' "@aspnetmaker2025/Preview". Names outside the list keep the
                            ' unnumbered prefix.
                            sExt = CType(oChildNode, XmlElement).GetAttribute("Name").Replace("@aspnetmaker/", "").ToLowerInvariant()
                            If arExts.Contains(sExt) Then
                                CType(oChildNode, XmlElement).SetAttribute("Name", Replace(CType(oChildNode, XmlElement).GetAttribute("Name"), "@aspnetmaker/", "@aspnetmaker2025/"))
                                CType(oChildNode, XmlElement).SetAttribute("Template", Replace(CType(oChildNode, XmlElement).GetAttribute("Template"), "@aspnetmaker/", "@aspnetmaker2025/"))
                            End If
                    End Select
                Next
            End If
        End If

        ' Upgrade to version 2026
        If m_TargetIntVer >= 26 And m_TargetPrdType = 1 Then
            ' Nodes to drop are collected in oRemoveList and removed only after both loops, so
            ' ChildNodes is not altered while it is being enumerated.
            Dim arExts As List(Of String), sExt As String, oRemoveList As New List(Of XmlNode)
            ' The PHP list here is the 2025 one plus removexss. A target of 26 also passes the
            ' version 2025 step. Listed names already carry "@phpmaker2025/" by now and are
            ' rewritten again: "@phpmaker/preview" becomes "@phpmaker2025/preview" and then
            ' "@phpmaker2026/preview".
            arExts = New List(Of String) From {
                "filemanager",
                "infinitescroll",
                "phpspreadsheet",
                "phpword",
                "preview",
                "recaptcha",
                "timepicker",
                "fieldencryption",
                "fieldvisibility",
                "smsnotifier",
                "chatify",
                "removexss"
            }
            If m_TargetProduct = "PHP" Then
                For Each oChildNode As XmlNode In oNode.ChildNodes
                    sLCName = oChildNode.Name.ToLower
                    Select Case sLCName
                        Case "extension"
                            sExt = CType(oChildNode, XmlElement).GetAttribute("Name")
                            ' Only names with a release number after the prefix enter this branch,
                            ' such as "@phpmaker2025/Preview" or "@aspnetmaker2025/preview". The
                            ' prefix is stripped and the rest lower-cased. A listed name is then
                            ' rebuilt with the target prefix and written to both Name and
                            ' Template. Both product prefixes are accepted, so a listed
                            ' "@aspnetmaker2025/preview" is also rewritten to the PHP prefix.
                            If Regex.IsMatch(sExt, "@(aspnet|php)maker(\d+)/") Then
                                ' The replacement pattern uses \d*, but only names with a numbered
                                ' prefix reach this line, so the whole prefix is removed. The
                                ' regex is case-sensitive, so the prefix must be lower case to
                                ' match.
                                sExt = Regex.Replace(sExt, "@(aspnet|php)maker(\d*)/", "").ToLowerInvariant()
                                If arExts.Contains(sExt) Then
                                    ' The prefix is "20" joined to the integer target version,
                                    ' e.g. m_TargetIntVer 26 gives "@phpmaker2026/preview".
                                    sExt = "@phpmaker20" & m_TargetIntVer & "/" & sExt
                                    CType(oChildNode, XmlElement).SetAttribute("Name", sExt)
                                    CType(oChildNode, XmlElement).SetAttribute("Template", sExt)
                                Else ' Remove old extensions of different releases
                                    ' A numbered name whose base is outside the list is queued.
                                    ' Example: "@phpmaker2025/tinymce" is queued, because tinymce
                                    ' is not listed.
                                    oRemoveList.Add(oChildNode)
                                End If
                            ElseIf Not Regex.IsMatch(sExt, "@(aspnet|php)maker/") Then ' Remove unofficial extensions
                                ' Names with no product prefix at all, such as a bare
                                ' "JSCalendar", are queued. Unnumbered prefixed names like
                                ' "@phpmaker/tinymce" are kept as they are.
                                oRemoveList.Add(oChildNode)
                            End If
                    End Select
                Next
            End If
            ' This ASPX list has the same entries as the ASPX list of the version 2025 step.
            arExts = New List(Of String) From {
                "filemanager",
                "infinitescroll",
                "excelexport",
                "wordexport",
                "preview",
                "recaptcha",
                "timepicker",
                "fieldencryption",
                "fieldvisibility",
                "awssns",
                "chat"
            }
            If m_TargetProduct = "ASPX" Then
                For Each oChildNode As XmlNode In oNode.ChildNodes
                    sLCName = oChildNode.Name.ToLower
                    Select Case sLCName
                        Case "extension"
                            sExt = CType(oChildNode, XmlElement).GetAttribute("Name")
                            ' Unlike the PHP branch, names without any @...maker prefix are not
                            ' queued here. Only numbered names outside the ASPX list are removed.
                            If Regex.IsMatch(sExt, "@(aspnet|php)maker(\d+)/") Then
                                sExt = Regex.Replace(sExt, "@(aspnet|php)maker(\d*)/", "").ToLowerInvariant()
                                If arExts.Contains(sExt) Then
                                    ' Example: with m_TargetIntVer 26, "@aspnetmaker2025/chat"
                                    ' becomes "@aspnetmaker2026/chat" in both Name and Template.
                                    sExt = "@aspnetmaker20" & m_TargetIntVer & "/" & sExt
                                    CType(oChildNode, XmlElement).SetAttribute("Name", sExt)
                                    CType(oChildNode, XmlElement).SetAttribute("Template", sExt)
                                Else ' Remove old extensions of different releases
                                    oRemoveList.Add(oChildNode)
                                End If
                            End If
                    End Select
                Next
            End If
            ' Remove unwanted extensions
            For Each oNo As XmlNode In oRemoveList
                ' Queued nodes from whichever branch ran are removed here. At most one branch
                ' runs, chosen by m_TargetProduct.
                oNode.RemoveChild(oNo)
            Next
        End If

    End Sub

End Class

End Namespace

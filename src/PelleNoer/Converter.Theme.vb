' Upgrades a project's theme settings, which live as attributes on the project XmlElement, when it
' is converted between internal versions and product types. ProcessTheme runs a fixed sequence of
' guarded blocks keyed on the converter's shared fields (m_UpgradeRequired, m_AllowUpgrade,
' m_SourceIntVer, m_TargetIntVer, m_TargetPrdType, m_TargetProduct). Later blocks read values that
' earlier blocks wrote, so their order matters. Several blocks take style defaults from XML theme
' files found through LoadRegistry settings, and each such load sits in a Try, so a missing or
' unreadable file ends only that block's work. Option Compare Text makes the string = comparisons
' below case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Xml
Imports Newtonsoft.Json

Namespace PelleNoer
Partial Public Class Converter


    ''' <summary>
    ''' Rewrites theme attributes on ProjNode in place and returns nothing. Because each block is
    ''' guarded separately, one call can apply several upgrade steps in a row. For example, a source
    ''' at version 1 and a target at 12 passes through the version 2, 3, 6, 7, 9, 10, 11 and 12
    ''' blocks in that order.
    ''' </summary>
    Private Sub ProcessTheme(ByRef ProjNode As XmlElement)

        ' Scratch value reused by every block, so it never carries meaning from one block into the
        ' next.
        Dim strAttr As String

        ' Maps the old flat color attributes onto the newer Theme* attribute names. The old
        ' attributes are left in place, and an empty or missing source value leaves its target
        ' untouched, unless a default is given below.
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 2 And (m_TargetPrdType = 1 Or m_TargetPrdType = 2) Then

            'MainMenu
            strAttr = "Custom"
            ' Forces the application theme to "Custom" so the copied colors describe the project's
            ' own theme.
            ProjNode.SetAttribute("ApplicationTheme", strAttr)

            strAttr = ProjNode.GetAttribute("BodyBgColor")
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeSiteBodyBackColor", strAttr)

            strAttr = ProjNode.GetAttribute("BodyTextColor")
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeSiteBodyTextColor", strAttr)

            strAttr = ProjNode.GetAttribute("BodyALnkColor")
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeSiteActiveLinkColor", strAttr)

            strAttr = ProjNode.GetAttribute("BodyLnkColor")
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeSiteLinkColor", strAttr)

            strAttr = ProjNode.GetAttribute("BodyVLnkColor")
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeSiteVisitedLinkColor", strAttr)

            strAttr = ProjNode.GetAttribute("HeaderColor")
            ' A missing header color gets a fallback only for product type 2. For type 1 it stays
            ' unset when the source is empty.
            If String.IsNullOrEmpty(strAttr) And m_TargetPrdType = 2 Then strAttr = "#FF6600"
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeSiteHeaderBackColor", strAttr)

            strAttr = ProjNode.GetAttribute("MenuColor")
            ' Unlike the header and footer, the left panel color always gets a value, whatever the
            ' product type.
            If String.IsNullOrEmpty(strAttr) Then strAttr = "#F1F1F1"
            ProjNode.SetAttribute("ThemeSiteLeftBackColor", strAttr)

            strAttr = ProjNode.GetAttribute("BodyBgColor")
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeSiteBodyBackColor", strAttr)

            strAttr = ProjNode.GetAttribute("FooterColor")
            ' Same product-type-2-only fallback as the header color.
            If String.IsNullOrEmpty(strAttr) And m_TargetPrdType = 2 Then strAttr = "#FF6600"
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeSiteFooterBackColor", strAttr)

            ' Footer text color is written unconditionally, overwriting any existing
            ' ThemeSiteFooterTextColor.
            strAttr = "#FFFFFF"
            ProjNode.SetAttribute("ThemeSiteFooterTextColor", strAttr)

            'Table
            strAttr = ProjNode.GetAttribute("TblPadding")
            ' TblPadding and TblSpacing carry over as-is, so their units and format are whatever
            ' the old attribute held.
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeGridPadding", strAttr)

            strAttr = ProjNode.GetAttribute("PagerBackColor")
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeGridPagerPanelBackColor", strAttr)

            strAttr = ProjNode.GetAttribute("TblSpacing")
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeGridBorderWidth", strAttr)

            strAttr = ProjNode.GetAttribute("TblBgColor")
            ' One old table background color feeds three new settings: grid border, grid lines and
            ' table header border.
            If Not String.IsNullOrEmpty(strAttr) Then
                ProjNode.SetAttribute("ThemeGridBorderColor", strAttr)
                ProjNode.SetAttribute("ThemeGridLineColor", strAttr)
                ProjNode.SetAttribute("ThemeTableHeaderBorderColor", strAttr)
            End If

            strAttr = ProjNode.GetAttribute("TblHdrColor")
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeTableHeaderBackColor", strAttr)

            strAttr = ProjNode.GetAttribute("TblHdrFontColor")
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeTableHeaderTextColor", strAttr)

            strAttr = ProjNode.GetAttribute("TblAltColor1")
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeTableBodyRowColor", strAttr)

            strAttr = ProjNode.GetAttribute("TblAltColor2")
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeTableBodyAlternatingRowColor", strAttr)

            strAttr = ProjNode.GetAttribute("EditBackColor")
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeTableBodyEditRowColor", strAttr)

            strAttr = ProjNode.GetAttribute("HighlightColor")
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeTableBodyHighlightRowColor", strAttr)

            strAttr = ProjNode.GetAttribute("SelectColor")
            ' Setting a select color also clears the select-row text color to an empty string, so
            ' no earlier text color survives with the new background.
            If Not String.IsNullOrEmpty(strAttr) Then
                ProjNode.SetAttribute("ThemeTableBodySelectRowColor", strAttr)
                ProjNode.SetAttribute("ThemeTableBodySelectRowTextColor", "")
            End If

            strAttr = ProjNode.GetAttribute("FooterBackColor")
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeTableFooterBackColor", strAttr)

            ' Grid line settings are written as fixed values whenever this block runs, regardless
            ' of the old attributes.
            ProjNode.SetAttribute("ThemeGridLineWidth", "1")
            ProjNode.SetAttribute("ThemeGridLineShow", "Both")
            ProjNode.SetAttribute("ThemeGridHorzLineWidth", "1")
            ProjNode.SetAttribute("ThemeGridVertLineWidth", "1")


        End If

        ' Runs after the block above, so for a target product of "ASPX" (case-insensitive under
        ' Option Compare Text) these fixed header, left and footer colors overwrite whatever was
        ' just copied.
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 2 And m_TargetProduct = "ASPX" Then

            strAttr = "#0066CC"
            ProjNode.SetAttribute("ThemeSiteHeaderBackColor", strAttr)

            strAttr = "#F1F1F1"
            ProjNode.SetAttribute("ThemeSiteLeftBackColor", strAttr)

            strAttr = "#0066CC"
            ProjNode.SetAttribute("ThemeSiteFooterBackColor", strAttr)

        End If

        ' Pulls tab styling out of the project's theme file. Only product type 1 with source
        ' version below 3 gets here.
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 3 And m_TargetPrdType = 1 Then

            'New File Structure
            strAttr = ProjNode.GetAttribute("ApplicationTheme")
            ' An empty ApplicationTheme leaves strAttr empty, so the path built below ends in a
            ' folder separator and File.Exists returns false, which moves on to the fallback.
            If Not String.IsNullOrEmpty(strAttr) Then strAttr = strAttr & ".xml"
            Dim ThemeFilePath As String
            Dim UserThemeFile As String
            Dim ThemeFile As String

            ThemeFilePath = ""
            UserThemeFile = ""
            ThemeFile = ""
            ' The theme folder comes from the directory of the CSSFile setting when that is set,
            ' and otherwise from the ThemeFolder setting.
            UserThemeFile = LoadRegistry("General", "CSSFile")
            If Not String.IsNullOrEmpty(UserThemeFile) Then
                ThemeFilePath = Path.GetDirectoryName(UserThemeFile)
            Else
                ThemeFilePath = LoadRegistry("General", "ThemeFolder")
            End If

            If File.Exists(ThemeFilePath & "\" & strAttr) Then
                ThemeFile = ThemeFilePath & "\" & strAttr
            Else
                ' Fallback: try the ApplicationTheme stored under the Project registry section. If
                ' that file is missing too, ThemeFile ends up empty and the tab settings are
                ' skipped.
                strAttr = LoadRegistry("Project", "ApplicationTheme")
                If Not String.IsNullOrEmpty(strAttr) Then strAttr = strAttr & ".xml"
                If File.Exists(ThemeFilePath & "\" & strAttr) Then
                    ThemeFile = ThemeFilePath & "\" & strAttr
                Else
                    ThemeFile = ""
                End If
            End If

            If Not String.IsNullOrEmpty(ThemeFile) Then
                Try
                    ' Any load or parse failure is swallowed. Attributes set before the failure
                    ' stay set, and the rest are skipped.
                    Dim ThemeDoc As XmlDocument = New XmlDocument
                    ThemeDoc.Load(ThemeFile)
                    Dim themeElem As XmlElement = ThemeDoc.DocumentElement

                    ' Each lookup asks GetAttByTag for the style whose id matches and copies the
                    ' result only when it is non-empty, so existing project values are not
                    ' blanked.
                    strAttr = GetAttByTag(themeElem, "style", "id", "ThemeTabSelectColor", "value")
                    If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeTabSelectColor", strAttr)
                    strAttr = GetAttByTag(themeElem, "style", "id", "ThemeTabBackColor", "value")
                    If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeTabBackColor", strAttr)
                    strAttr = GetAttByTag(themeElem, "style", "id", "ThemeTabBackImage", "value")
                    If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeTabBackImage", strAttr)
                    strAttr = GetAttByTag(themeElem, "style", "id", "ThemeTabHighlightColor", "value")
                    If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeTabHighlightColor", strAttr)
                    strAttr = GetAttByTag(themeElem, "style", "id", "ThemeTabHighlightBackImage", "value")
                    If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeTabHighlightBackImage", strAttr)
                    strAttr = GetAttByTag(themeElem, "style", "id", "ThemeTabSelectBackImage", "value")
                    If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeTabSelectBackImage", strAttr)
                    strAttr = GetAttByTag(themeElem, "style", "id", "ThemeTabSelectTextColor", "value")
                    If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeTabSelectTextColor", strAttr)

                Catch ex As Exception

                End Try
            End If

        End If

        ' Report group and total colors are renamed into the Theme* namespace for product type 2
        ' only. As above, empty sources are ignored.
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 2 And m_TargetPrdType = 2 Then

            'ReportGroupColors
            strAttr = ProjNode.GetAttribute("RptGrpColor1")
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeRptGrpColor1", strAttr)

            strAttr = ProjNode.GetAttribute("RptGrpColor2")
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeRptGrpColor2", strAttr)

            strAttr = ProjNode.GetAttribute("RptGrpColor3")
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeRptGrpColor3", strAttr)

            strAttr = ProjNode.GetAttribute("RptGrpColor4")
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeRptGrpColor4", strAttr)

            strAttr = ProjNode.GetAttribute("RptGrpSummaryColor1")
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeRptGrpSummaryColor1", strAttr)

            strAttr = ProjNode.GetAttribute("RptGrpSummaryColor2")
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeRptGrpSummaryColor2", strAttr)

            strAttr = ProjNode.GetAttribute("RptGrpSummaryColor3")
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeRptGrpSummaryColor3", strAttr)

            strAttr = ProjNode.GetAttribute("RptGrpSummaryColor4")
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeRptGrpSummaryColor4", strAttr)

            strAttr = ProjNode.GetAttribute("RptPageTotalColor")
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeRptPageTotalColor", strAttr)

            strAttr = ProjNode.GetAttribute("RptGrandTotalColor")
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeRptGrandTotalColor", strAttr)

            strAttr = ProjNode.GetAttribute("RptColColor")
            If Not String.IsNullOrEmpty(strAttr) Then ProjNode.SetAttribute("ThemeRptColColor", strAttr)

        End If

        ' Conversion routine for version 6
        ' all partial product version
        If m_SourceIntVer < 6 And m_TargetIntVer >= 6 And (m_TargetPrdType = 1 Or m_TargetPrdType = 2) Then
            ' Convert project font size to pixels
            strAttr = ProjNode.GetAttribute("BodySize")
            ' GetAttribute returns an empty string for a missing attribute. The empty case falls
            ' through every keyword below and ends at the non-numeric default of "10".
            If String.IsNullOrEmpty(strAttr) Then strAttr = ""
            ' Named sizes are matched after lowercasing. "larger" shares 16 with "medium", and
            ' "smaller" maps to 12.
            Dim typeValue As String = strAttr.ToLower()
            If typeValue = "xx-small" Then
                strAttr = "9"
            ElseIf typeValue = "x-small" Then
                strAttr = "10"
            ElseIf typeValue = "small" Then
                strAttr = "13"
            ElseIf typeValue = "medium" OrElse typeValue = "larger" Then
                strAttr = "16"
            ElseIf typeValue = "large" Then
                strAttr = "18"
            ElseIf typeValue = "x-large" Then
                strAttr = "24"
            ElseIf typeValue = "xx-large" Then
                strAttr = "32"
            ElseIf typeValue = "smaller" Then
                strAttr = "12"
            End If
            ' Unit suffixes are stripped and converted to pixels. Examples: "13px" becomes "13";
            ' "12pt" becomes 12*4/3 = 16; "50%" becomes 50*16/100 = 8.
            If strAttr.EndsWith("px") Then
                strAttr = strAttr.Substring(0, strAttr.Length - 2)
            ElseIf strAttr.EndsWith("pt") Then
                Dim numValStr As String
                numValStr = strAttr.Substring(0, strAttr.Length - 2)
                Dim iNumVal As Integer = 0
                ' A non-integer number such as "10.5pt" fails TryParse and keeps its suffix, so
                ' the IsNumeric check below replaces it with "10".
                If Integer.TryParse(numValStr, iNumVal) Then
                    ' Division yields a Double, and Convert.ToInt32 rounds half to even. So 10pt,
                    ' which is 13.33, becomes "13", and 9pt, which is exactly 12, becomes "12".
                    strAttr = Convert.ToInt32(iNumVal * 4 / 3).ToString
                End If
            ElseIf strAttr.EndsWith("%") Then
                Dim numValStr As String
                numValStr = strAttr.Substring(0, strAttr.Length - 1)
                Dim iNumVal As Integer = 0
                If Integer.TryParse(numValStr, iNumVal) Then
                    strAttr = Convert.ToInt32(iNumVal * 16 / 100).ToString
                End If
            End If
            ' Catches anything still unparsable, such as "1em" or an empty value, and falls back
            ' to a 10-pixel size.
            If Not IsNumeric(strAttr) Then
                strAttr = "10"
            End If
            ProjNode.SetAttribute("BodySize", strAttr)
            ' Add new Bootstrap theme settings
            Dim bsThemePath As String
            ' bootstrap.xml supplies defaults: each style with both an id and a value is written
            ' only where the project attribute is missing or empty, so existing settings win.
            bsThemePath = LoadRegistry("General", "ThemeFolder") & "\bootstrap.xml"
            If File.Exists(bsThemePath) Then
                Try
                    Dim bsThemeDoc As XmlDocument = New XmlDocument
                    bsThemeDoc.Load(bsThemePath)
                    Dim bsThemeElem As XmlElement = bsThemeDoc.DocumentElement
                    For Each bsChildNode As XmlNode In bsThemeElem.ChildNodes
                        If bsChildNode.Name.ToLower() = "style" Then
                            Dim styleId As String = CType(bsChildNode, XmlElement).GetAttribute("id")
                            Dim styleVal As String = CType(bsChildNode, XmlElement).GetAttribute("value")
                            ' Skipping entries with an empty id or value avoids writing blank
                            ' defaults and avoids calling SetAttribute with an empty name.
                            If Not String.IsNullOrEmpty(styleId) And Not String.IsNullOrEmpty(styleVal) Then
                                strAttr = ProjNode.GetAttribute(styleId)
                                If String.IsNullOrEmpty(strAttr) Then
                                    ProjNode.SetAttribute(styleId, styleVal)
                                End If
                            End If
                        End If
                    Next
                Catch ex As Exception

                End Try
            End If
        End If

        ' Conversion routine for version 7
        ' all partial product version
        If m_SourceIntVer < 7 And m_TargetIntVer >= 7 Then
            ' Add new Bootstrap theme settings
            Dim bsThemePath As String
            ' This block has no m_UpgradeRequired or m_AllowUpgrade check and no product type
            ' check. Any project whose versions straddle 7 gets it.
            bsThemePath = LoadRegistry("General", "ThemeFolder") & "\bootstrap.xml"
            If File.Exists(bsThemePath) Then
                Try
                    Dim bsThemeDoc As XmlDocument = New XmlDocument
                    bsThemeDoc.Load(bsThemePath)
                    Dim bsThemeElem As XmlElement = bsThemeDoc.DocumentElement
                    For Each bsChildNode As XmlNode In bsThemeElem.ChildNodes
                        If bsChildNode.Name.ToLower() = "style" Then
                            Dim styleId As String = CType(bsChildNode, XmlElement).GetAttribute("id")
                            Dim styleVal As String = CType(bsChildNode, XmlElement).GetAttribute("value")
                            ' For every style id in bootstrap.xml, a non-empty project value is
                            ' passed through ConvertBootstrap3 and written back. An empty one is
                            ' replaced by the file's default value.
                            strAttr = ProjNode.GetAttribute(styleId)
                            If Not String.IsNullOrEmpty(strAttr) Then
                                'If project value is not empty, convert the value
                                strAttr = ConvertBootstrap3(strAttr)
                                ProjNode.SetAttribute(styleId, strAttr)
                            Else
                                'If project value is empty, set project value to default value
                                ProjNode.SetAttribute(styleId, styleVal)
                            End If

                            'reset link color to themelinkcolor
                            If styleId = "ThemeLinkColor" Then
                                ' ThemeLinkColor is overwritten after the convert-or-default step,
                                ' so the project's own link color never survives this block.
                                ProjNode.SetAttribute(styleId, "#999999") 'linkcolor in htmlcssstyle.css
                            End If
                        End If
                    Next
                Catch ex As Exception

                End Try
            End If

            'Tables
            strAttr = ProjNode.GetAttribute("ThemeTableHeaderBackColorFrom")
            ' The single old header back color seeds both ends of the From/To pair, but only where
            ' that end is not already set.
            If String.IsNullOrEmpty(strAttr) Then
                strAttr = ProjNode.GetAttribute("ThemeTableHeaderBackColor")
                If Not String.IsNullOrEmpty(strAttr) Then
                    ProjNode.SetAttribute("ThemeTableHeaderBackColorFrom", strAttr)
                End If
            End If
            strAttr = ProjNode.GetAttribute("ThemeTableHeaderBackColorTo")
            If String.IsNullOrEmpty(strAttr) Then
                strAttr = ProjNode.GetAttribute("ThemeTableHeaderBackColor")
                If Not String.IsNullOrEmpty(strAttr) Then
                    ProjNode.SetAttribute("ThemeTableHeaderBackColorTo", strAttr)
                End If
            End If
            ' Marks the project as using the bootstrap theme. The theme sync block further down
            ' sets the same id to "0" when it runs.
            ProjNode.SetAttribute("ThemeUseBootstrapTheme", "1")
        End If

        ' Conversion routine for version 9
        ' all partial product version
        '9.0.6 B20181111
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 9 And m_TargetIntVer >= 9 And (m_TargetPrdType = 1 Or m_TargetPrdType = 2) Then

            ' Rewrites "@" to "$" only in project values whose ids appear as styles in
            ' bootstrap.xml. For example, "darken(@x, 10%)" becomes "darken($x, 10%)". Values not
            ' listed in the file are left unchanged.
            Dim bsThemePath As String
            bsThemePath = LoadRegistry("General", "ThemeFolder") & "\bootstrap.xml"
            If File.Exists(bsThemePath) Then
                Try
                    Dim bsThemeDoc As XmlDocument = New XmlDocument
                    bsThemeDoc.Load(bsThemePath)
                    Dim bsThemeElem As XmlElement = bsThemeDoc.DocumentElement
                    For Each bsChildNode As XmlNode In bsThemeElem.ChildNodes
                        If bsChildNode.Name.ToLower() = "style" Then
                            Dim styleId As String = CType(bsChildNode, XmlElement).GetAttribute("id")
                            Dim styleVal As String = CType(bsChildNode, XmlElement).GetAttribute("value")
                            strAttr = ProjNode.GetAttribute(styleId)
                            If Not String.IsNullOrEmpty(strAttr) Then
                                If strAttr.Contains("@") Then
                                    SetProjectProperty(ProjNode, styleId, strAttr.Replace("@", "$"))
                                End If
                            End If
                        End If
                    Next
                Catch ex As Exception

                End Try
            End If

            ' Adjust hue function is changed from spin()
            strAttr = GetProjectProperty(ProjNode, "ThemeSuccessBorder")
            ' Only "spin(" directly after "(" is renamed. For example, "darken(spin(c, -10), 5%)"
            ' becomes "darken(adjust-hue(c, -10), 5%)", while a value that starts with "spin(" is
            ' left as it is.
            If Not String.IsNullOrEmpty(strAttr) Then
                strAttr = strAttr.Replace("(spin(", "(adjust-hue(")
                SetProjectProperty(ProjNode, "ThemeSuccessBorder", strAttr)
            End If
            strAttr = GetProjectProperty(ProjNode, "ThemeInfoBorder")
            If Not String.IsNullOrEmpty(strAttr) Then
                strAttr = strAttr.Replace("(spin(", "(adjust-hue(")
                SetProjectProperty(ProjNode, "ThemeInfoBorder", strAttr)
            End If
            strAttr = GetProjectProperty(ProjNode, "ThemeWarningBorder")
            If Not String.IsNullOrEmpty(strAttr) Then
                strAttr = strAttr.Replace("(spin(", "(adjust-hue(")
                SetProjectProperty(ProjNode, "ThemeWarningBorder", strAttr)
            End If
            strAttr = GetProjectProperty(ProjNode, "ThemeErrorBorder")
            If Not String.IsNullOrEmpty(strAttr) Then
                strAttr = strAttr.Replace("(spin(", "(adjust-hue(")
                SetProjectProperty(ProjNode, "ThemeErrorBorder", strAttr)
            End If
        End If

        '37068 Sync adminlte theme with current-theme.xml
        If m_UpgradeRequired And m_AllowUpgrade And (m_TargetPrdType = 1 Or m_TargetPrdType = 2) Then
            ' This sync has no source version check, so it runs on every upgrade of product type 1
            ' or 2. The file loads are further limited to targets of version 10 or later.
            Dim bsThemeFolder = LoadRegistry("General", "ThemeFolder")
            Dim themeFilePath As String = ""

            'sync blue.xml settings
            strAttr = ProjNode.GetAttribute("ApplicationTheme")
            If Not String.IsNullOrEmpty(strAttr) Then
                ' The theme name is lowercased before ".xml" is added, unlike the version 3 block
                ' above, which keeps its case.
                strAttr = strAttr.ToLowerInvariant & ".xml"
            End If
            themeFilePath = bsThemeFolder & "\" & strAttr
            ' If the project's own theme file is missing, this falls back to the Project registry
            ' theme. If that is missing too, nothing is synced from it.
            If Not File.Exists(themeFilePath) Then '10.2 B20190507
                strAttr = LoadRegistry("Project", "ApplicationTheme")
                If Not String.IsNullOrEmpty(strAttr) Then
                    strAttr = strAttr.ToLowerInvariant & ".xml"
                End If
                themeFilePath = bsThemeFolder & "\" & strAttr
            End If

            If File.Exists(themeFilePath) And m_TargetIntVer >= 10 Then 'Upgrade
                Try
                    Dim blueXml As XmlDocument = New XmlDocument
                    blueXml.Load(themeFilePath)
                    Dim themeElem As XmlElement = blueXml.DocumentElement
                    ' Every style in the theme file is written to the project. An existing project
                    ' property wins over the file's value, and "@" is then turned into "$", so
                    ' both kept and default values get converted.
                    For Each bsChildNode As XmlNode In themeElem.ChildNodes
                        If bsChildNode.Name.ToLower() = "style" Then
                            Dim styleId As String = CType(bsChildNode, XmlElement).GetAttribute("id")
                            Dim styleVal As String = CType(bsChildNode, XmlElement).GetAttribute("value")
                            If ProjectHasProperty(ProjNode, styleId) Then
                                styleVal = GetProjectProperty(ProjNode, styleId)
                            End If
                            If Not String.IsNullOrEmpty(styleVal) Then
                                If styleVal.Contains("@") Then
                                    styleVal = styleVal.Replace("@", "$")
                                End If
                            End If
                            ' ThemeUseBootstrapTheme is always forced to "0", whatever the file or
                            ' project holds. The comparison ignores case.
                            If String.Compare(styleId, "ThemeUseBootstrapTheme", True) = 0 Then
                                styleVal = "0"
                            End If
                            SetProjectProperty(ProjNode, styleId, styleVal)
                        End If
                    Next
                Catch ex As Exception

                End Try
            End If

            ' adminlte.xml is merged the same way, except that "@" becomes "$" only in the file's
            ' default. When the project already has the property, its value is kept as-is, without
            ' that rewrite.
            strAttr = LoadRegistry("General", "ThemeFolder") & "\adminlte.xml" '10.2 B20190507
            If File.Exists(strAttr) And m_TargetIntVer >= 10 Then 'Upgrade
                Try
                    Dim adminDoc As XmlDocument = New XmlDocument
                    adminDoc.Load(strAttr)
                    Dim adminElem As XmlElement = adminDoc.DocumentElement
                    For Each bsChildNode As XmlNode In adminElem.ChildNodes
                        If bsChildNode.Name.ToLower() = "style" Then
                            Dim styleId As String = CType(bsChildNode, XmlElement).GetAttribute("id")
                            Dim styleVal As String = CType(bsChildNode, XmlElement).GetAttribute("value")
                            If Not String.IsNullOrEmpty(styleVal) Then
                                If styleVal.Contains("@") Then
                                    styleVal = styleVal.Replace("@", "$")
                                End If
                            End If
                            If ProjectHasProperty(ProjNode, styleId) Then
                                styleVal = GetProjectProperty(ProjNode, styleId)
                            End If
                            SetProjectProperty(ProjNode, styleId, styleVal)
                        End If
                    Next
                Catch ex As Exception

                End Try
            End If
        End If

        ' An existing dashboard background is reset to a fixed color. If the property is empty or
        ' missing, it stays that way.
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 10 And m_TargetIntVer >= 10 And m_TargetPrdType = 2 Then
            strAttr = GetProjectProperty(ProjNode, "ThemeDashboardBackColor")
            If Not String.IsNullOrEmpty(strAttr) Then
                SetProjectProperty(ProjNode, "ThemeDashboardBackColor", "#ECF0F5")
            End If
        End If

        '10.1 B20190327
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 11 And m_TargetIntVer >= 11 And (m_TargetPrdType = 1 Or m_TargetPrdType = 2) Then
            ' Converts the pixel body size into a smaller unit. The value is clamped to at least
            ' 12 and multiplied by 2/4*0.125. For example, 16 gives 1, 13 gives 0.8125, and 10 or
            ' a non-integer gives 12, which gives 0.75.
            strAttr = ProjNode.GetAttribute("BodySize")
            Dim iNumVal As Integer = 0
            If Not Integer.TryParse(strAttr, iNumVal) Then
                iNumVal = 12
            ElseIf iNumVal < 12 Then
                iNumVal = 12
            End If
            ' InvariantCulture keeps the decimal separator a period regardless of the machine's
            ' locale, so "0.75" is never written as "0,75".
            strAttr = Convert.ToString((iNumVal * 2 / 4) * 0.125, System.Globalization.CultureInfo.InvariantCulture)

            ProjNode.SetAttribute("BodySize", strAttr)

            ' The table settings that follow are replaced with fixed SCSS variable names, but only
            ' when the project already has a non-empty value. Empty settings are left empty.
            strAttr = GetProjectProperty(ProjNode, "ThemeGridLineWidth")
            If Not String.IsNullOrEmpty(strAttr) Then SetProjectProperty(ProjNode, "ThemeGridLineWidth", "$table-border-width")
            strAttr = GetProjectProperty(ProjNode, "ThemeGridBorderWidth")
            If Not String.IsNullOrEmpty(strAttr) Then SetProjectProperty(ProjNode, "ThemeGridBorderWidth", "$table-border-width")
            strAttr = GetProjectProperty(ProjNode, "ThemeGridPadding")
            If Not String.IsNullOrEmpty(strAttr) Then SetProjectProperty(ProjNode, "ThemeGridPadding", "$table-cell-padding-sm")
            strAttr = GetProjectProperty(ProjNode, "ThemeTableBackgroundActive")
            If Not String.IsNullOrEmpty(strAttr) Then SetProjectProperty(ProjNode, "ThemeTableBackgroundActive", "$table-hover-bg")
            strAttr = GetProjectProperty(ProjNode, "ThemeTableBodyRowColor")
            If Not String.IsNullOrEmpty(strAttr) Then SetProjectProperty(ProjNode, "ThemeTableBodyRowColor", "$table-accent-bg")
            strAttr = GetProjectProperty(ProjNode, "ThemeTableBodyHighlightRowColor")
            If Not String.IsNullOrEmpty(strAttr) Then SetProjectProperty(ProjNode, "ThemeTableBodyHighlightRowColor", "$table-hover-bg")

            ' The dark sidebar colors get the same treatment: they are replaced with fixed values
            ' only where a non-empty value already exists.
            strAttr = GetProjectProperty(ProjNode, "ThemeSidebarDarkBg")
            If Not String.IsNullOrEmpty(strAttr) Then SetProjectProperty(ProjNode, "ThemeSidebarDarkBg", "$dark")
            strAttr = GetProjectProperty(ProjNode, "ThemeSidebarDarkHoverBg")
            If Not String.IsNullOrEmpty(strAttr) Then SetProjectProperty(ProjNode, "ThemeSidebarDarkHoverBg", "hsla(100, 100%, 100%, 0.1)")
            strAttr = GetProjectProperty(ProjNode, "ThemeSidebarDarkColor")
            If Not String.IsNullOrEmpty(strAttr) Then SetProjectProperty(ProjNode, "ThemeSidebarDarkColor", "#C2C7D0")
            strAttr = GetProjectProperty(ProjNode, "ThemeSidebarDarkHoverColor")
            If Not String.IsNullOrEmpty(strAttr) Then SetProjectProperty(ProjNode, "ThemeSidebarDarkHoverColor", "$white")
            strAttr = GetProjectProperty(ProjNode, "ThemeSidebarDarkSubmenuBg")
            If Not String.IsNullOrEmpty(strAttr) Then SetProjectProperty(ProjNode, "ThemeSidebarDarkSubmenuBg", "transparent")
            strAttr = GetProjectProperty(ProjNode, "ThemeSidebarDarkSubmenuColor")
            If Not String.IsNullOrEmpty(strAttr) Then SetProjectProperty(ProjNode, "ThemeSidebarDarkSubmenuColor", "#C2C7D0")

            ' The light sidebar colors follow the same rule as the dark ones.
            strAttr = GetProjectProperty(ProjNode, "ThemeSidebarLightBg")
            If Not String.IsNullOrEmpty(strAttr) Then SetProjectProperty(ProjNode, "ThemeSidebarLightBg", "$white")
            strAttr = GetProjectProperty(ProjNode, "ThemeSidebarLightHoverBg")
            If Not String.IsNullOrEmpty(strAttr) Then SetProjectProperty(ProjNode, "ThemeSidebarLightHoverBg", "lighten(#f0f0f1, 1.5%)")
            strAttr = GetProjectProperty(ProjNode, "ThemeSidebarLightColor")
            If Not String.IsNullOrEmpty(strAttr) Then SetProjectProperty(ProjNode, "ThemeSidebarLightColor", "$gray-800")
            strAttr = GetProjectProperty(ProjNode, "ThemeSidebarLightHoverColor")
            If Not String.IsNullOrEmpty(strAttr) Then SetProjectProperty(ProjNode, "ThemeSidebarLightHoverColor", "$gray-900")
            strAttr = GetProjectProperty(ProjNode, "ThemeSidebarLightSubmenuBg")
            If Not String.IsNullOrEmpty(strAttr) Then SetProjectProperty(ProjNode, "ThemeSidebarLightSubmenuBg", "transparent")
            strAttr = GetProjectProperty(ProjNode, "ThemeSidebarLightSubmenuColor")
            If Not String.IsNullOrEmpty(strAttr) Then SetProjectProperty(ProjNode, "ThemeSidebarLightSubmenuColor", "#777777")

            ' Sidebar width and navbar border are set unconditionally, unlike the replacements
            ' around them.
            SetProjectProperty(ProjNode, "ThemeSidebarWidth", "250px")

            SetProjectProperty(ProjNode, "ThemeNavbarBorder", "1")

            ' Input radius and dropdown link color are replaced only when they already hold a
            ' non-empty value.
            strAttr = GetProjectProperty(ProjNode, "ThemeInputBorderRadius")
            If Not String.IsNullOrEmpty(strAttr) Then SetProjectProperty(ProjNode, "ThemeInputBorderRadius", "$border-radius")
            strAttr = GetProjectProperty(ProjNode, "ThemeDropdownLinkColor")
            If Not String.IsNullOrEmpty(strAttr) Then SetProjectProperty(ProjNode, "ThemeDropdownLinkColor", "$gray-900")

            ' Condensed and striped tables are switched on for every project that passes this
            ' block.
            SetProjectProperty(ProjNode, "ThemeTableCondensed", "1")
            SetProjectProperty(ProjNode, "ThemeTableStriped", "1")

        End If

        '13.4 - Remove properties not found in adminlte.xml and blue.xml
        Dim appDataPath = LoadRegistry("General", "AppDataPath")
        ' A "%AppFolder%" placeholder in the ThemeFolder setting is replaced, ignoring case, with
        ' the AppDataPath setting. Only this cleanup step applies that substitution to the theme
        ' paths.
        Dim adminThemeFile = Replace(LoadRegistry("General", "ThemeFolder") & "\adminlte.xml", "%AppFolder%", appDataPath, , , CompareMethod.Text)
        Dim blueThemeFile = Replace(LoadRegistry("General", "ThemeFolder") & "\blue.xml", "%AppFolder%", appDataPath, , , CompareMethod.Text)

        ' This cleanup ignores the upgrade flags, source version and product type. It runs on
        ' every call with a target of 12 or later, provided both theme files exist.
        If File.Exists(adminThemeFile) And File.Exists(blueThemeFile) And m_TargetIntVer >= 12 Then
            ' If either file fails to load or parse, CleanThemeProperties is never called and the
            ' project keeps all of its properties.
            Try
                Dim adminDoc As XmlDocument = New XmlDocument
                adminDoc.Load(adminThemeFile)
                Dim adminElem As XmlElement = adminDoc.DocumentElement

                Dim blueDoc As XmlDocument = New XmlDocument
                blueDoc.Load(blueThemeFile)
                Dim blueElem As XmlElement = blueDoc.DocumentElement

                CleanThemeProperties(ProjNode, adminElem, blueElem)
            Catch ex As Exception
            End Try

        End If

        '13.10
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 12 And m_TargetIntVer >= 12 And m_TargetPrdType = 1 Then
            ' Fixed z-index values for the main header and sidebar, applied only to product type 1
            ' projects coming from versions before 12.
            SetProjectProperty(ProjNode, "ThemeZindexMainHeader", "900")
            SetProjectProperty(ProjNode, "ThemeZindexMainSidebar", "950")
        End If

    End Sub


End Class
End Namespace

' Upgrades one project XML element in place to the settings layout of a newer target version and
' product. Each step is gated by the converter's source and target version numbers, target product
' code and product type. Most gates also need the upgrade-required and allow-upgrade flags, but
' some run on version and product alone. Project attributes are rewritten first. Then the JSON
' property list held in each properties child's CDATA is deserialized, edited, and written back.
' The password flags collected from attributes and properties are copied onto the security table's
' password field, and later attribute steps follow, some reading values that earlier steps have
' already normalized. Option Compare Text makes every string comparison that uses = or <>
' case-insensitive in this file, including the Id matches inside the Find lambdas.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Xml
Imports Newtonsoft.Json

Namespace PelleNoer

    Partial Public Class Converter
        ''' <summary>
        ''' Edits the element's attributes and children directly and never reassigns the reference,
        ''' so ByRef has no effect on the caller. Steps run in source order, and when one run spans
        ''' several versions a later step can overwrite an earlier one. For example, going from
        ''' version 9 to 11 sets TargetFramework first to the 10 value and then to the 11 value.
        ''' </summary>
        Private Sub ProcessMisc(ByRef ProjNode As XmlElement)
            Dim strTemp As String
            ' Runs on every call, whatever the versions, so OtherGenList always ends up present
            ' and empty.
            ProjNode.SetAttribute("OtherGenList", String.Empty)

            ' Remove Filter Panel Option Project property
            Dim bUpgrade5 As Boolean = (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 5 And m_TargetIntVer >= 5 And (m_TargetProduct = "PHR" Or m_TargetProduct = "ASR" Or m_TargetProduct = "ASRX"))
            ' Only PHR, ASR and ASRX targets crossing from below version 5 to 5 or above fold the
            ' filter panel option into a single collapsed flag.
            If bUpgrade5 Then
                Dim strPanelOption As String
                Dim strNewOption As String
                strPanelOption = ProjNode.GetAttribute("FilterPanelOption")
                ' Options "1" and "3" mean collapsed. Any other value, including the empty string
                ' GetAttribute returns for a missing attribute, becomes "0". For example, "2"
                ' gives SearchPanelCollapsed="0".
                If strPanelOption = "1" Or strPanelOption = "3" Then
                    strNewOption = "1"
                Else
                    strNewOption = "0"
                End If
                ProjNode.SetAttribute("SearchPanelCollapsed", strNewOption)
                ProjNode.RemoveAttribute("FilterPanelOption")
            End If

            ' Change Local jQuery and YUI files settings
            Dim bUpgrade5b As Boolean = (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 5 And m_TargetIntVer >= 5 And (m_TargetProduct = "PHR" Or m_TargetProduct = "ASR" Or m_TargetProduct = "ASRX")) Or (m_AllowUpgrade And
                (m_TargetMjVer > 9 Or (m_TargetMjVer = 9 And m_TargetMnVer >= 1)) And m_TargetProduct = "PHP") Or (m_AllowUpgrade And
                (m_TargetMjVer > 10 Or (m_TargetMjVer = 10 And m_TargetMnVer >= 1)) And m_TargetProduct = "ASP")
            ' Passes for the version-5 case above, for any PHP target at 9.1 or later, or for any
            ' ASP target at 10.1 or later. The PHP and ASP branches do not need m_UpgradeRequired,
            ' so this step can run on projects that are already current.
            If bUpgrade5b Then
                Dim strjQuery As String = ProjNode.GetAttribute("LocaljQueryFiles")
                Dim strYUI As String = ProjNode.GetAttribute("LocalYUIFiles")
                Dim strjQueryNew As String = ProjNode.GetAttribute("LocalYUIjQueryFiles")
                ' Acts only when the combined flag is absent or empty, which makes a second run
                ' harmless. When the combined flag already exists, the two old attributes are left
                ' in place.
                If String.IsNullOrEmpty(strjQueryNew) Then
                    ' The combined flag is "1" if either old flag was "1". For example, jQuery "1"
                    ' and YUI "0" give "1".
                    If strjQuery = "1" Or strYUI = "1" Then
                        ProjNode.SetAttribute("LocalYUIjQueryFiles", "1")
                    Else
                        ProjNode.SetAttribute("LocalYUIjQueryFiles", "0")
                    End If
                    ProjNode.RemoveAttribute("LocaljQueryFiles")
                    ProjNode.RemoveAttribute("LocalYUIFiles")
                End If
            End If

            Dim bUpgrade7 As Boolean = (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 7 And m_TargetIntVer >= 7)
            If bUpgrade7 Then
                Dim strResponsive As String = ProjNode.GetAttribute("UseMobileMenu")
                ' Renames UseMobileMenu to UseResponsiveLayout and keeps its value. If the old
                ' attribute is missing or empty, nothing changes and UseResponsiveLayout is not
                ' created.
                If Not String.IsNullOrEmpty(strResponsive) Then
                    ProjNode.SetAttribute("UseResponsiveLayout", strResponsive)
                    ProjNode.RemoveAttribute("UseMobileMenu")
                End If
            End If

            ' Does not check the upgrade flags. It fires for any PHP or PHR conversion that
            ' crosses version 8.
            Dim bUpgrade8 As Boolean = (m_SourceIntVer < 8 And m_TargetIntVer >= 8 And (m_TargetProduct = "PHP" Or m_TargetProduct = "PHR"))
            If bUpgrade8 Then
                Dim strAdodb As String = ProjNode.GetAttribute("UseMysqlt")
                ' Moves the UseMysqlt value to UseADOdb. When there is no old value, UseADOdb is
                ' still written as "0", so the new attribute always exists after this step.
                If Not String.IsNullOrEmpty(strAdodb) Then
                    ProjNode.SetAttribute("UseADOdb", strAdodb)
                    ProjNode.RemoveAttribute("UseMysqlt")
                Else
                    ProjNode.SetAttribute("UseADOdb", "0")
                End If
            End If
            Dim bUpgrade8Aspx As Boolean = (m_SourceIntVer < 8 And m_TargetIntVer >= 8 And m_TargetProduct = "ASPX")
            If bUpgrade8Aspx Then
                Dim startPage As String = ProjNode.GetAttribute("StartPage")
                If Not String.IsNullOrEmpty(startPage) Then
                    ' Both ".vbhtml" and ".cshtml" are seven characters, so one Substring call
                    ' strips either one. For example, "Home.cshtml" becomes "Home".
                    ' String.EndsWith without a comparison argument stays case-sensitive, because
                    ' Option Compare Text does not apply to it.
                    If startPage.EndsWith(".vbhtml") Or startPage.EndsWith(".cshtml") Then
                        startPage = startPage.Substring(0, startPage.Length - 7)
                        ProjNode.SetAttribute("StartPage", startPage)
                    End If
                End If
            End If

            ' Set Android as default target platform for DBAPP
            If (m_SourceIntVer < 1 And m_TargetIntVer >= 1 And m_TargetProduct = "DBAPP") Then
                ' Runs only for DBAPP projects created before version 1.
                ProjNode.SetAttribute("Platform", "Android")
            End If

            ' Set lowercase output name for DBAPP
            If (m_SourceIntVer < 2 And m_TargetIntVer >= 2 And m_TargetProduct = "DBAPP") Then
                ProjNode.SetAttribute("OutputNameLCase", "1")
            End If

            ' Remove thumbnail settings for DBAPP
            If (m_SourceIntVer < 2 And m_TargetIntVer >= 2 And m_TargetProduct = "DBAPP") Then
                ' These share the gate of the step above. They are kept as a separate block that
                ' removes the four thumbnail size attributes and stores the APK output location
                ' through SetProjectProperty.
                ProjNode.RemoveAttribute("ThumbnailWidth")
                ProjNode.RemoveAttribute("ThumbnailHeight")
                ProjNode.RemoveAttribute("ThumbnailWidthView")
                ProjNode.RemoveAttribute("ThumbnailHeightView")
                SetProjectProperty(ProjNode, "UnalignApkPath", "platforms/android/app/build/outputs/apk/release")
                SetProjectProperty(ProjNode, "UnalignApkFile", "app-release-unsigned.apk")
            End If

            ' Project settings Option
            If (m_SourceIntVer < 3 And m_TargetIntVer >= 3 And m_TargetProduct = "DBAPP") Then
                ProjNode.SetAttribute("AutoBrowseURL", "")
                ' ServerFileFolder must be read before RemoveProjectProperty deletes it. Reversing
                ' these two lines would lose the value that UploadPath is meant to receive.
                ProjNode.SetAttribute("UploadPath", Me.GetProjectProperty(ProjNode, "ServerFileFolder"))
                RemoveProjectProperty(ProjNode, "ServerFileFolder")
            End If

            ' Password settings of the security table
            Dim checkPasswordStrength As String = "0"
            ' Both flags start at "0" and can be filled from the old attributes here or from the
            ' JSON properties further down. Only the final values decide whether the password
            ' field gets flagged after the properties loop.
            Dim genPassword As String = "0"
            ' The security table and password field names are read now, before any rewriting, so
            ' that the flagging pass later can find the matching table and field elements.
            Dim secTbl As String = ProjNode.GetAttribute("SecTbl")
            Dim secPasswdFld As String = ProjNode.GetAttribute("SecPasswdFld")
            ' This attribute path needs a source below 9. Projects from version 9 reach the same
            ' settings only through the JSON property path, which checks for a source below 10.
            Dim bUpgrade10 As Boolean = (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 9 And m_TargetIntVer >= 10 And m_TargetPrdType = 1)
            If bUpgrade10 Then
                checkPasswordStrength = ProjNode.GetAttribute("CheckPasswordStrength")
                ProjNode.RemoveAttribute("CheckPasswordStrength")
                genPassword = ProjNode.GetAttribute("GeneratePassword")
                ProjNode.RemoveAttribute("GeneratePassword")
            End If
            ' Counts database and linkdatabase children whose DBType is access or oracle. Both
            ' checks are case-insensitive. The count decides further down whether an ASP.NET Core
            ' project may target .NET Core or must stay on the .NET Framework.
            Dim dbCount As Integer = 0
            For Each subNode As XmlNode In ProjNode.ChildNodes
                If subNode.Name.ToLowerInvariant = "database" Or subNode.Name.ToLowerInvariant = "linkdatabase" Then
                    Dim dbType As String = CType(subNode, XmlElement).GetAttribute("DBType")
                    If dbType.ToLowerInvariant = "access" Or dbType.ToLowerInvariant = "oracle" Then
                        dbCount += 1
                    End If
                End If
            Next
            For Each subNode As XmlNode In ProjNode.ChildNodes
                If (subNode.Name.ToLower = "properties") Then
                    ' Expects the first child of each properties element to be a CDATA section
                    ' that holds a JSON array. Any other node type makes CType throw
                    ' InvalidCastException.
                    strTemp = CType(subNode.FirstChild, XmlCDataSection).Data
                    Dim prop As AGProperty
                    ' Every block below edits this in-memory list. Nothing reaches the XML until
                    ' the list is serialized back at the end of the loop body.
                    Dim properties As List(Of AGProperty) = JsonConvert.DeserializeObject(Of List(Of AGProperty))(strTemp)

                    ' Process properties for upgrade 10 (removed extra project properties)
                    If (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 10 And m_TargetIntVer >= 10 And (m_TargetPrdType = 1 Or m_TargetPrdType = 2)) Then
                        ' Find returns the first entry whose Id matches, or Nothing. A property
                        ' that is present wins over the attribute value captured earlier, and it
                        ' is then removed from the list so it does not also stay as a
                        ' project-level property.
                        prop = properties.Find(Function(p As AGProperty) p.Id = "CheckPasswordStrength")
                        If Not prop Is Nothing Then
                            checkPasswordStrength = Convert.ToString(prop.Value)
                            properties.Remove(prop)
                        End If
                        prop = properties.Find(Function(p As AGProperty) p.Id = "GeneratePassword")
                        If Not prop Is Nothing Then
                            genPassword = Convert.ToString(prop.Value)
                            properties.Remove(prop)
                        End If

                        ' ASPXTHEME
                        If m_TargetProduct = "ASPX" Then
                            ' For ASPX targets only, an existing upload extension list is replaced
                            ' with a fixed image-only list. A missing property is not added.
                            prop = properties.Find(Function(p As AGProperty) p.Id = "UploadAllowedFileExtensions")
                            If Not prop Is Nothing Then
                                prop.Value = "gif,jpe,jpeg,jpg,png,bmp"
                            End If
                        End If
                    End If
                    ' ASPX/ASPXTHEME
                    If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 10 And m_TargetIntVer >= 10 And (m_TargetProduct = "ASPX" Or m_TargetProduct = "ASRX") Then
                        prop = properties.Find(Function(p As AGProperty) p.Id = "TargetFramework")
                        If Not prop Is Nothing Then
                            ' With no Access or Oracle databases the target becomes netcoreapp2.0.
                            ' Otherwise the existing value is kept only when it is one of the four
                            ' listed framework monikers, and any other value becomes net461. For
                            ' example, "net45" with one Oracle database gives "net461".
                            ' List.Contains is case-sensitive.
                            If dbCount = 0 Then
                                prop.Value = "netcoreapp2.0"
                            Else
                                Dim targetFramework As New List(Of String)(New String() {"net461", "net462", "net47", "net471"})
                                If Not targetFramework.Contains(Convert.ToString(prop.Value)) Then
                                    prop.Value = "net461"
                                End If
                            End If
                        End If
                        prop = properties.Find(Function(p As AGProperty) p.Id = "AspNetCoreVersion")
                        If Not prop Is Nothing Then
                            prop.Value = "2.0.0"
                        End If
                        ' ASRX targets also get both autocomplete options switched on, but only
                        ' where those properties already exist.
                        If m_TargetProduct = "ASRX" Then
                            prop = properties.Find(Function(p As AGProperty) p.Id = "AutoComplete")
                            If Not prop Is Nothing Then
                                prop.Value = "1"
                            End If
                            prop = properties.Find(Function(p As AGProperty) p.Id = "AutoCompleteWholeTable")
                            If Not prop Is Nothing Then
                                prop.Value = "1"
                            End If
                        End If
                    End If

                    ' Process properties for upgrade 11
                    If (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 11 And m_TargetIntVer >= 11 And (m_TargetProduct = "ASPX" Or m_TargetProduct = "ASRX")) Then
                        ' Overwrites whatever the version-10 block chose for TargetFramework,
                        ' regardless of the database count.
                        prop = properties.Find(Function(p As AGProperty) p.Id = "TargetFramework")
                        If Not prop Is Nothing Then
                            prop.Value = "netcoreapp2.1"
                        End If
                        prop = properties.Find(Function(p As AGProperty) p.Id = "AspNetCoreVersion")
                        If Not prop Is Nothing Then
                            prop.Value = "2.1.1"
                        End If
                        prop = properties.Find(Function(p As AGProperty) p.Id = "AutoComplete")
                        If Not prop Is Nothing Then
                            prop.Value = "1"
                        End If
                        ' The AuthenticateMode attribute takes precedence over the property and is
                        ' removed from the element, so the setting ends up only in the property
                        ' list.
                        prop = properties.Find(Function(p As AGProperty) p.Id = "AuthenticateMode")
                        Dim authMode As String = String.Empty
                        If ProjNode.HasAttribute("AuthenticateMode") Then
                            authMode = ProjNode.GetAttribute("AuthenticateMode")
                            ProjNode.RemoveAttribute("AuthenticateMode")
                        ElseIf Not prop Is Nothing Then
                            authMode = Convert.ToString(prop.Value)
                        End If
                        ' LDAP turns into a separate UseLDAP flag plus Cookie mode. An empty mode
                        ' or None also becomes Cookie, and other modes pass through unchanged. For
                        ' example, attribute "LDAP" gives UseLDAP="1" and
                        ' AuthenticateMode="Cookie".
                        If authMode = "LDAP" Then
                            Dim ldapProp As New AGProperty()
                            ldapProp.Id = "UseLDAP"
                            ldapProp.Type = "Boolean"
                            ldapProp.Value = "1"
                            properties.Add(ldapProp)
                            authMode = "Cookie"
                        ElseIf authMode = String.Empty Or authMode = "None" Then
                            authMode = "Cookie"
                        End If
                        ' Reuses the property found above when it exists and creates it otherwise,
                        ' so the list ends up with exactly one AuthenticateMode entry either way.
                        If Not prop Is Nothing Then
                            prop.Value = authMode
                        Else
                            prop = New AGProperty()
                            prop.Id = "AuthenticateMode"
                            prop.Type = "String"
                            prop.Value = authMode
                            properties.Add(prop)
                        End If
                    End If

                    ' Process properties for upgrade 12 (changed EncryptUserPwd to EncryptUsernamePassword for Startup)
                    If (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 12 And m_TargetIntVer >= 12 And (m_TargetPrdType = 1 Or m_TargetPrdType = 2)) Then
                        ' This renames by copying: a new entry with the same value is appended and
                        ' the old one is removed, so the property moves to the end of the list and
                        ' its Type is set to Boolean.
                        prop = properties.Find(Function(p As AGProperty) p.Id = "EncryptUserPwd")
                        If Not prop Is Nothing Then
                            Dim encryptUserPwd As New AGProperty()
                            encryptUserPwd.Id = "EncryptUsernamePassword"
                            encryptUserPwd.Type = "Boolean"
                            encryptUserPwd.Value = prop.Value
                            properties.Add(encryptUserPwd)
                            properties.Remove(prop)
                        End If
                        ' Renames UseResponsiveLayout to UseResponsiveTable in the same
                        ' append-then-remove way, keeping the value.
                        prop = properties.Find(Function(p As AGProperty) p.Id = "UseResponsiveLayout")
                        If Not prop Is Nothing Then
                            Dim useResponsiveTable As New AGProperty()
                            useResponsiveTable.Id = "UseResponsiveTable"
                            useResponsiveTable.Type = "Boolean"
                            useResponsiveTable.Value = prop.Value
                            properties.Add(useResponsiveTable)
                            properties.Remove(prop)
                        End If
                        prop = properties.Find(Function(p As AGProperty) p.Id = "AutoBrowseURL")
                        If Not prop Is Nothing Then
                            properties.Remove(prop)
                        End If

                        ' ASPX/ASPXTHEME
                        If m_TargetProduct = "ASPX" Then
                            ' For ASPX, TargetFramework is set to netcoreapp3.0, which replaces
                            ' the 2.1 value when a single run spans versions 11 and 12.
                            prop = properties.Find(Function(p As AGProperty) p.Id = "TargetFramework")
                            If Not prop Is Nothing Then
                                prop.Value = "netcoreapp3.0"
                            End If
                        End If
                    End If

                    ' Process properties for upgrade 13 (combine ApiCustomHeaders and ApiCustomContentTypes)
                    If (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 13 And m_TargetIntVer >= 13 And (m_TargetPrdType = 1 Or m_TargetPrdType = 2)) Then
                        ' The old ApiCustomHeaders entry has to be removed before the enable flag
                        ' is renamed to that same Id. Otherwise the list would hold two entries
                        ' with one Id, and later Find calls would return the stale one.
                        prop = properties.Find(Function(p As AGProperty) p.Id = "ApiCustomHeaders")
                        If Not prop Is Nothing Then
                            properties.Remove(prop)
                        End If
                        prop = properties.Find(Function(p As AGProperty) p.Id = "ApiCustomContentTypes")
                        If Not prop Is Nothing Then
                            properties.Remove(prop)
                        End If
                        ' The renamed entry keeps the old flag's value but its type is Boolean.
                        ' ApiCustomContentTypes was dropped above and has no replacement.
                        prop = properties.Find(Function(p As AGProperty) p.Id = "EnabeApiCustomHeaders")
                        If Not prop Is Nothing Then
                            Dim newProp As New AGProperty()
                            newProp.Id = "ApiCustomHeaders"
                            newProp.Type = "Boolean"
                            newProp.Value = prop.Value
                            properties.Add(newProp)
                            properties.Remove(prop)
                        End If

                        ' ASPX/ASPXTHEME
                        If m_TargetProduct = "ASPX" Then
                            ' ASPX projects move to net5.0 with Authorization security. Swagger
                            ' UI, file logging and the Development environment are each forced on,
                            ' and any of them that is missing is created.
                            prop = properties.Find(Function(p As AGProperty) p.Id = "TargetFramework")
                            If Not prop Is Nothing Then
                                prop.Value = "net5.0"
                            End If
                            prop = properties.Find(Function(p As AGProperty) p.Id = "SecurityImplementation")
                            If Not prop Is Nothing Then
                                prop.Value = "Authorization"
                            End If
                            prop = properties.Find(Function(p As AGProperty) p.Id = "UseSwaggerUI")
                            If Not prop Is Nothing Then
                                prop.Value = "1"
                            Else
                                Dim newProp As New AGProperty()
                                newProp.Id = "UseSwaggerUI"
                                newProp.Type = "Boolean"
                                newProp.Value = "1"
                                properties.Add(newProp)
                            End If
                            prop = properties.Find(Function(p As AGProperty) p.Id = "LogToFile")
                            If Not prop Is Nothing Then
                                prop.Value = "1"
                            Else
                                Dim newProp As New AGProperty()
                                newProp.Id = "LogToFile"
                                newProp.Type = "Boolean"
                                newProp.Value = "1"
                                properties.Add(newProp)
                            End If
                            prop = properties.Find(Function(p As AGProperty) p.Id = "Environment")
                            If Not prop Is Nothing Then
                                prop.Value = "Development"
                            Else
                                Dim newProp As New AGProperty()
                                newProp.Id = "Environment"
                                newProp.Type = "String"
                                newProp.Value = "Development"
                                properties.Add(newProp)
                            End If
                        End If
                    End If

                    ' Process properties for upgrade 14 (changed UseCssFlip to UseRtlCss for Styles)
                    If (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 14 And m_TargetIntVer >= 14 And m_TargetPrdType = 1) Then
                        ' Change UseCssFlip to UseRtlCss
                        RenameProperty(properties, "UseCssFlip", "UseRtlCss", "=")
                        'old: ThemeRptGrp *, new: ThemeReportGroup *
                        RenameProperty(properties, "ThemeRptGrpColor", "ThemeReportGroupBackgroundColor", "StartsWith")
                        RenameProperty(properties, "ThemeRptGrpTextColor", "ThemeReportGroupColor", "StartsWith")
                        RenameProperty(properties, "ThemeRptGrpSummaryColor", "ThemeReportGroupSummaryBackgroundColor", "StartsWith")
                        RenameProperty(properties, "ThemeRptGrpSummaryTextColor", "ThemeReportGroupSummaryColor", "StartsWith")
                        RenameProperty(properties, "ThemeRptPageSummaryColor", "ThemeReportPageSummaryBackgroundColor", "=")
                        RenameProperty(properties, "ThemeRptPageSummaryTextColor", "ThemeReportPageSummaryColor", "=")
                        RenameProperty(properties, "ThemeRptGrandSummaryColor", "ThemeReportGrandSummaryBackgroundColor", "=")
                        RenameProperty(properties, "ThemeRptGrandSummaryTextColor", "ThemeReportGrandSummaryColor", "=")
                        'old: Row color *, new: Body Row Background Color
                        RenameProperty(properties, "ThemeTableBodyRowColor", "ThemeTableBodyBackgroundColor", "=")
                        RenameProperty(properties, "ThemeTableBodyRowTextColor", "ThemeTableBodyColor", "=")
                        'old: Alternating row color *, new: Striped row color
                        RenameProperty(properties, "ThemeTableBodyAlternatingRowColor", "ThemeTableBodyStripedBackgroundColor", "=")
                        RenameProperty(properties, "ThemeTableBodyAlternatingRowTextColor", "ThemeTableBodyStripedColor", "=")
                        'old: Header Back color *, new: Header Background Color
                        RenameProperty(properties, "ThemeTableHeaderBackColor", "ThemeTableHeaderBackgroundColor", "=")
                        RenameProperty(properties, "ThemeTableHeaderTextColor", "ThemeTableHeaderColor", "=")
                        'old: Highlight row color *, new: Hover row color
                        RenameProperty(properties, "ThemeTableBodyHighlightRowColor", "ThemeTableBodyHoverBackgroundColor", "=")
                        RenameProperty(properties, "ThemeTableBodyHighlightRowTextColor", "ThemeTableBodyHoverColor", "=")
                        'old: Select row color *, new: Active row color
                        RenameProperty(properties, "ThemeTableBodySelectRowColor", "ThemeTableBodyActiveBackgroundColor", "=")
                        RenameProperty(properties, "ThemeTableBodySelectRowTextColor", "ThemeTableBodyActiveColor", "=")
                        'old: Footer Back color *, new: Footer Background Color
                        RenameProperty(properties, "ThemeTableFooterBackColor", "ThemeTableFooterBackgroundColor", "=")
                        RenameProperty(properties, "ThemeTableFooterTextColor", "ThemeTableFooterColor", "=")
                        'old: Pager panel Back color *, new: Pager panel Background Color
                        RenameProperty(properties, "ThemeGridPagerPanelBackColor", "ThemeGridPagerPanelBackgroundColor", "=")
                        RenameProperty(properties, "ThemeGridPagerPanelTextColor", "ThemeGridPagerPanelColor", "=")

                        ' The image column class is reset to a fixed value only where the property
                        ' already exists.
                        prop = properties.Find(Function(p As AGProperty) p.Id = "ImageColumnClass")
                        If Not prop Is Nothing Then
                            prop.Value = "row-cols-md"
                        End If
                    End If

                    ' Process properties for upgrade 15 (changed AddNoValidateToForm to FormNoValidate)
                    If (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 15 And m_TargetIntVer >= 15 And m_TargetPrdType = 1) Then
                        RenameProperty(properties, "AddNoValidateToForm", "FormNoValidate", "=")
                    End If

                    ' Process properties for upgrade 24
                    If (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 24 And m_TargetIntVer >= 24 And m_TargetPrdType = 1) Then
                        'TinyMCE
                        prop = properties.Find(Function(p As AGProperty) p.Id = "UseTinyMce")
                        ' TinyMCE is switched off only when it is on and the project attribute
                        ' DynamicLoadDB is "1". In every other case UseTinyMce keeps its value.
                        If Not prop Is Nothing AndAlso Convert.ToString(prop.Value) = "1" AndAlso ProjNode.GetAttribute("DynamicLoadDB") = "1" Then
                            prop.Value = "0"
                        End If

                        ' The TinyMCE 5 flag is cleared and CKEditor 5 is enabled, with the
                        ' CKEditor 5 property created if it is absent.
                        prop = properties.Find(Function(p As AGProperty) p.Id = "UseTinyMCE5")
                        If Not prop Is Nothing Then
                            prop.Value = "0"
                        End If

                        prop = properties.Find(Function(p As AGProperty) p.Id = "UseCKEditor5")
                        If Not prop Is Nothing Then
                            prop.Value = "1"
                        Else
                            Dim newProp As New AGProperty()
                            newProp.Id = "UseCKEditor5"
                            newProp.Type = "Boolean"
                            newProp.Value = "1"
                            properties.Add(newProp)
                        End If

                        prop = properties.Find(Function(p As AGProperty) p.Id = "ThemeRptGrpColorPresetsList")
                        ' The report group colour preset list is cleared only when it matches this
                        ' exact comma-separated string. Any customized list is left as it is.
                        If Not prop Is Nothing AndAlso Convert.ToString(prop.Value) = "#5899DA,#E8743B,#19A979,#ED4A7B,#945ECF,#13A4B4,#525DF4,#BF399E,#6C8893,#EE6868,#2F6497" Then
                            prop.Value = ""
                        End If

                        If m_TargetProduct = "PHP" Then
                            prop = properties.Find(Function(p As AGProperty) p.Id = "ApiPhpVersion")
                            If Not prop Is Nothing Then
                                prop.Value = ""
                            Else
                                Dim newProp As New AGProperty()
                                newProp.Id = "PhpVersion"
                                newProp.Type = "String"
                                newProp.Value = ""
                                properties.Add(newProp)
                            End If
                        ElseIf m_TargetProduct = "ASPX" Then
                            ' ASPX targets jump straight to net8.0, which replaces any earlier
                            ' framework choice made in this same run.
                            prop = properties.Find(Function(p As AGProperty) p.Id = "TargetFramework")
                            If Not prop Is Nothing Then
                                prop.Value = "net8.0"
                            End If
                        End If
                    End If

                    ' PHP
                    ' Process properties for upgrade 25
                    If (m_SourceIntVer < 25 And m_TargetIntVer >= 25 And m_TargetProduct = "PHP") Then
                        prop = properties.Find(Function(p As AGProperty) p.Id = "LoginUserKey")
                        If Not prop Is Nothing Then
                            ' Replaces the placeholder case-insensitively. For example,
                            ' "{UserName}" inside the key becomes "{user_identifier}", and the
                            ' rest of the string is kept.
                            prop.Value = Replace(Convert.ToString(prop.Value), "{username}", "{user_identifier}", compare:=vbTextCompare)
                        End If
                        RenameProperty(properties, "AzureAppId", "MicrosoftAppId", "=")
                        RenameProperty(properties, "AzureAppSecret", "MicrosoftAppSecret", "=")

                        Dim strRootPath As String = ProjNode.GetAttribute("RootRelativePath")
                        ' The local file system root is taken from the RootRelativePath attribute
                        ' and created if it is missing. When the attribute is empty, the property
                        ' is left as it was.
                        If Not String.IsNullOrEmpty(strRootPath) Then
                            prop = properties.Find(Function(p As AGProperty) p.Id = "LocalFileSystemRoot")
                            If Not prop Is Nothing Then
                                prop.Value = strRootPath
                            Else
                                Dim newProp As New AGProperty()
                                newProp.Id = "LocalFileSystemRoot"
                                newProp.Type = "String"
                                newProp.Value = strRootPath
                                properties.Add(newProp)
                            End If
                        End If

                        ' PhpDebug moves from the property list to a Debug attribute on the
                        ' project element.
                        prop = properties.Find(Function(p As AGProperty) p.Id = "PhpDebug")
                        If Not prop Is Nothing Then
                            ProjNode.SetAttribute("Debug", Convert.ToString(prop.Value))
                            properties.Remove(prop)
                        End If
                        prop = properties.Find(Function(p As AGProperty) p.Id = "PhpMigratePassword")
                        If Not prop Is Nothing Then
                            prop.Value = "0"
                        Else
                            Dim newProp As New AGProperty()
                            newProp.Id = "MigratePassword"
                            newProp.Type = "bool?"
                            newProp.Value = "0"
                            properties.Add(newProp)
                        End If
                        RenameProperty(properties, "CheckPostToken", "CsrfProtection", "=")
                        RenameProperty(properties, "LDAPHostName", "LdapHostName", "=")
                        RenameProperty(properties, "LDAPPortNumber", "LdapPortNumber", "=")
                        RenameProperty(properties, "LDAPBaseDN", "LdapBaseDn", "=")
                        RenameProperty(properties, "LDAPDN", "LdapDn", "=")
                        RenameProperty(properties, "LDAPOptions", "LdapOptions", "=")

                        Dim smtpSecureOption As String = ProjNode.GetAttribute("SmtpSecureOption")
                        Dim usePhpMailer As String = "0"
                        ' GetAttribute returns an empty string rather than Nothing for a missing
                        ' attribute, so the ?. guard never matters here. Only an SSL option, in
                        ' any case, gives UsePHPMailer="1".
                        If smtpSecureOption?.ToUpperInvariant = "SSL" Then
                            usePhpMailer = "1"
                        End If
                        prop = properties.Find(Function(p As AGProperty) p.Id = "UsePHPMailer")
                        If Not prop Is Nothing Then
                            prop.Value = usePhpMailer
                        Else
                            Dim newProp As New AGProperty()
                            newProp.Id = "UsePHPMailer"
                            newProp.Type = "bool"
                            newProp.Value = usePhpMailer
                            properties.Add(newProp)
                        End If
                        ' DbalVersion is forced to 4 and created with type int when absent.
                        prop = properties.Find(Function(p As AGProperty) p.Id = "DbalVersion")
                        If Not prop Is Nothing Then
                            prop.Value = "4"
                        Else
                            Dim newProp As New AGProperty()
                            newProp.Id = "DbalVersion"
                            newProp.Type = "int"
                            newProp.Value = "4"
                            properties.Add(newProp)
                        End If
                        prop = properties.Find(Function(p As AGProperty) p.Id = "FirebaseVersion")
                        ' Only the exact value 8.0 becomes 8.1. The version-26 block below then
                        ' raises any non-empty value to 8.2, so a run that spans both versions
                        ' ends at 8.2.
                        If Not prop Is Nothing AndAlso Convert.ToString(prop.Value) = "8.0" Then
                            prop.Value = "8.1"
                        End If
                    End If

                    ' ASPX
                    ' Process properties for upgrade 25
                    If (m_SourceIntVer < 25 And m_TargetIntVer >= 25 And m_TargetProduct = "ASPX") Then
                        ' An enabled UseLDAP property is turned back into the LDAP
                        ' AuthenticateMode attribute for ASPX targets. This is the reverse
                        ' direction of the version-11 split.
                        prop = properties.Find(Function(p As AGProperty) p.Id = "UseLDAP")
                        If Not prop Is Nothing AndAlso Convert.ToString(prop.Value) = "1" Then
                            ProjNode.SetAttribute("AuthenticateMode", "LDAP")
                        End If
                        RenameProperty(properties, "CheckPostToken", "CsrfProtection", "=")
                        RenameProperty(properties, "LDAPHostName", "LdapHostName", "=")
                        RenameProperty(properties, "LDAPPortNumber", "LdapPortNumber", "=")
                        RenameProperty(properties, "LDAPDN", "LdapDn", "=")
                        RenameProperty(properties, "AzureAppId", "MicrosoftAppId", "=")
                        RenameProperty(properties, "AzureAppSecret", "MicrosoftAppSecret", "=")
                    End If

                    ' Process properties for upgrade 26
                    If (m_SourceIntVer < 26 And m_TargetIntVer >= 26 And m_TargetProduct = "PHP") Then
                        ' The environment property becomes a project attribute reduced to dev or
                        ' prod. A value that starts with "dev" gives dev, and every other value
                        ' gives prod. String.StartsWith here is case-sensitive.
                        prop = properties.Find(Function(p As AGProperty) p.Id = "Environment")
                        If Not prop Is Nothing Then
                            ProjNode.SetAttribute("Environment", IIf(Convert.ToString(prop.Value).StartsWith("dev"), "dev", "prod"))
                            properties.Remove(prop)
                        End If
                        prop = properties.Find(Function(p As AGProperty) p.Id = "FirebaseVersion")
                        If Not prop Is Nothing AndAlso Convert.ToString(prop.Value) <> "" Then
                            prop.Value = "8.2"
                        End If
                        RenameProperty(properties, "ApiJwtSecretKey", "ApiJwtPassphrase", "=")
                        prop = properties.Find(Function(p As AGProperty) p.Id = "ApiJwtAlgorithm")
                        ' Any algorithm outside the six listed names, including an empty value,
                        ' becomes RS256. For example, "HS256" becomes "RS256". The array
                        ' membership test is case-sensitive.
                        If Not prop Is Nothing AndAlso Not (New String() {"ES384", "ES256", "ES512", "RS256", "RS384", "RS512"}.Contains(Convert.ToString(prop.Value))) Then
                            prop.Value = "RS256"
                        End If
                        ' The rename has to come before the lookup on the next lines, which
                        ' searches for the new name ApiJwtExpiryTime.
                        RenameProperty(properties, "ApiExpireTimeAfterLogin", "ApiJwtExpiryTime", "=")
                        RenameProperty(properties, "SessTimeOut", "SessionTimeout", "=")
                        RenameProperty(properties, "LogErrorToFile", "LogToFile", "=")

                        prop = properties.Find(Function(p As AGProperty) p.Id = "ApiJwtExpiryTime")
                        If Not prop Is Nothing Then
                            Dim iExpireMinute As Integer
                            ' Parsable values are multiplied by 24×60. For example, 2 becomes
                            ' 2880. A value that does not parse as an integer is left unchanged.
                            If Integer.TryParse(prop.Value, iExpireMinute) Then
                                prop.Value = Convert.ToString(iExpireMinute * 24 * 60)
                            End If
                        End If
                    End If

                    ' Writes the edited list back into the same CDATA node. Each properties child
                    ' is processed independently against the same gates.
                    strTemp = JsonConvert.SerializeObject(properties)
                    CType(subNode.FirstChild, XmlCDataSection).Data = strTemp
                End If
            Next
            ' Flags the password field only when one of the two captured settings is "1". If
            ' neither the attributes nor the properties supplied them, both stay "0" and no field
            ' is touched.
            If checkPasswordStrength = "1" Or genPassword = "1" Then
                For Each subNode As XmlNode In ProjNode.ChildNodes
                    If (subNode.Name.ToLower = "database") Then
                        For Each subNode1 As XmlNode In subNode.ChildNodes
                            ' Only database children are searched here, not linkdatabase. The
                            ' table and field names are compared case-insensitively against the
                            ' names read before any rewriting.
                            If (subNode1.Name.ToLower = "table") AndAlso (CType(subNode1, XmlElement).GetAttribute("TblName") = secTbl) Then
                                For Each subNode2 As XmlNode In subNode1.ChildNodes
                                    If (subNode2.Name.ToLower = "field") AndAlso (CType(subNode2, XmlElement).GetAttribute("FldName") = secPasswdFld) Then
                                        If checkPasswordStrength = "1" Then
                                            CType(subNode2, XmlElement).SetAttribute("FldCheckPasswordStrength", "1")
                                        End If
                                        If genPassword = "1" Then
                                            CType(subNode2, XmlElement).SetAttribute("FldGeneratePassword", "1")
                                        End If
                                    End If
                                Next subNode2
                            End If
                        Next subNode1
                    End If
                Next subNode
            End If

            ' ASPX/ASPXTHEME
            Dim bUpgrade10a As Boolean = (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 10 And m_TargetIntVer >= 10 And (m_TargetPrdType = 1 Or m_TargetPrdType = 2))
            If bUpgrade10a Then
                Dim strOpt As String = String.Empty
                strOpt = ProjNode.GetAttribute("LoginOption")
                If Not String.IsNullOrEmpty(strOpt) Then
                    ' String.Contains is case-sensitive, so any value containing uppercase AUTO
                    ' collapses to exactly "AUTO" and every other non-empty value is cleared. The
                    ' RememberMe step further down relies on this normalized value.
                    If strOpt.Contains("AUTO") Then
                        strOpt = "AUTO"
                    Else
                        strOpt = String.Empty
                    End If
                    ProjNode.SetAttribute("LoginOption", strOpt)
                End If
            End If

            ' Upgrade 11
            ' Process Javascript and Stylesheet files
            Dim bUpgrade11 As Boolean = (m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 11 And m_TargetIntVer >= 11 And (m_TargetPrdType = 1 Or m_TargetPrdType = 2))
            If bUpgrade11 Then
                Dim strList As String = String.Empty
                strList = ProjNode.GetAttribute("JavaScripts")
                If Not String.IsNullOrEmpty(strList) Then
                    ' Replaces the colorpicker path inside the attribute text wherever it appears,
                    ' so every script or stylesheet entry that points at the old location is
                    ' redirected.
                    strList = strList.Replace("bower_components/bootstrap-colorpicker/dist/js/bootstrap-colorpicker", "plugins/colorpicker/bootstrap-colorpicker")
                    ProjNode.SetAttribute("JavaScripts", strList)
                End If
                strList = ProjNode.GetAttribute("StyleSheets")
                If Not String.IsNullOrEmpty(strList) Then
                    strList = strList.Replace("bower_components/bootstrap-colorpicker/dist/css/bootstrap-colorpicker", "plugins/colorpicker/bootstrap-colorpicker")
                    ProjNode.SetAttribute("StyleSheets", strList)
                End If
            End If

            ' Upgrade 13
            ' PHP
            ' Process file relative path
            If (m_SourceIntVer < 13 And m_TargetIntVer >= 13 And m_TargetProduct = "PHP") Then
                ' The query string is removed first so the ".php" check and the table-name match
                ' see only the file name.
                Dim startPage As String = ProjNode.GetAttribute("StartPage")
                If Not String.IsNullOrEmpty(startPage) Then
                    If startPage.Contains("?") Then
                        startPage = startPage.Substring(0, startPage.IndexOf("?"))
                    End If
                    If startPage.EndsWith(".php", StringComparison.InvariantCultureIgnoreCase) Then
                        Dim included As Boolean = False
                        For Each subNode As XmlNode In ProjNode.ChildNodes
                            If (subNode.Name.ToLower = "database") Then
                                For Each subNode1 As XmlNode In subNode.ChildNodes
                                    ' The table name is compared with the full file name,
                                    ' extension included. For example, StartPage "custom.php?id=1"
                                    ' with an included table named "custom.php" becomes "custom".
                                    If (subNode1.Name.ToLower = "table" AndAlso CType(subNode1, XmlElement).GetAttribute("TblName") = startPage AndAlso CType(subNode1, XmlElement).GetAttribute("IncludeFiles") = "1") Then
                                        included = True
                                        Exit For
                                    End If
                                Next subNode1
                            End If
                        Next subNode
                        ' If no matching included table is found, the attribute is not written
                        ' back, so the original value, query string included, stays as it was.
                        If included Then
                            startPage = startPage.Substring(0, startPage.Length - 4)
                            ProjNode.SetAttribute("StartPage", startPage)
                        End If
                    End If
                End If
            End If

            ' Process SMTP SSL/TLS for ASPXTHEME
            If (m_SourceIntVer < 13 And m_TargetIntVer >= 13 And m_TargetProduct = "ASPX") Then
                Dim strSsl As String = ProjNode.GetAttribute("SmtpSecureOption")
                ' Only SSL, in any case, maps to SslOnConnect. Every other value, including an
                ' empty one, becomes None.
                If strSsl = "SSL" Then
                    strSsl = "SslOnConnect"
                Else
                    strSsl = "None"
                End If
                ProjNode.SetAttribute("SmtpSecureOption", strSsl)
            End If

            ' ASPX/ASPXTHEME
            ' Remove locale settings for ASP.NET 6.0
            If (m_SourceIntVer < 14 And m_TargetIntVer >= 14 And m_TargetPrdType = 1) Then
                ' Removes the Locale child elements directly under the project element.
                Dim oLocaleNodes As XmlNodeList = ProjNode.SelectNodes("Locale")
                For Each oLocaleNode As XmlNode In oLocaleNodes
                    ProjNode.RemoveChild(oLocaleNode)
                Next
            End If

            'Update Audit Trail Path from registry to path setting
            If (m_SourceIntVer < 24 And m_TargetIntVer >= 24 And m_TargetPrdType = 1) Then
                Dim strPath As String = ProjNode.GetAttribute("AuditTrailPath")
                ' When AuditTrailPath is empty, the path falls back to LoadRegistry("Project",
                ' "LogPath"). LogPath is written in either case, and for PHP the version-26 step
                ' further down overwrites it.
                If String.IsNullOrEmpty(strPath) Then
                    strPath = LoadRegistry("Project", "LogPath")
                End If
                ProjNode.SetAttribute("LogPath", strPath)
            End If

            ' ASPXTHEME
            ' Assign login option to Remember me, UserProfileMaxRetry and UserProfileLockout to LoginMaxRetry and LoginRetryInterval
            If (m_SourceIntVer < 25 And m_TargetIntVer >= 25 And m_TargetPrdType = 1) Then
                Dim loginOption As String = ProjNode.GetAttribute("LoginOption")
                ' RememberMe is "1" only when LoginOption is exactly AUTO, compared
                ' case-insensitively. The version-10 normalization earlier can make this true for
                ' older values that merely contained AUTO.
                If loginOption = "AUTO" Then
                    ProjNode.SetAttribute("RememberMe", "1")
                Else
                    ProjNode.SetAttribute("RememberMe", "0")
                End If
                ' The retry settings are copied as they are. When the source attributes are
                ' missing, the new attributes are still created, empty.
                ProjNode.SetAttribute("LoginMaxRetry", ProjNode.GetAttribute("UserProfileMaxRetry"))
                ProjNode.SetAttribute("LoginRetryInterval", ProjNode.GetAttribute("UserProfileRetryLockout"))

                ' Move Admin 2FA Account setting
                Dim adminOtpAccount As String = ProjNode.GetAttribute("AdminOtpAccount")
                If Not String.IsNullOrEmpty(adminOtpAccount) Then
                    ' A value that contains "@" is treated as an email address. Any other
                    ' non-empty value is stored as a phone number. The AdminOtpAccount attribute
                    ' itself is kept.
                    If adminOtpAccount.Contains("@") Then
                        ProjNode.SetAttribute("AdminEmail", adminOtpAccount)
                    Else
                        ProjNode.SetAttribute("AdminPhone", adminOtpAccount)
                    End If
                End If

                ' The MD5Password setting is copied to HashPassword only when it is non-empty, and
                ' the old attribute is kept.
                Dim md5Password As String = ProjNode.GetAttribute("MD5Password")
                If Not String.IsNullOrEmpty(md5Password) Then
                    ProjNode.SetAttribute("HashPassword", md5Password)
                End If
            End If

            ' PHP
            ' Set Repository Branch Name and Logs Directory to "master" and "%kernel.logs_dir%/"
            If (m_SourceIntVer < 26 And m_TargetIntVer >= 26 And m_TargetPrdType = 1) Then
                Dim gitRemoteUrl As String = ProjNode.GetAttribute("GitRemoteUrl")
                ' A branch name is set only when a remote URL exists, so projects without a remote
                ' get no GitRepoBranchName.
                If Not String.IsNullOrEmpty(gitRemoteUrl) Then
                    ProjNode.SetAttribute("GitRepoBranchName", "master")
                End If
                If m_TargetProduct = "PHP" Then
                    ProjNode.SetAttribute("LogPath", "%kernel.logs_dir%/")
                End If
                If m_TargetProduct = "PHP" Then
                    Dim pagerStyle As String = ProjNode.GetAttribute("PagerStyle")
                    ' Pager style "1" becomes "2" and every other value becomes "0". For example,
                    ' "3" gives "0".
                    If pagerStyle = "1" Then
                        pagerStyle = "2"
                    Else
                        pagerStyle = "0"
                    End If
                    ProjNode.SetAttribute("PagerStyle", pagerStyle)
                End If
            End If
        End Sub
    End Class
End Namespace

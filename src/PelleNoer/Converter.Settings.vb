' Reads converter settings from the Windows registry and from the loaded project XML document,
' derives database connection details from them, and rewrites project attributes when a project is
' upgraded. LoadRegValue is the one registry reader, and LoadRegistry and DBDotNetConnectionString
' build on it. GetAttributeValue is the one reader of currentXmlDoc, and GetDBMSName,
' DBDotNetConnectionType and DBDotNetConnectionString all go through it. The security,
' date-format, header/footer, compatibility and code-page routines are gated by shared conversion
' fields such as m_UpgradeRequired, m_AllowUpgrade, the source version and the target product, so
' those fields must be set before the routines are called. Option Compare Text makes string
' comparisons with = and Select Case in this file case-insensitive.
Option Compare Text

Imports System.Xml
Imports System.Runtime.InteropServices

Namespace PelleNoer
    Partial Public Class Converter

        ''' <summary>
        ''' Returns the string form of a registry value, or an empty string when the key or value is
        ''' missing or any exception occurs, so callers treat empty as not found. Only a class of
        ''' "hklm" (in any case) selects LocalMachine; any other class name reads CurrentUser.
        ''' </summary>
        Private Function LoadRegValue(sClass As String, sSection As String, sKey As String) As String
            Try
                'get value from registry
                Dim regKey As Microsoft.Win32.RegistryKey = Nothing
                If sClass.ToLower = "hklm" Then
                    regKey = Microsoft.Win32.Registry.LocalMachine
                    regKey = regKey.OpenSubKey(sSection)
                    If IsNothing(regKey) Then
                        ' A 32-bit registry view on 64-bit Windows keeps such keys under
                        ' WOW6432Node, so a failed LocalMachine lookup retries there; e.g.
                        ' "Software\X\Y" becomes "Software\WOW6432Node\X\Y". String.Replace is
                        ' case-sensitive, so only the exact "Software\" prefix is rewritten, and
                        ' CurrentUser gets no retry.
                        regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sSection.Replace("Software\", "Software\WOW6432Node\"))
                    End If
                Else
                    regKey = Microsoft.Win32.Registry.CurrentUser
                    regKey = regKey.OpenSubKey(sSection)
                End If
                If IsNothing(regKey) Then
                    Return String.Empty
                End If
                ' Passing String.Empty as the default means a missing value comes back empty
                ' rather than Nothing.
                Dim o = regKey.GetValue(sKey, String.Empty)
                If IsNothing(o) Then
                    Return String.Empty
                End If
                Dim retVal As String = Convert.ToString(o)
                ' Only the %APPDATA% token is expanded, to the current user's roaming application
                ' data folder; other environment tokens are returned as stored.
                If retVal.Contains("%APPDATA%") Then
                    retVal = retVal.Replace("%APPDATA%", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
                End If
                Return retVal
            Catch ex As Exception
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Looks up a setting under
        ''' Software\&lt;p_prodname&gt;\&lt;p_ver&gt;\Settings\&lt;sLvl&gt;, preferring the current
        ''' user's value and falling back to the machine-wide one only when the user value is empty
        ''' or absent. As a result, an empty user value cannot hide a machine value.
        ''' </summary>
        Private Function LoadRegistry(sLvl As String, sRegKey As String) As String
            Dim hive As String = "HKCU"
            Dim sec As String = "Software\" & p_prodname & "\" & p_ver & "\Settings\" & sLvl
            Dim key As String = sRegKey
            Dim retStr As String = LoadRegValue(hive, sec, key)
            If String.IsNullOrEmpty(retStr) Then
                hive = "HKLM"
                retStr = LoadRegValue(hive, sec, key)
            End If
            Return retStr
        End Function

        ''' <summary>
        ''' Maps the DBMS name from GetDBMSName to a .NET data-provider prefix: ACCESS gives OleDb,
        ''' MSSQL gives Sql, ORACLE gives Oracle, and ODBC gives Odbc. Anything else, including
        ''' CONNSTR, falls to OleDb.
        ''' </summary>
        Private Function DBDotNetConnectionType() As String
            Dim retVal As String = ""
            Dim dotnetver As String = GetAttributeValue("Project", "DotNetFrameWorkVersion")
            Dim dbms As String = GetDBMSName()
            Select Case dbms
                Case "ACCESS"
                    retVal = "OleDb"
                Case "MSSQL"
                    retVal = "Sql"
                Case "ORACLE"
                    If dotnetver = "1.0" Then
                        retVal = "Oracle"
                    Else
                        retVal = "Oracle"
                    End If
                Case "ODBC"
                    If dotnetver = "1.0" Then
                        retVal = "Odbc"
                    Else
                        retVal = "Odbc"
                    End If
                Case Else
                    retVal = "OleDb"
            End Select
            Return retVal
        End Function

        ''' <summary>
        ''' Builds a connection string only for ODBC data sources whose DBMS is SQL Server or
        ''' Oracle, reading the DSN's settings from HKLM\Software\ODBC\ODBC.INI\&lt;DBName&gt;.
        ''' ACCESS, plain ODBC and CONNSTR all return an empty string.
        ''' </summary>
        Private Function DBDotNetConnectionString() As String
            Dim sSubKey As String = ""
            Dim sDBName As String
            Dim sDBServer As String
            Dim sDBOSAuth As String
            Dim sDBIPAddr As String

            Dim retVal As String = ""
            Dim connType As String = GetAttributeValue("Database", "DBType")
            Dim dbname As String = GetAttributeValue("Database", "DBName")
            Dim uidval As String = GetAttributeValue("Database", "DBUID")
            Dim pwdval As String = GetAttributeValue("Database", "DBPwd")
            Dim dbms As String = GetDBMSName()
            Select Case dbms
                Case "ACCESS"
                    'do nothing
                Case "MSSQL"
                    On Error Resume Next
                    If connType = "ODBC" Then
                        sSubKey = "Software\ODBC\ODBC.INI\" & dbname
                        sDBName = LoadRegValue("HKLM", sSubKey, "Database")
                        sDBServer = LoadRegValue("HKLM", sSubKey, "Server")
                        sDBOSAuth = LoadRegValue("HKLM", sSubKey, "Trusted_Connection")
                        ' For a DSN whose Database is Sales and whose Server is SRV1, the string
                        ' starts as "Initial Catalog=Sales;Data Source=SRV1;".
                        retVal = "Initial Catalog=" & sDBName & ";Data Source=" & sDBServer & ";"
                        ' Trusted_Connection is compared case-insensitively, so "Yes" also selects
                        ' Windows authentication. Any other value, including empty, appends the
                        ' project's DBUID and DBPwd instead.
                        If sDBOSAuth = "YES" Then
                            retVal = retVal & "Integrated Security=SSPI;"
                        Else
                            retVal = retVal & "User ID=" & uidval & ";Password=" & pwdval & ";"
                        End If
                    End If
                Case "ORACLE"
                    On Error Resume Next
                    If connType = "ODBC" Then
                        sSubKey = "Software\ODBC\ODBC.INI\" & dbname
                        ' Oracle DSNs may store the host under ServerName or under Server;
                        ' ServerName is tried first, and Server is read only when ServerName is
                        ' empty.
                        sDBIPAddr = LoadRegValue("HKLM", sSubKey, "ServerName")
                        If String.IsNullOrEmpty(sDBIPAddr) Then
                            sDBIPAddr = LoadRegValue("HKLM", sSubKey, "Server")
                        End If
                        retVal = "Password=" & pwdval & ";User ID=" & uidval & ";Data Source=" & sDBIPAddr & ";"
                    End If
                Case "ODBC"
                    Return retVal
            End Select
            Return retVal
        End Function

        ''' <summary>
        ''' Classifies the project's database from the Database element. A DBType of ACCESS gives
        ''' ACCESS, a DBType of ODBC is refined by DBDBMSName, and every other DBType, including an
        ''' empty one, gives CONNSTR.
        ''' </summary>
        Private Function GetDBMSName() As String
            Dim retVal As String = ""
            Dim connType As String = GetAttributeValue("Database", "DBType")
            Dim ConnSubType As String = GetAttributeValue("Database", "DBDBMSName")
            If connType = "ACCESS" Then
                retVal = "ACCESS"
            ElseIf connType = "ODBC" Then
                ' SQL Server needs both "SQL" and "Microsoft" in the DBMS name and is tested
                ' before Oracle. So "Microsoft SQL Server" yields MSSQL, "Microsoft ODBC for
                ' Oracle" yields ORACLE through "ORA", and "MySQL" matches neither test and yields
                ' ODBC.
                If ConnSubType.IndexOf("SQL", StringComparison.CurrentCultureIgnoreCase) >= 0 And ConnSubType.IndexOf("Microsoft", StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                    retVal = "MSSQL"
                ElseIf ConnSubType.IndexOf("ORA", StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                    retVal = "ORACLE"
                Else
                    retVal = "ODBC"
                End If
            Else
                retVal = "CONNSTR"
            End If
            Return retVal
        End Function

        ''' <summary>
        ''' Reads an attribute from the document root when the level is "Project", or from the first
        ''' direct child element named database when it is "Database", matched case-insensitively.
        ''' Any other level, a missing node or attribute, or an exception such as having no document
        ''' loaded yields an empty string rather than Nothing.
        ''' </summary>
        Private Function GetAttributeValue(sLvl As String, sAttribute As String) As String
            Dim retVal = ""
            Dim ival As String = ""
            Try
                Dim docElem As XmlElement
                Select Case sLvl.ToLower
                    Case "project"
                        docElem = currentXmlDoc.DocumentElement
                        ival = docElem.GetAttribute(sAttribute)
                    Case "database"
                        docElem = currentXmlDoc.DocumentElement
                        For Each childNode As XmlNode In docElem.ChildNodes
                            ' Only the first matching child is read; any later database children
                            ' are ignored.
                            If childNode.Name.ToLower = "database" Then
                                ival = CType(childNode, XmlElement).GetAttribute(sAttribute)
                                Exit For
                            End If
                        Next
                End Select

                If String.IsNullOrEmpty(ival) Then
                    retVal = ""
                Else
                    retVal = ival
                End If
            Catch ex As Exception

            End Try
            Return retVal
        End Function

        ''' <summary>
        ''' Returns the anonymous permission value sVal, defaulting an empty value to "0". Under an
        ''' allowed upgrade, when the source internal version is below 1 for target type 1 or below
        ''' 2 for target type 2, the permission of the first usable level-0 entry in sSec replaces
        ''' it.
        ''' </summary>
        Private Function AnonymousSecurity(sSec As String, sVal As String) As String
            Dim retVal As String = ""
            Try
                retVal = sVal
                If retVal = "" Then
                    retVal = "0"
                End If
                If m_UpgradeRequired And m_AllowUpgrade Then
                    If (m_SourceIntVer < 1 And m_TargetPrdType = 1) Or (m_SourceIntVer < 2 And m_TargetPrdType = 2) Then
                        If sSec <> "" Then
                            ' sSec is a semicolon-separated list of "levelId,name,permission"
                            ' entries; e.g. "1,Admins,7;0,Guests,3" returns "3". An entry with
                            ' fewer than three parts, or a level-0 entry whose permission is not
                            ' an integer, is skipped. The integer is re-rendered, so "03" becomes
                            ' "3".
                            Dim secItems() As String = sSec.Split(";"c)
                            For Each secItem As String In secItems
                                Dim secParts() As String = secItem.Split(","c)
                                If secParts.GetUpperBound(0) >= 2 Then
                                    Dim levelId As String = secParts(0)
                                    Select Case levelId
                                        Case "0"
                                            Dim permission As String = secParts(2)
                                            Dim permValue As Integer
                                            If Integer.TryParse(permission, permValue) Then
                                                retVal = permValue.ToString
                                                Return retVal
                                            End If
                                    End Select
                                End If
                            Next
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
            Return retVal
        End Function
        ''' <summary>
        ''' Rewrites a security list of "levelId,name,permission" entries, renaming each level-0
        ''' entry to the quoted name "Default" while keeping entry order. Outside the upgrade
        ''' condition, or when the list is empty, the input is returned unchanged.
        ''' </summary>
        Private Function ConvertSecurity(sSec As String) As String
            Dim retVal As String = ""
            Try
                retVal = sSec
                If m_UpgradeRequired And m_AllowUpgrade Then
                    If (m_SourceIntVer < 1 And m_TargetPrdType = 1) Or (m_SourceIntVer < 2 And m_TargetPrdType = 2) Then
                        If sSec <> "" Then
                            Dim newSec As String = ""
                            Dim secItems() As String = sSec.Split(";"c)
                            For Each secItem As String In secItems
                                Dim secParts() As String = secItem.Split(","c)
                                ' Example: "0,Guests,3;1,Admins,7" becomes
                                ' "0,"Default",3;1,Admins,7". Parts after the third are dropped,
                                ' and entries with fewer than three parts are copied as they are.
                                If secParts.GetUpperBound(0) >= 2 Then
                                    Dim levelId As String = secParts(0)
                                    Dim levelName As String
                                    If levelId = "0" Then
                                        levelName = Chr(34) & "Default" & Chr(34)
                                    Else
                                        levelName = secParts(1)
                                    End If
                                    Dim permission As String = secParts(2)
                                    If newSec <> "" Then
                                        newSec = newSec & ";"
                                    End If
                                    newSec = newSec & levelId & "," & levelName & "," & permission
                                Else
                                    If newSec <> "" Then
                                        newSec = newSec & ";"
                                    End If
                                    newSec = newSec & secItem
                                End If
                            Next
                            retVal = newSec
                        End If
                    End If
                End If
                Return retVal
            Catch ex As Exception

            End Try
            Return retVal
        End Function

        ''' <summary>
        ''' The format is checked only when converting ASR to ASR from a major version below 2. A
        ''' code outside the accepted set is replaced by p_DefaultDateFormat, so "3" becomes the
        ''' default while "9" is kept.
        ''' </summary>
        Private Function ConvertDefaultDateFormat(ByVal fmt As String) As String
            Dim retVal As String = ""
            Try
                retVal = fmt
                If m_TargetProduct = "ASR" And m_SourceProduct = "ASR" And m_SourceMjVer < 2 Then
                    If Not ValidDateFormat(fmt) Then
                        retVal = Me.p_DefaultDateFormat
                    End If
                End If
            Catch ex As Exception
            End Try
            Return retVal
        End Function

        Private Function ValidDateFormat(ByVal fmt As String) As Boolean
            ' Date formats are held as numeric codes in strings. Only 5, 6, 7, 9, 10 and 11 are
            ' accepted, so an empty string counts as invalid.
            Return fmt = "5" Or fmt = "6" Or fmt = "7" Or fmt = "9" Or fmt = "10" Or fmt = "11"
        End Function

        ''' <summary>
        ''' For upgrades from an internal version below 2 to product type 1 or 2, copies HeaderLogo
        ''' and FooterText from the registry Project settings into the project node. The header logo
        ''' is replaced whenever the registry value is non-empty. The footer is replaced only if it
        ''' is empty or still contains a fixed vendor string, and only by a non-empty registry
        ''' value.
        ''' </summary>
        Private Sub ProcessHeaderFooter(ByRef ProjNode As XmlElement)
            If m_UpgradeRequired And m_AllowUpgrade Then
                If (m_SourceIntVer < 2) And ((m_TargetPrdType = 1) Or (m_TargetPrdType = 2)) Then
                    Dim sHeaderLogo = ProjNode.GetAttribute("HeaderLogo")
                    sHeaderLogo = Me.LoadRegistry("Project", "HeaderLogo")
                    If Not String.IsNullOrEmpty(sHeaderLogo) Then
                        ProjNode.SetAttribute("HeaderLogo", sHeaderLogo)
                    End If
                    Dim sFooterText = ProjNode.GetAttribute("FooterText")

                    If sFooterText.IndexOf("Example Soft Co") >= 0 Or String.IsNullOrEmpty(sFooterText) Then
                        sFooterText = Me.LoadRegistry("Project", "FooterText")
                        If Not String.IsNullOrEmpty(sFooterText) Then
                            ProjNode.SetAttribute("FooterText", sFooterText)
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' For upgrades from an internal version below 5 to the ASRX target, resets the application
        ''' page attributes to Razor templates, overwriting any existing values. It uses .vbhtml
        ''' when ProgramLanguage is VB (in any case) and .cshtml otherwise, and clears AppFooter in
        ''' both cases.
        ''' </summary>
        Private Sub ProcessCompat(ByRef ProjNode As XmlElement)
            If m_UpgradeRequired And m_AllowUpgrade Then
                If (m_SourceIntVer < 5) And (m_TargetProduct = "ASRX") Then
                    Dim sProgramLanguage = ProjNode.GetAttribute("ProgramLanguage")
                    If sProgramLanguage = "VB" Then
                        ProjNode.SetAttribute("AppHeader", "layout.vbhtml")
                        ProjNode.SetAttribute("AppFooter", "")
                        ProjNode.SetAttribute("AppLogin", "login.vbhtml")
                        ProjNode.SetAttribute("AppLogout", "logout.vbhtml")
                        ProjNode.SetAttribute("AppDefault", "default.vbhtml")
                    Else
                        ProjNode.SetAttribute("AppHeader", "layout.cshtml")
                        ProjNode.SetAttribute("AppFooter", "")
                        ProjNode.SetAttribute("AppLogin", "login.cshtml")
                        ProjNode.SetAttribute("AppLogout", "logout.cshtml")
                        ProjNode.SetAttribute("AppDefault", "default.cshtml")
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Runs when targeting PHP from a non-PHP source, or from a PHP source below internal
        ''' version 3. It maps the project's CharSet name to its Windows code-page number and stores
        ''' the number as CodePage; an empty or unlisted charset leaves CodePage untouched.
        ''' </summary>
        Private Sub ProcessCodepage(ByRef ProjNode As XmlElement)
            'get spCharset (characterset) and write to CodePage attribute
            If m_TargetProduct = "PHP" And (m_SourceIntVer < 3 Or m_SourceProduct <> "PHP") Then
                Dim sCharset As String = ProjNode.GetAttribute("CharSet")
                Dim sCodePage As String = ""
                If Not String.IsNullOrEmpty(sCharset) Then
                    ' Option Compare Text makes these cases case-insensitive, so the mixed-case
                    ' "unicodeFFFE" label still matches the lowered input; e.g. "UTF-8" becomes
                    ' "65001".
                    Select Case sCharset.ToLower
                        Case "iso-8859-6" '0
                            sCodePage = "28596"
                        Case "x-mac-arabic" '1
                            sCodePage = "10004"
                        Case "windows-1256" '2
                            sCodePage = "1256"
                        Case "iso-8859-4" '3
                            sCodePage = "28594"
                        Case "windows-1257" '4
                            sCodePage = "1257"
                        Case "ibm852" '5
                            sCodePage = "852"
                        Case "iso-8859-2" '6
                            sCodePage = "28592"
                        Case "x-mac-ce" '7
                            sCodePage = "10029"
                        Case "windows-1250" '8
                            sCodePage = "1250"
                        Case "gb2312" '9
                            sCodePage = "936"
                        Case "hz-gb-2312" '10
                            sCodePage = "52936"
                        Case "big5" '11
                            sCodePage = "950"
                        Case "cp866" '12
                            sCodePage = "866"
                        Case "iso-8859-5" '13
                            sCodePage = "28595"
                        Case "koi8-r" '14
                            sCodePage = "20866"
                        Case "koi8-u" '15
                            sCodePage = "21866"
                        Case "x-mac-cyrillic" '16
                            sCodePage = "10007"
                        Case "windows-1251" '17
                            sCodePage = "1251"
                        Case "iso-8859-7" '18
                            sCodePage = "28597"
                        Case "x-mac-greek" '19
                            sCodePage = "10006"
                        Case "windows-1253" '20
                            sCodePage = "1253"
                        Case "iso-8859-8-i" '21
                            sCodePage = "38598"
                        Case "iso-8859-8" '22
                            sCodePage = "28598"
                        Case "x-mac-hebrew" '23
                            sCodePage = "10005"
                        Case "windows-1255" '24
                            sCodePage = "1255"
                        Case "x-mac-icelandic" '25
                            sCodePage = "10079"
                        Case "euc-jp" '26
                            sCodePage = "51932"
                        Case "iso-2022-jp" '27
                            sCodePage = "50220"
                        Case "x-mac-japanese" '28
                            sCodePage = "10001"
                        Case "shift_jis" '29
                            sCodePage = "932"
                        Case "euc-kr" '30
                            sCodePage = "51949"
                        Case "iso-2022-kr" '31
                            sCodePage = "50225"
                        Case "johab" '32
                            sCodePage = "1361"
                        Case "x-mac-korean" '33
                            sCodePage = "10003"
                        Case "iso-8859-3" '34
                            sCodePage = "28593"
                        Case "iso-8859-15" '35
                            sCodePage = "28605"
                        Case "windows-874" '36
                            sCodePage = "874"
                        Case "ibm857" '37
                            sCodePage = "857"
                        Case "iso-8859-9" '38
                            sCodePage = "28599"
                        Case "x-mac-turkish" '39
                            sCodePage = "10081"
                        Case "windows-1254" '40
                            sCodePage = "1254"
                        Case "utf-16"
                            sCodePage = "1200"
                        Case "unicodeFFFE"
                            sCodePage = "1201"
                        Case "utf-8"
                            sCodePage = "65001"
                        Case "windows-1258"
                            sCodePage = "1258"
                        Case "ibm850"
                            sCodePage = "850"
                        Case "iso-8859-1"
                            sCodePage = "28591"
                        Case "macintosh"
                            sCodePage = "10000"
                        Case "windows-1252"
                            sCodePage = "1252"
                    End Select
                End If
                If Not String.IsNullOrEmpty(sCodePage) Then
                    ProjNode.SetAttribute("CodePage", sCodePage)
                End If
            End If
        End Sub

    End Class
End Namespace

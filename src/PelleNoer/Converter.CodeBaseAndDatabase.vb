' Option Compare Text makes every `=` string comparison in this file case-insensitive, including
' "ASPX", "C#", "URL" and the DBDBMSName test, while .NET calls such as Contains, StartsWith and
' Replace stay case-sensitive. The code finds extension XML files in registry-configured folders,
' maps string function names between target languages, and returns code snippets from a code base
' XML file that is loaded once and then cached. It wraps code in marker comments and upgrades
' database elements of a project XML. Behaviour is driven by shared version, product and language
' fields (m_SourceIntVer, m_TargetIntVer, m_TargetPrdType, m_TargetProduct, m_TargetLangType), so
' these and p_prodname/p_ver must be set before these methods are called.
Option Compare Text

Imports System.IO
Imports System.Xml
Imports System.Data.Common

Namespace PelleNoer
Partial Public Class Converter
	''' <summary>
	''' Becomes True only after oCodeBase.Load succeeds; if Load throws, the flag stays False and
	''' the next LoadCodeBase call tries the file again.
	''' </summary>
	Private bCodeBaseLoaded As Boolean

	''' <summary>
	''' Together with p_ver this forms the registry subkey
	''' Software\&lt;p_prodname&gt;\&lt;p_ver&gt;\Extensions; p_ver is also appended to the
	''' versioned folder prefix below.
	''' </summary>
	Private p_prodname As String
	Private p_ver As String

	' Extensions exists functions
	Private Function ExtensionFileExist(ByVal extensionName As String, ByVal xmlFile As String) As Boolean

		Dim rootKey As String = "HKCU"
		Dim subKey As String = "Software\" & p_prodname & "\" & p_ver & "\Extensions"
		Dim valueName As String = "SourceFolder"
		Dim sourceFolder As String

		' Targets below 14 use the flat layout, with xmlFile directly inside the registry folder.
		' Targets from 14 on use ExtensionsFolder with per-extension subfolders, and the older
		' values are never consulted.
		If m_TargetIntVer < 14 Then
			sourceFolder = LoadRegValue(rootKey, subKey, valueName)
			If Not String.IsNullOrEmpty(sourceFolder) AndAlso Directory.Exists(sourceFolder) AndAlso File.Exists(sourceFolder & "\" & xmlFile) Then
				Return True
			End If
			' A second registry folder is tried only for product type 2; other types give False
			' after the first miss.
			If m_TargetPrdType = 2 Then
				valueName = "SourceFolder2"
				sourceFolder = LoadRegValue(rootKey, subKey, valueName)
				If Not String.IsNullOrEmpty(sourceFolder) AndAlso Directory.Exists(sourceFolder) AndAlso File.Exists(sourceFolder & "\" & xmlFile) Then
					Return True
				End If
			End If

			Return False
		End If

		' Check default location
		valueName = "ExtensionsFolder"
		' If ExtensionsFolder is missing or empty, both subfolder checks below are skipped and the
		' result is False.
		sourceFolder = LoadRegValue(rootKey, subKey, valueName)

		' Check product extension folder
		Dim ext As String
		Dim folderPrefix As String
		Dim sourcePath As String
		Dim xmlPath As String
		Dim normalizedExtName As String

		normalizedExtName = extensionName
		' A scoped name keeps only its second segment, so "acme/MyExt" becomes "MyExt" and "a/b/c"
		' becomes "b". The Contains check guarantees that index 1 exists.
		If normalizedExtName.Contains("/") Then
			normalizedExtName = Split(normalizedExtName, "/")(1)
		End If

		' Path.Combine keeps the forward slash, so the probe is
		' <folder>\@<prefix>/myext\<xmlFile>; the name is lowercased, but the prefix compare is
		' case-insensitive.
		folderPrefix = "@" & If(m_TargetProduct = "ASPX", "aspnetmaker", "phpmaker")
		ext = folderPrefix & "/" & normalizedExtName.ToLower()
		If Not String.IsNullOrEmpty(sourceFolder) Then
			sourcePath = Path.Combine(sourceFolder, ext)
			xmlPath = Path.Combine(sourcePath, xmlFile)
			If Directory.Exists(sourcePath) AndAlso File.Exists(xmlPath) Then
				Return True
			End If
		End If

		' Check product extension folder (With version number) e.g. 2024
		folderPrefix = "@" & If(m_TargetProduct = "ASPX", "aspnetmaker20" & p_ver, "phpmaker20" & p_ver)
		' Second probe with the version appended after "20", e.g. p_ver "24" gives a prefix ending
		' in "2024". This is checked only when the unversioned folder lacks the file.
		ext = folderPrefix & "/" & normalizedExtName.ToLower()
		If Not String.IsNullOrEmpty(sourceFolder) Then
			sourcePath = Path.Combine(sourceFolder, ext)
			xmlPath = Path.Combine(sourcePath, xmlFile)
			If Directory.Exists(sourcePath) AndAlso File.Exists(xmlPath) Then
				Return True
			End If
		End If
		Return False

	End Function

	''' <summary>
	''' Passes Nothing as the value name, so the result is whatever LoadRegValue returns for the
	''' Extensions key itself rather than for a named value.
	''' </summary>
	Private Function GetDefaultExtensions() As String
		Dim rootKey As String = "HKCU"
		Dim subKey As String = "Software\" & p_prodname & "\" & p_ver & "\Extensions"
		Return LoadRegValue(rootKey, subKey, Nothing)
	End Function

	' Convert field string function
	Public Function ConvertFldStrFunc(ByVal fn As String, ByVal src As Integer, ByVal target As Integer) As String

		ConvertFldStrFunc = ""
		' A Nothing or empty name maps to "", so no empty table entry can ever be matched.
		If (fn Is Nothing OrElse fn = "") Then Return ""
		Dim s As String
		s = ""
		' Rows are languages (code 1 is row 0), and columns line up by meaning, so a match at
		' column i in the source row returns column i of the target row. For example, src 2,
		' target 1 and fn "STRTOUPPER" match column 1 and return "UCase"; an empty target cell
		' means no equivalent and returns "".
		Dim arrFn()() As String ' Dimension array
		' Function mapping for each language
		arrFn = New String()() {New String() {"", "UCase", "LCase", "", "Server.HtmlEncode", "Server.UrlEncode", "", "Trim", "LTrim", "RTrim"}, _
			New String() {"", "strtoupper", "strtolower", "htmlentities", "htmlspecialchars", "urlencode", "rawurlencode", "trim", "ltrim", "rtrim"}, _
			New String() {".ToString()", ".ToUpper()", ".ToLower()", "", "", "", "", ".Trim()", "", ""}}
		' Codes outside 1..3 return fn unchanged. Valid codes with no matching name fall through
		' and return "" (s stays empty), not fn.
		If src >= 1 And src <= arrFn.GetUpperBound(0) + 1 And target >= 1 And target <= arrFn.GetUpperBound(0) + 1 Then
			Dim iArrFn As Integer
			iArrFn = arrFn(src - 1).GetUpperBound(0)
			For i As Integer = 0 To iArrFn
				If arrFn(src - 1)(i).ToLower() = fn.ToLower() Then
					Return arrFn(target - 1)(i)
				End If
			Next
		Else
			s = fn
		End If
		Return s
	End Function

	' Apply Code Template
	Public Function LoadCodeBase(ByRef ScriptType As String, ByRef ScriptCodeType As String, ByRef ScriptName As String) As String

		' Any exception, such as a bad path, unreadable XML or a matching element with no child
		' nodes, is swallowed and leaves this "" as the result.
		LoadCodeBase = ""
		Try
			Dim strCodeBaseFile As String = ""
			Dim ScriptCodes As String = ""

            ' Get registry path of code base file
            If Not bCodeBaseLoaded Then
                ' The path comes from the General/CodeBase registry setting, and the document is
                ' kept in oCodeBase for later calls on this instance.
                strCodeBaseFile = LoadRegistry("General", "CodeBase")

                ' Load Code Base XML file
                oCodeBase = New XmlDocument()
                oCodeBase.Load(strCodeBaseFile)
                bCodeBaseLoaded = True
            End If

			' Search for ASP codes
			Dim oNode As XmlNode
			Dim sNodeName As String
			Dim ScriptTypeAttValue As String
			Dim ScriptCodeTypeAttValue As String
			Dim ScriptNameAttValue As String
			Dim sLanguage As String
			' Only direct children of the root element named "code" are examined, and the first
			' match wins.
			For Each oNode In oCodeBase.DocumentElement.ChildNodes
				sNodeName = oNode.Name.ToLower
				If sNodeName = "code" Then
					ScriptTypeAttValue = CType(oNode, XmlElement).GetAttribute("ScriptType")
					ScriptCodeTypeAttValue = CType(oNode, XmlElement).GetAttribute("CodeType")
					ScriptNameAttValue = CType(oNode, XmlElement).GetAttribute("Name")
					sLanguage = CType(oNode, XmlElement).GetAttribute("Language")
					' A missing attribute reads as "" and so matches only an empty argument. For
					' language type 3 only snippets marked Language "C#" qualify; other language
					' types ignore Language entirely.
					If ScriptTypeAttValue.ToLower() = ScriptType.ToLower() And ScriptCodeTypeAttValue.ToLower() = ScriptCodeType.ToLower() And ScriptNameAttValue.ToLower() = ScriptName.ToLower() And _
						(m_TargetLangType <> 3 Or (m_TargetLangType = 3 And sLanguage = "C#")) Then
                        ' The first child node's text is the snippet. If the element has no
                        ' children, ChildNodes(0) is Nothing, and the resulting exception is
                        ' caught, returning "".
                        ScriptCodes = oNode.ChildNodes(0).InnerText ' Get codes in base
						Exit For
					End If
				End If
			Next
			LoadCodeBase = ScriptCodes

		Catch ex As Exception
		End Try

	End Function

	' Comment codes
	Public Function CommentCodes(ByVal ScriptCodes As String) As String
		Dim strComment As String
		Dim strStartComment As String
		Dim strEndComment As String

		' Types 2 and 3 get // markers and all other types get ' markers.
		If m_TargetLangType = 2 Or m_TargetLangType = 3 Then
			strComment = "//*** "
			strStartComment = "//*** (Start original codes)"
			strEndComment = "//*** (End original codes)"
		Else
			strComment = "'*** "
			strStartComment = "'*** (Start original codes)"
			strEndComment = "'*** (End original codes)"
        End If

        ' Only vbLf separates lines, so a vbCr before it stays at the end of each commented line.
        ' For type 1, "a" & vbLf & "b" becomes the start marker, "'*** a", "'*** b" and the end
        ' marker, each ending with vbLf.
        CommentCodes = strStartComment & vbLf & strComment & ScriptCodes.Replace(vbLf, vbLf & strComment) & vbLf & strEndComment & vbLf
    End Function

    ''' <summary>
    ''' Each direct child named database or linkdatabase is upgraded in place by a series of steps,
    ''' each guarded by "source below N and target at or above N", so several steps can apply in one
    ''' pass. DBType and DBConnstr are read once per child, so later guards see the original values
    ''' rather than the ones set by earlier steps; only the SSL step rereads DBConnstr.
    ''' </summary>
    Private Sub ProcessDBNode(ByRef oNode As XmlElement)
        Dim nType As String = ""

        For Each oChild As XmlNode In oNode.ChildNodes
            nType = oChild.Name.ToLower()
            If nType = "database" Or nType = "linkdatabase" Then
                Dim DBType As String = CType(oChild, XmlElement).GetAttribute("DBType")
                Dim DBDBMSName As String = CType(oChild, XmlElement).GetAttribute("DBDBMSName")
                Dim DBConnstr As String = CType(oChild, XmlElement).GetAttribute("DBConnstr")

                ' Bug fix
                If DBDBMSName = "pelbeDex DB Driver" Then
                    ' That exact DBMS name, matched case-insensitively, is replaced with the
                    ' element's DBType value.
                    CType(oChild, XmlElement).SetAttribute("DBDBMSName", DBType)
                End If

                ' Remove DBSchema
                If m_SourceIntVer < 6 And m_TargetIntVer >= 6 And (m_TargetPrdType = 1 Or m_TargetPrdType = 2) Then
                    ' Applies when crossing version 6 for product types 1 and 2; ToUpper makes the
                    ' prefix test case-insensitive, so variants with suffixes also lose their
                    ' schema.
                    If DBType.ToUpper.StartsWith("MICROSOFT SQL SERVER") Then
                        CType(oChild, XmlElement).SetAttribute("DBSchema", "")
                    End If
                End If

                ' Rename MSSQL
                If m_SourceIntVer < 9 And m_TargetIntVer >= 9 And (m_TargetPrdType = 1 Or m_TargetPrdType = 2) Then
                    ' Any DBType starting with that text, including suffixed variants, is
                    ' normalised to the exact name.
                    If DBType.ToUpper.StartsWith("MICROSOFT SQL SERVER") Then
                        CType(oChild, XmlElement).SetAttribute("DBType", "Microsoft SQL Server")
                    End If
                    ' Only the main database element is given the fixed ID; link databases keep
                    ' theirs.
                    If nType = "database" Then
                        CType(oChild, XmlElement).SetAttribute("DBID", "DB")
                    End If
                End If

                ' Update SQL Server connection string
                If m_SourceIntVer < 9 And m_TargetIntVer >= 9 And (m_TargetPrdType = 1 Or m_TargetPrdType = 2) Then
                    ' Only generic connection-string entries are parsed. A malformed DBConnstr
                    ' makes the builder throw an ArgumentException, which is not caught in this
                    ' method.
                    If DBType.ToUpper.StartsWith("CONNECTIONSTRING") Then
                        Dim builder As New DbConnectionStringBuilder()
                        builder.ConnectionString = DBConnstr

                        ' Missing keys come back as "", so the rebuilt string can contain empty
                        ' parts such as "Persist Security Info=;".
                        Dim Provider = GetConnStrValue(builder, "Provider")
                        Dim Trusted_Connection = GetConnStrValue(builder, "Trusted_Connection")
                        Dim Integrated_Security = GetConnStrValue(builder, "Integrated Security")
                        Dim PersistSecurityInfo = GetConnStrValue(builder, "Persist Security Info")
                        Dim InitialCatalog = GetConnStrValue(builder, "Initial Catalog")
                        Dim DataSource = GetConnStrValue(builder, "Data Source")
                        Dim UserID = GetConnStrValue(builder, "User Id")
                        Dim Password = GetConnStrValue(builder, "Password")

                        ' Add back common info from current string
                        Dim connstr = "Provider=" & Provider & ";"

                        ' Update SQL Server
                        If Provider.ToUpper().StartsWith("SQLNCLI") Then ' SQL Native Client
                            ' For native-client providers the string is rebuilt from the listed
                            ' keys only, and any other keys are dropped. For example,
                            ' "Provider=SQLNCLI11;Data Source=srv,1433;Initial
                            ' Catalog=Sales;Integrated Security=SSPI" becomes
                            ' "Provider=SQLNCLI11;Persist Security Info=;Data
                            ' Source=srv,1433;Initial Catalog=Sales;Trusted_Connection=Yes".
                            connstr += "Persist Security Info=" & PersistSecurityInfo & ";"

                            ' Update DBType, Host, Port
                            CType(oChild, XmlElement).SetAttribute("DBType", "Microsoft SQL Server")
                            CType(oChild, XmlElement).SetAttribute("DBDBMSName", "Microsoft SQL Server")
                            If DataSource.Contains(",") Then ' IP Address, Port
                                ' Empty pieces are removed, so "srv,1433" gives host srv and port
                                ' 1433, while ",1433" gives host "1433" and no port.
                                Dim parts As String() = DataSource.Split(New [String]() {","}, StringSplitOptions.RemoveEmptyEntries)
                                If parts.Length >= 1 Then CType(oChild, XmlElement).SetAttribute("DBHost", parts(0))
                                If parts.Length >= 2 Then CType(oChild, XmlElement).SetAttribute("DBPort", parts(1))
                            Else ' IP address only
                                CType(oChild, XmlElement).SetAttribute("DBHost", DataSource)
                            End If

                            connstr += "Data Source=" & DataSource & ";"
                            connstr += "Initial Catalog=" & InitialCatalog & ";"
                            ' Either key with YES, TRUE or SSPI, compared uppercased, selects
                            ' Windows authentication, and the stored credentials are then blanked.
                            If Trusted_Connection.ToUpper() = "YES" Or Trusted_Connection.ToUpper() = "TRUE" Or Trusted_Connection.ToUpper() = "SSPI" Or _
                                Integrated_Security.ToUpper() = "YES" Or Integrated_Security.ToUpper() = "TRUE" Or Integrated_Security.ToUpper() = "SSPI" Then ' Windows authentication
                                connstr += "Trusted_Connection=Yes"
                                CType(oChild, XmlElement).SetAttribute("DBUID", String.Empty)
                                CType(oChild, XmlElement).SetAttribute("DBPwd", String.Empty)
                            Else
                                connstr += "User Id=" & UserID & ";Password=" & Password
                                CType(oChild, XmlElement).SetAttribute("DBUID", UserID)
                                CType(oChild, XmlElement).SetAttribute("DBPwd", Password)
                            End If
                            ' The rebuilt string is written only in this branch; the Access
                            ' branches below leave DBConnstr as it was.
                            CType(oChild, XmlElement).SetAttribute("DBConnstr", connstr)
                        End If

                        ' Update Access
                        If Provider.ToUpper().StartsWith("MICROSOFT.JET.OLEDB") Then ' Access DB
                            CType(oChild, XmlElement).SetAttribute("DBType", "ACCESS")
                            CType(oChild, XmlElement).SetAttribute("DBDBMSName", "ACCESS")
                            ' DBName takes only the file name from Data Source, so "...\app.mdb"
                            ' gives "app.mdb", while DBPhyPath keeps the full value.
                            CType(oChild, XmlElement).SetAttribute("DBName", Path.GetFileName(DataSource))
                            CType(oChild, XmlElement).SetAttribute("DBPhyPath", DataSource)
                            ' The password comes from the Jet-specific key and overwrites DBPwd
                            ' only when it is non-empty.
                            Password = GetConnStrValue(builder, "Jet OLEDB:Database Password")
                            If Not String.IsNullOrEmpty(Password) Then
                                CType(oChild, XmlElement).SetAttribute("DBPwd", Password)
                            End If
                        End If

                        ' Update ACE
                        If Provider.ToUpper().StartsWith("MICROSOFT.ACE.OLEDB") Then ' Access DB
                            ' Same mapping as the Jet branch for the newer ACE provider; a
                            ' provider string can match at most one of the two prefixes.
                            CType(oChild, XmlElement).SetAttribute("DBType", "ACCESS")
                            CType(oChild, XmlElement).SetAttribute("DBDBMSName", "ACCESS")
                            CType(oChild, XmlElement).SetAttribute("DBName", Path.GetFileName(DataSource))
                            CType(oChild, XmlElement).SetAttribute("DBPhyPath", DataSource)
                            Password = GetConnStrValue(builder, "Jet OLEDB:Database Password")
                            If Not String.IsNullOrEmpty(Password) Then
                                CType(oChild, XmlElement).SetAttribute("DBPwd", Password)
                            End If
                        End If
                    End If
                End If

                ' Update PHP Connection String
                If m_SourceIntVer < 11 And m_TargetIntVer >= 11 And m_TargetProduct = "PHP" Then
                    ' PHP targets crossing version 11 get the same rebuild for SQL Server entries
                    ' (judged by the original DBType) regardless of provider, but DBType and
                    ' DBDBMSName are left untouched. An empty DBConnstr skips this step.
                    If DBType.ToUpper.StartsWith("MICROSOFT SQL SERVER") AndAlso Not String.IsNullOrEmpty(DBConnstr) Then
                        Dim builder As New DbConnectionStringBuilder()
                        builder.ConnectionString = DBConnstr

                        Dim Provider = GetConnStrValue(builder, "Provider")
                        Dim Trusted_Connection = GetConnStrValue(builder, "Trusted_Connection")
                        Dim Integrated_Security = GetConnStrValue(builder, "Integrated Security")
                        Dim PersistSecurityInfo = GetConnStrValue(builder, "Persist Security Info")
                        Dim InitialCatalog = GetConnStrValue(builder, "Initial Catalog")
                        Dim DataSource = GetConnStrValue(builder, "Data Source")
                        Dim UserID = GetConnStrValue(builder, "User Id")
                        Dim Password = GetConnStrValue(builder, "Password")

                        ' Add back common info from current string
                        Dim connstr = "Provider=" & Provider & ";"
                        connstr += "Persist Security Info=" & PersistSecurityInfo & ";"

                        ' Update Host, Port
                        If DataSource.Contains(",") Then ' IP Address, Port
                            Dim parts As String() = DataSource.Split(New [String]() {","}, StringSplitOptions.RemoveEmptyEntries)
                            If parts.Length >= 1 Then CType(oChild, XmlElement).SetAttribute("DBHost", parts(0))
                            If parts.Length >= 2 Then CType(oChild, XmlElement).SetAttribute("DBPort", parts(1))
                        Else ' IP address only
                            CType(oChild, XmlElement).SetAttribute("DBHost", DataSource)
                        End If

                        connstr += "Data Source=" & DataSource & ";"
                        connstr += "Initial Catalog=" & InitialCatalog & ";"
                        If Trusted_Connection.ToUpper() = "YES" Or Trusted_Connection.ToUpper() = "TRUE" Or Trusted_Connection.ToUpper() = "SSPI" Or _
                            Integrated_Security.ToUpper() = "YES" Or Integrated_Security.ToUpper() = "TRUE" Or Integrated_Security.ToUpper() = "SSPI" Then ' Windows authentication
                            connstr += "Trusted_Connection=Yes"
                            CType(oChild, XmlElement).SetAttribute("DBUID", String.Empty)
                            CType(oChild, XmlElement).SetAttribute("DBPwd", String.Empty)
                        Else
                            connstr += "User Id=" & UserID & ";Password=" & Password
                            CType(oChild, XmlElement).SetAttribute("DBUID", UserID)
                            CType(oChild, XmlElement).SetAttribute("DBPwd", Password)
                        End If
                        CType(oChild, XmlElement).SetAttribute("DBConnstr", connstr)
                    End If
                End If

                ' Update PHP Connection Method
                If m_SourceIntVer < 13 And m_TargetIntVer >= 13 And m_TargetProduct = "PHP" Then
                    ' For the URL method, an old script name is swapped for tunnel.php with a
                    ' modal notice, a URL naming neither script is cleared, and any other method
                    ' has its URL cleared.
                    Dim DBConnectionMethod As String = CType(oChild, XmlElement).GetAttribute("DBConnectionMethod")
                    Dim DBURL As String = CType(oChild, XmlElement).GetAttribute("DBURL")
                    If DBConnectionMethod = "URL" AndAlso Not String.IsNullOrEmpty(DBURL) Then
                        If DBURL.Contains("phpmaker.php") Then
                            DBURL = DBURL.Replace("phpmaker.php", "tunnel.php")
                            MessageBox.Show("The script phpmaker.php has been replaced by tunnel.php, please upload tunnel.php, update your connection URL(s) and then synchronize your project with the database(s).", "phpmaker.php has been replaced by tunnel.php", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        ElseIf Not DBURL.Contains("tunnel.php") Then
                            DBURL = ""
                        End If
                        CType(oChild, XmlElement).SetAttribute("DBURL", DBURL)
                    Else
                        CType(oChild, XmlElement).SetAttribute("DBURL", "")
                    End If
                End If

                ' Update PHP Connection string with SSL settings
                If m_SourceIntVer < 24 And m_TargetIntVer >= 24 And m_TargetPrdType = 1 Then
                    ' Reread here so that changes made to DBConnstr by earlier steps are kept;
                    ' applies to product type 1 when crossing version 24.
                    DBConnstr = CType(oChild, XmlElement).GetAttribute("DBConnstr")
                    Dim builder As New DbConnectionStringBuilder()
                    builder.ConnectionString = DBConnstr
                    Dim sslCaCert As String = CType(oChild, XmlElement).GetAttribute("DBSslCaCert")
                    Dim sslCert As String = CType(oChild, XmlElement).GetAttribute("DBSslCert")
                    Dim sslCiphers As String = CType(oChild, XmlElement).GetAttribute("DBSslCipherList")
                    Dim sslKey As String = CType(oChild, XmlElement).GetAttribute("DBSslKey")
                    Dim sslMode As String = CType(oChild, XmlElement).GetAttribute("DBSslMode")
                    ' Only non-empty SSL attributes are added. With an empty DBConnstr the result
                    ' holds just these SSL keys.
                    If Not String.IsNullOrEmpty(sslCaCert) Then SetConnStrValue(builder, "SSL CA Cert", sslCaCert)
                    If Not String.IsNullOrEmpty(sslCert) Then SetConnStrValue(builder, "SSL Cert", sslCert)
                    If Not String.IsNullOrEmpty(sslCiphers) Then SetConnStrValue(builder, "SSL Cipher List", sslCiphers)
                    If Not String.IsNullOrEmpty(sslKey) Then SetConnStrValue(builder, "SSL Key", sslKey)
                    If Not String.IsNullOrEmpty(sslMode) Then SetConnStrValue(builder, "SSLMode", sslMode)
                    ' builder.ToString() gives the builder's own formatting, so values may come
                    ' back quoted where they need it.
                    CType(oChild, XmlElement).SetAttribute("DBConnstr", builder.ToString())
                End If
            End If
        Next
    End Sub

    ' Helper function to get property value
    Private Function GetConnStrValue(ByVal builder As DbConnectionStringBuilder, ByVal key As String) As String
        ' Key lookup in the builder is case-insensitive; a missing key or a Nothing key returns
        ' "", so callers never receive Nothing.
        Dim value As Object = String.Empty
        Try
            If builder.TryGetValue(key, value) Then
                Return Convert.ToString(value)
            End If
            Return String.Empty
        Catch e As System.ArgumentNullException
            Return String.Empty
        End Try
    End Function

    ' Helper function to set property value
    Private Sub SetConnStrValue(ByRef builder As DbConnectionStringBuilder, ByVal key As String, ByVal val As String)
        ' Any exception from Add is ignored and that key is left unset, so the remaining SSL keys
        ' are still applied.
        Try
            builder.Add(key, val)
        Catch ex As Exception
        End Try
    End Sub

End Class
End Namespace

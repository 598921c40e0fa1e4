' Rewrites a project XML element in place when a project moves between the language types held in
' m_SourceLangType and m_TargetLangType. It returns True in every case except one: on the path
' from source type 2, a mysql or postgres database whose connection method is not DIRECT returns
' False. The UseADOdb removal for the ASPX product runs first, and nothing else changes when the
' source and target types are equal. Otherwise the first database child's settings are read once
' and the project attributes and JSON properties are reset for the branch taken. Databases, menus,
' extensions and custom scripts are then adjusted child by child, and ConvertExtensions runs last.
' Option Compare Text makes every = and <> string test in the file case-insensitive, while
' Contains and IndexOf stay case-sensitive.
Option Compare Text

Imports System.Xml
Imports Newtonsoft.Json

Namespace PelleNoer
Partial Public Class Converter

	''' <summary>Processes all language-specific properties for the given element node.</summary>
	''' <param name="oNode">XmlElement object.</param>
	''' <returns>True if successful; false if unsuccessful.</returns>
	Private Function ProcessLanguageType(ByRef oNode As XmlElement) As Boolean
		'remove UseADOdb project node
		If m_TargetProduct = "ASPX" Then RemoveProjectProperty(oNode, "UseADOdb")

		'if source language is same as target language, don't convert
		If m_SourceLangType = m_TargetLangType Then Return True

		'initialize variables
		Dim tmpS As String
		' Empty defaults keep the later concatenations and SetAttribute calls working when the
		' project has no database child.
		Dim tmpConnstr As String = ""
		Dim tmpDBType As String = ""
		Dim tmpDBConnectionMethod As String = ""
		Dim tmpDBHost As String = ""
		Dim tmpDBName As String = ""
		Dim tmpDBPort As String = ""
		Dim tmpDBPwd As String = ""
		Dim tmpDBUID As String = ""
		Dim aProjConnstr() As String
		Dim tmpConnParam As String
		Dim tmpConnValue As String

		'collect all DSN info for later usage
		For Each oChild As XmlNode In oNode.ChildNodes
			' Only the first database child is read, because Exit For stops there, so values on
			' later database elements never feed these variables.
			tmpS = oChild.Name.ToLower
			If tmpS = "database" Then
				tmpDBType = CType(oChild, XmlElement).GetAttribute("DBType")?.ToLower
				tmpConnstr = CType(oChild, XmlElement).GetAttribute("DBConnstr")
				tmpDBName = CType(oChild, XmlElement).GetAttribute("DBName")
				tmpDBConnectionMethod = CType(oChild, XmlElement).GetAttribute("DBConnectionMethod")
				tmpDBHost = CType(oChild, XmlElement).GetAttribute("DBHost")
				tmpDBPort = CType(oChild, XmlElement).GetAttribute("DBPort")
				tmpDBUID = CType(oChild, XmlElement).GetAttribute("DBUID")
				tmpDBPwd = CType(oChild, XmlElement).GetAttribute("DBPwd")
				Exit For
			End If
		Next

		'set the new project ID
		oNode.SetAttribute("ProjID", NewGuid())

		'remove old logo from project for all languages
		tmpS = oNode.GetAttribute("HeaderLogo")
		' The logo is cleared only when the value holds a backslash path whose file name equals
		' m_SourceLogo plus m_SourceMjVer plus ".png". For example, "C:\img\logo12.png" is cleared
		' when m_SourceLogo is "logo" and m_SourceMjVer is 12, while a bare "logo12.png" with no
		' path is kept.
		If Not [String].IsNullOrEmpty(tmpS) Then
			If tmpS.IndexOf("\"c) >= 0 Then
				tmpS = tmpS.Substring(tmpS.LastIndexOf("\") + 1) 'remove path
				If tmpS.ToLower = (m_SourceLogo + CStr(m_SourceMjVer) + ".png").ToLower Then
					oNode.SetAttribute("HeaderLogo", "")
				End If
			End If
		End If

		' Branch for target type 2: it sets PHP-style defaults such as the php extension and
		' index.php, and splits a mysql or postgres connection string into separate host, port,
		' name, user and password attributes.
		If m_TargetLangType = 2 Then

			'adjust JWT authentication settings
			For Each propsNode As XmlNode In oNode.ChildNodes
				If propsNode.Name.ToLower = "properties" Then
					' Assumes the first child of each properties element is a CDATA section
					' holding a JSON array of AGProperty; any other node type makes the cast throw
					' InvalidCastException.
					Dim tmpJSON = CType(propsNode.FirstChild, XmlCDataSection).Data
					Dim projectProps As List(Of AGProperty) = JsonConvert.DeserializeObject(Of List(Of AGProperty))(tmpJSON)
					' Only existing ApiJwtAlgorithm and ApiJwtAuthHeader entries change, and
					' absent ones are not added. The whole list is then reserialized, so every
					' other entry passes through AGProperty on the way back.
					Dim jwtAlgorithm As AGProperty = projectProps.Find(Function(x) x.Id = "ApiJwtAlgorithm")
					If jwtAlgorithm IsNot Nothing Then jwtAlgorithm.Value = "HS512"
					Dim jwtAuthHeader As AGProperty = projectProps.Find(Function(x) x.Id = "ApiJwtAuthHeader")
					If jwtAuthHeader IsNot Nothing Then jwtAuthHeader.Value = "X-Authorization"
					tmpJSON = JsonConvert.SerializeObject(projectProps)
					CType(propsNode.FirstChild, XmlCDataSection).Data = tmpJSON
				End If
			Next

			'reset application related project
			oNode.SetAttribute("AppRelatedProject", "")

			'add in target language properties
			oNode.SetAttribute("SetLocale", "0")
			oNode.SetAttribute("Locale", "")
			oNode.SetAttribute("CGI", "0")
			oNode.SetAttribute("CGIPath", "")
			oNode.SetAttribute("Ext", "php")
			oNode.SetAttribute("DefaultPage", "index.php")
			oNode.SetAttribute("UseMySqli", "0")
			oNode.SetAttribute("RootRelativePath", ".")
			oNode.SetAttribute("EmailComponent", "PHP")

			'adjust database properties
			If tmpDBType = "mysql" Or tmpDBType = "postgres" Then
				' Parses DBConnstr as semicolon-separated key=value pairs. For example,
				' "Server=h1; Port=0;Database=d;Uid=u;Pwd=a=b;" gives host h1, port 0, name d,
				' user u and password a=b, because each pair splits only at its first '='. The
				' empty item after the trailing ';' has no '=' and is skipped by the upper-bound
				' check. Keys not matched leave the attribute values read earlier in place.
				Dim aParam() As String = tmpConnstr.Split(";"c)
				For Each itm As String In aParam
					aProjConnstr = itm.Split(New Char() {"="c}, 2)
					If aProjConnstr.GetUpperBound(0) >= 1 Then
						tmpConnParam = aProjConnstr(0).Trim.ToLower
						tmpConnValue = aProjConnstr(1).Trim
						If tmpConnParam = "server" Then
							tmpDBHost = tmpConnValue
						ElseIf tmpConnParam = "port" Then
							tmpDBPort = tmpConnValue
						ElseIf tmpConnParam = "database" Then
							tmpDBName = tmpConnValue
						ElseIf tmpConnParam = "uid" Then
							tmpDBUID = tmpConnValue
						ElseIf tmpConnParam = "pwd" Then
							tmpDBPwd = tmpConnValue
						End If
					End If
				Next
				' A port of "0" is treated as unset, so the example above ends with an empty
				' DBPort.
				If tmpDBPort = "" Or tmpDBPort = "0" Then tmpDBPort = ""

				'edit parameters of main database
				For Each oChild As XmlNode In oNode.ChildNodes
					tmpS = oChild.Name.ToLower
					If tmpS = "database" Then
						CType(oChild, XmlElement).SetAttribute("DBConnectionMethod", "DIRECT")
						CType(oChild, XmlElement).SetAttribute("DBHost", tmpDBHost)
						CType(oChild, XmlElement).SetAttribute("DBPort", tmpDBPort)
						CType(oChild, XmlElement).SetAttribute("DBName", tmpDBName)
						CType(oChild, XmlElement).SetAttribute("DBUID", tmpDBUID)
						CType(oChild, XmlElement).SetAttribute("DBPwd", tmpDBPwd)
						CType(oChild, XmlElement).SetAttribute("DBConnstr", "")
						Exit For
					End If
				Next
			End If

		ElseIf m_SourceLangType = 2 Then
			'reset application related project, session timeout and script timeout
			oNode.SetAttribute("AppRelatedProject", "")
			' Reached only when the source type is 2 and the target type differs from it.
			oNode.SetAttribute("SessTimeOut", "20")
			oNode.SetAttribute("ServerScriptTimeout", "0")

			If m_TargetLangType = 1 Then
				oNode.SetAttribute("OptionExplicit", "0")

			Else
				'adding in ASP.NET-specific properties
				oNode.SetAttribute("SessionMode", "Inproc")
				oNode.SetAttribute("StateConnectionString", "")
				oNode.SetAttribute("StateNetworkTimeout", "10")
				oNode.SetAttribute("SQLConnectionString", "")
				oNode.SetAttribute("SessionCookieless", "0")
				oNode.SetAttribute("RequestEncoding", "utf-8")
				oNode.SetAttribute("ResponseEncoding", "utf-8")
				oNode.SetAttribute("FileEncoding", "")
				oNode.SetAttribute("TraceEnabled", "0")
				oNode.SetAttribute("TraceRequestLimit", "10")
				oNode.SetAttribute("TracePageOutput", "0")
				oNode.SetAttribute("TraceMode", "SortByTime")
				oNode.SetAttribute("TraceLocalOnly", "0")
				oNode.SetAttribute("DebugEnabled", "1")
				oNode.SetAttribute("CustomErrors", "")
				oNode.SetAttribute("AuthenticateMode", "None")
				oNode.SetAttribute("IdentityImpersonate", "0")
				oNode.SetAttribute("TestWebServer", "1")
				oNode.SetAttribute("ProgramStyle", "1")
				oNode.SetAttribute("ProgramLanguage", "C#")
				oNode.SetAttribute("DotNetFrameworkVersion", "2.0")
				oNode.SetAttribute("VisualStudioProject", "0")
				oNode.SetAttribute("PasswordFormat", "")
				oNode.SetAttribute("MessageTextColor", "")
				oNode.SetAttribute("UseCodeSeparation", "0")
				oNode.SetAttribute("UseASPNetSecurity", "0")
				oNode.SetAttribute("UseASPNetProfile", "0")
				oNode.SetAttribute("DatabaseLayer", "0")
				oNode.SetAttribute("WebConfigGen", "1")
				oNode.SetAttribute("WebConfigOverwrite", "1")
			End If

			'adjust JWT authentication settings
			For Each propsNode As XmlNode In oNode.ChildNodes
				' This direction gets the HmacSha256 and Authorization values, replacing the HS512
				' and X-Authorization values the type 2 branch writes.
				If propsNode.Name.ToLower = "properties" Then
					Dim tmpJSON = CType(propsNode.FirstChild, XmlCDataSection).Data
					Dim projectProps As List(Of AGProperty) = JsonConvert.DeserializeObject(Of List(Of AGProperty))(tmpJSON)
					Dim jwtAlgorithm As AGProperty = projectProps.Find(Function(x) x.Id = "ApiJwtAlgorithm")
					If jwtAlgorithm IsNot Nothing Then jwtAlgorithm.Value = "HmacSha256"
					Dim jwtAuthHeader As AGProperty = projectProps.Find(Function(x) x.Id = "ApiJwtAuthHeader")
					If jwtAuthHeader IsNot Nothing Then jwtAuthHeader.Value = "Authorization"
					tmpJSON = JsonConvert.SerializeObject(projectProps)
					CType(propsNode.FirstChild, XmlCDataSection).Data = tmpJSON
				End If
			Next

			'see if the database is MySQL or Postgres
			If tmpDBType = "mysql" Or tmpDBType = "postgres" Then
				'see if the connection was DSN or DIRECT
				If tmpDBConnectionMethod <> "DIRECT" Then Return False

				' Reaching this point means the connection method was DIRECT, matched
				' case-insensitively. Any other method has already returned False, after ProjID,
				' the project attributes and the JWT properties were already changed.
				If tmpDBType = "mysql" Then

					'build new connection string
					tmpConnstr = ""
					' For example, host h, an empty port, name d, user u, password p and a target
					' other than 1 give "Server=h;Database=d;Uid=u;Pwd=p". Target 1 adds the
					' Driver prefix and the Option/Stmt segment before Database.
					If m_TargetLangType = 1 Then tmpConnstr &= "Driver={MySQL ODBC 5.1 Driver};"
					tmpConnstr &= "Server=" & tmpDBHost & ";"
					If tmpDBPort <> "" Then
						tmpConnstr &= "Port=" & tmpDBPort & ";"
					End If

					If m_TargetLangType = 1 Then tmpConnstr &= "Option=16419;Stmt=;"
					tmpConnstr &= "Database=" & tmpDBName & ";Uid=" & tmpDBUID & ";Pwd=" & tmpDBPwd
				ElseIf tmpDBType = "postgres" Then
					'build new connection string
					tmpConnstr = ""
					' Plain assignment works the same as appending here, because the string was
					' just emptied; only target 1 gets a driver prefix.
					If m_TargetLangType = 1 Then tmpConnstr = "Driver={PostgreSQL Unicode};"
					tmpConnstr &= "Server=" & tmpDBHost & ";"
					If tmpDBPort <> "" Then
						tmpConnstr &= "Port=" & tmpDBPort & ";"
					End If
					tmpConnstr &= "Database=" & tmpDBName & ";Uid=" & tmpDBUID & ";Pwd=" & tmpDBPwd
				End If

				'assign new connection string to databases
				For Each oChild As XmlNode In oNode.ChildNodes
					tmpS = oChild.Name.ToLower
					If tmpS = "database" Then
						CType(oChild, XmlElement).SetAttribute("DBConnstr", tmpConnstr)
					End If
				Next
			End If
		End If

		'adjust table names that contain a period and convert field string functions
		Dim tmpStrFunc As String = String.Empty
		Dim tmpTable As String = String.Empty
		For Each oChild As XmlNode In oNode.ChildNodes
			tmpS = oChild.Name.ToLower
			If tmpS = "database" Then
				For Each oChild2 As XmlNode In oChild.ChildNodes
					If oChild2.Name.ToLower = "table" Then
						tmpTable = CType(oChild2, XmlElement).GetAttribute("TblName")
						If m_TargetLangType = 3 Then
							' Keeps only the text before the first period, so a table name "a.b.c"
							' becomes "a".
							If tmpTable.Contains(".") Then
								tmpTable = tmpTable.Substring(0, tmpTable.IndexOf("."))
								CType(oChild2, XmlElement).SetAttribute("TblName", tmpTable)
							End If
						End If

						For Each oChild3 As XmlNode In oChild2.ChildNodes
							If oChild3.Name.ToLower = "field" Then
								' An empty FldStrFunc is skipped, while FldViewTemplate is cleared
								' on every field whatever the target.
								tmpStrFunc = CType(oChild3, XmlElement).GetAttribute("FldStrFunc")
								If Not String.IsNullOrEmpty(tmpStrFunc) Then
									tmpStrFunc = ConvertFldStrFunc(tmpStrFunc, m_SourceLangType, m_TargetLangType)
									CType(oChild3, XmlElement).SetAttribute("FldStrFunc", tmpStrFunc)
								End If
								CType(oChild3, XmlElement).SetAttribute("FldViewTemplate", "")
							End If
						Next
					End If
				Next
			End If

			Dim tmpFile As String = String.Empty

			If tmpS = "menu" Then
				tmpFile = CType(oChild, XmlElement).GetAttribute("MenuUrl")
				' Same first-period cut as table names: "orders.php" becomes "orders".
				If m_TargetLangType = 3 Then
					'remove the file extension
					If tmpFile.Contains(".") Then
						tmpFile = tmpFile.Substring(0, tmpFile.IndexOf("."))
						CType(oChild, XmlElement).SetAttribute("MenuUrl", tmpFile)
					End If
				End If
			End If
		Next

		'handle extensions
		For Each oChild As XmlNode In oNode.ChildNodes
			tmpS = oChild.Name.ToLower
			If tmpS = "extension" Then
				' The name is lowercased, and Option Compare Text also lets mixed-case literals
				' such as "php thumbnailer Class" match.
				Dim tmpName As String = CType(oChild, XmlElement).GetAttribute("Name")?.ToLower
				' Any of the three captcha spellings is mapped to the target's naming; a target
				' type outside 1 to 3 leaves the element as it was.
				If tmpName = "aspcaptcha" Or tmpName = "aspnetcaptcha" Or tmpName = "captcha" Then
					If m_TargetLangType = 1 Then
						CType(oChild, XmlElement).SetAttribute("Name", "AspCaptcha")
						CType(oChild, XmlElement).SetAttribute("Template", "aspcaptcha.zip")
						CType(oChild, XmlElement).SetAttribute("XmlFile", "aspcaptcha.xml")
					ElseIf m_TargetLangType = 2 Then
						CType(oChild, XmlElement).SetAttribute("Name", "CAPTCHA")
						CType(oChild, XmlElement).SetAttribute("Template", "captcha.zip")
						CType(oChild, XmlElement).SetAttribute("XmlFile", "captcha.xml")
					ElseIf m_TargetLangType = 3 Then
						CType(oChild, XmlElement).SetAttribute("Name", "Captcha")
						CType(oChild, XmlElement).SetAttribute("Template", "captcha.zip")
						CType(oChild, XmlElement).SetAttribute("XmlFile", "captcha.xml")
					End If
				End If

				' All three targets receive identical reCAPTCHA values, so every source spelling
				' ends up with the same name and files.
				If tmpName = "asprecaptcha" Or tmpName = "aspnetrecaptcha" Or tmpName = "recaptcha" Then
					If m_TargetLangType = 1 Then
						CType(oChild, XmlElement).SetAttribute("Name", "reCAPTCHA")
						CType(oChild, XmlElement).SetAttribute("Template", "recaptcha.zip")
						CType(oChild, XmlElement).SetAttribute("XmlFile", "recaptcha.xml")
					ElseIf m_TargetLangType = 2 Then
						CType(oChild, XmlElement).SetAttribute("Name", "reCAPTCHA")
						CType(oChild, XmlElement).SetAttribute("Template", "recaptcha.zip")
						CType(oChild, XmlElement).SetAttribute("XmlFile", "recaptcha.xml")
					ElseIf m_TargetLangType = 3 Then
						CType(oChild, XmlElement).SetAttribute("Name", "reCAPTCHA")
						CType(oChild, XmlElement).SetAttribute("Template", "recaptcha.zip")
						CType(oChild, XmlElement).SetAttribute("XmlFile", "recaptcha.xml")
					End If
				End If

				'disable Aspupload
				If tmpName = "aspupload" Then
					' Disabled whatever the target type.
					CType(oChild, XmlElement).SetAttribute("Enabled", "0")
				End If

				'handle ASPJpeg and other thumb creator extensions
				If tmpName = "aspjpeg" _
				Or tmpName = "aspnetresize" _
				Or tmpName = "php thumbnailer Class" _
				Or tmpName = "php thumb library" _
				Or tmpName = "webimageresize" Then
					' Only target 1 keeps a resize extension, renamed to AspNetResize; targets 2
					' and 3 disable it instead.
					If m_TargetLangType = 1 Then
						CType(oChild, XmlElement).SetAttribute("Name", "AspNetResize")
						CType(oChild, XmlElement).SetAttribute("Template", "aspnetresize.zip")
						CType(oChild, XmlElement).SetAttribute("XmlFile", "aspnetresize.xml")
					ElseIf m_TargetLangType = 2 Then
						CType(oChild, XmlElement).SetAttribute("Enabled", "0")
					ElseIf m_TargetLangType = 3 Then
						CType(oChild, XmlElement).SetAttribute("Enabled", "0")
					End If
				End If

				'handle iTextSharp, DOMPDF, and other pdf creator extensions
				If tmpName = "dompdf" _
				Or tmpName = "itextsharp" Then
					' Targets 1 and 3 map to iTextSharp with the pdfexport files, while target 2
					' maps to DOMPDF.
					If m_TargetLangType = 1 Then
						CType(oChild, XmlElement).SetAttribute("Name", "iTextSharp")
						CType(oChild, XmlElement).SetAttribute("Template", "pdfexport.zip")
						CType(oChild, XmlElement).SetAttribute("XmlFile", "pdfexport.xml")
					ElseIf m_TargetLangType = 2 Then
						CType(oChild, XmlElement).SetAttribute("Name", "DOMPDF")
						CType(oChild, XmlElement).SetAttribute("Template", "dompdf.zip")
						CType(oChild, XmlElement).SetAttribute("XmlFile", "dompdf.xml")
					ElseIf m_TargetLangType = 3 Then
						CType(oChild, XmlElement).SetAttribute("Name", "iTextSharp")
						CType(oChild, XmlElement).SetAttribute("Template", "pdfexport.zip")
						CType(oChild, XmlElement).SetAttribute("XmlFile", "pdfexport.xml")
					End If
				End If

				'adjust all table names that contain a period
				If m_TargetLangType = 3 Then
					' Tables nested under extproject, extdatabase and exttable get the same
					' first-period cut as the project's own tables.
					For Each oChild2 As XmlNode In oChild.ChildNodes
						If oChild2.Name.ToLower = "extproject" Then
							For Each oChild3 As XmlNode In oChild2.ChildNodes
								If oChild3.Name.ToLower = "extdatabase" Then
									For Each oChild4 As XmlNode In oChild3.ChildNodes
										If oChild4.Name.ToLower = "exttable" Then
											tmpTable = CType(oChild4, XmlElement).GetAttribute("TblName")
											If tmpTable.Contains(".") Then
												tmpTable = tmpTable.Substring(0, tmpTable.IndexOf("."))
												CType(oChild4, XmlElement).SetAttribute("TblName", tmpTable)
											End If
										End If
									Next
								End If
							Next
						End If
					Next
				End If
			End If
		Next

		'handle custom scripts
		For Each oChild As XmlNode In oNode.ChildNodes
			tmpS = oChild.Name.ToLower
			If tmpS = "customscript" Then
				' GetAttribute returns an empty string for a missing attribute, so the ToLower and
				' Contains calls below never receive Nothing.
				Dim scrType As String = CType(oChild, XmlElement).GetAttribute("ScriptType")
				Dim scrCodeType As String = CType(oChild, XmlElement).GetAttribute("ScriptCodeType")
				Dim scrName As String = CType(oChild, XmlElement).GetAttribute("ScriptName")
				Dim scrLanguage As String = CType(oChild, XmlElement).GetAttribute("ScriptLanguage")
				Dim scrL1Key As String = CType(oChild, XmlElement).GetAttribute("ScriptL1Key")
				' Script text comes from the first child node, which must exist, and it is written
				' back at the end of this block whether or not it changed.
				Dim scrCode As String = oChild.ChildNodes(0).InnerText
				If scrType.ToLower = "server" Then
					' For server scripts the stored text becomes the result of LoadCodeBase for
					' this type, code type and name, followed by CommentCodes applied to the
					' existing code.
					scrCode = LoadCodeBase(scrType, scrCodeType, scrName) & CommentCodes(scrCode)
				End If

				If m_TargetLangType = 3 Then
					If String.IsNullOrEmpty(scrLanguage) Then
						' Option Compare Text makes these tests case-insensitive, so "server" also
						' gets C#; an unrecognised type leaves ScriptLanguage empty.
						If scrType = "Server" Then
							CType(oChild, XmlElement).SetAttribute("ScriptLanguage", "C#")
						ElseIf scrType = "Template" Then
							CType(oChild, XmlElement).SetAttribute("ScriptLanguage", "Template")
						ElseIf scrType = "Client" Then
							CType(oChild, XmlElement).SetAttribute("ScriptLanguage", "JavaScript")
						End If
					End If
					'remove the file extension from the script key
					If scrL1Key.Contains(".") Then
						' Cuts the key at its first period, so "list.aspx" becomes "list".
						scrL1Key = scrL1Key.Substring(0, scrL1Key.IndexOf("."))
						CType(oChild, XmlElement).SetAttribute("ScriptL1Key", scrL1Key)
					End If
				End If
				oChild.ChildNodes(0).InnerText = scrCode
			End If
		Next

		' Runs after every per-child edit, and only on the paths that return True.
		ConvertExtensions(oNode) 'convert any extensions in the project file
		Return True
	End Function

End Class
End Namespace

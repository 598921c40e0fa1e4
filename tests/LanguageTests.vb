' Converting a project between ASP, PHP and ASPX (ProcessLanguageType).
Public Class LanguageTests
    ''' <summary>
    ''' The table name carries a dot-separated prefix, the two fields use trim and rtrim, and the
    ''' Extension refers to the table by that same name, so the rename can be checked in both
    ''' places.
    ''' </summary>
    Private Shared Function PhpProject(dbType As String) As String
        Return "<Project Version=""20.0.1"" ProjName=""shop"">" &
            "<Database DBID=""DB"" DBType=""" & dbType & """ DBName=""shop"" DBConnectionMethod=""DIRECT"" DBHost=""db1"" DBPort=""3306"" DBUID=""u"" DBPwd=""p"">" &
            "<Table TblName=""sales.orders"" TblType=""TABLE"" TblGen=""1"" TblLoaded=""1"">" &
            "<Field FldName=""name"" FldType=""200"" FldStrFunc=""trim"" /><Field FldName=""code"" FldType=""200"" FldStrFunc=""rtrim"" /></Table></Database>" &
            "<Extension Name=""Export"" Template=""export.zip"" XmlFile=""export.xml"" Enabled=""1""><ExtProject><ExtDatabase><ExtTable TblName=""sales.orders"" /></ExtDatabase></ExtProject></Extension>" &
            "</Project>"
    End Function

    Private Shared Function Database(doc As XmlDocument) As XmlElement
        Return CType(doc.SelectSingleNode("/Project/Database"), XmlElement)
    End Function

    <Fact>
    Public Sub PhpToAspxConvertsStringFunctionsAndTableNames()
        ' This first conversion is needed only for its Product attribute, which gives the registry
        ' key. SourceFolder then points at the folder holding export.xml before the conversion
        ' that is checked.
        Dim first = Project.Convert(New Converter(), "shop.pmp", PhpProject("MYSQL"), "ASPX", "18.0")
        Using settings As New HostSettings(first, "18.0", "Extensions")
            Dim folder = Path.GetDirectoryName(Project.Write("export.xml", "<Extension />"))
            settings.SetValue("SourceFolder", folder)
            Dim doc = Project.Convert(New Converter(), "shop.pmp", PhpProject("MYSQL"), "ASPX", "18.0")
            Dim fields = doc.SelectNodes("/Project/Database/Table/Field")
            ' trim is expected as ".Trim()" and rtrim as empty. The table name loses its ".orders"
            ' part in both Table and ExtTable.
            Assert.Equal(".Trim()", CType(fields(0), XmlElement).GetAttribute("FldStrFunc"))
            Assert.Equal("", CType(fields(1), XmlElement).GetAttribute("FldStrFunc"))
            Assert.Equal("sales", CType(doc.SelectSingleNode("/Project/Database/Table"), XmlElement).GetAttribute("TblName"))
            Assert.Equal("sales", CType(doc.SelectSingleNode("/Project/Extension/ExtProject/ExtDatabase/ExtTable"), XmlElement).GetAttribute("TblName"))
        End Using
    End Sub

    <Fact>
    Public Sub PhpToAspBuildsOdbcConnectionStrings()
        ' ASP targets are expected to get an ODBC string with a driver chosen by DBType and built
        ' from DBHost, DBPort, DBName, DBUID and DBPwd. ASPX gets the same values with no driver.
        Dim doc = Project.Convert(New Converter(), "shop.pmp", PhpProject("MYSQL"), "ASP", "17.0")
        Assert.Equal("Driver={MySQL ODBC 5.1 Driver};Server=db1;Port=3306;Option=16419;Stmt=;Database=shop;Uid=u;Pwd=p", Database(doc).GetAttribute("DBConnstr"))
        doc = Project.Convert(New Converter(), "shop.pmp", PhpProject("POSTGRES"), "ASP", "17.0")
        Assert.StartsWith("Driver={PostgreSQL Unicode};Server=db1;", Database(doc).GetAttribute("DBConnstr"))
        doc = Project.Convert(New Converter(), "shop.pmp", PhpProject("POSTGRES"), "ASPX", "18.0")
        Assert.Equal("Server=db1;Port=3306;Database=shop;Uid=u;Pwd=p", Database(doc).GetAttribute("DBConnstr"))
    End Sub
End Class

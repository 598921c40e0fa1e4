' Upgrading a project to a newer version of the same product.
Public Class UpgradeTests
    ''' <summary>
    ''' Settings travel as a JSON array of Id, Type and Value objects wrapped in CDATA.
    ''' </summary>
    Private Shared Function Properties(json As String) As String
        Return "<Properties><![CDATA[" & json & "]]></Properties>"
    End Function

    Private Shared Function Extension(name As String, enabled As String) As String
        Return "<Extension Name=""" & name & """ Template=""" & name & """ XmlFile=""" & name.Substring(name.IndexOf("/") + 1) & ".xml"" Enabled=""" & enabled & """>" &
            "<ExtProject>" & Properties("[]") & "</ExtProject></Extension>"
    End Function

    <Fact>
    Public Sub ProjectSettingsAreUpgraded()
        ' Going from 20.0.1 to 26.0, PagerStyle 1 is expected to become 2, and UseTinyMCE5 is
        ' expected to be renamed UseCKEditor5 with its type and value kept. ThemeEnableDarkMode
        ' must not appear.
        Dim xml = HostTests.PhpProject("20.0.1", Properties("[{""Id"":""UseTinyMCE5"",""Type"":""Boolean"",""Value"":""1""}]")).Replace("ProjName=""shop""", "ProjName=""shop"" PagerStyle=""1""")
        Dim doc = Project.Convert(New Converter(), "shop.pmp", xml, "PHP", "26.0")
        Assert.Equal("2", doc.DocumentElement.GetAttribute("PagerStyle"))
        Dim json = doc.SelectSingleNode("/Project/Properties").InnerText
        Assert.Contains("{""Id"":""UseCKEditor5"",""Type"":""Boolean"",""Value"":""1""}", json)
        Assert.DoesNotContain("ThemeEnableDarkMode", json)
    End Sub

    <Fact>
    Public Sub CurrentSettingsAreKept()
        ' Each product is checked with its own file extension and version step. Settings valid in
        ' the source version (TargetFramework, ThemeDashboardBackColor, UploadPath) must come
        ' through unchanged.
        Dim doc = Project.Convert(New Converter(), "shop.agx", HostTests.PhpProject("25.0", Properties("[{""Id"":""TargetFramework"",""Type"":""String"",""Value"":""net8.0""}]")), "ASPX", "26.0")
        Assert.Contains("""Value"":""net8.0""", doc.SelectSingleNode("/Project/Properties").InnerText)
        doc = Project.Convert(New Converter(), "shop.prp", HostTests.PhpProject("12.0", Properties("[{""Id"":""ThemeDashboardBackColor"",""Type"":""String"",""Value"":""#123456""}]")), "PHR", "13.0")
        Assert.Contains("#123456", doc.SelectSingleNode("/Project/Properties").InnerText)
        doc = Project.Convert(New Converter(), "shop.amp", HostTests.PhpProject("4.0").Replace("ProjName=""shop""", "ProjName=""shop"" UploadPath=""files/"""), "DBAPP", "5.0")
        Assert.Equal("files/", doc.DocumentElement.GetAttribute("UploadPath"))
    End Sub

    <Fact>
    Public Sub BodySizeIsWrittenWithAPoint()
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE writes decimals with a comma, so this checks that BodySize is written with a point
        ' whatever the thread culture. The Finally block restores the culture for later tests.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim doc = Project.Convert(New Converter(), "shop.pmp", HostTests.PhpProject("14.0").Replace("ProjName=""shop""", "ProjName=""shop"" BodySize=""20"""), "PHP", "26.0")
            Assert.Equal("1.25", doc.DocumentElement.GetAttribute("BodySize"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    Private Shared Function ReportProject(removeUnsupportedReports As String) As String
        ' Sales has charts of types 1001 and 9. O'Brien puts an apostrophe in both its table name
        ' and its chart name. Customers has no chart.
        Return "<Project Version=""10.0"" ProjName=""sales"" RemoveUnsupportedReports=""" & removeUnsupportedReports & """><Database DBID=""DB"" DBType=""MYSQL"" DBName=""sales"">" &
            "<Table TblName=""Sales"" TblType=""TABLE"" TblGen=""1"" TblLoaded=""1""><Field FldName=""amount"" FldType=""5"" /><Chart ChartType=""1001"" /><Chart ChartType=""9"" /></Table>" &
            "<Table TblName=""O'Brien"" TblType=""TABLE"" TblGen=""1"" TblLoaded=""1""><Chart ChartName=""Ann's"" ChartType=""9"" /></Table>" &
            "<Table TblName=""Customers"" TblType=""TABLE"" TblGen=""1"" TblLoaded=""1""><Field FldName=""id"" FldType=""3"" /></Table></Database></Project>"
    End Function

    <Fact>
    Public Sub UnsupportedChartsAndReportsAreRemoved()
        ' With RemoveUnsupportedReports "0", Sales keeps one of its two charts, all three tables
        ' stay, and no chart keeps a ChartName attribute.
        Dim doc = Project.Convert(New Converter(), "sales.prp", ReportProject("0"), "PHR", "13.0")
        Assert.Equal(1, doc.SelectNodes("/Project/Database/Table[@TblName='Sales']/Chart").Count)
        Assert.Equal(3, doc.SelectNodes("/Project/Database/Table").Count)
        Assert.Equal(0, doc.SelectNodes("/Project/Database/Table/Chart[@ChartName]").Count)
        ' With "1", only Customers, which has no chart, is expected to remain.
        doc = Project.Convert(New Converter(), "sales.prp", ReportProject("1"), "PHR", "13.0")
        Assert.Equal("Customers", CType(doc.SelectSingleNode("/Project/Database/Table"), XmlElement).GetAttribute("TblName"))
        Assert.Equal(1, doc.SelectNodes("/Project/Database/Table").Count)
    End Sub

    <Fact>
    Public Sub EventHeadersAreUpgradedStepByStep()
        ' One conversion from 20.0.1 to 26.0 must apply every intermediate header change. &$rs
        ' becomes a typed BaseEntity $row, and the User_LoggingIn parameters are renamed and
        ' typed.
        Dim doc = Project.Convert(New Converter(), "shop.pmp", HostTests.PhpProject("20.0.1",
            HostTests.Script("Row_Deleting", "function Row_Deleting(&$rs) {" & vbLf & "    return true;" & vbLf & "}"),
            HostTests.Script("User_LoggingIn", "function User_LoggingIn($usr, &$pwd) {" & vbLf & "    return true;" & vbLf & "}", "Global")), "PHP", "26.0")
        Assert.StartsWith("function Row_Deleting(BaseEntity $row): ?bool {", HostTests.ScriptCode(doc, "Row_Deleting"))
        Assert.StartsWith("function User_LoggingIn(string $userName, ?string &$password): bool {", HostTests.ScriptCode(doc, "User_LoggingIn"))

        ' From 17.0 to 19.0, Routes_Add is expected to become Route_Action, with the endpoints
        ' calls rewritten against app.
        doc = Project.Convert(New Converter(), "shop.agx", HostTests.PhpProject("17.0",
            HostTests.Script("Routes_Add", "endpoints.MapGet(""/hello"", () => ""hello"");", "Global")), "ASPX", "19.0")
        Assert.Contains("public bool Route_Action(IEndpointRouteBuilder app) {", HostTests.ScriptCode(doc, "Route_Action"))
        Assert.Contains("app.MapGet(", HostTests.ScriptCode(doc, "Route_Action"))

        ' From 14.0 to 15.0, both the constant and the OrderedDictionary loop variable are
        ' expected to be replaced within a single line.
        doc = Project.Convert(New Converter(), "shop.agx", HostTests.PhpProject("14.0",
            HostTests.Script("Page_Load", "if (EW_P_CS_PRECEDES) foreach (OrderedDictionary row in Rows) {}")), "ASPX", "15.0")
        Assert.Equal("if (CurrencySymbolPrecedesPositive) foreach (var row in Rows) {}", HostTests.ScriptCode(doc, "Page_Load"))

        ' The Cell_Rendered signature is expected to change HrefValue to ref object and LinkAttrs
        ' to Attributes.
        doc = Project.Convert(New Converter(), "shop.nrp", HostTests.PhpProject("10.0",
            HostTests.Script("Cell_Rendered", "public void Cell_Rendered(ReportField Field, object CurrentValue, ref string ViewValue, Dictionary<string, string> ViewAttrs, " &
                "Dictionary<string, string> CellAttrs, ref string HrefValue, Dictionary<string, string> LinkAttrs) {" & vbLf & "}")), "ASRX", "11.0")
        Assert.Contains("ref object HrefValue, Attributes LinkAttrs) {", HostTests.ScriptCode(doc, "Cell_Rendered"))
    End Sub

    <Fact>
    Public Sub SmsNotifierIsRenamedBesideTinyMce()
        ' From 24.0 to 25.0, the SMS notifier extension is expected under a smsnotifier name and
        ' XmlFile, with Enabled "1" kept. The disabled tinymce extension is expected to stay
        ' disabled.
        Dim doc = Project.Convert(New Converter(), "shop.pmp", HostTests.PhpProject("24.0",
            Extension("@phpmaker/tinymce", "0"), Extension("@phpmaker/symfonynotifiersms", "1")), "PHP", "25.0")
        Dim sms = CType(doc.SelectSingleNode("/Project/Extension[contains(@Name, 'smsnotifier')]"), XmlElement)
        Assert.Equal("1", sms.GetAttribute("Enabled"))
        Assert.EndsWith("/smsnotifier.xml", "/" & sms.GetAttribute("XmlFile"))
        Assert.Equal("0", CType(doc.SelectSingleNode("/Project/Extension[contains(@Name, 'tinymce')]"), XmlElement).GetAttribute("Enabled"))
    End Sub

    <Fact>
    Public Sub PageCaptionsAreQuotedOneByOne()
        ' The three numbered captions are expected to join with "|" into TblPageCaptions, with
        ' quotes added only around "Chart 2", the caption that contains a space.
        Dim xml = HostTests.PhpProject("12.0").Replace("TblLoaded=""1""", "TblLoaded=""1"" TblPageCaption1=""Details"" TblPageCaption2=""Chart 2"" TblPageCaption3=""Summary""")
        Dim doc = Project.Convert(New Converter(), "shop.pmp", xml, "PHP", "26.0")
        Assert.Equal("Details|""Chart 2""|Summary", CType(doc.SelectSingleNode("/Project/Database/Table"), XmlElement).GetAttribute("TblPageCaptions"))
    End Sub
End Class

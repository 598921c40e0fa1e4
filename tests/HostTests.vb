' The host's jobs: ConvertProject on a project file, with the host's settings and stand-ins.
Public Class HostTests
    ''' <summary>
    ''' Holds the codebase.xml that the CodeBase setting points to, and it also serves as the
    ''' GitPath folder in the route test.
    ''' </summary>
    Private Shared ReadOnly Stubs As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "stubs")

    ''' <summary>
    ''' The code goes into CDATA, so PHP and C# symbols need no escaping, and ScriptL1Key names the
    ''' orders table that PhpProject declares.
    ''' </summary>
    Friend Shared Function Script(name As String, code As String, Optional codeType As String = "Table") As String
        Return "<CustomScript ScriptType=""Server"" ScriptCodeType=""" & codeType & """ ScriptName=""" & name & """ ScriptCtrlID="""" ScriptL1Key=""orders""><![CDATA[" & code & "]]></CustomScript>"
    End Function

    ''' <summary>
    ''' The scripts are appended after Database as direct children of Project, which is where
    ''' ScriptCode's XPath looks for them.
    ''' </summary>
    Friend Shared Function PhpProject(version As String, ParamArray scripts As String()) As String
        Return "<Project Version=""" & version & """ ProjName=""shop""><Database DBID=""DB"" DBType=""MYSQL"" DBName=""shop"" DBConnectionMethod=""DIRECT"">" &
            "<Table TblName=""orders"" TblType=""TABLE"" TblGen=""1"" TblLoaded=""1""><Field FldName=""id"" FldType=""3"" /></Table></Database>" &
            String.Join("", scripts) & "</Project>"
    End Function

    Friend Shared Function ScriptCode(doc As XmlDocument, name As String) As String
        ' The name is placed inside single quotes in the XPath. When no script matches,
        ' SelectSingleNode gives Nothing, and InnerText then throws instead of failing an
        ' assertion.
        Return doc.SelectSingleNode("/Project/CustomScript[@ScriptName='" & name & "']").InnerText
    End Function

    <Fact>
    Public Sub UpgradeWritesTheTargetVersionAndEventHeaders()
        Dim converter As New Converter()
        Dim file = Project.Write("shop.pmp", PhpProject("20.0.1", Script("Row_Deleted", "function Row_Deleted($rs) {" & vbLf & "}")))
        ' The converted file is expected in the root of the temp folder under the input's name,
        ' not in the unique folder that Write created.
        Dim result = Project.ConvertFile(converter, file, "PHP", "26.0")
        Assert.Equal(Path.Combine(Path.GetTempPath(), "shop.pmp"), result)
        Dim doc As New XmlDocument
        doc.Load(result)
        Assert.Equal("26.0", doc.DocumentElement.GetAttribute("Version"))
        Assert.Contains("Row_Deleted(BaseEntity $row): void", ScriptCode(doc, "Row_Deleted"))
    End Sub

    <Fact>
    Public Sub ReportProjectGetsAReportCopyOfItsChartTable()
        ' A 10.0 report project with a chart on Sales is expected to stop generating Sales (TblGen
        ' "0") and to gain a summary REPORT table named Sales2 whose TblRptSrc is Sales.
        Dim doc = Project.Convert(New Converter(), "sales.prp",
            "<Project Version=""10.0"" ProjName=""sales""><Database DBID=""DB"" DBType=""MYSQL"" DBName=""sales"">" &
            "<Table TblName=""Sales"" TblType=""TABLE"" TblGen=""1"" TblLoaded=""1""><Field FldName=""amount"" FldType=""5"" /><Chart ChartName=""ByMonth"" /></Table>" &
            "</Database></Project>", "PHP", "20.0")
        Dim table = CType(doc.SelectSingleNode("/Project/Database/Table[@TblName='Sales']"), XmlElement)
        Assert.Equal("0", table.GetAttribute("TblGen"))
        Dim report = CType(doc.SelectSingleNode("/Project/Database/Table[@TblName='Sales2']"), XmlElement)
        Assert.Equal("REPORT", report.GetAttribute("TblType"))
        Assert.Equal("summary", report.GetAttribute("TblReportType"))
        Assert.Equal("Sales", report.GetAttribute("TblRptSrc"))
    End Sub

    <Fact>
    Public Sub EventIsRebuiltFromTheCodeBase()
        Dim code = "function Otp_Sending($usr, $client) {" & vbLf & "    return true;" & vbLf & "}"
        Dim xml = PhpProject("20.0.1", Script("Otp_Sending", code, "Global"))
        ' The first conversion only supplies the Product attribute that HostSettings uses to build
        ' the registry key. CodeBase is set before the second conversion so that this conversion
        ' reads it, and Dispose deletes the key afterwards.
        Using settings As New HostSettings(Project.Convert(New Converter(), "shop.pmp", xml, "PHP", "26.0"), "26", "Settings\General")
            settings.SetValue("CodeBase", Path.Combine(Stubs, "codebase.xml"))
            Dim converter As New Converter()
            Dim doc = Project.Convert(converter, "shop.pmp", xml, "PHP", "26.0")
            Dim template = converter.LoadCodeBase("Server", "Global", "Otp_Sending")
            Assert.StartsWith("// One-time password sending event", template)
            ' The rebuilt event is expected to be the code-base template followed by the original
            ' code in commented-out form.
            Assert.Equal(template & converter.CommentCodes(code), ScriptCode(doc, "Otp_Sending"))
        End Using
    End Sub

    <Fact>
    Public Sub RoutesAreConvertedThroughV8()
        Dim xml = PhpProject("20.0.1", Script("Route_Action", "function Route_Action($app) {" & vbLf &
            "    $app->get('/orders/{id}', function ($request, $response, $args) {" & vbLf & "        return $response;" & vbLf & "    });" & vbLf & "}", "Global"))
        ' Without GitPath, Route_Action is expected under a script named Content with a typed
        ' header, and an added Api_Action script must survive.
        Dim withoutFile = Project.Convert(New Converter(), "shop.pmp", xml.Replace("<Database", Script("Api_Action", "function Api_Action($app) {}", "Global") & "<Database"), "PHP", "26.0")
        Assert.StartsWith("function Route_Action(RouteCollectorProxyInterface $app): void {", ScriptCode(withoutFile, "Content"))
        Assert.NotNull(withoutFile.SelectSingleNode("/Project/CustomScript[@ScriptName='Api_Action']"))
        Using settings As New HostSettings(withoutFile, "26", "Settings\General")
            settings.SetValue("GitPath", Stubs)
            ' With GitPath set, the route becomes a controller table RouteActionController.php.
            ' Its script carries a Route attribute, and the method name is built from GET and the
            ' path segments orders and {id}.
            Dim doc = Project.Convert(New Converter(), "shop.pmp", xml, "PHP", "26.0")
            Assert.NotNull(doc.SelectSingleNode("/Project/Database/Table[@TblName='RouteActionController.php']"))
            Dim script = CType(doc.SelectSingleNode("/Project/CustomScript[@ScriptL1Key='RouteActionController.php']"), XmlElement)
            Assert.Equal("#[Route('/orders/{id}', methods: ['GET'])]" & vbLf & "public function getOrdersId($request, $response, $args)" & vbLf &
                         "{" & vbLf & "        return $response;" & vbLf & "}" & vbLf, script.InnerText)
        End Using
    End Sub

    Private Shared Function NotXml() As String
        ' Write adds an XML declaration, so the file is overwritten afterwards with text that
        ' cannot load as XML.
        Dim file = Project.Write("shop.pmp", "")
        System.IO.File.WriteAllText(file, "not xml")
        Return file
    End Function

    <Fact>
    Public Sub ErrorsReturnEmptyPathWithMessage()
        Dim converter As New Converter()
        ' A root other than Project fails after loading and shows one message box, while
        ' unparsable text fails at load time. ConvertFile resets MessagesClosed, so each count of
        ' 1 covers one call.
        Assert.Equal("", Project.ConvertFile(converter, Project.Write("shop.pmp", "<Report Version=""20.0.1"" />"), "PHP", "26.0"))
        Assert.Equal("Convert Project File failed", converter.ErrorMessage)
        Assert.Equal(1, Project.MessagesClosed)
        Assert.Equal("", Project.ConvertFile(converter, NotXml(), "PHP", "26.0"))
        Assert.StartsWith("Load Project File failed: ", converter.ErrorMessage)
        Assert.Equal(1, Project.MessagesClosed)
    End Sub
End Class

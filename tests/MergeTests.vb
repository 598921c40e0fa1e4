' Merging the related report project into an application project (ConvertXml, MergeRelatedProject).
Public Class MergeTests
    ''' <summary>
    ''' The related report project holds Sales with a chart, Customers, and a link table people that
    ''' uses LinkDBID LDB. It also holds a LinkDatabase LDB (crm) whose DBID is the same as the main
    ''' project's erp link database.
    ''' </summary>
    Private Const Related As String = "<Project Version=""12.0"" ProjName=""reports"" ProjID=""{REPORTS}"">" &
        "<Database DBID=""DB"" DBType=""MYSQL"" DBName=""shop"">" &
        "<Table TblName=""Sales"" TblType=""TABLE"" TblGen=""1"" TblLoaded=""1""><Field FldName=""amount"" FldType=""5"" /><Chart ChartName=""ByMonth"" /></Table>" &
        "<Table TblName=""Customers"" TblType=""TABLE"" TblGen=""1"" TblLoaded=""1""><Field FldName=""id"" FldType=""3"" /></Table>" &
        "<Table TblName=""people"" TblType=""LINKTABLE"" LinkDBID=""LDB"" TblGen=""1"" TblLoaded=""1"" /></Database>" &
        "<LinkDatabase DBID=""LDB"" DBName=""crm"" DBType=""MYSQL""><Table TblName=""contacts"" TblType=""LINKTABLE"" LinkDBID=""LDB"" /></LinkDatabase></Project>"

    ''' <summary>
    ''' The main project already has Sales and Sales2. Menus 1, 4 and 2 come from the reports source
    ''' and menu 3 is local. Destination is the folder of the related file.
    ''' </summary>
    Private Shared Function Main(relatedFile As String, updateReportProject As String) As String
        Return "<Project Version=""20.0.1"" ProjName=""shop"" ProjID=""{SHOP}"" AppRelatedProject=""" & relatedFile & """ ImportReportProject=""1"" UpdateReportProject=""" & updateReportProject & """" &
            " Destination=""" & Path.GetDirectoryName(relatedFile) & """ ReportProjectFolder=""reports"">" &
            "<Database DBID=""DB"" DBType=""MYSQL"" DBName=""shop"" DBConnectionMethod=""DIRECT"">" &
            "<Table TblName=""Sales"" TblType=""TABLE"" TblGen=""1"" TblLoaded=""1""><Field FldName=""id"" FldType=""3"" /></Table>" &
            "<Table TblName=""Sales2"" TblType=""TABLE"" TblGen=""1"" TblLoaded=""1""><Field FldName=""id"" FldType=""3"" /></Table></Database>" &
            "<LinkDatabase DBID=""LDB"" DBName=""erp"" DBType=""MYSQL""><Table TblName=""items"" TblType=""LINKTABLE"" LinkDBID=""LDB"" /></LinkDatabase>" &
            "<Menu MenuId=""1"" MenuUrl=""Sales"" MenuSource=""reports"" /><Menu MenuId=""4"" MenuUrl=""Archive"" MenuSource=""reports"" /><Menu MenuId=""2"" MenuUrl=""Customers"" MenuSource=""reports"" /><Menu MenuId=""3"" MenuUrl=""orders"" MenuSource="""" /></Project>"
    End Function

    <Fact>
    Public Sub RelatedReportProjectIsMergedAndUpdated()
        Dim relatedFile = Project.Write("reports.prp", Related)
        ' With UpdateReportProject "0", menus 1 and 4 are expected to go, while 2 and 3 stay in
        ' document order.
        Dim doc = Project.Convert(New Converter(), "shop.pmp", Main(relatedFile, "0"), "PHP", "26.0")
        Assert.Equal({"2", "3"}, doc.SelectNodes("/Project/Menu").Cast(Of XmlElement).Select(Function(m) m.GetAttribute("MenuId")))

        ' With "1", the related project is merged: AppRelatedProject becomes the related ProjID.
        ' Because Sales2 already exists in the main project, the chart's report copy is expected
        ' as Sales22.
        doc = Project.Convert(New Converter(), "shop.pmp", Main(relatedFile, "1"), "PHP", "26.0")
        Dim root = doc.DocumentElement
        Assert.Equal("{REPORTS}", root.GetAttribute("AppRelatedProject"))
        Assert.Equal("php", root.GetAttribute("Ext"))
        Assert.True(root.HasAttribute("BodySize"))
        Dim report = CType(doc.SelectSingleNode("/Project/Database/Table[@TblName='Sales22']"), XmlElement)
        Assert.Equal("Sales", report.GetAttribute("TblRptSrc"))
        Assert.NotNull(doc.SelectSingleNode("/Project/Database/Table[@TblName='Customers']"))
        ' The merged crm link database clashes with the existing LDB, so it is expected to become
        ' LDB2. Its own tables and the people table follow the new ID, while erp keeps LDB.
        Dim link = CType(doc.SelectSingleNode("/Project/LinkDatabase[@DBName='crm']"), XmlElement)
        Assert.Equal("LDB2", link.GetAttribute("DBID"))
        Assert.Equal("LDB2", CType(link.SelectSingleNode("Table"), XmlElement).GetAttribute("LinkDBID"))
        Assert.Equal("LDB2", CType(doc.SelectSingleNode("/Project/Database/Table[@TblName='people']"), XmlElement).GetAttribute("LinkDBID"))
        Assert.Equal("LDB", CType(doc.SelectSingleNode("/Project/LinkDatabase[@DBName='erp']/Table"), XmlElement).GetAttribute("LinkDBID"))

        ' The related file is expected to be written back with the main ProjID and with Customers
        ' no longer generated.
        Dim saved As New XmlDocument
        saved.Load(relatedFile)
        Assert.Equal("{SHOP}", saved.DocumentElement.GetAttribute("ProjID"))
        Assert.Equal("0", CType(saved.SelectSingleNode("/Project/Database/Table[@TblName='Customers']"), XmlElement).GetAttribute("TblGen"))
    End Sub
End Class

' Merging the related report project into an application project (ConvertXml, MergeRelatedProject).
Public Class MergeTests
    Private Const Related As String = "<Project Version=""12.0"" ProjName=""reports"" ProjID=""{REPORTS}"">" &
        "<Database DBID=""DB"" DBType=""MYSQL"" DBName=""shop"">" &
        "<Table TblName=""Sales"" TblType=""TABLE"" TblGen=""1"" TblLoaded=""1""><Field FldName=""amount"" FldType=""5"" /><Chart ChartName=""ByMonth"" /></Table>" &
        "<Table TblName=""Customers"" TblType=""TABLE"" TblGen=""1"" TblLoaded=""1""><Field FldName=""id"" FldType=""3"" /></Table></Database>" &
        "<LinkDatabase DBID=""LDB"" DBName=""crm"" DBType=""MYSQL""><Table TblName=""contacts"" TblType=""LINKTABLE"" LinkDBID=""LDB"" /></LinkDatabase></Project>"

    <Fact>
    Public Sub RelatedReportProjectIsMergedAndUpdated()
        Dim relatedFile = Project.Write("reports.prp", Related)
        Dim main = "<Project Version=""20.0.1"" ProjName=""shop"" ProjID=""{SHOP}"" AppRelatedProject=""" & relatedFile & """ ImportReportProject=""1"" UpdateReportProject=""1""" &
            " Destination=""" & Path.GetDirectoryName(relatedFile) & """ ReportProjectFolder=""reports"">" &
            "<Database DBID=""DB"" DBType=""MYSQL"" DBName=""shop"" DBConnectionMethod=""DIRECT"">" &
            "<Table TblName=""Sales"" TblType=""TABLE"" TblGen=""1"" TblLoaded=""1""><Field FldName=""id"" FldType=""3"" /></Table>" &
            "<Table TblName=""Sales2"" TblType=""TABLE"" TblGen=""1"" TblLoaded=""1""><Field FldName=""id"" FldType=""3"" /></Table></Database>" &
            "<LinkDatabase DBID=""LDB"" DBName=""erp"" DBType=""MYSQL""><Table TblName=""items"" TblType=""LINKTABLE"" LinkDBID=""LDB"" /></LinkDatabase></Project>"
        Dim doc = Project.Convert(New Converter(), "shop.pmp", main, "PHP", "26.0")
        Dim root = doc.DocumentElement
        Assert.Equal("{REPORTS}", root.GetAttribute("AppRelatedProject"))
        Assert.Equal("php", root.GetAttribute("Ext"))
        Assert.True(root.HasAttribute("BodySize"))
        Dim report = CType(doc.SelectSingleNode("/Project/Database/Table[@TblName='Sales22']"), XmlElement)
        Assert.Equal("Sales", report.GetAttribute("TblRptSrc"))
        Assert.NotNull(doc.SelectSingleNode("/Project/Database/Table[@TblName='Customers']"))
        Dim link = CType(doc.SelectSingleNode("/Project/LinkDatabase[@DBName='crm']"), XmlElement)
        Assert.Equal("LDB2", link.GetAttribute("DBID"))
        Assert.Equal("LDB2", CType(link.SelectSingleNode("Table"), XmlElement).GetAttribute("LinkDBID"))
        Assert.Equal("LDB", CType(doc.SelectSingleNode("/Project/LinkDatabase[@DBName='erp']/Table"), XmlElement).GetAttribute("LinkDBID"))

        Dim saved As New XmlDocument
        saved.Load(relatedFile)
        Assert.Equal("{SHOP}", saved.DocumentElement.GetAttribute("ProjID"))
        Assert.Equal("0", CType(saved.SelectSingleNode("/Project/Database/Table[@TblName='Customers']"), XmlElement).GetAttribute("TblGen"))
    End Sub
End Class

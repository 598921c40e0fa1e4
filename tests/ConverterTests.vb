Public Class ConverterTests
    Private Const Php20 As String = "<Project Version=""20.0.1"" ProjName=""demo""><Database DBID=""DB"" DBType=""MYSQL"" DBName=""shop"" DBConnectionMethod=""DIRECT"">" &
        "<Table TblName=""orders"" TblType=""TABLE"" TblGen=""1"" TblLoaded=""1""><Field FldName=""id"" FldType=""3"" /></Table></Database></Project>"

    <Fact>
    Public Sub ConvertFldStrFuncMapsBetweenLanguages()
        Dim converter As New Converter()
        Assert.Equal("strtoupper", converter.ConvertFldStrFunc("ucase", 1, 2))
        Assert.Equal("", converter.ConvertFldStrFunc("nosuchfunction", 1, 2))
        Assert.Equal("ucase", converter.ConvertFldStrFunc("ucase", 1, 4))
    End Sub

    <Fact>
    Public Sub CommentCodesFollowsTheTargetLanguage()
        Dim converter As New Converter()
        Project.Convert(converter, "demo.pmp", Php20, "PHP", "26.0")
        Assert.Equal("//*** (Start original codes)" & vbLf & "//*** a" & vbLf & "//*** b" & vbLf & "//*** (End original codes)" & vbLf,
                     converter.CommentCodes("a" & vbLf & "b"))
        Project.Convert(converter, "demo.pmp", Php20, "ASP", "17.0")
        Assert.Equal("'*** (Start original codes)" & vbLf & "'*** a" & vbLf & "'*** b" & vbLf & "'*** (End original codes)" & vbLf,
                     converter.CommentCodes("a" & vbLf & "b"))
    End Sub
End Class

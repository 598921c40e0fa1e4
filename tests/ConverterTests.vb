''' <summary>
''' Calls two Converter helpers directly: ConvertFldStrFunc maps a string-function name between
''' numbered languages, and CommentCodes wraps code in comment lines whose prefix follows the target
''' of the converter's last conversion.
''' </summary>
Public Class ConverterTests
    <Fact>
    Public Sub ConvertFldStrFuncMapsBetweenLanguages()
        Dim converter As New Converter()
        Assert.Equal("strtoupper", converter.ConvertFldStrFunc("ucase", 1, 2))
        Assert.Equal("", converter.ConvertFldStrFunc("nosuchfunction", 1, 2))
        ' A name with no mapping comes back empty, as rtrim from 2 to 3 shows, while from 1 to 4
        ' ucase comes back unchanged.
        Assert.Equal("ucase", converter.ConvertFldStrFunc("ucase", 1, 4))
        Assert.Equal(".Trim()", converter.ConvertFldStrFunc("trim", 2, 3))
        Assert.Equal("trim", converter.ConvertFldStrFunc(".Trim()", 3, 2))
        Assert.Equal("", converter.ConvertFldStrFunc("rtrim", 2, 3))
    End Sub

    <Fact>
    Public Sub CommentCodesFollowsTheTargetLanguage()
        Dim converter As New Converter()
        ' CommentCodes reads the target of the most recent conversion on the same converter, so
        ' each assertion is preceded by a conversion that sets it: PHP gives "//" and ASP gives
        ' "'".
        Project.Convert(converter, "shop.pmp", HostTests.PhpProject("20.0.1"), "PHP", "26.0")
        Assert.Equal("//*** (Start original codes)" & vbLf & "//*** a" & vbLf & "//*** b" & vbLf & "//*** (End original codes)" & vbLf,
                     converter.CommentCodes("a" & vbLf & "b"))
        Project.Convert(converter, "shop.pmp", HostTests.PhpProject("20.0.1"), "ASP", "17.0")
        Assert.Equal("'*** (Start original codes)" & vbLf & "'*** a" & vbLf & "'*** b" & vbLf & "'*** (End original codes)" & vbLf,
                     converter.CommentCodes("a" & vbLf & "b"))
    End Sub
End Class

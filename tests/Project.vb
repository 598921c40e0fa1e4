' Writes project files for the tests and converts them as the host does.
Public Class Project
    Public Shared Function Write(name As String, xml As String) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "pelleno-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim file As String = Path.Combine(folder, name)
        System.IO.File.WriteAllText(file, "<?xml version=""1.0"" encoding=""utf-8""?>" & xml)
        Return file
    End Function

    ' Converts as the host does and loads the converted file.
    Public Shared Function Convert(converter As Converter, name As String, xml As String, product As String, version As String) As XmlDocument
        Dim result As String = converter.ConvertProject(Write(name, xml), product, version)
        Assert.True(result <> "", converter.ErrorMessage)
        Dim doc As New XmlDocument
        doc.Load(result)
        Return doc
    End Function
End Class

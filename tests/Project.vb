' Writes project files for the tests and converts them as the host does.
Public Class Project
    Public Shared Function Write(name As String, xml As String) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "pelleno-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim file As String = Path.Combine(folder, name)
        System.IO.File.WriteAllText(file, "<?xml version=""1.0"" encoding=""utf-8""?>" & xml)
        Return file
    End Function

    ' Calls ConvertProject as the host does. A timer on this thread closes the message boxes that
    ' it shows and counts them in MessagesClosed.
    Public Shared MessagesClosed As Integer

    Public Shared Function ConvertFile(converter As Converter, file As String, product As String, version As String) As String
        MessagesClosed = 0
        Using timer As New System.Windows.Forms.Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       For Each form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList()
                                           form.Close()
                                           MessagesClosed += 1
                                       Next
                                   End Sub
            timer.Start()
            Return converter.ConvertProject(file, product, version)
        End Using
    End Function

    ' Converts as the host does and loads the converted file.
    Public Shared Function Convert(converter As Converter, name As String, xml As String, product As String, version As String) As XmlDocument
        Dim result As String = ConvertFile(converter, Write(name, xml), product, version)
        Assert.True(result <> "", converter.ErrorMessage)
        Dim doc As New XmlDocument
        doc.Load(result)
        Return doc
    End Function
End Class

' The host's settings in the registry, under the key of the target's internal product name.
Public Class HostSettings
    Implements IDisposable
    Private ReadOnly key As String
    Private ReadOnly section As String

    ' Takes the internal product name from the Product attribute of a converted file.
    Public Sub New(converted As XmlDocument, version As String, section As String)
        key = "Software\" & converted.DocumentElement.GetAttribute("Product") & "\" & version
        Me.section = section
    End Sub

    Public Sub SetValue(name As String, value As String)
        Using k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(key & "\" & section)
            k.SetValue(name, value)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(key, False)
    End Sub
End Class

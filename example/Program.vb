' Plays the host: converts a project file to a target product and version and prints the path
' of the converted file, or the error message.
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.WriteLine("usage: Example.exe <project file> <target product> <target version>")
            Return 2
        End If
        Dim converter As New pelleno.PelleNoer.Converter()
        Dim path As String = converter.ConvertProject(args(0), args(1), args(2))
        If path = "" Then
            Console.WriteLine(converter.ErrorMessage)
            Return 1
        End If
        Console.WriteLine(path)
        Return 0
    End Function
End Module

Public Class ResourcesExtract
    'Writes the resource of that name, embedded in the program's own assembly, to the given file.
    Public Shared Sub SaveToDisk(ByVal resourceName As String, ByVal fileName As String)
        Using resource As IO.Stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName),
              file As IO.FileStream = IO.File.Create(fileName)
            resource.CopyTo(file)
        End Using
    End Sub
End Class

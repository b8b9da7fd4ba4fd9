''' <summary>
''' Copies a named manifest resource embedded in the running assembly into a newly created or
''' overwritten file.
''' </summary>
Public Class ResourcesExtract

    Public Shared Sub SaveToDisk(filename As String, savepath As String)
        Using resource As IO.Stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(filename),
              target As IO.Stream = IO.File.Create(savepath)
            resource.CopyTo(target)
        End Using
    End Sub
End Class

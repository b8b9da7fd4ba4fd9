' Stand-in for Process.Start(target) under Mono 6.8, which always throws "Cannot find the specified file"
' for a web address or a folder: hands the target to xdg-open, as the desktop would.
Public Class Process

    Public Shared Function Start(target As String) As System.Diagnostics.Process
        Return System.Diagnostics.Process.Start(New ProcessStartInfo("xdg-open", target.Replace("\"c, "/"c)) With {.UseShellExecute = False})
    End Function
End Class

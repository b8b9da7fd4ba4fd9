' Runs Form1 as a user would: a .minecraft with bin/minecraft.jar under a fresh XDG_CONFIG_HOME, a fresh current
' folder laid out as drive C: (stubs/drive-c) with the SharpZipLib DLL beside it, and each message box answered
' by the test, its text recorded. Needs the download-site stand-in, stubs/ on PATH and MONO_IOMAP=all.
Public Class InstallerSession
    Implements IDisposable

    Public Const Site As String = "/tmp/downloads.example/"
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ReadOnly Minecraft As String = Path.Combine(Root, ".minecraft")
    Public ReadOnly Drive As String = Path.Combine(Root, "drive")
    Public ReadOnly Seen As New List(Of String)
    ' Answers by the start of a message's text; OK for the others; None leaves the message open.
    Public ReadOnly Answers As New Dictionary(Of String, DialogResult)
    Public Form As Form1
    Private ReadOnly answered As New HashSet(Of Form)
    Private WithEvents answerer As New Timer With {.Interval = 50}

    Public Sub New(Optional withJar As Boolean = True)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Root)
        Environment.SetEnvironmentVariable("XDG_OPEN_LOG", Path.Combine(Root, "opened.txt"))
        Directory.CreateDirectory(Path.Combine(Minecraft, "bin"))
        Directory.CreateDirectory(Drive)
        Diagnostics.Process.Start("drive-c", Drive).WaitForExit()
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ICSharpCode.SharpZipLib.dll"), Path.Combine(Drive, "ICSharpCode.SharpZipLib.dll"))
        Environment.CurrentDirectory = Drive
        If withJar Then
            Dim jar As String = Path.Combine(Root, "jar")
            Directory.CreateDirectory(Path.Combine(jar, "META-INF"))
            File.WriteAllText(Path.Combine(jar, "META-INF", "MANIFEST.MF"), "Manifest-Version: 1.0")
            File.WriteAllText(Path.Combine(jar, "a.class"), "minecraft class")
            File.WriteAllText(Path.Combine(jar, "aux.class"), "old aux class")
            Dim zip As New ICSharpCode.SharpZipLib.Zip.FastZip()
            zip.CreateZip(Path.Combine(Minecraft, "bin", "minecraft.jar"), jar, True, "")
        End If
        answerer.Start()
    End Sub

    ' Opens the installer and waits for its version check.
    Public Function Open() As Form1
        Form = New Form1()
        Form.Show()
        Pump(Function() Form.Button1.Enabled OrElse Form.Label2.Text <> "")
        Return Form
    End Function

    Public Sub Pump(done As Func(Of Boolean), Optional seconds As Integer = 30)
        Dim limit As Date = Now.AddSeconds(seconds)
        While Not done() AndAlso Now < limit
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Assert.True(done(), "timed out; messages seen: " & String.Join(" | ", Seen))
    End Sub

    ' Waits for a message box that starts with text.
    Public Sub WaitFor(text As String)
        Pump(Function() Seen.Exists(Function(m) m.StartsWith(text)))
    End Sub

    ' What the stand-in xdg-open was asked to open, once it has been asked count times.
    Public Function Opened(count As Integer) As String()
        Dim log As String = Path.Combine(Root, "opened.txt")
        Pump(Function() File.Exists(log) AndAlso File.ReadAllLines(log).Length >= count)
        Return File.ReadAllLines(log)
    End Function

    Private Sub AnswerBoxes(sender As Object, e As EventArgs) Handles answerer.Tick
        For Each box As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If box.GetType().Name <> "MessageBoxForm" OrElse answered.Contains(box) Then Continue For
            Dim text As String = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)
            If Not Seen.Contains(text) Then Seen.Add(text)
            Dim result As DialogResult = DialogResult.OK
            For Each answer In Answers
                If text.StartsWith(answer.Key) Then result = answer.Value
            Next
            If result <> DialogResult.None Then
                answered.Add(box)
                box.DialogResult = result
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        answerer.Stop()
        If Form IsNot Nothing Then Form.Dispose()
        Environment.CurrentDirectory = Path.GetTempPath()
        Diagnostics.Process.Start("rm", "-rf " & Root).WaitForExit()
    End Sub
End Class

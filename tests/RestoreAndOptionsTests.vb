''' <summary>
''' Exercises the Restore and Options tabs through an InstallerSession, picking tabs by index (0
''' Install, 1 Restore, 2 Options) and clicking buttons directly. The session's timer answers each
''' message box by the start of its text, so every test sets Answers before the click that raises a
''' prompt. Results are checked in the .minecraft folder, in the texts recorded in Seen, or in what
''' xdg-open was asked to open. The update test rewrites the site's version file and restores it in
''' Finally. The last test holds a string lock so an install stays busy while the form is closed.
''' </summary>
Public Class RestoreAndOptionsTests

    <Fact>
    Public Sub RestoreAsksThenEmptiesModsAndExtractsTheBackup()
        Using session As New InstallerSession()
            Dim form As Form1 = session.Open()
            ' later.txt exists only in the live mods folder, so its removal shows that restore
            ' empties mods instead of merging into it.
            Dim later As String = Path.Combine(session.Minecraft, "mods", "later.txt")
            Directory.CreateDirectory(Path.GetDirectoryName(later))
            File.WriteAllText(later, "installed after the backup")
            Dim saved As String = Path.Combine(session.Root, "saved")
            Directory.CreateDirectory(Path.Combine(saved, "mods"))
            File.WriteAllText(Path.Combine(saved, "mods", "earlier.txt"), "backed up")
            File.WriteAllText(Path.Combine(saved, "options.txt"), "backed up")
            Dim backup As String = Path.Combine(session.Drive, "C:", "Minecraft_Backup", "backup.zip")
            ' The backup holds mods/earlier.txt and options.txt at paths relative to saved, which
            ' is how they land in .minecraft.
            Call New ICSharpCode.SharpZipLib.Zip.FastZip().CreateZip(backup, saved, True, "")
            form.Restore.SelectedIndex = 1

            session.Answers("Are you sure you wish to restore to earlier backup?") = DialogResult.Yes
            form.Button2.PerformClick()
            ' With TextBox1 empty, the select-a-backup message comes first, even though Yes is
            ' preset.
            Assert.Contains("Please select a backup before trying to restore.", session.Seen)

            form.TextBox1.Text = backup
            session.Answers("Are you sure you wish to restore to earlier backup?") = DialogResult.No
            form.Button2.PerformClick()
            ' No aborts the restore, and later.txt survives.
            Assert.Contains("Restore Aborted.", session.Seen)
            Assert.True(File.Exists(later))

            session.Answers("Are you sure you wish to restore to earlier backup?") = DialogResult.Yes
            form.Button2.PerformClick()
            Assert.Contains("Your backup has been restored.", session.Seen)
            Assert.False(File.Exists(later))
            Assert.True(File.Exists(Path.Combine(session.Minecraft, "mods", "earlier.txt")))
            Assert.True(File.Exists(Path.Combine(session.Minecraft, "options.txt")))
            ' A successful restore also clears TextBox1.
            Assert.Equal("", form.TextBox1.Text)
        End Using
    End Sub

    <Fact>
    Public Sub RestoreTabShowsTheBackupFolderAndOpensIt()
        Using session As New InstallerSession()
            Dim form As Form1 = session.Open()
            form.Restore.SelectedIndex = 1
            ' The backup folder is shown in Windows form; the test pumps because the label may be
            ' filled after the tab changes.
            session.Pump(Function() form.Label5.Text = "C:\Minecraft_Backup")
            ' Label has no PerformClick, so its protected OnClick is called through reflection to
            ' raise Click.
            GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form.Label5, {EventArgs.Empty})
            ' The project's Process.Start turns backslashes into slashes before handing the path
            ' to xdg-open.
            Assert.Equal({"C:/Minecraft_Backup"}, session.Opened(1))
        End Using
    End Sub

    <Fact>
    Public Sub ClearModsAndClearConfigEmptyTheFolderOnlyOnYes()
        Using session As New InstallerSession()
            Dim form As Form1 = session.Open()
            form.Restore.SelectedIndex = 2
            ' Each pair is a clear button and the .minecraft subfolder it empties; both run No
            ' first, then Yes.
            For Each clear In {(form.Button7, "mods"), (form.Button8, "config")}
                Dim kept As String = Path.Combine(session.Minecraft, clear.Item2, "kept.txt")
                Directory.CreateDirectory(Path.GetDirectoryName(kept))
                File.WriteAllText(kept, "kept")
                ' The "Clear all" prefix matches both buttons' prompts.
                session.Answers("Clear all") = DialogResult.No
                clear.Item1.PerformClick()
                Assert.True(File.Exists(kept))
                session.Answers("Clear all") = DialogResult.Yes
                clear.Item1.PerformClick()
                ' Yes keeps the folder itself but leaves it empty.
                Assert.Empty(Directory.GetFileSystemEntries(Path.GetDirectoryName(kept)))
            Next
            Assert.Contains("Mods Folder Cleared", session.Seen)
            Assert.Contains("Config Folder Cleared", session.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub MinecraftFolderAndSupportTheModOpenTheirTargets()
        Using session As New InstallerSession()
            Dim form As Form1 = session.Open()
            form.Restore.SelectedIndex = 2
            form.Button5.PerformClick()
            ' The .minecraft path is opened with a trailing slash.
            Assert.Equal({session.Minecraft & "/"}, session.Opened(1))
            form.Restore.SelectedIndex = 0
            form.Button3.PerformClick()
            ' Opened(2) waits for a second logged line; entry 1 is what Button3 opened.
            Assert.Equal("http://www.minecraftforum.net/topic/361430-132smp-smart-moving/", session.Opened(2)(1))
        End Using
    End Sub

    <Fact>
    Public Sub UpdatePromptOpensTheInstallerPageTheSiteGives()
        Dim versionFile As String = InstallerSession.Site & "mods-132/SmartMoving1.3.2.txt"
        Dim original As String = File.ReadAllText(versionFile)
        ' v2, where the no-forge install test uses v1, is the value that brings up the update
        ' prompt.
        File.WriteAllText(versionFile, "v2 https://downloads.example/installer/v2/ 2.0 forge-1.3.2.zip")
        Try
            Using session As New InstallerSession()
                Directory.CreateDirectory(Path.Combine(session.Root, "brivanor", "mod_temp"))
                ' Set before Open, because the prompt comes during the version check.
                session.Answers("There is an updated installer for this mod!") = DialogResult.Yes
                session.Open()
                session.WaitFor("There is an updated installer for this mod!")
                ' Yes opens the installer page named in the version file, not a fixed address.
                Assert.Equal({"https://downloads.example/installer/v2/"}, session.Opened(1))
            End Using
        Finally
            File.WriteAllText(versionFile, original)
        End Try
    End Sub

    <Fact>
    Public Sub ClosingWhileInstallingAsksToWaitAndOkKeepsTheWindow()
        Using session As New InstallerSession()
            Dim form As Form1 = session.Open()
            session.Answers("Backup Minecraft before installing?") = DialogResult.No
            ' The installer's thread waits on this lock, as if it were busy; no message box is up.
            Threading.Monitor.Enter("runner2")
            Try
                form.Button1.PerformClick()
                form.Close()
                ' Closing mid-install shows the wait message, and after OK the form stays visible.
                Assert.Contains("Please wait until installation finishes.", session.Seen)
                Assert.True(form.Visible)
            Finally
                ' Released in Finally so the waiting install thread is not left blocked when an
                ' assertion fails.
                Threading.Monitor.Exit("runner2")
            End Try
            ' Once released, the install finishes before the session is disposed.
            session.WaitFor("Smart Moving Mod Installed")
            session.Pump(Function() Not form.ProgressBar1.Visible)
        End Using
    End Sub
End Class

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives Form1 end to end through an InstallerSession, so tests here run one at a time: they share
''' the site folder, the environment variables and the current directory. A test opens the form,
''' clicks Install with message boxes answered through Answers, and then reads minecraft.jar and the
''' copied files. Tests that edit a site file put it back in Finally.
''' </summary>
Public Class InstallerTests

    ''' <summary>
    ''' Maps each file entry's name to its trimmed text, so comparisons ignore trailing newlines;
    ''' folder entries are skipped, and a repeated name keeps the last entry's text.
    ''' </summary>
    Private Shared Function Entries(zipPath As String) As Dictionary(Of String, String)
        Dim found As New Dictionary(Of String, String)
        Using zip As New ICSharpCode.SharpZipLib.Zip.ZipFile(zipPath)
            For Each entry As ICSharpCode.SharpZipLib.Zip.ZipEntry In zip
                If entry.IsFile Then
                    Using reader As New StreamReader(zip.GetInputStream(entry))
                        found(entry.Name) = reader.ReadToEnd().Trim()
                    End Using
                End If
            Next
        End Using
        Return found
    End Function

    ''' <summary>
    ''' The backup question is answered with the given result; the install counts as finished once
    ''' the success message is seen and the progress bar is hidden. Pump fails the test after 30
    ''' seconds and lists the messages seen.
    ''' </summary>
    Private Shared Sub Install(session As InstallerSession, backup As DialogResult)
        session.Answers("Backup Minecraft before installing?") = backup
        ' PerformClick does nothing unless Button1 can be selected, so this relies on Open having
        ' seen it enabled.
        session.Form.Button1.PerformClick()
        session.WaitFor("Smart Moving Mod Installed")
        session.Pump(Function() Not session.Form.ProgressBar1.Visible)
    End Sub

    Private Shared Sub AssertInstalled(session As InstallerSession)
        Dim jar As Dictionary(Of String, String) = Entries(Path.Combine(session.Minecraft, "bin", "minecraft.jar"))
        ' Ordinal order puts upper-case SmartMoving.class first, and a.class before aux.class
        ' because '.' sorts below 'u'; the session's two classes plus two added ones give these
        ' four names.
        Assert.Equal({"SmartMoving.class", "a.class", "aux.class", "forge.class"}, jar.Keys.OrderBy(Function(k) k, StringComparer.Ordinal))
        ' The session wrote aux.class as "old aux class", so this text shows the installed copy
        ' replaced it.
        Assert.Equal("aux class", jar("aux.class"))
        Assert.True(File.Exists(Path.Combine(session.Minecraft, "mods", "SmartMoving.txt")))
        Assert.True(File.Exists(Path.Combine(session.Minecraft, "resources", "mod", "smartmoving.txt")))
        Assert.True(File.Exists(Path.Combine(session.Minecraft, "smart_moving_options.txt")))
    End Sub

    <Fact>
    Public Sub StartOpensTheTabsOrClosesWithoutTheJar()
        Using session As New InstallerSession()
            Dim form As Form1 = session.Open()
            Assert.True(form.Visible)
            Assert.Equal({"Install", "Restore", "Options"}, form.Restore.TabPages.Cast(Of TabPage).Select(Function(t) t.Text))
        End Using
        ' Open is not used here because it waits for a version check that never comes without the
        ' jar.
        Using session As New InstallerSession(withJar:=False)
            session.Form = New Form1()
            session.Form.Show()
            session.WaitFor("Minecraft.jar file could not be found! Please run minecraft, log in and then use the installer.")
            ' Either disposing or hiding the form counts as closing.
            session.Pump(Function() session.Form.IsDisposed OrElse Not session.Form.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub VersionCheckReadsTheSiteOrSaysItCantConnect()
        Using session As New InstallerSession()
            Dim form As Form1 = session.Open()
            ' Open may return on Button1 alone, so the test waits for Label4 to show the title
            ' read from the site.
            session.Pump(Function() form.Label4.Text = "Smart Moving 2.0 for Minecraft 1.3.2")
            Assert.True(form.Button1.Enabled)
        End Using
        Dim versionFile As String = InstallerSession.Site & "mods-132/SmartMoving1.3.2.txt"
        ' Hiding the version file makes the check fail; Finally moves it back even when an
        ' assertion throws.
        File.Move(versionFile, versionFile & ".gone")
        Try
            Using session As New InstallerSession()
                Dim form As Form1 = session.Open()
                ' Open returned as soon as Label2 had text, so the failure text is already in
                ' place.
                Assert.Equal("can't connect to download site", form.Label2.Text)
                Assert.False(form.Button1.Enabled)
            End Using
        Finally
            File.Move(versionFile & ".gone", versionFile)
        End Try
    End Sub

    <Fact>
    Public Sub InstallWithoutBackupPatchesTheJarAndCopiesTheFiles()
        Using session As New InstallerSession()
            session.Open()
            Install(session, DialogResult.No)
            AssertInstalled(session)
            Dim temp As String = Path.Combine(session.Minecraft, "bin", "backups", "temp")
            ' With No, the temp working folder under bin/backups ends up empty.
            Assert.Empty(Directory.GetFileSystemEntries(temp))
            ' The current folder is laid out as drive C:, so the backup folder is
            ' Drive/C:/Minecraft_Backup.
            Assert.Empty(Directory.GetFiles(Path.Combine(session.Drive, "C:", "Minecraft_Backup")))
        End Using
        ' A version file without a forge file: the mod is installed without it.
        Dim versionFile As String = InstallerSession.Site & "mods-132/SmartMoving1.3.2.txt"
        Dim versions As String = File.ReadAllText(versionFile)
        ' The line has three fields, not the four used by the update-prompt test: the trailing
        ' forge archive name is dropped.
        File.WriteAllText(versionFile, "v1 https://downloads.example/installer/ 2.0")
        Try
            Using session As New InstallerSession()
                session.Open()
                Install(session, DialogResult.No)
                Dim jar As Dictionary(Of String, String) = Entries(Path.Combine(session.Minecraft, "bin", "minecraft.jar"))
                ' Without that name the jar gets SmartMoving.class but no forge.class.
                Assert.Equal({"SmartMoving.class", "a.class", "aux.class"}, jar.Keys.OrderBy(Function(k) k, StringComparer.Ordinal))
            End Using
        Finally
            File.WriteAllText(versionFile, versions)
        End Try
    End Sub

    <Fact>
    Public Sub InstallWithBackupZipsMinecraftFirst()
        Using session As New InstallerSession()
            session.Open()
            Install(session, DialogResult.Yes)
            ' The pattern matches only zips whose names end with the before-installing marker;
            ' Assert.Single then proves exactly one was written.
            Dim backups As String() = Directory.GetFiles(Path.Combine(session.Drive, "C:", "Minecraft_Backup"), "*(Before Installing Smart Moving).zip")
            Assert.Single(backups)
            Dim backup As Dictionary(Of String, String) = Entries(backups(0))
            Assert.Contains("bin/minecraft.jar", backup.Keys)
            ' This mod file is absent, which shows the zip was taken before the mod's files were
            ' copied.
            Assert.DoesNotContain("mods/SmartMoving.txt", backup.Keys)
            AssertInstalled(session)
        End Using
        ' No backup folder can be made: the error is shown, nothing is installed and the installer can be closed.
        Using session As New InstallerSession()
            ' Removes the drive's C: folder before the form opens.
            Directory.Delete(Path.Combine(session.Drive, "C:"), True)
            session.Open()
            ' Answers is set by hand instead of through Install, which would wait for a success
            ' message that never comes.
            session.Answers("Backup Minecraft before installing?") = DialogResult.Yes
            session.Form.Button1.PerformClick()
            ' Seen adds a text only once, so a count of 3 means three distinct messages.
            session.Pump(Function() session.Seen.Count = 3 AndAlso Not session.Form.Label2.Visible)
            ' aux.class still holds the session's text, so the jar was left unpatched.
            Assert.Equal("old aux class", Entries(Path.Combine(session.Minecraft, "bin", "minecraft.jar"))("aux.class"))
            session.Form.Close()
            Assert.True(session.Form.IsDisposed OrElse Not session.Form.Visible)
            ' Closing adds no message, unlike closing during an install.
            Assert.Equal(3, session.Seen.Count)
        End Using
    End Sub

    <Fact>
    Public Sub InstallExtractsTheMissingZipLibraryFromTheProgram()
        Using session As New InstallerSession()
            session.Open()
            ' The DLL is deleted after Open, so only the install has to bring it back.
            File.Delete(Path.Combine(session.Drive, "ICSharpCode.SharpZipLib.dll"))
            Install(session, DialogResult.No)
            ' The DLL brought back must match the site's req/ copy byte for byte.
            Assert.Equal(File.ReadAllBytes(InstallerSession.Site & "req/ICSharpCode.SharpZipLib.dll"), File.ReadAllBytes(Path.Combine(session.Drive, "ICSharpCode.SharpZipLib.dll")))
            AssertInstalled(session)
        End Using
    End Sub

    <Fact>
    Public Sub InstallErrorShowsTheMessageAndRemovesTheCachedDownloads()
        Dim modZip As String = InstallerSession.Site & "mods-132/SmartMoving1.3.2.zip"
        ' With the mod zip hidden, its download fails with the 404 awaited below.
        File.Move(modZip, modZip & ".gone")
        Try
            Using session As New InstallerSession()
                ' The cache sits under XDG_CONFIG_HOME, which the session points at Root.
                Dim cache As String = Path.Combine(session.Root, "brivanor", "mod_temp")
                Directory.CreateDirectory(cache)
                session.Open()
                ' The version check alone leaves this .zip.txt file when the cache folder exists;
                ' the failed install must remove it.
                Assert.True(File.Exists(Path.Combine(cache, "SmartMoving1.3.2.zip.txt")))
                session.Answers("Backup Minecraft before installing?") = DialogResult.No
                session.Form.Button1.PerformClick()
                session.WaitFor("The remote server returned an error: (404)")
                session.Pump(Function() Not session.Form.ProgressBar1.Visible)
                ' After the failure, the cache folder holds no files.
                Assert.Empty(Directory.GetFiles(cache))
                ' The forge archive is not kept under mod_prerequisites either.
                Assert.False(File.Exists(Path.Combine(session.Root, "brivanor", "mod_prerequisites", "forge-1.3.2.zip")))
                ' The jar keeps its original aux.class, so nothing was patched.
                Assert.Equal("old aux class", Entries(Path.Combine(session.Minecraft, "bin", "minecraft.jar"))("aux.class"))
            End Using
        Finally
            File.Move(modZip & ".gone", modZip)
        End Try
    End Sub
End Class

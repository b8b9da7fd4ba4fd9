Imports System.Threading
Imports System.IO


Public Class Form1

    Dim appdata As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
    'PATHS
    Dim jarPath As String = appdata + "\.minecraft\bin\minecraft.jar"
    Dim savePath As String = appdata + "\.minecraft\bin\backups\temp\Minecraft_jar\"
    Dim jarNewPath As String = appdata + "\.minecraft\bin\backups\temp\minecraft.jar"
    Dim Metainf As String = appdata + "\.minecraft\bin\backups\temp\Minecraft_jar\META-INF"
    Dim modPath As String = appdata + "\.minecraft\bin\backups\temp\Minecraft_mod\"
    Dim classPath As String = appdata + "\.minecraft\bin\backups\temp\Minecraft_mod\class\"
    Dim modsPath As String = appdata + "\.minecraft\bin\backups\temp\Minecraft_mod\mods\"
    Dim resPath As String = appdata + "\.minecraft\bin\backups\temp\Minecraft_mod\resources\"
    Dim minecraftPath As String = appdata + "\.minecraft\bin\backups\temp\Minecraft_mod\minecraft\"
    Dim class1Path As String = appdata + "\.minecraft\bin\backups\temp\Minecraft_jar\"
    Dim res1Path As String = appdata + "\.minecraft\resources\"
    Dim mods1Path As String = appdata + "\.minecraft\mods\"
    Dim minecraft1Path As String = appdata + "\.minecraft\"
    Dim configPath As String = appdata + "\.minecraft\config\"
    Dim minecraftBackup As String = "C:\Minecraft_Backup"
    'END OF PATHS
    Dim threadwork As Boolean
    Dim versionFields() As String
    Dim version_info As String
    Dim modVersion_Installed As String
    Dim modVersion_new As String
    Dim webpage As String = "http://www.minecraftforum.net/topic/361430-132smp-smart-moving/"
    Dim modIs As String = "Smart Moving"
    Dim aboutdownload As String = "https://downloads.example/mods-132/SmartMoving1.3.2.txt"
    Dim mod_download As String = "https://downloads.example/mods-132/SmartMoving1.3.2.zip"
    Dim modtemp As String = appdata + "\brivanor\mod_temp\SmartMoving1.3.2.zip"
    Dim version As String = "v1"
    Dim msgboxname As String = modIs + " Mod Installed"
    Dim minecraftversion As String = " for Minecraft 1.3.2"
    Dim backupname As String = "Before Installing " + modIs
    Private WithEvents _Downloader As WebFileDownloader
    Dim forgetouse As String = (appdata + "\brivanor\mod_prerequisites\")
    Dim forgeversion As String
    Dim forgetodownload As String = "https://downloads.example/req/"
    Dim auxpath As String = appdata + "\brivanor\mod_prerequisites\AuxFix\aux3.class"


    ''' <summary>
    ''' Closing is blocked only while threadwork is True. OK sets e.Cancel so the form stays open.
    ''' Cancel clears the flag and calls Close again, so the re-raised event passes this check and
    ''' the form closes.
    ''' </summary>
    Private Sub Form1_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If threadwork = True Then

            Dim askclose As MsgBoxResult = MsgBox("Please wait until installation finishes.", MsgBoxStyle.OkCancel)
            If (askclose = MsgBoxResult.Cancel) Then
                threadwork = False
                Me.Close()
            ElseIf (askclose = MsgBoxResult.Ok) Then
                e.Cancel = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Without the game jar there is nothing to patch, so the form closes at once. Otherwise the
    ''' version check starts on BackgroundWorker1, and leftover temp folders are cleared in
    ''' parallel.
    ''' </summary>
    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        If My.Computer.FileSystem.FileExists(jarPath) = False Then
            MsgBox("Minecraft.jar file could not be found! Please run minecraft, log in and then use the installer.")
            Me.Close()
            Exit Sub
        End If

        If Not BackgroundWorker1.IsBusy Then
            BackgroundWorker1.RunWorkerAsync()
        End If

        ' tempclear runs on its own thread so that deleting a large leftover extraction tree does
        ' not hold up the form while it loads.
        Dim thread_tempclear As New Threading.Thread(AddressOf tempclear)
        thread_tempclear.Start()

    End Sub

    ''' <summary>
    ''' This is the fallback when the zip library DLL is absent from the working directory. It
    ''' downloads the DLL next to the executable and restarts the application, so the next run
    ''' starts with the file in place. Any failure only shows the manual download instructions.
    ''' </summary>
    Public Sub SharpDownloadCheck()
        Try
            If My.Computer.FileSystem.FileExists(Environment.CurrentDirectory + "\ICSharpCode.SharpZipLib.dll") = False Then
                _Downloader = New WebFileDownloader
                _Downloader.DownloadFileWithProgress("https://downloads.example/req/ICSharpCode.SharpZipLib.dll", Environment.CurrentDirectory + "\ICSharpCode.SharpZipLib.dll")
                Application.Restart()
            End If
        Catch ex As Exception
            MsgBox("Installer cannot download file for resource extracting. Please either restart the installer and try again or run the installer as administrator or download the file manually and place it next to the installer." + vbCrLf + " To download manually open this link in web browser " + "https://downloads.example/req/ICSharpCode.SharpZipLib.dll")
        End Try
    End Sub

    ''' <summary>
    ''' The first step tries to write the zip library DLL from embedded resources into the working
    ''' directory. If that throws, SharpDownloadCheck tries a download instead. InstallMod is
    ''' reached whether or not either step succeeded.
    ''' </summary>
    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        Try
            If My.Computer.FileSystem.FileExists(Environment.CurrentDirectory + "\ICSharpCode.SharpZipLib.dll") = False Then
                Dim filename As String = "ICSharpCode.SharpZipLib.dll"
                Dim dllPath As String = Environment.CurrentDirectory + "\ICSharpCode.SharpZipLib.dll"
                ResourcesExtract.SaveToDisk(filename, dllPath)
                Me.Refresh()
            End If
        Catch ex As Exception
            SharpDownloadCheck()


        End Try
        InstallMod()
    End Sub

    ''' <summary>
    ''' Both answers lead to callInstaller. Yes goes through the backup thread first, which invokes
    ''' callInstaller when the zip is written. No calls it directly. Closing the dialog any other
    ''' way starts neither.
    ''' </summary>
    Private Sub InstallMod()

        Try
            Dim mymsgbox As MsgBoxResult = MsgBox("Backup Minecraft before installing?", MsgBoxStyle.YesNo)
            If (mymsgbox = MsgBoxResult.Yes) Then
                Label2.Visible = True
                Label2.Text = "Backing Up Minecraft.."
                threadwork = True
                Dim backupThread As New Thread(AddressOf backup)
                backupThread.Start()
            ElseIf (mymsgbox = MsgBoxResult.No) Then
                Label2.Visible = True
                Label2.Text = "Installing Mod.."
                callInstaller()
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' threadwork is set before the thread starts, so FormClosing already guards the run. This must
    ''' execute on the UI thread because it touches ProgressBar1, which is why backup reaches it
    ''' through Invoke.
    ''' </summary>
    Sub callInstaller()
        Try
            threadwork = True
            ProgressBar1.Visible = True
            Dim installerThread As New Thread(AddressOf Installer)
            installerThread.Start()
        Catch ex As Exception

        End Try
    End Sub

    Public Sub backup()
        ' The lock on a literal string makes a second backup wait until the running one finishes.
        SyncLock "runner"
            Try
                MsgBox("Depending on how many world saves you have and how big they are the backup might take a while. Please be Patient!")
                Dim backupZip As ICSharpCode.SharpZipLib.Zip.FastZip
                If Not Directory.Exists("C:\Minecraft_Backup\") Then
                    Directory.CreateDirectory("C:\Minecraft_Backup\")
                End If
                Me.Invoke(Sub() Label2.Text = "packing backup files")

                ' The zip name has the form dd-MM-yyyy@Hmm. "H" has no leading zero, so 9:05 gives
                ' 905 and 14:30 gives 1430.
                Dim formatteddate As String = Format(Now(), "dd-MM-yyyy")
                Dim formattedtime As String = Format(Now(), "Hmm")
                Dim formatedname As String
                formatedname = formatteddate & "@" & formattedtime

                Me.Invoke(Sub() Label2.Text = "removing tga files")
                ' Dir returns an empty string when no file matches. Kill is therefore only called
                ' when at least one .tga screenshot exists, because Kill with a wildcard that
                ' matches nothing raises an error.
                If Dir(appdata & "\.minecraft\screenshots\*.tga") <> "" Then
                    Kill(appdata & "\.minecraft\screenshots\*.tga")
                End If

                Dim backupfilename As String = ("C:\Minecraft_Backup\" & formatedname & " (" & backupname & ").zip")
                Me.Invoke(Sub() Label2.Text = "compressing backup files")
                backupZip = New ICSharpCode.SharpZipLib.Zip.FastZip
                ' The whole game folder is compressed recursively. The empty filter includes every
                ' file.
                backupZip.CreateZip(backupfilename, (minecraft1Path), True, "")
                MsgBox("A backup of your Minecraft has been created." & vbCrLf & vbCrLf & "It can be found by going to C:\Minecraft_Backup")
                ' The installer starts only after the zip has been written and the message
                ' acknowledged. The call is marshalled because callInstaller touches controls.
                Me.Invoke(Sub() callInstaller())
            Catch ex As Exception
                ' On failure the flag is cleared and the installer is never started. The user must
                ' press install again.
                threadwork = False
                Me.Invoke(Sub() Label2.Visible = False)
                MsgBox(ex.Message)
            End Try
        End SyncLock
    End Sub

    Sub Installer()
        ' A separate literal string lock serializes installer runs, independent of the backup
        ' lock.
        SyncLock "runner2"

            Try

                Me.Invoke(Sub()
                              ProgressBar1.Value = 2
                              Label2.Text = "clearing check"
                          End Sub)
                Me.Invoke(Sub()
                              ProgressBar1.Value = 6
                              Label2.Text = "loading package"
                          End Sub)
                ' The aux3.class helper is downloaded once and kept. AuxFixAdd later inserts it
                ' into the patched jar as aux.class.
                If Not My.Computer.FileSystem.FileExists(auxpath) Then
                    If Not My.Computer.FileSystem.DirectoryExists(appdata & "\brivanor\mod_prerequisites\AuxFix\") Then
                        My.Computer.FileSystem.CreateDirectory(appdata & "\brivanor\mod_prerequisites\AuxFix\")
                    End If
                    _Downloader = New WebFileDownloader
                    _Downloader.DownloadFileWithProgress("https://downloads.example/req/aux3.class", auxpath)
                End If

                ' forgeversion stays Nothing unless the version text had a fourth field. In that
                ' case the prerequisite archive named by that field is fetched once into
                ' forgetouse.
                If Not forgeversion = Nothing Then
                    If Not My.Computer.FileSystem.DirectoryExists(forgetouse) Then
                        My.Computer.FileSystem.CreateDirectory(forgetouse)
                    End If
                    If Not My.Computer.FileSystem.FileExists(forgetouse + forgeversion) Then
                        _Downloader = New WebFileDownloader
                        _Downloader.DownloadFileWithProgress(forgetodownload + forgeversion, forgetouse + forgeversion)
                    End If

                End If



                ' The cached mod archive is reused when present. Timer1_Tick deletes it when the
                ' advertised version changes, which forces a fresh download here.
                If Not My.Computer.FileSystem.FileExists(modtemp) Then
                    ' The arguments are: no credentials, a progress UI shown, a 2000 ms connection
                    ' timeout, and overwrite allowed.
                    My.Computer.Network.DownloadFile(mod_download, modtemp, Nothing, Nothing, True, 2000, True)

                End If
                Me.Invoke(Sub()
                              ProgressBar1.Value = 10
                              Label2.Text = "extracting resources"
                          End Sub)
                Dim jarZip As ICSharpCode.SharpZipLib.Zip.FastZip


                'check zip
                AuxFixDelete()
                ' AuxFixDelete has just removed aux.class from the jar, so the extracted tree
                ' never carries it. If the jar vanished meanwhile, the run stops here without
                ' further steps.
                If My.Computer.FileSystem.FileExists(jarPath) Then
                    jarZip = New ICSharpCode.SharpZipLib.Zip.FastZip
                    jarZip.ExtractZip(jarPath, savePath, "")
                Else
                    Exit Sub
                End If


                Me.Invoke(Sub()
                              ProgressBar1.Value = 15
                              Label2.Text = "check META-INF"
                          End Sub)
                ' META-INF is dropped from the extracted tree. The repacked jar is built from
                ' savePath, so it carries none of the original META-INF entries.
                If My.Computer.FileSystem.DirectoryExists(Metainf) Then
                    My.Computer.FileSystem.DeleteDirectory(Metainf, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                End If
                Me.Invoke(Sub()
                              ProgressBar1.Value = 22
                              Label2.Text = "adding resources"
                          End Sub)

                ' The prerequisite archive is extracted before the mod archive. Both land in the
                ' same modPath tree, and the subfolders below are then routed to their targets.
                If My.Computer.FileSystem.FileExists(forgetouse + forgeversion) Then
                    Dim forgeZip As ICSharpCode.SharpZipLib.Zip.FastZip
                    forgeZip = New ICSharpCode.SharpZipLib.Zip.FastZip
                    forgeZip.ExtractZip(forgetouse + forgeversion, modPath, "")
                End If

                If My.Computer.FileSystem.FileExists(modtemp) Then
                    Dim modZip As ICSharpCode.SharpZipLib.Zip.FastZip
                    modZip = New ICSharpCode.SharpZipLib.Zip.FastZip
                    modZip.ExtractZip(modtemp, modPath, "")
                End If
                ' Copy all files and subfolders in a directory to a new location (True)
                If My.Computer.FileSystem.DirectoryExists(classPath) Then
                    ' The class subfolder is merged into the root of the extracted jar. Files
                    ' overwrite same-named entries, and folders are copied recursively with
                    ' overwrite on.
                    Dim dir As New IO.DirectoryInfo(classPath)
                    For Each item As IO.FileSystemInfo In dir.GetFileSystemInfos
                        Dim destPath As String = IO.Path.Combine(class1Path, item.Name)

                        If TypeOf item Is IO.FileInfo Then
                            IO.File.Copy(item.FullName, destPath, True)
                        Else
                            My.Computer.FileSystem.CopyDirectory(item.FullName, destPath, True)
                        End If
                    Next
                End If

                Me.Invoke(Sub()
                              ProgressBar1.Value = 29
                              Label2.Text = "adding class files"
                          End Sub)

                ' mods1Path is created first because File.Copy needs the destination folder to
                ' exist.
                If Not My.Computer.FileSystem.DirectoryExists(mods1Path) Then
                    My.Computer.FileSystem.CreateDirectory(mods1Path)
                End If
                Me.Invoke(Sub() ProgressBar1.Value = 33)


                '' Copy all files and subfolders in a directory to a new location (True)
                If My.Computer.FileSystem.DirectoryExists(modsPath) Then
                    ' The mods subfolder is copied into the game's mods folder with the same
                    ' file/folder split and overwrite rules as the class copy.
                    Dim dir As New IO.DirectoryInfo(modsPath)
                    For Each item As IO.FileSystemInfo In dir.GetFileSystemInfos
                        Dim destPath As String = IO.Path.Combine(mods1Path, item.Name)

                        If TypeOf item Is IO.FileInfo Then
                            IO.File.Copy(item.FullName, destPath, True)
                        Else
                            My.Computer.FileSystem.CopyDirectory(item.FullName, destPath, True)
                        End If
                    Next
                End If
                Me.Invoke(Sub()
                              ProgressBar1.Value = 37
                              Label2.Text = "adding resources"
                          End Sub)
                '' Copy all files and subfolders in a directory to a new location (True)
                If My.Computer.FileSystem.DirectoryExists(resPath) Then

                    ' The resources subfolder is merged into the game's resources folder. Existing
                    ' files with the same name are replaced.
                    Dim dir As New IO.DirectoryInfo(resPath)

                    Me.Invoke(Sub() ProgressBar1.Value = 39)

                    For Each item As IO.FileSystemInfo In dir.GetFileSystemInfos
                        Dim destPath As String = IO.Path.Combine(res1Path, item.Name)

                        If TypeOf item Is IO.FileInfo Then
                            IO.File.Copy(item.FullName, destPath, True)
                        Else
                            My.Computer.FileSystem.CopyDirectory(item.FullName, destPath, True)
                        End If
                    Next
                End If
                Me.Invoke(Sub()
                              ProgressBar1.Value = 45
                              Label2.Text = "doing more stuff"
                          End Sub)

                '' Copy all files and subfolders in a directory to a new location (True)
                If My.Computer.FileSystem.DirectoryExists(minecraftPath) Then

                    ' The minecraft subfolder is merged into the game root itself, so it can add
                    ' or replace files anywhere under that root.
                    Dim dir As New IO.DirectoryInfo(minecraftPath)

                    Me.Invoke(Sub() ProgressBar1.Value = 50)

                    For Each item As IO.FileSystemInfo In dir.GetFileSystemInfos
                        Dim destPath As String = IO.Path.Combine(minecraft1Path, item.Name)

                        If TypeOf item Is IO.FileInfo Then
                            IO.File.Copy(item.FullName, destPath, True)
                        Else
                            My.Computer.FileSystem.CopyDirectory(item.FullName, destPath, True)
                        End If
                    Next
                End If
                Me.Invoke(Sub()
                              ProgressBar1.Value = 56
                              Label2.Text = "adding resources.."
                          End Sub)

                Me.Invoke(Sub() ProgressBar1.Value = 60)
                Dim newJarZip As ICSharpCode.SharpZipLib.Zip.FastZip
                newJarZip = New ICSharpCode.SharpZipLib.Zip.FastZip
                ' The patched tree in savePath is zipped recursively with no filter into a new jar
                ' beside it. The original jar is not touched until the next step.
                newJarZip.CreateZip(jarNewPath, savePath, True, "")
                Me.Invoke(Sub()
                              ProgressBar1.Value = 69
                              Label2.Text = "finishing.."
                          End Sub)

                Me.Invoke(Sub() ProgressBar1.Value = 72)
                ' The original jar is overwritten with the rebuilt one.
                My.Computer.FileSystem.CopyFile(jarNewPath, jarPath, True)

                Me.Invoke(Sub()
                              ProgressBar1.Value = 78
                              Label2.Text = "almost done.."
                          End Sub)
                ' AuxFixAdd opens jarPath, so it must run after the copy above. If it ran earlier,
                ' the copy would replace the jar and drop aux.class.
                AuxFixAdd()
                ' The extraction tree, the mod staging tree and the rebuilt jar are removed in
                ' turn. The progress bar advances after each removal.
                My.Computer.FileSystem.DeleteDirectory(savePath, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                Me.Invoke(Sub()
                              ProgressBar1.Value = 89
                              Label2.Text = "removing temp files"
                          End Sub)
                My.Computer.FileSystem.DeleteDirectory(modPath, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                Me.Invoke(Sub() ProgressBar1.Value = 94)
                My.Computer.FileSystem.DeleteFile(jarNewPath)
                Me.Invoke(Sub()
                              ProgressBar1.Value = 100
                              Label2.Text = "installed"
                          End Sub)

                ' The message box blocks this worker thread until it is dismissed. Only then is
                ' the UI reset and threadwork cleared.
                MsgBox(msgboxname)
                Me.Invoke(Sub()
                              Label2.Text = " "
                              ProgressBar1.Visible = False
                              Label2.Visible = False
                              threadwork = False
                          End Sub)
            Catch ex As Exception
                ' Any failure clears threadwork and hides the progress UI. It then deletes the
                ' cached mod archive, the prerequisite archive and the version marker, so the next
                ' attempt downloads everything again. SharpDownloadCheck restarts the app if the
                ' zip library is absent. tempclear removes partial work. The inner Try swallows
                ' errors raised during this cleanup.
                Try
                    threadwork = False
                    Me.Invoke(Sub()
                                  ProgressBar1.Visible = False
                                  Label2.Visible = False
                              End Sub)
                    If My.Computer.FileSystem.FileExists(modtemp) Then
                        My.Computer.FileSystem.DeleteFile(modtemp)


                    End If
                    If My.Computer.FileSystem.FileExists(forgetouse + forgeversion) Then
                        My.Computer.FileSystem.DeleteFile(forgetouse + forgeversion)
                    End If
                    If My.Computer.FileSystem.FileExists(modtemp + ".txt") Then
                        My.Computer.FileSystem.DeleteFile(modtemp + ".txt")
                    End If

                    SharpDownloadCheck()
                    Dim thread_tempclear As New Threading.Thread(AddressOf tempclear)
                    thread_tempclear.Start()
                    MsgBox(ex.Message)
                Catch ex2 As Exception


                End Try

            End Try
        End SyncLock
    End Sub

    Private Sub Button3_Click(sender As System.Object, e As System.EventArgs) Handles Button3.Click
        Process.Start(webpage)
    End Sub


    ''' <summary>
    ''' Each of the three temp artefacts (the extraction tree, the mod staging tree and the rebuilt
    ''' jar) is removed only if present. Repeated calls are therefore harmless.
    ''' </summary>
    Private Sub tempclear()
        If My.Computer.FileSystem.DirectoryExists(savePath) Then
            My.Computer.FileSystem.DeleteDirectory(savePath, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
        End If

        If My.Computer.FileSystem.DirectoryExists(modPath) Then
            My.Computer.FileSystem.DeleteDirectory(modPath, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)

        End If
        If My.Computer.FileSystem.FileExists(jarNewPath) Then
            My.Computer.FileSystem.DeleteFile(jarNewPath)


        End If
    End Sub
    ''' <summary>
    ''' Restoring needs a zip path in TextBox1. The mods folder is emptied first, so mods added
    ''' after the backup do not remain alongside the restored ones. The zip is then extracted over
    ''' the game root. All of this runs on the UI thread.
    ''' </summary>
    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles Button2.Click
        Try
            Dim askme As MsgBoxResult
            askme = MsgBox("Are you sure you wish to restore to earlier backup?", MsgBoxStyle.YesNo)
            If (askme = MsgBoxResult.Yes) Then

                If TextBox1.Text = "" Then
                    MsgBox("Please select a backup before trying to restore.")
                    Exit Sub
                End If

                If My.Computer.FileSystem.DirectoryExists(mods1Path) Then

                    My.Computer.FileSystem.DeleteDirectory(mods1Path, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                    My.Computer.FileSystem.CreateDirectory(mods1Path)

                End If

                Label3.Text = "Please Wait... Restoring"
                ' Refresh paints the label before the extraction blocks the UI thread.
                Label3.Refresh()
                Label3.Text = "Please Wait... Restoring"

                Dim backupZip As ICSharpCode.SharpZipLib.Zip.FastZip
                backupZip = New ICSharpCode.SharpZipLib.Zip.FastZip
                backupZip.ExtractZip(TextBox1.Text, (minecraft1Path), "")
                Beep()
                MsgBox("Your backup has been restored.")
                TextBox1.Text = ""
                Label3.Text = ""
            ElseIf (askme = MsgBoxResult.No) Then
                MsgBox("Restore Aborted.")
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The backup folder label is filled in only once that folder exists.
    ''' </summary>
    Private Sub TabPage2_Enter(sender As Object, e As System.EventArgs) Handles TabPage2.Enter
        If My.Computer.FileSystem.DirectoryExists(minecraftBackup) Then
            Label5.Text = minecraftBackup
        End If
    End Sub

    Private Sub Label5_Click(sender As System.Object, e As System.EventArgs) Handles Label5.Click
        If My.Computer.FileSystem.DirectoryExists(minecraftBackup) Then
            Process.Start(minecraftBackup)
        End If
    End Sub

    ''' <summary>
    ''' The version text is downloaded off the UI thread. ReportProgress hands it to
    ''' ProgressChanged, which stores it for Timer1. If the download fails, the label shows the mod
    ''' without a version number. Install is enabled only if a cached archive of at least 2 bytes
    ''' exists. Otherwise a connection error is shown.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(sender As System.Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Try
            Dim client As New System.Net.WebClient()
            Dim versiontext As String
            versiontext = client.DownloadString(aboutdownload)
            BackgroundWorker1.ReportProgress(100, versiontext)
            BackgroundWorker1.CancelAsync()
        Catch ex As Exception
            Me.Invoke(Sub()
                          Timer1.Enabled = False
                          Label4.Text = modIs + " " + minecraftversion
                      End Sub)
            If My.Computer.FileSystem.FileExists(modtemp) Then
                Dim file As System.IO.FileInfo
                file = My.Computer.FileSystem.GetFileInfo(modtemp)
                If file.Length >= 2 Then
                    Me.Invoke(Sub() Button1.Enabled = True)
                End If
            Else

                Me.Invoke(Sub()
                              Label2.Visible = True
                              Label2.Text = "can't connect to download site"
                          End Sub)
            End If
            BackgroundWorker1.CancelAsync()
        End Try


    End Sub


    ''' <summary>
    ''' Only the trimmed text is stored here. Timer1_Tick does the parsing on its next tick and
    ''' disables itself once version_info is set.
    ''' </summary>
    Private Sub BackgroundWorker1_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged
        version_info = e.UserState.ToString().Trim()
        Timer1.Enabled = True
    End Sub

    Private Sub Button4_Click(sender As System.Object, e As System.EventArgs) Handles Button4.Click
        ' The picker starts in the backup folder, and only zip files are shown. The chosen path
        ' goes into TextBox1 for Button2.
        Dim OpenFileDialog1 As New OpenFileDialog()
        OpenFileDialog1.InitialDirectory = "C:\Minecraft_Backup\"
        OpenFileDialog1.Filter = "Zip Files|*.zip"
        OpenFileDialog1.FilterIndex = 1
        OpenFileDialog1.RestoreDirectory = True
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            TextBox1.Text = OpenFileDialog1.FileName
        End If
    End Sub

    ''' <summary>
    ''' The text is split on whitespace. Field 0 is compared with version, field 1 is the installer
    ''' page, field 2 is the mod version, and an optional field 3 names the prerequisite archive.
    ''' For the text "v1 page 2.0 req.zip", modVersion_new is "2.0" and forgeversion is "req.zip".
    ''' With fewer than three fields, the index throws. The timer has already been disabled, so the
    ''' check stops there and is not retried.
    ''' </summary>
    Private Sub Timer1_Tick(sender As System.Object, e As System.EventArgs) Handles Timer1.Tick
        Try
            If Not version_info = Nothing Then
                Timer1.Enabled = False

                versionFields = version_info.Split(DirectCast(Nothing, String()), StringSplitOptions.RemoveEmptyEntries)
                modVersion_new = versionFields(2).Trim()
                If versionFields.Count > 3 Then
                    forgeversion = versionFields(3).Trim()

                End If


                Label4.Text = modIs + " " + modVersion_new + minecraftversion
                If My.Computer.FileSystem.FileExists(modtemp) Then
                    Dim length_of_file As Long = My.Computer.FileSystem.GetFileInfo(modtemp).Length
                    ' A cached archive of 120 bytes or less is discarded, so Installer downloads
                    ' it again.
                    If length_of_file <= 120 Then
                        My.Computer.FileSystem.DeleteFile(modtemp)
                    End If
                End If
                Button1.Enabled = True
                ' The .txt marker beside the cached archive records the mod version it belongs to.
                ' When there is no marker, the current version is written. When the marker
                ' differs, the cached archive is deleted and the marker is rewritten, so the next
                ' install fetches the new archive.
                If Not My.Computer.FileSystem.FileExists(modtemp + ".txt") Then
                    My.Computer.FileSystem.WriteAllText(modtemp + ".txt", modVersion_new, False)
                ElseIf My.Computer.FileSystem.FileExists(modtemp + ".txt") Then
                    modVersion_Installed = My.Computer.FileSystem.ReadAllText(modtemp + ".txt")
                    If modVersion_Installed = modVersion_new Then


                    Else
                        If My.Computer.FileSystem.FileExists(modtemp) Then
                            My.Computer.FileSystem.DeleteFile(modtemp)
                        End If
                        My.Computer.FileSystem.WriteAllText(modtemp + ".txt", modVersion_new, False)
                    End If
                End If

                ' A field 0 that equals version needs no action. Any other value offers to open
                ' field 1. That value must parse as an absolute http or https address before it is
                ' opened.
                If versionFields(0) = "" Then


                ElseIf versionFields(0) = version Then


                Else
                    Dim clickconfirm As MsgBoxResult = MsgBox("There is an updated installer for this mod!" + vbNewLine + "Would you like to visit installer page for download?", MsgBoxStyle.YesNo)
                    If (clickconfirm = MsgBoxResult.Yes) Then
                        Try
                            Dim installerPage As Uri = Nothing
                            If Uri.TryCreate(versionFields(1).Trim(), UriKind.Absolute, installerPage) AndAlso
                                (installerPage.Scheme = Uri.UriSchemeHttp OrElse installerPage.Scheme = Uri.UriSchemeHttps) Then
                                Process.Start(installerPage.AbsoluteUri)
                            End If
                        Catch ex As Exception

                        End Try
                        ' Accepting the prompt also deletes the cached archive, so a later install
                        ' downloads it fresh.
                        My.Computer.FileSystem.DeleteFile(modtemp)
                    End If

                End If

            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub Button5_Click(sender As System.Object, e As System.EventArgs) Handles Button5.Click
        Try
            ' Opens the game folder in the shell. A missing folder surfaces as the exception
            ' message.
            Process.Start(minecraft1Path)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reset deletes the cached mod archive, the prerequisite archive and the version marker. It
    ''' downloads the zip library if it is absent, then restarts, so the next launch re-runs the
    ''' version check from scratch.
    ''' </summary>
    Private Sub Button6_Click(sender As System.Object, e As System.EventArgs) Handles Button6.Click
        Try
            If My.Computer.FileSystem.FileExists(modtemp) Then
                My.Computer.FileSystem.DeleteFile(modtemp)
            End If
            If My.Computer.FileSystem.FileExists(forgetouse + forgeversion) Then
                My.Computer.FileSystem.DeleteFile(forgetouse + forgeversion)
            End If
            If My.Computer.FileSystem.FileExists(modtemp + ".txt") Then
                My.Computer.FileSystem.DeleteFile(modtemp + ".txt")
            End If

            If My.Computer.FileSystem.FileExists(Environment.CurrentDirectory + "\ICSharpCode.SharpZipLib.dll") = False Then
                My.Computer.Network.DownloadFile("https://downloads.example/req/ICSharpCode.SharpZipLib.dll", Environment.CurrentDirectory + "\ICSharpCode.SharpZipLib.dll", Nothing, Nothing, True, 2000, True)
            End If
            MsgBox("Reset Complete - Restart Installer")
            Application.Restart()


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Both branches end with an empty, existing mods folder. It is created if missing, or deleted
    ''' and recreated if present.
    ''' </summary>
    Private Sub Button7_Click(sender As System.Object, e As System.EventArgs) Handles Button7.Click
        Try
            Dim result As DialogResult = MessageBox.Show("Clear all mods in the mods folder?", "Delete Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If (result = DialogResult.Yes) Then
                If Not My.Computer.FileSystem.DirectoryExists(mods1Path) Then
                    My.Computer.FileSystem.CreateDirectory(mods1Path)
                Else
                    My.Computer.FileSystem.DeleteDirectory(mods1Path, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                    My.Computer.FileSystem.CreateDirectory(mods1Path)

                End If
                MsgBox("Mods Folder Cleared")
            Else
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' This works like the mods clear, applied to the config folder.
    ''' </summary>
    Private Sub Button8_Click(sender As System.Object, e As System.EventArgs) Handles Button8.Click
        Try
            Dim result As DialogResult = MessageBox.Show("Clear all config files in the config folder?", "Delete Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If (result = DialogResult.Yes) Then
                If Not My.Computer.FileSystem.DirectoryExists(configPath) Then
                    My.Computer.FileSystem.CreateDirectory(configPath)
                Else
                    My.Computer.FileSystem.DeleteDirectory(configPath, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                    My.Computer.FileSystem.CreateDirectory(configPath)


                End If
                MsgBox("Config Folder Cleared")
            Else
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' aux.class is removed from the jar in place, through an update session that is committed
    ''' before the file closes. Any exception is ignored, so installation continues either way.
    ''' </summary>
    Private Sub AuxFixDelete()
        Try
            Using jarFile As New ICSharpCode.SharpZipLib.Zip.ZipFile(jarPath)
                jarFile.BeginUpdate()
                jarFile.Delete("aux.class")
                jarFile.CommitUpdate()
                jarFile.Close()
            End Using
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The downloaded helper is written into the jar as aux.class. On failure, the local helper is
    ''' deleted, so the next install downloads it again before retrying.
    ''' </summary>
    Private Sub AuxFixAdd()
        Try
            Using jarFile As New ICSharpCode.SharpZipLib.Zip.ZipFile(jarPath)
                jarFile.BeginUpdate()
                jarFile.Add(auxpath, "aux.class")
                jarFile.CommitUpdate()
                jarFile.Close()
            End Using
        Catch ex As Exception
            MsgBox("Cannot add aux.class! Please make sure minecraft is closed the try installing again!!")
            If My.Computer.FileSystem.FileExists(auxpath) Then
                My.Computer.FileSystem.DeleteFile(auxpath)
            End If
        End Try
    End Sub
End Class

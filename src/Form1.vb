Imports System.Net
Imports ICSharpCode.SharpZipLib.Zip

Public Class Form1
    ''' <summary>
    ''' Every game path below is built from this roaming application-data folder, so all paths move
    ''' together if it changes.
    ''' </summary>
    Dim appdata As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
    Dim jarPath As String = appdata + "\.minecraft\bin\minecraft.jar"
    ''' <summary>
    ''' The unpacked contents of minecraft.jar go here, and the whole folder is zipped back into the
    ''' new jar, so anything left here ends up inside that jar.
    ''' </summary>
    Dim savePath As String = appdata & "\.minecraft\bin\backups\temp\Minecraft_jar\"
    Dim jarNewPath As String = appdata + "\.minecraft\bin\backups\temp\minecraft.jar"
    Dim Metainf As String = appdata & "\.minecraft\bin\backups\temp\Minecraft_jar\META-INF"
    ''' <summary>
    ''' The mod zip is unpacked here. It may hold class, mods, resources and minecraft subfolders,
    ''' each merged into its own target below.
    ''' </summary>
    Dim modPath As String = appdata + "\.minecraft\bin\backups\temp\Minecraft_mod\"
    Dim classPath As String = appdata & "\.minecraft\bin\backups\temp\Minecraft_mod\class\"
    Dim modsPath As String = appdata & "\.minecraft\bin\backups\temp\Minecraft_mod\mods\"
    Dim resPath As String = appdata & "\.minecraft\bin\backups\temp\Minecraft_mod\resources\"
    Dim minecraftPath As String = appdata & "\.minecraft\bin\backups\temp\Minecraft_mod\minecraft\"
    ''' <summary>
    ''' This is the same string as savePath, so the mod's class files are copied straight into the
    ''' unpacked jar.
    ''' </summary>
    Dim class1Path As String = appdata & "\.minecraft\bin\backups\temp\Minecraft_jar\"
    Dim res1Path As String = appdata & "\.minecraft\resources\"
    Dim mods1Path As String = appdata & "\.minecraft\mods\"
    Dim minecraft1Path As String = appdata & "\.minecraft\"
    Dim configPath As String = appdata & "\.minecraft\config\"
    ''' <summary>
    ''' Backups are written outside .minecraft, so a restore never extracts over the backup folder.
    ''' </summary>
    Dim minecraftBackup As String = "C:\Minecraft_Backup"

    Dim webpage As String = "http://www.minecraftforum.net/topic/249637-123-optifine-hd-b-fps-boost-hd-textures-aa-af-and-more/"
    Dim backupname As String = "Before Installing OptiFine HD_B"
    Dim msgboxname As String = "OptiFine HD_B Mod Installed"

    Dim aboutdownload As String = "http://downloads.example/mods/OptiFineHD_B.txt"
    Dim mod_download As String = "http://downloads.example/mods/OptiFineHD_B.zip"
    ''' <summary>
    ''' The downloaded mod zip sits under bin\backups\temp, so tempclear removes it along with the
    ''' other temp items.
    ''' </summary>
    Dim modtemp As String = appdata + "\.minecraft\bin\backups\temp\mod_temp\OptiFineHD_B.zip"

    ''' <summary>
    ''' If minecraft.jar is missing the user is told and the form is asked to close. The update-note
    ''' download starts only when the worker is idle, and leftover temp files from earlier runs are
    ''' cleared.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not My.Computer.FileSystem.FileExists(jarPath) Then
            MsgBox("Your minecraft.jar file could not be found. Please run minecraft first then use the installer.")
            Me.Close()
        End If
        If Not BackgroundWorker1.IsBusy = True Then
            BackgroundWorker1.RunWorkerAsync()
        End If
        tempclear()
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' The zip code in InstallMod needs ICSharpCode.SharpZipLib.dll, so SaveToDisk is asked to
        ' write it to the current directory when no copy is found there.
        If Not My.Computer.FileSystem.FileExists(Environment.CurrentDirectory & "\ICSharpCode.SharpZipLib.dll") Then
            ResourcesExtract.SaveToDisk("ICSharpCode.SharpZipLib.dll", Environment.CurrentDirectory & "\ICSharpCode.SharpZipLib.dll")
            Me.Refresh()
        End If
        InstallMod()
    End Sub

    ''' <summary>
    ''' Steps run in a fixed order: optional backup, optional emptying of mods and config, download,
    ''' unpack the jar, unpack the mod, merge its four subfolders, repack the jar, then delete the
    ''' temp files. An exception in any step ends the install at that point with a message box.
    ''' </summary>
    Private Sub InstallMod()
        Try
            Label2.Visible = True


            Dim backup As MsgBoxResult = MsgBox("Backup Minecraft before installing mod?", MsgBoxStyle.YesNo)
            If backup = MsgBoxResult.Yes Then
                MsgBox("Depending on how many world saves you have and how big they are the backup might take longer. The program might seem unresponsive at this time. Please be Patient")
                Label2.Text = "Creating a backup.."
                Label2.Refresh()
                Label2.Text = "Creating a backup.."
                If Not IO.Directory.Exists("C:\Minecraft_Backup\") Then
                    IO.Directory.CreateDirectory("C:\Minecraft_Backup\")
                End If
                ' "Hmm" gives the hour with no leading zero plus two-digit minutes, so 9:05 gives
                ' "905" and 14:30 gives "1430". The zip is then named "<dd-MM-yyyy>@905 (Before
                ' Installing OptiFine HD_B).zip".
                Dim backupDate As String = Format(Now(), "dd-MM-yyyy")
                Dim backupTime As String = Format(Now, "Hmm")
                Dim backupStamp As String = backupDate + "@" + backupTime
                ' Dir returns an empty string when no .tga file matches, so Kill runs only when
                ' there is something to delete. This keeps those screenshots out of the backup.
                If Dir(appdata & "\.minecraft\screenshots\*.tga") <> "" Then
                    Kill(appdata & "\.minecraft\screenshots\*.tga")
                End If
                Dim zipPath As String = "C:\Minecraft_Backup\" & backupStamp & " (" & backupname & ").zip"
                Label2.Text = "Creating Backup..."
                Label2.Refresh()
                Label2.Text = "Creating Backup.....Please Wait"
                Dim backupZip As New FastZip
                ' Zips all of .minecraft recursively with no filter, including bin\backups\temp.
                ' That folder was emptied at load.
                backupZip.CreateZip(zipPath, minecraft1Path, True, "")
                MsgBox("A backup of your Minecraft has been created." & vbCrLf & vbCrLf & "It can be found by going to C:\Minecraft_Backup")
                Label2.Text = "Backup Created"
                Label2.Refresh()
                Label2.Text = "Backup Created"
            ElseIf backup = MsgBoxResult.No Then
            End If
            ' Either way the mods folder ends up existing and empty, so the merge step later adds
            ' only this mod's files.
            If emptymodschck.Checked = True Then
                If Not My.Computer.FileSystem.DirectoryExists(mods1Path) Then
                    My.Computer.FileSystem.CreateDirectory(mods1Path)
                Else
                    My.Computer.FileSystem.DeleteDirectory(mods1Path, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    My.Computer.FileSystem.CreateDirectory(mods1Path)
                End If
            End If
            If emptyconfigchck.Checked = True Then
                If Not My.Computer.FileSystem.DirectoryExists(configPath) Then
                    My.Computer.FileSystem.CreateDirectory(configPath)
                Else
                    My.Computer.FileSystem.DeleteDirectory(configPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    My.Computer.FileSystem.CreateDirectory(configPath)
                End If
            End If
            Label2.Text = "Please Wait.."
            Label2.Text = "Downloading Mod Files.."
            Try
                ' Arguments are no credentials, a progress dialog shown, a 3000 ms timeout and
                ' overwrite on. A failure or cancel clears the temp files and leaves InstallMod
                ' before the jar is touched.
                My.Computer.Network.DownloadFile(mod_download, modtemp, Nothing, Nothing, True, 3000, True)
            Catch ex As Exception
                Label2.Text = ""
                tempclear()
                MsgBox(ex.Message)
                Exit Sub
            End Try
            Me.Refresh()
            Label2.Refresh()
            Label2.Text = "Installing Mod..."
            ProgressBar1.Visible = True
            ProgressBar1.Value = 18
            ' If the jar has gone missing since load, InstallMod exits here with the temp download
            ' still in place. The next load removes it.
            If My.Computer.FileSystem.FileExists(jarPath) Then
                Dim unzip As New FastZip
                unzip.ExtractZip(jarPath, savePath, "")
            Else
                Exit Sub
            End If
            ' Removes the jar's META-INF folder so its manifest and any signature files are not
            ' packed back with the altered classes.
            If My.Computer.FileSystem.DirectoryExists(Metainf) Then
                My.Computer.FileSystem.DeleteDirectory(Metainf, FileIO.DeleteDirectoryOption.DeleteAllContents)
                Label2.Text = ""
                Label2.Refresh()
                Label2.Text = "META-INF Deleted"
            End If
            Me.Refresh()
            ' When the download left no file here, no mod folders exist, and each merge below is
            ' skipped.
            If My.Computer.FileSystem.FileExists(modtemp) Then
                Dim unzip As New FastZip
                unzip.ExtractZip(modtemp, modPath, "")
            End If
            Label2.Text = ""
            Label2.Refresh()
            Label2.Text = "Installing Mod..."
            ProgressBar1.Value = 40
            ' Only top-level entries are listed. Files are copied with overwrite, and subfolders
            ' are copied recursively with overwrite, so existing files of the same name are
            ' replaced and all others are kept.
            If My.Computer.FileSystem.DirectoryExists(classPath) Then
                Dim copyDirInfo As New IO.DirectoryInfo(classPath)
                Dim fsinfos() As IO.FileSystemInfo = copyDirInfo.GetFileSystemInfos()
                For Each fsinfo As IO.FileSystemInfo In fsinfos
                    Dim name As String = IO.Path.Combine(class1Path, fsinfo.Name)
                    If TypeOf fsinfo Is IO.FileInfo Then
                        IO.File.Copy(fsinfo.FullName, name, True)
                    Else
                        My.Computer.FileSystem.CopyDirectory(fsinfo.FullName, name, True)
                    End If
                Next
                Label2.Refresh()
                Label2.Text = "Adding class files"
            End If
            ProgressBar1.Value = 50
            ' The mods folder may never have existed if the empty-mods box was unchecked, so it is
            ' created before files are copied into it.
            If Not My.Computer.FileSystem.DirectoryExists(mods1Path) Then
                My.Computer.FileSystem.CreateDirectory(mods1Path)
            End If
            If My.Computer.FileSystem.DirectoryExists(modsPath) Then
                Dim copyDirInfo As New IO.DirectoryInfo(modsPath)
                Dim fsinfos() As IO.FileSystemInfo = copyDirInfo.GetFileSystemInfos()
                For Each fsinfo As IO.FileSystemInfo In fsinfos
                    Dim name As String = IO.Path.Combine(mods1Path, fsinfo.Name)
                    If TypeOf fsinfo Is IO.FileInfo Then
                        IO.File.Copy(fsinfo.FullName, name, True)
                    Else
                        My.Computer.FileSystem.CopyDirectory(fsinfo.FullName, name, True)
                    End If
                Next
            End If
            Label2.Refresh()
            Label2.Text = "Adding mods files"
            ' Resources go to .minecraft\resources with the same overwrite-and-merge rule. This
            ' copy does not create that folder first.
            If My.Computer.FileSystem.DirectoryExists(resPath) Then
                Dim copyDirInfo As New IO.DirectoryInfo(resPath)
                Dim fsinfos() As IO.FileSystemInfo = copyDirInfo.GetFileSystemInfos()
                For Each fsinfo As IO.FileSystemInfo In fsinfos
                    Dim name As String = IO.Path.Combine(res1Path, fsinfo.Name)
                    If TypeOf fsinfo Is IO.FileInfo Then
                        IO.File.Copy(fsinfo.FullName, name, True)
                    Else
                        My.Computer.FileSystem.CopyDirectory(fsinfo.FullName, name, True)
                    End If
                Next
            End If
            Me.Refresh()
            Label2.Refresh()
            Label2.Text = "Adding resources..."
            ProgressBar1.Value = 65

            ' Files in the mod's minecraft subfolder land in the .minecraft root, such as config
            ' or other top-level folders.
            If My.Computer.FileSystem.DirectoryExists(minecraftPath) Then
                Dim copyDirInfo As New IO.DirectoryInfo(minecraftPath)
                Dim fsinfos() As IO.FileSystemInfo = copyDirInfo.GetFileSystemInfos()
                For Each fsinfo As IO.FileSystemInfo In fsinfos
                    Dim name As String = IO.Path.Combine(minecraft1Path, fsinfo.Name)
                    If TypeOf fsinfo Is IO.FileInfo Then
                        IO.File.Copy(fsinfo.FullName, name, True)
                    Else
                        My.Computer.FileSystem.CopyDirectory(fsinfo.FullName, name, True)
                    End If
                Next
            End If
            Me.Refresh()
            Label2.Refresh()
            Label2.Text = "Adding .minecraft..."
            ProgressBar1.Value = 75
            Dim jar As New FastZip
            ' Packs the unpacked jar folder recursively into a new jar in temp. It then overwrites
            ' the real minecraft.jar, and only after that are the temp copies deleted.
            jar.CreateZip(jarNewPath, savePath, True, "")
            My.Computer.FileSystem.CopyFile(jarNewPath, jarPath, True)
            ProgressBar1.Value = 100
            My.Computer.FileSystem.DeleteDirectory(savePath, FileIO.DeleteDirectoryOption.DeleteAllContents)
            My.Computer.FileSystem.DeleteDirectory(modPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
            My.Computer.FileSystem.DeleteFile(jarNewPath)
            Label2.Refresh()
            Label2.Text = msgboxname
            ProgressBar1.Visible = False
            MsgBox(msgboxname)
            Label2.Text = ""
            Label2.Visible = False
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        System.Diagnostics.Process.Start(webpage)
    End Sub

    ''' <summary>
    ''' Deletes the downloaded zip, the unpacked jar, the unpacked mod and the rebuilt jar when
    ''' present. It is safe to call when none exist.
    ''' </summary>
    Private Sub tempclear()
        If My.Computer.FileSystem.FileExists(modtemp) Then
            My.Computer.FileSystem.DeleteFile(modtemp)
        End If
        If My.Computer.FileSystem.DirectoryExists(savePath) Then
            My.Computer.FileSystem.DeleteDirectory(savePath, FileIO.DeleteDirectoryOption.DeleteAllContents)
        End If

        If My.Computer.FileSystem.DirectoryExists(modPath) Then
            My.Computer.FileSystem.DeleteDirectory(modPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
        End If

        If My.Computer.FileSystem.FileExists(jarNewPath) Then
            My.Computer.FileSystem.DeleteFile(jarNewPath)
        End If
    End Sub

    ''' <summary>
    ''' Restoring needs a confirmed Yes and a non-empty TextBox1 path. Any other answer than Yes or
    ''' No does nothing.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Try
            Dim reallysure As MsgBoxResult = MsgBox("Are you sure you wish to restore to earlier backup?", MsgBoxStyle.YesNo)
            If reallysure = MsgBoxResult.Yes Then
                If TextBox1.Text = "" Then
                    MsgBox("Please select a backup before trying to restore.")
                    Exit Sub
                End If
                ' The mods folder is emptied before extraction so mods added after the backup do
                ' not remain. Other folders are not cleared, so files missing from the backup
                ' stay.
                If My.Computer.FileSystem.DirectoryExists(mods1Path) Then
                    My.Computer.FileSystem.DeleteDirectory(mods1Path, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    My.Computer.FileSystem.CreateDirectory(mods1Path)
                End If
                Label3.Text = "Please Wait... Restoring"
                Label3.Refresh()
                Label3.Text = "Please Wait... Restoring"

                Dim backupZip As New FastZip
                ' Extracts the chosen zip over the .minecraft root. This matches how the backup
                ' was zipped relative to that folder.
                backupZip.ExtractZip(TextBox1.Text, minecraft1Path, "")
                Beep()
                MsgBox("Your backup has been restored.")
                TextBox1.Text = ""
                Label3.Text = ""

            ElseIf reallysure = MsgBoxResult.No Then
                MsgBox("Restore Aborted.")
            End If
        Catch ex As Exception

            MsgBox(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Label5 shows the backup folder only once it exists. Clicking it then opens that folder.
    ''' </summary>
    Private Sub TabPage2_Enter(sender As Object, e As EventArgs) Handles TabPage2.Enter
        If My.Computer.FileSystem.DirectoryExists(minecraftBackup) Then
            Label5.Text = minecraftBackup
        End If
    End Sub

    Private Sub Label5_Click(sender As Object, e As EventArgs) Handles Label5.Click
        If My.Computer.FileSystem.DirectoryExists(minecraftBackup) Then
            System.Diagnostics.Process.Start(minecraftBackup)
        End If
    End Sub

    ''' <summary>
    ''' Runs off the UI thread. The downloaded text is passed through ReportProgress so that
    ''' ProgressChanged, not DoWork, writes it to Label4. A failed download raises inside DoWork and
    ''' is not caught here.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Dim client As New Net.WebClient
        Dim versionInfo As String = client.DownloadString(aboutdownload)
        Me.BackgroundWorker1.ReportProgress(100, versionInfo)
        Me.BackgroundWorker1.CancelAsync()
    End Sub

    Private Sub BackgroundWorker1_ProgressChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged
        ' UserState carries the string from DoWork, and 100 is only a placeholder percentage.
        Label4.Text = e.UserState
    End Sub

    ''' <summary>
    ''' Restricts selection to .zip files, starts in the backup folder and puts the chosen path in
    ''' TextBox1 for Button2.
    ''' </summary>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        Dim OpenFileDialog As New OpenFileDialog
        OpenFileDialog.InitialDirectory = "C:\Minecraft_Backup\"
        OpenFileDialog.Filter = "Zip Files|*.zip"
        OpenFileDialog.FilterIndex = 1
        OpenFileDialog.RestoreDirectory = True
        If OpenFileDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            TextBox1.Text = OpenFileDialog.FileName
        End If
    End Sub

    ''' <summary>
    ''' Warns only when the box is checked. The deletion itself happens later in InstallMod.
    ''' </summary>
    Private Sub emptymodschck_CheckedChanged(sender As Object, e As EventArgs) Handles emptymodschck.CheckedChanged
        If emptymodschck.Checked = True Then
            MsgBox("Checking this box will delete all files in the mods folder!", MsgBoxStyle.Exclamation)
        End If
    End Sub
    ''' <summary>
    ''' As with the mods box, checking this only warns, and InstallMod later clears and recreates
    ''' the config folder.
    ''' </summary>
    Private Sub emptyconfigchck_CheckedChanged(sender As Object, e As EventArgs) Handles emptyconfigchck.CheckedChanged
        If emptyconfigchck.Checked = True Then
            MsgBox("Checking this box will delete all files in the config folder!", MsgBoxStyle.Exclamation)
        End If
    End Sub
End Class

'The program's jobs, through Form1 as the program joins it, with a .minecraft folder in a temporary
'ApplicationData (XDG_CONFIG_HOME under Mono) and the stand-in download server behind the proxy setting.
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' Every file and folder the tests make lies under this random temporary folder, so Dispose can
    ''' remove it all at once and tests never share state.
    ''' </summary>
    Private ReadOnly root As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    ''' <summary>
    ''' The config folder is the one XDG_CONFIG_HOME points at (set in the constructor), so the
    ''' program's ApplicationData lookup resolves to this .minecraft folder.
    ''' </summary>
    Private ReadOnly minecraft As String = IO.Path.Combine(root, "config", ".minecraft")
    Private ReadOnly jar As String = IO.Path.Combine(minecraft, "bin", "minecraft.jar")
    ''' <summary>
    ''' The server serves root/server, so a file here is reached by any URL whose path is
    ''' /mods/&lt;name&gt;, whatever host the URL names.
    ''' </summary>
    Private ReadOnly serverMods As String = IO.Path.Combine(root, "server", "mods")
    Private ReadOnly work As String = IO.Path.Combine(root, "work")
    ''' <summary>
    ''' Captured at construction, before the constructor changes the current directory, so Dispose
    ''' can put it back.
    ''' </summary>
    Private ReadOnly oldDirectory As String = Environment.CurrentDirectory
    Private ReadOnly server As Net.Sockets.TcpListener

    Public Sub New()
        ' The jar gets a manifest entry next to its class; the install test expects only a.class
        ' and b.class afterwards, so the manifest must be gone.
        Zip(IO.Path.Combine(root, "jar"), jar, "a.class", "META-INF/MANIFEST.MF")
        IO.Directory.CreateDirectory(IO.Path.Combine(minecraft, "resources"))
        ' Each entry's text is its own name, so the install test can tell from a file's text which
        ' entry it came from. class/ goes into the jar, mods/ and resources/ into those folders,
        ' and minecraft/ into the game folder itself.
        Zip(IO.Path.Combine(root, "mod"), IO.Path.Combine(serverMods, "OptiFineHD_B.zip"), "class/b.class", "mods/m.txt", "resources/r.txt", "minecraft/options.txt")
        ' LoadShowsTheModVersionInfo expects this text in Label4.
        IO.File.WriteAllText(IO.Path.Combine(serverMods, "OptiFineHD_B.txt"), "Version B")
        ' The current directory becomes work, so the backup folder the program names relative to a
        ' "C:" path resolves under work; the backup tests look here.
        IO.Directory.CreateDirectory(IO.Path.Combine(work, "C:", "Minecraft_Backup"))
        Environment.CurrentDirectory = work
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", IO.Path.Combine(root, "config"))
        ' Port 0 lets the system choose a free port, which is read back from LocalEndpoint on the
        ' next line.
        server = DownloadServer.Start(IO.Path.Combine(root, "server"), 0)
        ' Every WebRequest goes through this proxy. The server takes only the path of the full URL
        ' a proxy request names, so the program's downloads are answered from root/server.
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:" & CType(server.LocalEndpoint, Net.IPEndPoint).Port)
        ' Installs a Windows Forms context on the test thread. Callbacks posted to it then run
        ' whenever this thread pumps messages, as WaitFor and open modal boxes do.
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the listener makes its blocked AcceptTcpClient throw SocketException, which
        ' ends the accept thread.
        server.Stop()
        Environment.CurrentDirectory = oldDirectory
        'rm, as Mono's own delete maps the backslashes in the names that the program made here.
        Process.Start("rm", "-rf " & root).WaitForExit()
    End Sub

    <Fact>
    Public Sub StartOpensTheWindowWithMinecraftJarAndClosesWithout()
        ' The leftover file in backups/temp must be gone after a normal start and close.
        Dim leftover As String = IO.Path.Combine(minecraft, "bin", "backups", "temp", "minecraft.jar")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(leftover))
        IO.File.WriteAllText(leftover, "")
        Dim tabs As String() = Nothing
        Using answers As New MsgBoxAnswers()
            ' False means RunProgram's timer closed the window, so it was shown; the tab titles
            ' are read while it is open.
            Assert.False(RunProgram(Sub(form) tabs = Find(Of TabControl)(form, "Restore").TabPages.Cast(Of TabPage)().Select(Function(page) page.Text).ToArray()))
            Assert.Empty(answers.Shown)
        End Using
        Assert.Equal({"Install", "Restore", "Options"}, tabs)
        Assert.False(IO.File.Exists(leftover))

        ' Without the jar the program must show exactly one box and end by itself, so RunProgram
        ' returns True.
        IO.File.Delete(jar)
        Using answers As New MsgBoxAnswers()
            Assert.True(RunProgram(Nothing))
            Assert.StartsWith("Your minecraft.jar file could not be found.", answers.Shown.Single())
        End Using
    End Sub

    <Fact>
    Public Sub LoadShowsTheModVersionInfo()
        Using form As Form1 = Start()
            Dim label4 As Label = Find(Of Label)(form, "Label4")
            ' Label4 starts with this text and changes once the version file has been fetched;
            ' WaitFor pumps messages for up to 10 seconds.
            WaitFor(Function() label4.Text <> "Checking Version Info...")
            Assert.Equal("Version B", label4.Text)
        End Using
    End Sub

    <Fact>
    Public Sub InstallModPutsTheModIntoMinecraftJarAndFolder()
        ' The first box, the backup question, gets No; every later box is answered OK.
        Using form As Form1 = Start(), answers As New MsgBoxAnswers(DialogResult.No)
            Click(form, "Button1")
            Assert.Equal({"Backup Minecraft before installing mod?", "OptiFine HD_B Mod Installed"}, answers.Shown)
        End Using
        ' The working directory must hold a byte-for-byte copy of the zip library the tests
        ' themselves load.
        Assert.Equal(IO.File.ReadAllBytes(GetType(FastZip).Assembly.Location), IO.File.ReadAllBytes(IO.Path.Combine(work, "ICSharpCode.SharpZipLib.dll")))
        Assert.Equal({"a.class", "b.class"}, Entries(jar).OrderBy(Function(name) name))
        Assert.Equal("mods/m.txt", IO.File.ReadAllText(IO.Path.Combine(minecraft, "mods", "m.txt")))
        Assert.Equal("resources/r.txt", IO.File.ReadAllText(IO.Path.Combine(minecraft, "resources", "r.txt")))
        Assert.Equal("minecraft/options.txt", IO.File.ReadAllText(IO.Path.Combine(minecraft, "options.txt")))
        Dim temp As String = IO.Path.Combine(minecraft, "bin", "backups", "temp")
        ' After install, only the downloaded zip in mod_temp remains under temp; the unpacked
        ' files are cleaned up.
        Assert.Equal({IO.Path.Combine(temp, "mod_temp", "OptiFineHD_B.zip")}, IO.Directory.GetFiles(temp, "*", IO.SearchOption.AllDirectories))
        Assert.Equal({IO.Path.Combine(temp, "mod_temp")}, IO.Directory.GetDirectories(temp))
    End Sub

    <Fact>
    Public Sub FailedDownloadInstallsNothing()
        ' With the zip gone the server answers 404, and the WebException's message is the box text
        ' expected below.
        IO.File.Delete(IO.Path.Combine(serverMods, "OptiFineHD_B.zip"))
        Dim jarBefore As Byte() = IO.File.ReadAllBytes(jar)
        Using form As Form1 = Start(), answers As New MsgBoxAnswers(DialogResult.No)
            Click(form, "Button1")
            Assert.Equal({"Backup Minecraft before installing mod?", "The remote server returned an error: (404) Not Found."}, answers.Shown)
            Assert.Equal("", Find(Of Label)(form, "Label2").Text)
        End Using
        Assert.Equal(jarBefore, IO.File.ReadAllBytes(jar))
        ' No .txt file anywhere under the game folder shows that none of the mod's files were
        ' placed.
        Assert.Empty(IO.Directory.GetFiles(minecraft, "*.txt", IO.SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub InstallWithBackupZipsMinecraftFolderFirst()
        Dim jarBefore As Byte() = IO.File.ReadAllBytes(jar)
        Using form As Form1 = Start(), answers As New MsgBoxAnswers(DialogResult.Yes)
            Click(form, "Button1")
            ' Four boxes appear in all; the third (index 2) is the backup notice checked next.
            Assert.Equal(4, answers.Shown.Count)
            Assert.Equal("A backup of your Minecraft has been created." & vbCrLf & vbCrLf & "It can be found by going to C:\Minecraft_Backup", answers.Shown(2))
        End Using
        Dim backup As String = IO.Directory.GetFiles(IO.Path.Combine(work, "C:", "Minecraft_Backup")).Single()
        ' The name is digit groups of 2, 2 and 4, then @ and 3 or 4 digits, then the mod name in
        ' parentheses.
        Assert.Matches("^\d\d-\d\d-\d{4}@\d{3,4} \(Before Installing OptiFine HD_B\)\.zip$", IO.Path.GetFileName(backup))
        ' The backup is taken before the mod is installed, so the mod's file is absent, and its
        ' jar matches the bytes read before the install.
        Assert.DoesNotContain("mods/m.txt", Entries(backup))
        Using zip As New ZipFile(backup), copy As New IO.MemoryStream()
            zip.GetInputStream(zip.GetEntry("bin/minecraft.jar")).CopyTo(copy)
            Assert.Equal(jarBefore, copy.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub EmptyFolderOptionsWarnAndEmptyModsAndConfigOnInstall()
        Dim oldMod As String = IO.Path.Combine(minecraft, "mods", "old.txt")
        Dim oldConfig As String = IO.Path.Combine(minecraft, "config", "old.cfg")
        For Each file As String In {oldMod, oldConfig}
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(file))
            IO.File.WriteAllText(file, "")
        Next
        ' Two OKs answer the warnings raised by the two checkboxes; No answers the backup
        ' question.
        Using form As Form1 = Start(), answers As New MsgBoxAnswers(DialogResult.OK, DialogResult.OK, DialogResult.No)
            ' Setting Checked raises its warning box right away; MsgBoxAnswers closes it while it
            ' is modal.
            Find(Of CheckBox)(form, "emptymodschck").Checked = True
            Find(Of CheckBox)(form, "emptyconfigchck").Checked = True
            Assert.Equal({"Checking this box will delete all files in the mods folder!", "Checking this box will delete all files in the config folder!"}, answers.Shown)
            Click(form, "Button1")
        End Using
        Assert.False(IO.File.Exists(oldMod))
        Assert.False(IO.File.Exists(oldConfig))
        ' The config folder is emptied but kept.
        Assert.True(IO.Directory.Exists(IO.Path.GetDirectoryName(oldConfig)))
        ' The mods folder is emptied before the mod's files go in, so m.txt survives.
        Assert.True(IO.File.Exists(IO.Path.Combine(minecraft, "mods", "m.txt")))
    End Sub

    <Fact>
    Public Sub RestoreAsksThenNeedsABackupThenUnpacksIt()
        Dim backup As String = IO.Path.Combine(root, "backup.zip")
        Zip(IO.Path.Combine(root, "backup"), backup, "options.txt", "mods/saved.txt")
        Dim newMod As String = IO.Path.Combine(minecraft, "mods", "new.txt")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(newMod))
        IO.File.WriteAllText(newMod, "")
        Using form As Form1 = Start()
            ' Index 1 is the Restore tab, from the tab order asserted in the first test.
            Find(Of TabControl)(form, "Restore").SelectedIndex = 1
            Dim textBox1 As TextBox = Find(Of TextBox)(form, "TextBox1")
            textBox1.Text = backup
            Using answers As New MsgBoxAnswers(DialogResult.No)
                Click(form, "Button2")
                Assert.Equal({"Are you sure you wish to restore to earlier backup?", "Restore Aborted."}, answers.Shown)
            End Using
            Assert.True(IO.File.Exists(newMod))

            ' With Yes but no path, the last box is the select-a-backup message, and the files
            ' stay untouched.
            textBox1.Text = ""
            Using answers As New MsgBoxAnswers(DialogResult.Yes)
                Click(form, "Button2")
                Assert.Equal("Please select a backup before trying to restore.", answers.Shown.Last())
            End Using
            Assert.True(IO.File.Exists(newMod))
            Assert.False(IO.File.Exists(IO.Path.Combine(minecraft, "options.txt")))

            textBox1.Text = backup
            Using answers As New MsgBoxAnswers(DialogResult.Yes)
                Click(form, "Button2")
                Assert.Equal("Your backup has been restored.", answers.Shown.Last())
            End Using
            Assert.Equal("", textBox1.Text)
        End Using
        ' Restoring removes files that are not in the backup, so new.txt is gone.
        Assert.False(IO.File.Exists(newMod))
        Assert.Equal("options.txt", IO.File.ReadAllText(IO.Path.Combine(minecraft, "options.txt")))
        Assert.Equal("mods/saved.txt", IO.File.ReadAllText(IO.Path.Combine(minecraft, "mods", "saved.txt")))
    End Sub

    <Fact>
    Public Sub RestoreTabShowsTheBackupFolderWhenItExists()
        Using form As Form1 = Start()
            Dim tabs As TabControl = Find(Of TabControl)(form, "Restore")
            Dim label5 As Label = Find(Of Label)(form, "Label5")
            tabs.SelectedIndex = 1
            Assert.Equal("Backup is created before a mod is installed.", label5.Text)
            tabs.SelectedIndex = 0
            ' Makes a link whose name holds a literal backslash, pointing at the folder made in
            ' the constructor. Going back to tab 1 then finds it and shows the path.
            Process.Start(New ProcessStartInfo("ln", "-s C:/Minecraft_Backup ""C:\Minecraft_Backup""") With {.UseShellExecute = False}).WaitForExit()
            tabs.SelectedIndex = 1
            Assert.Equal("C:\Minecraft_Backup", label5.Text)
        End Using
    End Sub

    'Starts the program as it starts itself (My.Application). Once its window is shown, hands it to
    'whileShown, when given, and closes it; a window still open after 10 seconds is closed too.
    'Returns whether the program ended by itself.
    Private Function RunProgram(whileShown As Action(Of Form1)) As Boolean
        ' Set by the timer handler, which RunProgram's closure shares.
        Dim closedHere As Boolean = False
        Dim deadline As Date = Now.AddSeconds(10)
        ' A Windows Forms timer ticks on this thread while the program's own message loop runs
        ' inside EntryPoint.Invoke.
        Using timer As New Timer With {.Interval = 20}
            AddHandler timer.Tick, Sub()
                                       ' ToList copies OpenForms because Close changes it. Only
                                       ' visible windows count, so a form not yet shown is
                                       ' skipped.
                                       For Each form As Form1 In Application.OpenForms.OfType(Of Form1)().Where(Function(open) open.Visible).ToList()
                                           ' With no whileShown, a window is left open until the
                                           ' deadline, so a program that should end by itself but
                                           ' stays open fails its assertion.
                                           If whileShown IsNot Nothing OrElse Now > deadline Then
                                               whileShown?.Invoke(form)
                                               closedHere = True
                                               form.Close()
                                           End If
                                       Next
                                   End Sub
            timer.Start()
            ' Blocks until the program's message loop ends.
            GetType(Form1).Assembly.EntryPoint.Invoke(Nothing, {New String() {}})
        End Using
        Return Not closedHere
    End Function

    ''' <summary>
    ''' Shows a Form1 directly, without My.Application, so its Load runs and the test drives it on
    ''' this thread.
    ''' </summary>
    Private Function Start() As Form1
        Dim form As New Form1
        form.Show()
        Return form
    End Function

    Private Shared Function Find(Of T As Control)(form As Form, name As String) As T
        ' Searches nested controls too; Single throws when no control or several share the name.
        Return CType(form.Controls.Find(name, True).Single(), T)
    End Function

    Private Shared Sub Click(form As Form, name As String)
        ' PerformClick runs the button's Click handler before returning, modal boxes included.
        Find(Of Button)(form, name).PerformClick()
    End Sub

    Private Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim deadline As Date = Now.AddSeconds(10)
        ' Returns quietly at the deadline and leaves the failure to the assertion that follows.
        Do Until condition() OrElse Now > deadline
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    'Writes each named file under folder, its text its name, and zips the folder to zipFile.
    Private Shared Sub Zip(folder As String, zipFile As String, ParamArray names As String())
        For Each name As String In names
            Dim file As String = IO.Path.Combine(folder, name)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(file))
            IO.File.WriteAllText(file, name)
        Next
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(zipFile))
        Dim fastZip As New FastZip
        ' Recursive with an empty filter, so entries are named relative to folder, e.g.
        ' "mods/saved.txt".
        fastZip.CreateZip(zipFile, folder, True, "")
    End Sub

    Private Shared Function Entries(zipFile As String) As List(Of String)
        Using zip As New ZipFile(zipFile)
            ' Directory entries are skipped; names keep the forward slashes stored in the zip.
            Return zip.Cast(Of ZipEntry)().Where(Function(entry) entry.IsFile).Select(Function(entry) entry.Name).ToList()
        End Using
    End Function

    'Answers the program's MsgBox boxes as they open, in turn with the given results and then OK,
    'and keeps their texts: a timer that ticks while a box is open sets the box's DialogResult.
    Private Class MsgBoxAnswers
        Implements IDisposable

        Public ReadOnly Shown As New List(Of String)
        ''' <summary>
        ''' Results queued in the order boxes are expected to open.
        ''' </summary>
        Private ReadOnly results As Queue(Of DialogResult)
        Private WithEvents timer As New Timer With {.Interval = 20}

        Public Sub New(ParamArray results As DialogResult())
            Me.results = New Queue(Of DialogResult)(results)
            timer.Start()
        End Sub

        Private Sub Answer(sender As Object, e As EventArgs) Handles timer.Tick
            For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
                ' Only boxes still without a result are taken, so a box that has not yet closed
                ' between ticks is not recorded twice.
                If box.GetType().Name = "MessageBoxForm" AndAlso box.DialogResult = DialogResult.None Then
                    ' The box text is read from the box form's non-public msgbox_text field.
                    Shown.Add(CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)))
                    ' Setting DialogResult on a modal form closes it and makes MsgBox return that
                    ' value.
                    box.DialogResult = If(results.Count > 0, results.Dequeue(), DialogResult.OK)
                End If
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Stops the answering, so boxes opened after disposal stay open until something else
            ' answers them.
            timer.Dispose()
        End Sub
    End Class
End Class

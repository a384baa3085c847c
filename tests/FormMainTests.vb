' Drives FormMain as the program joins it: the form is shown, its buttons are clicked, and every
' message box is answered by a timer on the test's thread, as a user would.
Public Class FormMainTests
    Implements IDisposable

    ''' <summary>
    ''' The add-in key the form checks and the installer writes; each add-in is a subkey named after
    ''' its .vsto file without the extension.
    ''' </summary>
    Private Const AddinsKey As String = "Software\Microsoft\Office\PowerPoint\Addins\"
    Private Const RuntimeKey As String = "SOFTWARE\Microsoft\VSTO Runtime Setup\v4R"
    ''' <summary>
    ''' A rooted path written with forward slashes; the failure-message test expects the form to
    ''' show it with backslashes.
    ''' </summary>
    Private Const InstallerPath As String = "/Microsoft Shared/VSTO/10.0/VSTOInstaller.exe"
    ''' <summary>
    ''' Copies of setup.exe and both .vsto manifests go here, beside the program, where the form
    ''' looks for them.
    ''' </summary>
    Private Shared ReadOnly VstoDir As String = Path.Combine(Application.StartupPath, "vsto")

    ' The texts of the message boxes answered so far, and the buttons still to click.
    Private ReadOnly shown As New List(Of String)
    ''' <summary>
    ''' Click fills this before the button is pressed and Answer drains it, so its count tells Click
    ''' when every expected box has been handled.
    ''' </summary>
    Private ReadOnly answers As New Queue(Of String)
    ''' <summary>
    ''' A Windows Forms timer ticks on the thread that pumps messages, so Answer runs inside a modal
    ''' box's loop on the test thread and can touch the box without tripping the cross-thread check.
    ''' </summary>
    Private WithEvents answerer As New Timer With {.Interval = 100}

    ''' <summary>
    ''' xUnit makes a new instance for each test, so the registry trees and copied files are reset
    ''' before every test; passing False ignores trees that are absent.
    ''' </summary>
    Sub New()
        ' As under a debugger on Windows: the form may only be touched from its own thread.
        Control.CheckForIllegalCrossThreadCalls = True
        Registry.CurrentUser.DeleteSubKeyTree("Software\Microsoft", False)
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Microsoft", False)
        Dim here As String = AppDomain.CurrentDomain.BaseDirectory
        Directory.CreateDirectory(VstoDir)
        ' Overwrite is True so files that an earlier test deleted or replaced are restored.
        For Each f In {"setup.exe", "PPtFigureAssist.vsto", "PPtFigureAssist_en.vsto"}
            File.Copy(Path.Combine(here, f), Path.Combine(VstoDir, f), True)
        Next
        ' The installer is put at the fixed path the form expects, creating its folder under the
        ' file system root first.
        Directory.CreateDirectory(Path.GetDirectoryName(InstallerPath))
        File.Copy(Path.Combine(here, "VSTOInstaller.exe"), InstallerPath, True)
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        answerer.Dispose()
        ' Resets the UI culture so a culture set while a form ran does not carry into the next
        ' test.
        Threading.Thread.CurrentThread.CurrentUICulture = Globalization.CultureInfo.InvariantCulture
        ' ToList copies the collection first, because disposing a form removes it from OpenForms
        ' during the loop.
        For Each f In Application.OpenForms.OfType(Of FormMain).ToList()
            f.Dispose()
        Next
    End Sub

    Private Shared Function OpenForm(Optional enVersion As Boolean = False) As FormMain
        Dim form As New FormMain()
        ' Sets the private enVersion field through reflection before Show, so the edition is
        ' chosen before the form is displayed.
        GetType(FormMain).GetField("enVersion", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(form, enVersion)
        form.Show()
        Return form
    End Function

    Private Shared Function Msg(name As String) As String
        ' Reads texts from the program's own resources for the current UI culture, so the
        ' assertions follow the resource strings rather than copies of them.
        Return New Resources.ResourceManager("PPtFigureAssist_Setup.PfaString", GetType(FormMain).Assembly).GetString(name)
    End Function

    Private Shared Function Btn(form As FormMain, name As String) As Button
        ' Finds the button by name among the form's direct controls only.
        Return CType(form.Controls(name), Button)
    End Function

    ''' <summary>Clicks a button of the form, answers the message boxes that follow with the
    ''' given buttons, and waits until all are answered and the form is back or closed.</summary>
    Private Sub Click(form As FormMain, name As String, ParamArray buttons() As String)
        ' Answers are queued before the click because the first box can open modally inside
        ' PerformClick, and only the timer can close it.
        Array.ForEach(buttons, AddressOf answers.Enqueue)
        answerer.Start()
        Btn(form, name).PerformClick()
        Dim deadline As Date = Date.Now.AddSeconds(30)
        ' Waits while answers remain or the form is hidden but not yet disposed; the 30-second
        ' deadline stops a stuck box from hanging the run, and the assertion below then fails.
        Do While (answers.Count > 0 OrElse Not (form.IsDisposed OrElse form.Visible)) AndAlso Date.Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        answerer.Stop()
        ' Fails when fewer boxes opened than answers were given.
        Assert.Empty(answers)
    End Sub

    Private Sub Answer() Handles answerer.Tick
        ' Every open form other than FormMain is treated as a message box; the list is copied
        ' because clicking a button closes its box.
        For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) Not TypeOf f Is FormMain).ToList()
            ' Stops once the queue is empty, leaving any further box open for a later tick.
            If answers.Count = 0 Then Return
            ' The box's text is read from its private msgbox_text field and recorded in the order
            ' the boxes were answered.
            shown.Add(CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)))
            Dim text As String = answers.Dequeue()
            ' Picks the button by its caption, so each answer must match a caption exactly; First
            ' throws if none does.
            box.Controls.OfType(Of Button).First(Function(b) b.Text = text).PerformClick()
        Next
    End Sub

    <Fact>
    Public Sub StartEnablesInstallOrUninstallByTheAddinKey()
        ' The constructor has removed every add-in key, so only Install is enabled.
        Dim form = OpenForm()
        Assert.True(Btn(form, "btnInstall").Enabled)
        Assert.False(Btn(form, "btnUninstall").Enabled)
        Assert.NotNull(form.BackgroundImage)

        ' Only the key's presence counts; it holds no values.
        Registry.CurrentUser.CreateSubKey(AddinsKey & "PPtFigureAssist").Close()
        form = OpenForm()
        Assert.False(Btn(form, "btnInstall").Enabled)
        Assert.True(Btn(form, "btnUninstall").Enabled)
    End Sub

    <Fact>
    Public Sub EnglishEditionShowsEnglishTexts()
        Dim form = OpenForm(True)
        Assert.Equal("Install", Btn(form, "btnInstall").Text)
        Assert.Equal("Uninstall", Btn(form, "btnUninstall").Text)
        Assert.Equal("Home page", Btn(form, "btnHomePage").Text)
        Assert.True(Btn(form, "btnInstall").Enabled)
    End Sub

    <Fact>
    Public Sub InstallWritesTrustEntryRegistersAddinAndCloses()
        ' The runtime key's presence alone passes the runtime check, so no prompt appears and the
        ' single OK dismisses the success box.
        Registry.LocalMachine.CreateSubKey(RuntimeKey).Close()
        Dim form = OpenForm()
        Click(form, "btnInstall", "OK")

        Using trust = Registry.CurrentUser.OpenSubKey("Software\Microsoft\VSTO\Security\Inclusion\44c6265c-29e7-45fb-93c7-d3e0216be2f1")
            Assert.EndsWith("/vsto/PPtFigureAssist.vsto", CStr(trust.GetValue("Url")))
            Assert.StartsWith("<RSAKeyValue><Modulus>uUhK2SA11HZC", CStr(trust.GetValue("PublicKey")))
        End Using
        Assert.NotNull(Registry.CurrentUser.OpenSubKey(AddinsKey & "PPtFigureAssist"))
        Assert.Equal({Msg("msgVstoAddinInstallSuccess")}, shown)
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub MissingRuntimeIsInstalledOnOkOnly()
        Dim form = OpenForm()
        ' Without the runtime key the prompt comes first; Cancel leaves the runtime uninstalled
        ' and the form open.
        Click(form, "btnInstall", "Cancel")
        Assert.Null(Registry.LocalMachine.OpenSubKey(RuntimeKey))
        Assert.True(form.Visible)

        File.Delete(Path.Combine(VstoDir, "setup.exe"))
        ' The first OK accepts the prompt and the second dismisses the failure box that names the
        ' missing setup.exe.
        Click(form, "btnInstall", "OK", "OK")
        Assert.Equal(Msg("msgVstoInstallFail") & vbCrLf & Application.StartupPath & "\vsto\setup.exe", shown.Last())
        Assert.True(form.Visible)

        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "setup.exe"), Path.Combine(VstoDir, "setup.exe"))
        Click(form, "btnInstall", "OK", "OK")
        Assert.NotNull(Registry.LocalMachine.OpenSubKey(RuntimeKey))
        ' Only the first line of each text is compared, which drops any appended path: prompt
        ' cancelled, prompt then failure, prompt then completion.
        Assert.Equal({Msg("msgVstoInstallPrompt"), Msg("msgVstoInstallPrompt"), Msg("msgVstoInstallFail"), Msg("msgVstoInstallPrompt"), Msg("msgVstoInstallComplete")}, shown.Select(Function(t) t.Split(ChrW(13))(0)))
        Assert.True(form.Visible)
        Assert.True(Btn(form, "btnInstall").Enabled)
    End Sub

    <Fact>
    Public Sub UninstallRemovesTheAddinOnlyWhenConfirmed()
        Registry.LocalMachine.CreateSubKey(RuntimeKey).Close()
        Registry.CurrentUser.CreateSubKey(AddinsKey & "PPtFigureAssist").Close()
        Dim form = OpenForm()
        ' Cancel at the confirmation leaves the add-in key in place.
        Click(form, "btnUninstall", "Cancel")
        Assert.NotNull(Registry.CurrentUser.OpenSubKey(AddinsKey & "PPtFigureAssist"))
        Assert.True(form.Visible)

        Click(form, "btnUninstall", "OK", "OK")
        ' Mono keeps the keys that this process opened, so the key that the installer's process
        ' removed is looked for where Mono stores it.
        Dim store As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "/.mono/registry/CurrentUser/"
        ' Mono keeps each key as a directory with a lower-cased name, so the removed key is
        ' checked for as a missing directory.
        Assert.False(Directory.Exists(store & (AddinsKey & "PPtFigureAssist").ToLowerInvariant().Replace("\", "/")))
        Assert.Equal({Msg("msgVstoAddinUninstallConfirm"), Msg("msgVstoAddinUninstallConfirm"), Msg("msgVstoAddinUninstallSuccess")}, shown)
        Assert.True(form.IsDisposed)
    End Sub

    <Theory>
    <InlineData("btnInstall", "msgVstoAddinInstallFail")>
    <InlineData("btnUninstall", "msgVstoAddinUninstallFail")>
    Public Sub MissingInstallerOrVstoFileShowsItsPathAndComesBack(button As String, failure As String)
        Registry.LocalMachine.CreateSubKey(RuntimeKey).Close()
        ' Install shows no confirmation, while Uninstall needs one OK before the failure box.
        Dim confirm As String() = {}
        If button = "btnUninstall" Then
            Registry.CurrentUser.CreateSubKey(AddinsKey & "PPtFigureAssist").Close()
            confirm = {"OK"}
        End If
        Dim form = OpenForm()

        File.Delete(InstallerPath)
        ' The last OK dismisses the failure box.
        Click(form, button, confirm.Concat({"OK"}).ToArray())
        ' The message ends with the installer path in backslashes, although InstallerPath is
        ' written with forward slashes.
        Assert.Equal(Msg(failure & "InstallerPathNotExisted") & vbCrLf & "\Microsoft Shared\VSTO\10.0\VSTOInstaller.exe", shown.Last())
        Assert.True(form.Visible)
        Assert.True(Btn(form, button).Enabled)

        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VSTOInstaller.exe"), InstallerPath)
        File.Delete(Path.Combine(VstoDir, "PPtFigureAssist.vsto"))
        Click(form, button, confirm.Concat({"OK"}).ToArray())
        Assert.Equal(Msg(failure & "VstoPathNotExisted") & vbCrLf & Application.StartupPath & "\vsto\PPtFigureAssist.vsto", shown.Last())
        Assert.True(form.Visible)
        Assert.True(Btn(form, button).Enabled)

        ' The installer fails on a manifest it can't read: its exit code is shown, not success.
        File.WriteAllText(Path.Combine(VstoDir, "PPtFigureAssist.vsto"), "not a manifest")
        Click(form, button, confirm.Concat({"OK"}).ToArray())
        ' The installer's exit code, 1 for an unreadable manifest, is appended on a new line after
        ' the failure text.
        Assert.Equal(Msg(failure) & vbCrLf & "1", shown.Last())
        Assert.True(form.Visible)
        Assert.True(Btn(form, button).Enabled)
    End Sub
End Class

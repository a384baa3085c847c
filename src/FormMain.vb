' Runs a small setup window that installs or removes one add-in by starting the VSTO installer on
' a manifest kept in the program's own vsto folder, in a Chinese or English edition chosen by
' enVersion. Load takes a named mutex, picks the language, resolves the paths and enables one of
' two buttons from the add-in's registry key. Each button hides the form, checks that the runtime,
' the installer and the manifest are present, then starts the installer without waiting. Its
' Exited handler later closes the form on success, or shows it again with refreshed buttons. Any
' early stop also shows the form again.
Imports Microsoft.Win32

Public Class FormMain
    Private enVersion As Boolean = False
    Private appMutex As Threading.Mutex
    Private curDir As String
    Private vstoInstallerPath As String
    Private vstoPath As String

    Private Sub UninstallVstoAddin(ByVal vstoInstallerPath As String)
        Dim vstoInstaller As New Process()
        vstoInstaller.StartInfo.FileName = vstoInstallerPath
        ' The manifest path is quoted so that a folder with spaces stays one argument. Only the
        ' first switch differs from InstallVstoAddin.
        vstoInstaller.StartInfo.Arguments = "/u """ & vstoPath & """ /s"
        ' Do not specify the working directory, else, installation will failed.
        vstoInstaller.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        ' I AM NOT SURE that it is correct to use the followings.
        ' To make sure that we can catch the ending event
        vstoInstaller.EnableRaisingEvents = True
        ' The handler runs on the form's thread.
        vstoInstaller.SynchronizingObject = Me
        ' The form stays hidden until this handler fires. It shows the message and closes the main
        ' form, which ends the application, or shows the form again when the installer failed.
        AddHandler vstoInstaller.Exited, AddressOf Process4UninstallVsto_Exited
        ' Start returns at once, so the click handler ends while the installer still runs, and the
        ' form stays hidden.
        vstoInstaller.Start()
    End Sub

    Private Sub InstallVstoAddin(ByVal vstoInstallerPath As String)
        Dim vstoInstaller As New Process()
        vstoInstaller.StartInfo.FileName = vstoInstallerPath
        ' Same command line as UninstallVstoAddin except for the install switch. With the form as
        ' SynchronizingObject, Process4InstallVsto_Exited can touch controls directly.
        vstoInstaller.StartInfo.Arguments = "/i """ & vstoPath & """ /s"
        ' Do not specify the working directory, else, installation will failed.
        vstoInstaller.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        ' I AM NOT SURE that it is correct to use the followings.
        ' To make sure that we can catch the ending event
        vstoInstaller.EnableRaisingEvents = True
        vstoInstaller.SynchronizingObject = Me
        AddHandler vstoInstaller.Exited, AddressOf Process4InstallVsto_Exited
        vstoInstaller.Start()
    End Sub

    ''' <summary>
    ''' Creates or opens each level down to this edition's entry under the per-user VSTO
    ''' Security\Inclusion key. It stores the manifest location and its public key there for the
    ''' VSTO runtime to read. curDir must already be set by InitVars. The _en variant differs only
    ''' in the entry name, the file name and the key.
    ''' </summary>
    Private Sub AddRegistryKey4VSI_ch()
        Dim CUsk As RegistryKey
        Dim s1 As RegistryKey, s2 As RegistryKey, s3 As RegistryKey, s4 As RegistryKey, s5 As RegistryKey, s6 As RegistryKey
        CUsk = Registry.CurrentUser
        s1 = CUsk.CreateSubKey("Software")
        s2 = s1.CreateSubKey("Microsoft")
        s3 = s2.CreateSubKey("VSTO")
        s4 = s3.CreateSubKey("Security")
        s5 = s4.CreateSubKey("Inclusion")
        s6 = s5.CreateSubKey("44c6265c-29e7-45fb-93c7-d3e0216be2f1")
        s6.SetValue("Url", "file:///" + curDir.Replace("\", "/") + "/vsto/PPtFigureAssist.vsto", RegistryValueKind.String)
        s6.SetValue("PublicKey", "<RSAKeyValue><Modulus>uUhK2SA11HZC9gTDtCixrsidkP0usAI6NNFf9CIFWs65mASIkL9f1xGZjQXteka7uhJgbuql6T9UcWpcbK7LT5ypu8TKtOQy1zMyzYJeSgaDmBQPs8y2TEY+k7aFKBhv/OuAxCkijhb+yWiZ07pSqM+SBADFyGQCWcTG7kBgCDE=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>", RegistryValueKind.String)
        ' Closes the keys from the deepest entry back up to Software. The root key from
        ' Registry.CurrentUser is not closed.
        For Each s In {s6, s5, s4, s3, s2, s1}
            s.Close()
        Next
    End Sub

    Private Sub AddRegistryKey4VSI_en()
        Dim CUsk As RegistryKey
        Dim s1 As RegistryKey, s2 As RegistryKey, s3 As RegistryKey, s4 As RegistryKey, s5 As RegistryKey, s6 As RegistryKey
        CUsk = Registry.CurrentUser
        s1 = CUsk.CreateSubKey("Software")
        s2 = s1.CreateSubKey("Microsoft")
        s3 = s2.CreateSubKey("VSTO")
        s4 = s3.CreateSubKey("Security")
        s5 = s4.CreateSubKey("Inclusion")
        s6 = s5.CreateSubKey("5dea499d-f357-4eba-be39-1cc0d88f5448")
        s6.SetValue("Url", "file:///" + curDir.Replace("\", "/") + "/vsto/PPtFigureAssist_en.vsto", RegistryValueKind.String)
        s6.SetValue("PublicKey", "<RSAKeyValue><Modulus>zh0TWtBlu+PEazGZTC170eqQt0wf3YxvNQZ7R+Qcr5d0dUEGABIu9wB7Bbs4PC2WPpbPN/OGNHMM1HDIR9ks6GN9cadFqmPBcn1vh8NW3IdcMz0Fru6jf+YOqSGWKm2C5Z1p5+6ukfceGdutmHcpUsr4aCLlFXqKnM/y3mwp7+E=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>", RegistryValueKind.String)
        For Each s In {s6, s5, s4, s3, s2, s1}
            s.Close()
        Next
    End Sub

    ''' <summary>
    ''' File.Exists gives False rather than throwing for a missing, empty or Nothing path.
    ''' </summary>
    Private Function CheckFileExistence(ByVal fPath As String)
        If System.IO.File.Exists(fPath) Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function InstallVstoRuntimeViaSetupExe() As Boolean
        Dim setup As New Process()
        ' Runs the bundled setup.exe from the program folder, found through curDir.
        setup.StartInfo.FileName = curDir + "\vsto\setup.exe"
        ' A missing setup.exe, or elevation that the user declines, is told and ends the run here.
        Try
            setup.Start()
        Catch ex As System.ComponentModel.Win32Exception
            Me.Activate()
            MessageBox.Show(My.Resources.PfaString.msgVstoInstallFail & ControlChars.CrLf & setup.StartInfo.FileName, My.Resources.PfaString.msgInfo, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Return False
        End Try
        ' Blocks the UI thread until setup ends. Its exit code is not read, so True only means
        ' that setup started and finished.
        setup.WaitForExit()
        Return True
    End Function

    Private Function CheckRegistry4VSTOruntime32Bit() As Boolean
        ' VSTO 4.0 run time
        Dim tKey4VSTO As Microsoft.Win32.RegistryKey
        Try
            ' For 32 bit computer
            tKey4VSTO = Registry.LocalMachine.OpenSubKey("SOFTWARE").OpenSubKey("Microsoft").OpenSubKey("VSTO Runtime Setup").OpenSubKey("v4R")
        Catch ex As Exception
            Return False
        End Try
        If IsNothing(tKey4VSTO) Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Function CheckRegistry4VSTOruntime64Bit() As Boolean
        ' VSTO 4.0 run time
        Dim tKey4VSTO As Microsoft.Win32.RegistryKey
        Try
            ' For 64 bit computer
            tKey4VSTO = Registry.LocalMachine.OpenSubKey("SOFTWARE").OpenSubKey("WOW6432Node").OpenSubKey("Microsoft").OpenSubKey("VSTO Runtime Setup").OpenSubKey("v4R")
        Catch ex As Exception
            Return False
        End Try
        If IsNothing(tKey4VSTO) Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Function CheckRegistry4PPtAddinPFA() As Boolean
        Dim strRegPath As String
        If enVersion Then
            strRegPath = "PPtFigureAssist_en"
        Else
            strRegPath = "PPtFigureAssist"
        End If
        ' Check PFA existence
        Dim tKey4PPtAddinPFA As Microsoft.Win32.RegistryKey
        Try
            ' The add-in counts as installed exactly when its key under the per-user Addins key
            ' exists. Each edition checks its own name.
            tKey4PPtAddinPFA = Registry.CurrentUser.OpenSubKey("Software").OpenSubKey("Microsoft").OpenSubKey("Office").OpenSubKey("PowerPoint").OpenSubKey("Addins").OpenSubKey(strRegPath)
        Catch ex As Exception
            Return False
        End Try
        If IsNothing(tKey4PPtAddinPFA) Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub InitCtrls()
        ' Install/Uninstall PFA
        If CheckRegistry4PPtAddinPFA() Then
            btnInstall.Enabled = False
            btnUninstall.Enabled = True
        Else
            btnInstall.Enabled = True
            btnUninstall.Enabled = False
        End If
    End Sub

    Private Sub UpdateCtrls()
        ' Re-reads the registry after a step that may have changed it, e.g. an installer that
        ' failed partway.
        InitCtrls()
    End Sub

    Private Sub InitVars()
        ' StartupPath is the folder of the running executable, so the vsto folder and setup.exe
        ' must sit beside it.
        curDir = Application.StartupPath

        ' Intitialize pathes
        vstoInstallerPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles) & "\Microsoft Shared\VSTO\10.0\VSTOInstaller.exe"

        If enVersion Then
            vstoPath = curDir & "\vsto\PPtFigureAssist_en.vsto"
        Else
            vstoPath = curDir & "\vsto\PPtFigureAssist.vsto"
        End If
    End Sub

    Private Sub CreateAppMutex()
        Dim appName As String
        If enVersion Then
            appName = "PPtFigureAssist_en"
        Else
            appName = "PPtFigureAssist"
        End If

        ' The mutex name depends on the edition, so the Chinese and English setups can run side by
        ' side, but two copies of the same edition cannot.
        appMutex = New Threading.Mutex(False, appName)
        ' A zero timeout tests ownership without blocking. If another instance owns the mutex, End
        ' stops this process at once, before the form is shown.
        If Not appMutex.WaitOne(0, False) Then
            MessageBox.Show(My.Resources.PfaString.msgMutex, My.Resources.PfaString.msgNote, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            End
        End If
    End Sub

    Private Sub FormMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If enVersion Then
            ' The culture is set before CreateAppMutex so that its message, too, comes from the
            ' English resources.
            Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("en-US")
        End If

        ' Create app mutex, to make sure only one setup instance being executed
        CreateAppMutex()

        If enVersion Then
            ' Updating Ctrls array would not result in re-initializing the ctrls encluded in it, so, here, we clear the element in the Ctrls firstly, and then, reinitialize the Ctrls
            Me.Controls.Clear()
            InitializeComponent()
            ' Update background image
            Me.BackgroundImage = My.Resources.Resources.bg_header_en
        Else
            ' Update background image
            Me.BackgroundImage = My.Resources.Resources.bg_header
        End If

        Me.Icon = My.Resources.Resources.pfa_icon
        Me.CenterToScreen()

        ' InitVars must run before any button handler, since they all rely on vstoInstallerPath,
        ' vstoPath and curDir.
        InitVars()

        InitCtrls()
    End Sub

    Private Sub btnHomePage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHomePage.Click
        If enVersion Then
            ' Process.Start with a URL opens it in the user's default browser.
            Process.Start("http://www.pfa-home.example/index_en")
        Else
            Process.Start("http://www.pfa-home.example/")
        End If
    End Sub

    ' Process.Exited event handler
    Private Sub Process4InstallVsto_Exited(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' ExitCode is read before Dispose, since the Process object cannot report it afterwards.
        Dim exitCode As Integer = CType(sender, Process).ExitCode
        CType(sender, Process).Dispose()
        ' Activate brings the app forward so the message box is not hidden behind the installer's
        ' former focus.
        Me.Activate()
        If exitCode <> 0 Then
            MessageBox.Show(My.Resources.PfaString.msgVstoAddinInstallFail & ControlChars.CrLf & exitCode, My.Resources.PfaString.msgInfo, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Me.Show()
            UpdateCtrls()
            Exit Sub
        End If
        MessageBox.Show(My.Resources.PfaString.msgVstoAddinInstallSuccess, My.Resources.PfaString.msgInfo, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        ' Closing the main form ends the application. The failure branch above instead returns to
        ' the form with refreshed buttons.
        Me.Close()
    End Sub

    ' Process.Exited event handler
    Private Sub Process4UninstallVsto_Exited(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim exitCode As Integer = CType(sender, Process).ExitCode
        CType(sender, Process).Dispose()
        ' Mirrors Process4InstallVsto_Exited. A non-zero code is shown and the form comes back.
        ' Zero closes the form.
        Me.Activate()
        If exitCode <> 0 Then
            MessageBox.Show(My.Resources.PfaString.msgVstoAddinUninstallFail & ControlChars.CrLf & exitCode, My.Resources.PfaString.msgInfo, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Me.Show()
            UpdateCtrls()
            Exit Sub
        End If
        MessageBox.Show(My.Resources.PfaString.msgVstoAddinUninstallSuccess, My.Resources.PfaString.msgInfo, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        Me.Close()
    End Sub

    Private Sub btnInstall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInstall.Click
        ' The form stays hidden through every check. Each early exit below must call Me.Show and
        ' UpdateCtrls, or the app is left with no visible window.
        Me.Hide()

        ' Check runtime
        If CheckRegistry4VSTOruntime64Bit() OrElse CheckRegistry4VSTOruntime32Bit() Then
            'Continue with checking PPt Addin installation
        Else
            If DialogResult.OK = MessageBox.Show(My.Resources.PfaString.msgVstoInstallPrompt, My.Resources.PfaString.msgInfo, MessageBoxButtons.OKCancel, MessageBoxIcon.Asterisk) Then
                If InstallVstoRuntimeViaSetupExe() Then
                    Me.Activate()
                    MessageBox.Show(My.Resources.PfaString.msgVstoInstallComplete, My.Resources.PfaString.msgInfo, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                End If
            End If

            Me.Show()
            UpdateCtrls()
            Exit Sub
        End If

        ' VSTO runtime is OK
        If Not CheckFileExistence(vstoInstallerPath) Then
            Me.Activate()
            MessageBox.Show(My.Resources.PfaString.msgVstoAddinInstallFailInstallerPathNotExisted & ControlChars.CrLf & vstoInstallerPath, My.Resources.PfaString.msgInfo, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Me.Show()
            UpdateCtrls()
            Exit Sub
        End If

        If Not CheckFileExistence(vstoPath) Then
            Me.Activate()
            MessageBox.Show(My.Resources.PfaString.msgVstoAddinInstallFailVstoPathNotExisted & ControlChars.CrLf & vstoPath, My.Resources.PfaString.msgInfo, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Me.Show()
            UpdateCtrls()
            Exit Sub
        End If

        ' The inclusion entry is written before the installer starts, so it is already present
        ' when the installer reads the manifest.
        If enVersion Then
            AddRegistryKey4VSI_en()
        Else
            AddRegistryKey4VSI_ch()
        End If

        ' From here the form stays hidden until Process4InstallVsto_Exited runs.
        InstallVstoAddin(vstoInstallerPath)
    End Sub

    Private Sub btnUninstall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUninstall.Click
        Me.Hide()

        ' Check runtime
        If CheckRegistry4VSTOruntime64Bit() OrElse CheckRegistry4VSTOruntime32Bit() Then
            'Continue with checking PPt Addin installation
        Else
            If DialogResult.OK = MessageBox.Show(My.Resources.PfaString.msgVstoInstallPrompt, My.Resources.PfaString.msgInfo, MessageBoxButtons.OKCancel, MessageBoxIcon.Asterisk) Then
                If InstallVstoRuntimeViaSetupExe() Then
                    Me.Activate()
                    MessageBox.Show(My.Resources.PfaString.msgVstoInstallComplete, My.Resources.PfaString.msgInfo, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                End If
            End If

            Me.Show()
            UpdateCtrls()
            Exit Sub
        End If

        ' VSTO runtime is OK
        If MessageBox.Show(My.Resources.PfaString.msgVstoAddinUninstallConfirm, My.Resources.PfaString.msgPrompt, MessageBoxButtons.OKCancel, MessageBoxIcon.Asterisk) <> DialogResult.OK Then
            Me.Show()
            UpdateCtrls()
            Exit Sub
        End If

        If Not CheckFileExistence(vstoInstallerPath) Then
            Me.Activate()
            MessageBox.Show(My.Resources.PfaString.msgVstoAddinUninstallFailInstallerPathNotExisted & ControlChars.CrLf & vstoInstallerPath, My.Resources.PfaString.msgInfo, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Me.Show()
            UpdateCtrls()
            Exit Sub
        End If

        If Not CheckFileExistence(vstoPath) Then
            Me.Activate()
            MessageBox.Show(My.Resources.PfaString.msgVstoAddinUninstallFailVstoPathNotExisted & ControlChars.CrLf & vstoPath, My.Resources.PfaString.msgInfo, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Me.Show()
            UpdateCtrls()
            Exit Sub
        End If

        ' No inclusion entry is written for uninstall. The form stays hidden until
        ' Process4UninstallVsto_Exited runs.
        UninstallVstoAddin(vstoInstallerPath)
    End Sub
End Class

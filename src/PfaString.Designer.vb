' Strongly typed access to the resources of PfaString.resx.
Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module PfaString

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("PPtFigureAssist_Setup.PfaString", GetType(PfaString).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property msgMutex() As String
            Get
                Return ResourceManager.GetString("msgMutex")
            End Get
        End Property

        Friend ReadOnly Property msgNote() As String
            Get
                Return ResourceManager.GetString("msgNote")
            End Get
        End Property

        Friend ReadOnly Property msgInfo() As String
            Get
                Return ResourceManager.GetString("msgInfo")
            End Get
        End Property

        Friend ReadOnly Property msgPrompt() As String
            Get
                Return ResourceManager.GetString("msgPrompt")
            End Get
        End Property

        Friend ReadOnly Property msgVstoInstallPrompt() As String
            Get
                Return ResourceManager.GetString("msgVstoInstallPrompt")
            End Get
        End Property

        Friend ReadOnly Property msgVstoInstallComplete() As String
            Get
                Return ResourceManager.GetString("msgVstoInstallComplete")
            End Get
        End Property

        Friend ReadOnly Property msgVstoAddinInstallSuccess() As String
            Get
                Return ResourceManager.GetString("msgVstoAddinInstallSuccess")
            End Get
        End Property

        Friend ReadOnly Property msgVstoAddinUninstallSuccess() As String
            Get
                Return ResourceManager.GetString("msgVstoAddinUninstallSuccess")
            End Get
        End Property

        Friend ReadOnly Property msgVstoAddinUninstallConfirm() As String
            Get
                Return ResourceManager.GetString("msgVstoAddinUninstallConfirm")
            End Get
        End Property

        Friend ReadOnly Property msgVstoAddinInstallFailInstallerPathNotExisted() As String
            Get
                Return ResourceManager.GetString("msgVstoAddinInstallFailInstallerPathNotExisted")
            End Get
        End Property

        Friend ReadOnly Property msgVstoAddinInstallFailVstoPathNotExisted() As String
            Get
                Return ResourceManager.GetString("msgVstoAddinInstallFailVstoPathNotExisted")
            End Get
        End Property

        Friend ReadOnly Property msgVstoAddinUninstallFailInstallerPathNotExisted() As String
            Get
                Return ResourceManager.GetString("msgVstoAddinUninstallFailInstallerPathNotExisted")
            End Get
        End Property

        Friend ReadOnly Property msgVstoAddinUninstallFailVstoPathNotExisted() As String
            Get
                Return ResourceManager.GetString("msgVstoAddinUninstallFailVstoPathNotExisted")
            End Get
        End Property

        Friend ReadOnly Property msgVstoInstallFail() As String
            Get
                Return ResourceManager.GetString("msgVstoInstallFail")
            End Get
        End Property

        Friend ReadOnly Property msgVstoAddinInstallFail() As String
            Get
                Return ResourceManager.GetString("msgVstoAddinInstallFail")
            End Get
        End Property

        Friend ReadOnly Property msgVstoAddinUninstallFail() As String
            Get
                Return ResourceManager.GetString("msgVstoAddinUninstallFail")
            End Get
        End Property
    End Module
End Namespace

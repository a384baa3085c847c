' Strongly typed access to the resources of Resources.resx.
Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("PPtFigureAssist_Setup.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property bg_header() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("bg_header"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bg_header_en() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("bg_header_en"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property home_16x16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("home_16x16"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property pfa_icon() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("pfa_icon"), System.Drawing.Icon)
            End Get
        End Property
    End Module
End Namespace

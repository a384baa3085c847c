<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormMain))
        Me.btnInstall = New System.Windows.Forms.Button()
        Me.btnUninstall = New System.Windows.Forms.Button()
        Me.btnHomePage = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'btnInstall
        '
        resources.ApplyResources(Me.btnInstall, "btnInstall")
        Me.btnInstall.Name = "btnInstall"
        Me.btnInstall.UseVisualStyleBackColor = True
        '
        'btnUninstall
        '
        resources.ApplyResources(Me.btnUninstall, "btnUninstall")
        Me.btnUninstall.Name = "btnUninstall"
        Me.btnUninstall.UseVisualStyleBackColor = True
        '
        'btnHomePage
        '
        resources.ApplyResources(Me.btnHomePage, "btnHomePage")
        Me.btnHomePage.Image = My.Resources.Resources.home_16x16
        Me.btnHomePage.Name = "btnHomePage"
        Me.btnHomePage.UseVisualStyleBackColor = True
        '
        'FormMain
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.btnHomePage)
        Me.Controls.Add(Me.btnUninstall)
        Me.Controls.Add(Me.btnInstall)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "FormMain"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnInstall As System.Windows.Forms.Button
    Friend WithEvents btnUninstall As System.Windows.Forms.Button
    Friend WithEvents btnHomePage As System.Windows.Forms.Button

End Class

' Stand-in for Microsoft's VSTO installer (VSTOInstaller.exe), a host program that can't be had
' here. It does the registry work the setup program reads afterwards:
'   /i "<path of the .vsto file>" /s  registers the add-in for PowerPoint under HKCU,
'   /u "<path of the .vsto file>" /s  removes that registration.

Module VSTOInstaller
    Private Const AddinsKey As String = "Software\Microsoft\Office\PowerPoint\Addins\"

    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 OrElse (args(0) <> "/i" AndAlso args(0) <> "/u") Then
            Console.Error.WriteLine("usage: VSTOInstaller.exe /i|/u <vsto file> /s")
            Return 1
        End If
        ' The setup program joins paths with backslashes.
        Dim vstoPath As String = System.IO.Path.GetFullPath(args(1).Replace("\", "/"))
        Dim addinName As String = System.IO.Path.GetFileNameWithoutExtension(vstoPath)

        ' Both read the manifest: one that isn't XML ends the run with a nonzero exit code.
        Dim manifest = XDocument.Load(vstoPath).Root
        If args(0) = "/u" Then
            Registry.CurrentUser.DeleteSubKeyTree(AddinsKey & addinName, False)
            Return 0
        End If

        Using addin As RegistryKey = Registry.CurrentUser.CreateSubKey(AddinsKey & addinName)
            addin.SetValue("Manifest", New Uri(vstoPath).AbsoluteUri, RegistryValueKind.String)
            addin.SetValue("LoadBehavior", 3, RegistryValueKind.DWord)
            addin.SetValue("FriendlyName", CStr(manifest.Attribute("friendlyName")), RegistryValueKind.String)
        End Using
        Return 0
    End Function
End Module

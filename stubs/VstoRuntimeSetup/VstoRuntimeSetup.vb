' Stand-in for the VSTO runtime's setup.exe, a host program that can't be had here. It records the
' runtime as installed in the key that the setup program checks.

Module VstoRuntimeSetup
    Function Main() As Integer
        Using runtime As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\VSTO Runtime Setup\v4R")
            runtime.SetValue("Version", "10.0", RegistryValueKind.String)
        End Using
        Return 0
    End Function
End Module

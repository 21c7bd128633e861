Partial Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    ''' <summary>
    ''' Writes a DordeZo value under the machine-wide Run key, which needs write access to HKLM.
    ''' OnAfterUninstall removes it.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'Cet appel est requis par le concepteur.
        InitializeComponent()

        'Ajoutez le code d'initialisation après l'appel à InitializeComponent
        Dim lreg As Microsoft.Win32.RegistryKey

        lreg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
        ' Creates the Run key when it does not exist.
        If lreg Is Nothing Then lreg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion", True).CreateSubKey("Run")
        lreg.SetValue("DordeZo", GetType(ProjectInstaller).Assembly.Location)
        lreg.Flush()
        lreg.Close()

    End Sub

    Protected Overrides Sub OnAfterUninstall(ByVal savedState As System.Collections.IDictionary)
        MyBase.OnAfterUninstall(savedState)
        Dim lreg As Microsoft.Win32.RegistryKey

        lreg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
        If lreg Is Nothing Then lreg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion", True).CreateSubKey("Run")
        ' False: no error if the value is already gone.
        lreg.DeleteValue("DordeZo", False)
        lreg.Flush()
        lreg.Close()
    End Sub
End Class

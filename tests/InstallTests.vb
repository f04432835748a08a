''' <summary>
''' Finds the one type in Service1's assembly marked RunInstaller(True), as installutil would,
''' creates it, and checks that its process and service installers register RSWatcher to run as
''' LocalSystem and start automatically.
''' </summary>
Public Class InstallTests
    <Fact>
    Public Sub InstallerFoundByInstallutilInstallsRSWatcherAsLocalSystemStartedAutomatically()
        ' installutil runs each installer type that carries RunInstaller(True).
        Dim installerType = GetType(Service1).Assembly.GetTypes().Single(
            Function(t) t.GetCustomAttributes(GetType(ComponentModel.RunInstallerAttribute), False).
                Cast(Of ComponentModel.RunInstallerAttribute)().Any(Function(a) a.RunInstaller))
        Dim installers = CType(Activator.CreateInstance(installerType), Configuration.Install.Installer).Installers
        ' Single fails if the installer holds none or more than one installer of each kind.
        Dim process = installers.OfType(Of ServiceProcessInstaller)().Single()
        Dim service = installers.OfType(Of ServiceInstaller)().Single()
        Assert.Equal(ServiceAccount.LocalSystem, process.Account)
        Assert.Equal("RSWatcher", service.ServiceName)
        Assert.Equal(ServiceStartMode.Automatic, service.StartType)
    End Sub
End Class

Imports System.IO
Imports Xunit

''' <summary>The settings, as MPSHelper.Init has CEnv read them.</summary>
Public Class SettingsTests

    <Fact>
    Sub TheDatabaseCheckTakesABlankDBaseAsNone()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(NewFolder(), "registry"))
        Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\ELNEVIO\ExchangeCompress\1.0", "DBase", "")
        goDebug = New CDebug

        ' The program's folder holds no database.
        Assert.False(New CEnv().IsDatabaseOK)
    End Sub

End Class

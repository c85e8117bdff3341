Imports System.IO
Imports GoogleCalendar_ServiceMonitor

Public Class ConfigFileTests
    ' ConfigFile on an INI file, through the kernel32 stand-in next to the assembly.
    <Fact>
    Public Sub ReadsWritesRemovesSavesAndDeletes()
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim ini As New ConfigFile(Path.Combine(folder, "hw2000.ini"))

        Assert.True(ini.WriteValue("SQLServer", "Server", "127.0.0.1"))
        Assert.True(ini.WriteValue("SQLServer", "Port", "3306"))
        Assert.True(ini.WriteValue("System", "Datenpfad", "D:\Daten\"))
        ' Writing an existing key replaces its value, so Port reads back 3307, not 3306.
        Assert.True(ini.WriteValue("SQLServer", "Port", "3307"))
        ' Section and key names are matched without regard to case, so "sqlserver" and "SERVER"
        ' find the Server key.
        Assert.Equal("127.0.0.1", ini.ReadValue("sqlserver", "SERVER"))
        Assert.Equal("3307", ini.ReadValue("SQLServer", "Port"))
        Assert.Equal("D:\Daten\", ini.ReadValue("System", "Datenpfad"))
        Assert.Equal("fehlt", ini.ReadValue("SQLServer", "User", "fehlt"))
        Assert.Equal("127", ini.ReadValue("SQLServer", "Server", "", 4))

        Assert.True(ini.RemoveKey("SQLServer", "Port"))
        ' A removed key reads as DefaultValue "", not Nothing; ReadValue gives Nothing only once
        ' the file itself is gone.
        Assert.Equal("", ini.ReadValue("SQLServer", "Port"))
        Assert.Equal("127.0.0.1", ini.ReadValue("SQLServer", "Server"))
        Assert.True(ini.RemoveSection("SQLServer"))
        Assert.Equal("", ini.ReadValue("SQLServer", "Server"))
        Assert.Equal("D:\Daten\", ini.ReadValue("System", "Datenpfad"))

        Dim copy = Path.Combine(folder, "kopie.ini")
        ' Without JustCopy, Save moves Path to the copy, so the later Delete removes kopie.ini
        ' while hw2000.ini stays.
        Assert.True(ini.Save(copy))
        Assert.Equal(copy, ini.Path)
        Assert.Equal("D:\Daten\", ini.ReadValue("System", "Datenpfad"))
        Assert.True(ini.Delete())
        Assert.False(File.Exists(copy))
        Assert.Null(ini.ReadValue("System", "Datenpfad"))
        Assert.True(File.Exists(Path.Combine(folder, "hw2000.ini")))
    End Sub
End Class

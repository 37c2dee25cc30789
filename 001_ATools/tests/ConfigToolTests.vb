Imports System.IO
Imports Xunit

''' <summary>
''' Each test gets a fresh object, so every test has its own temporary folder holding an empty
''' Program.exe and its .config file, and Dispose deletes that folder afterwards.
''' </summary>
Public Class ConfigToolTests
    Implements IDisposable

    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly exe As String = Path.Combine(folder, "Program.exe")
    ''' <summary>
    ''' Field initializers run before the constructor body, so this ConfigTool is built before the
    ''' folder and the files below exist.
    ''' </summary>
    Private ReadOnly conf As New ConfigTool(exe)

    Public Sub New()
        Directory.CreateDirectory(folder)
        File.WriteAllText(exe, "")
        ' The settings file is the executable's path plus ".config" and starts with a single
        ' appSettings key, DBString, set to a.accdb.
        File.WriteAllText(exe & ".config",
            "<?xml version=""1.0"" encoding=""utf-8""?><configuration><appSettings><add key=""DBString"" value=""a.accdb"" /></appSettings></configuration>")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub StoreSettingSavesTheKeyToTheFile()
        Assert.Equal("a.accdb", conf.getSetting("DBString"))
        Assert.True(conf.storeSetting("DBString", "/data/b.accdb"))
        ' A second ConfigTool on the same path reads the new value, which shows that storeSetting
        ' wrote it to the file.
        Assert.Equal("/data/b.accdb", New ConfigTool(exe).getSetting("DBString"))
        Assert.Contains("/data/b.accdb", File.ReadAllText(exe & ".config"))
    End Sub

    <Fact>
    Public Sub AMissingKeyGivesNothingAndIsNotStored()
        Assert.Null(conf.getSetting("Missing"))
        ' storeSetting returns False for a key that is not already in appSettings, and the next
        ' line checks that the key was not added.
        Assert.False(conf.storeSetting("Missing", "x"))
        Assert.DoesNotContain("Missing", File.ReadAllText(exe & ".config"))
    End Sub
End Class

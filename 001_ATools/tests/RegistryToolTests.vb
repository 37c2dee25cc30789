Imports System.Reflection
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Runs on Mono's own registry, under a suite name of its own that is removed afterwards.
''' </summary>
Public Class RegistryToolTests
    Implements IDisposable

    Private Const RunKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Run"
    Private ReadOnly suite As String = "AToolsTest" & Guid.NewGuid().ToString("N")
    ' The Run entry's name: the program's assembly, or the library's where there is no entry assembly.
    Private ReadOnly entryName As String = If(Assembly.GetEntryAssembly(), GetType(RegistryTool).Assembly).GetName().Name
    Private ReadOnly tool As New RegistryTool(suite)
    Private ReadOnly messages As New List(Of String)

    Public Sub New()
        ' Windows always has the Run key; Mono's registry does not until it is created.
        Registry.CurrentUser.CreateSubKey(RunKey).Close()
        AddHandler tool.Message, Sub(sender, args) messages.Add(args.Message)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Using run As RegistryKey = Registry.CurrentUser.OpenSubKey(RunKey, True)
            run.DeleteValue(entryName, False)
        End Using
        Registry.CurrentUser.DeleteSubKeyTree("Software\" & suite, False)
    End Sub

    Private Function runValue() As Object
        Using run As RegistryKey = Registry.CurrentUser.OpenSubKey(RunKey)
            Return run.GetValue(entryName)
        End Using
    End Function

    Private Function shortcut() As String
        Return """" & Environment.GetFolderPath(Environment.SpecialFolder.Programs) & "\" & suite & "\" & suite & ".appref-ms"""
    End Function

    <Fact>
    Public Sub StartupStateAddsAndRemovesTheRunEntry()
        tool.StartupState = True
        Assert.True(tool.StartupState)
        Assert.Equal(shortcut(), runValue())

        tool.StartupState = False
        Assert.False(tool.StartupState)
        Assert.Null(runValue())

        ' Removing an entry that is not there is reported as an error.
        tool.StartupState = False
        Assert.Equal("Προστέθηκε στο registry", messages(0))
        Assert.Equal("Αφαιρέθηκε απο το registry", messages(1))
        Assert.StartsWith("Σφάλμα διαγραφής registry: ", messages(2))
    End Sub

    <Fact>
    Public Sub ReCheckRewritesOnlyAValueThatDiffers()
        Using run As RegistryKey = Registry.CurrentUser.OpenSubKey(RunKey, True)
            run.SetValue(entryName, "old")
        End Using
        tool.reCheck()
        Assert.Equal(shortcut(), runValue())
        tool.reCheck()
        Assert.Equal({"Το registry ενημερώθηκε"}, messages)
    End Sub

    <Fact>
    Public Sub AddKeyCreatesTheSuiteKeyOnFirstUse()
        Assert.True(tool.addKey("printer", "Desk"))
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\" & suite)
            Assert.Equal("Desk", key.GetValue("printer"))
        End Using
        Assert.Equal({"Προσθήκη εφαρμογής registry ολοκληρώθηκε."}, messages)
    End Sub

    <Fact>
    Public Sub AddSoftwareSubKeyWithNoSuiteReturnsFalse()
        Assert.False(New RegistryTool("").addSoftwareSubKey())
    End Sub
End Class

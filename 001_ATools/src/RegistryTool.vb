' Keeps two kinds of current-user registry data for the suite named in the constructor: a Run
' entry, named after the assembly, that starts the suite's Start Menu shortcut at logon, and a
' Software subkey of name-value pairs. StartupState reads the Run entry on every get and adds or
' deletes it on set. reCheck rewrites the entry when its path is out of date. Each registry method
' opens its own key and closes it in Finally, and catches its own failures.
Imports Microsoft.VisualBasic
Imports System
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Environment
Imports Microsoft.Win32
Imports System.IO

Public Class RegistryTool
    Implements IMessagingObject
    Implements System.ComponentModel.INotifyPropertyChanged

    ' blocks for messages and events
    Public Event Message(sender As Object, args As MessageEventArgs) Implements IMessagingObject.Message
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Names both the Software subkey and the shortcut folder and file built by getPath.
    ''' </summary>
    Private theSuite As String
    ' define properties
    Public Property StartupState As Boolean
        Get
            ' Not cached: each read opens the Run key, so changes made outside this class show up.
            Return checkStartupState()
        End Get
        Set(value As Boolean)
            If value = True Then
                setStartupState()
            Else
                deleteStartupState()
            End If
            ' Raised whether or not the registry write succeeded, so listeners must re-read the
            ' getter to learn the real state.
            OnPropertyChanged(New System.ComponentModel.PropertyChangedEventArgs("StartupState"))
        End Set
    End Property
    ' constructor
    Public Sub New(suiteName As String)
        theSuite = suiteName
    End Sub
    Public Sub reCheck()
        Dim theKey As RegistryKey = Nothing
        Try
            theKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
            ' Also true when the entry is absent, so this call can create it; if the Run key
            ' cannot be opened, the exception lands in the Catch.
            If theKey.GetValue(My.Application.Info.AssemblyName) <> getPath() Then ' we have to update startup setting
                theKey.SetValue(My.Application.Info.AssemblyName, getPath())
                OnMessage("Το registry ενημερώθηκε")
            End If
        Catch ex As Exception
            OnMessage("Σφάλμα κατά την ενημέρωση του registry")
        Finally
            If Not IsNothing(theKey) Then theKey.Close()
        End Try
    End Sub
    Private Function checkStartupState() As Boolean
        Dim theKey As RegistryKey = Nothing
        Dim result As Boolean = False
        Try
            theKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
            ' The value itself is not checked, so an entry holding an old path still counts as
            ' enabled.
            If theKey.GetValue(My.Application.Info.AssemblyName) Is Nothing Then
                result = False 'Key doesn't exist; object is null
            Else
                result = True 'Key exists
            End If
        Catch ex As Exception
            ' Any failure reads as not enabled and, unlike the other methods, sends no message.
            result = False
        Finally
            If Not IsNothing(theKey) Then theKey.Close()
        End Try
        Return result
    End Function
    Private Sub setStartupState()
        Dim theKey As RegistryKey = Nothing
        Try
            theKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
            theKey.SetValue(My.Application.Info.AssemblyName, getPath())
            OnMessage("Προστέθηκε στο registry")
        Catch ex As Exception
            OnMessage("Σφάλμα πρόσθεσης στο registry: " & ex.Message)
        Finally
            If Not IsNothing(theKey) Then theKey.Close()
        End Try
    End Sub
    Private Sub deleteStartupState()
        Dim theKey As RegistryKey = Nothing
        Try
            theKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
            ' DeleteValue throws when the entry is absent, so disabling twice reports an error.
            theKey.DeleteValue(My.Application.Info.AssemblyName)
            OnMessage("Αφαιρέθηκε απο το registry")
        Catch ex As Exception
            OnMessage("Σφάλμα διαγραφής registry: " & ex.Message)
        Finally
            If Not IsNothing(theKey) Then theKey.Close()
        End Try
    End Sub
    ' the following methods are used to create an application specific registry folder
    Public Function addSoftwareSubKey() As Boolean
        Dim result As Boolean = False
        ' Nothing or an empty suite name skips the registry and returns False with no message.
        If theSuite = "" Then
        Else
            Dim theKey As RegistryKey = Nothing
            Try
                theKey = Registry.CurrentUser.OpenSubKey("Software", True)
                If IsNothing(theKey) Then
                    OnMessage("Αποτυχία φόρτωσης registry Software")
                Else
                    ' CreateSubKey also opens an existing subkey, so repeated calls succeed; the
                    ' key is closed at once since only its existence matters.
                    theKey.CreateSubKey(theSuite)?.Close()
                    OnMessage("Προσθήκη εφαρμογής registry ολοκληρώθηκε.")
                    result = True
                End If
            Catch ex As Exception
                OnMessage("Σφάλμα προσθήκης εφαρμογής registry: " & ex.Message)
            Finally
                If Not IsNothing(theKey) Then theKey.Close()
            End Try
        End If
        Return result
    End Function
    ' add a key-value pair on registry
    Public Function addKey(ByVal keyName As String, ByVal keyValue As String) As Boolean
        Dim result As Boolean = False
        Dim theKey As RegistryKey = Nothing
        Try
            theKey = Registry.CurrentUser.OpenSubKey("Software" & "\" & theSuite, True)
            If IsNothing(theKey) Then
                ' The return value is ignored; whether the second open succeeds decides the
                ' outcome.
                addSoftwareSubKey()
                theKey = Registry.CurrentUser.OpenSubKey("Software" & "\" & theSuite, True)
            End If
            If Not IsNothing(theKey) Then
                theKey.SetValue(keyName, keyValue)
                result = True
            Else
                OnMessage("Αποτυχία προσθήκης registry.")
            End If
        Catch ex As Exception
            OnMessage("Σφάλμα προσθήκης registry: " + ex.Message)
        Finally
            If Not IsNothing(theKey) Then theKey.Close()
        End Try
        Return result
    End Function
    ' create the path for the application
    Private Function getPath() As String
        ' Quoted so spaces don't split the Run command; suite Foo gives
        ' "<Programs>\Foo\Foo.appref-ms", Programs being the user's Start Menu programs folder.
        Return """" & System.Environment.GetFolderPath(System.Environment.SpecialFolder.Programs) & "\" & theSuite & "\" & theSuite & ".appref-ms" & """"
    End Function
    ' messaging function
    Public Sub OnMessage(theMessage As String) Implements IMessagingObject.OnMessage
        RaiseEvent Message(Me, New MessageEventArgs(theMessage))
    End Sub
    ' what happens when a property changes
    Protected Overridable Sub OnPropertyChanged(e As System.ComponentModel.PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, e)
    End Sub
End Class

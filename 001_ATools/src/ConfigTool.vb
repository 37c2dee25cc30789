' Reads and writes appSettings entries in the configuration of the executable named at
' construction. Each call reopens that configuration, so the two methods share nothing but the
' path. Failures are printed to the console instead of being thrown.
Imports System.Configuration

Public Class ConfigTool

    ' it contains the filename we're working with.
    Private filename As String

    Public Sub New(fname As String)
        filename = fname
    End Sub

    Public Function getSetting(key As String) As String
        getSetting = Nothing
        Try
            Dim configFile As Configuration = ConfigurationManager.
                                              OpenExeConfiguration(filename)
            Dim settings As AppSettingsSection = configFile.AppSettings
            ' For a missing key, Settings(key) gives Nothing, so reading .Value throws; the error
            ' is caught and Nothing is returned.
            getSetting = settings.Settings(key).Value
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Function

    Public Function storeSetting(key As String, v As String) As Boolean
        storeSetting = True
        Try
            Dim configFile As Configuration = ConfigurationManager.
                                              OpenExeConfiguration(filename)
            Dim settings As AppSettingsSection = configFile.AppSettings

            ' This only updates an existing key. A missing key throws here, so nothing is saved
            ' and False is returned.
            settings.Settings(key).Value = v
            configFile.Save(ConfigurationSaveMode.Full)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            storeSetting = False
        End Try
    End Function

End Class

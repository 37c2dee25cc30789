Imports System.IO

Public Class FileTool
    Protected fileName As String

    Public Sub New(ByVal pathName As String)
        fileName = pathName
    End Sub

    ''' <summary>
    ''' Διαβάζει ένα αρχείο και επιστρέφει το περιεχόμενο του
    ''' </summary>
    Public Function fileToArray() As String()
        ' Returns Nothing, not an empty array, when the file is missing.
        Dim tArr As String() = Nothing
        If File.Exists(fileName) Then
            tArr = File.ReadAllLines(fileName)
        End If
        Return tArr
    End Function

    Public Function getExtention() As String
        Dim thisFile As FileInfo = New FileInfo(Me.fileName)
        Return thisFile.Extension
    End Function

    ''' <summary>
    ''' Προσθέτει μια γραμμή στο αρχείο
    ''' </summary>
    Public Sub appendLine(ByVal line As String)
        ' AppendText creates the file if it is absent. The file is opened and closed on every
        ' call, so it is not held between lines.
        Dim sw As StreamWriter = File.AppendText(fileName)
        sw.WriteLine(line)
        sw.Flush()
        sw.Close()
    End Sub

End Class

''' <summary>
''' Base of a class that works on an Access database file through Access's OLE DB provider.
''' Construction only builds the connection string; no connection is opened.
''' </summary>
Public Class AccessDBLoader
    Protected connectionString As String

    Public Sub New(ByVal path As String)
        connectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & path & ";"
    End Sub

    ''' <summary>
    ''' Turns day/month/year text into an Access date literal, e.g. "25/12/2024" gives
    ''' "#12/25/2024#".
    ''' </summary>
    Protected Function getMSAccessDate(ByVal theDate As String) As String
        Dim parts As String() = theDate.Split("/"c)
        Return "#" & parts(1) & "/" & parts(0) & "/" & parts(2) & "#"
    End Function
End Class

Imports Xunit

''' <summary>
''' No SQL Server is reachable here, so these tests check the connection strings that are built and
''' the failure messages raised through the Message event.
''' </summary>
Public Class DBLoaderTests
    ''' <summary>
    ''' Reaches prepareConnStr as a subclass does.
    ''' </summary>
    Private Class ConnStrLoader
        Inherits DBLoader

        Public Function prepare() As String
            ' This returns dbConStr only when prepareConnStr reports success, and Nothing
            ' otherwise, so a refused setup can be checked with Assert.Null.
            Return If(prepareConnStr(), dbConStr, Nothing)
        End Function
    End Class

    Private ReadOnly loader As New ConnStrLoader()
    Private ReadOnly messages As New List(Of String)

    Public Sub New()
        AddHandler loader.Message, Sub(sender, args) messages.Add(args.Message)
        loader.DbLocationPT = "127.0.0.1"
        loader.DbNamePT = "Ellania"
        loader.DbUserPT = "user"
        loader.DbPassPT = "pass"
        loader.DbUserBasedSecPT = True
    End Sub

    <Fact>
    Public Sub PrepareConnStrBuildsTheFormTheSettingsCallFor()
        ' An IP address with user-based security gives the TCP form on port 1433, while the named
        ' instance set below gives the Server= form with Timeout=3.
        Assert.Equal("Data Source=127.0.0.1,1433;Network Library=DBMSSOCN;Initial Catalog=Ellania;User ID=user;Password=pass;", loader.prepare())
        loader.DbLocationPT = "SRV\SQLEXPRESS"
        Assert.Equal("Server=SRV\SQLEXPRESS;Database=Ellania;User Id=user;Password=pass;Timeout=3;", loader.prepare())
        loader.DbUserBasedSecPT = False
        ' With integrated security, the location set above does not appear in the string, and
        ' .\SQLEXPRESS is used instead.
        Assert.Equal("Server=.\SQLEXPRESS;Database=Ellania;Integrated Security=True;Timeout=3;", loader.prepare())
        Assert.Empty(messages)
    End Sub

    <Fact>
    Public Sub PrepareConnStrRefusesABlankField()
        ' A password of a single space counts as missing. The two refusals each raise their own
        ' message, in order.
        loader.DbPassPT = " "
        Assert.Null(loader.prepare())
        loader.DbUserBasedSecPT = False
        loader.DbNamePT = ""
        Assert.Null(loader.prepare())
        Assert.Equal({"Σύνδεση απέτυχε: Δεν δώθηκαν όλα τα απαραίτητα στοιχεία σύνδεσης",
                      "Σύνδεση απέτυχε: Δεν δώθηκε όνομα βάσης"}, messages)
    End Sub

    <Fact>
    Public Sub WithoutSqlServerEveryCheckFails()
        ' Three failing calls give only two identical messages, so one of these calls fails
        ' without raising Message.
        Assert.False(loader.testConnection())
        Assert.False(loader.dbExists("Ellania"))
        Assert.Empty(loader.getDatabaseNames())
        Assert.Equal({"Αποτυχία σύνδεσης με SQL Server.", "Αποτυχία σύνδεσης με SQL Server."}, messages)
    End Sub
End Class

' Finds and checks SQL Server databases on the local SQLEXPRESS instance, and builds a connection
' string from connection details kept in the application settings. The Db...PT properties read and
' write those settings directly. Each set saves them at once and raises PropertyChanged so bound
' views refresh. findDBs fills the shared dbNames list that DbAvailableNamesPT, getDatabaseNames
' and dbExists all read, while testConnection only probes the server. prepareConnStr picks a
' template by security mode, stores the result in dbConStr for subclasses, and reports missing
' details through the Message event.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Math
Imports System
Imports Microsoft.Win32
Imports System.Data.SqlClient

Public Class DBLoader
    Implements INotifyPropertyChanged, IMessagingObject
    ''' <summary>
    ''' Used by findDBs and testConnection. It has no Database key, so the login's default database
    ''' is used, and Timeout=3 limits each connect attempt to three seconds.
    ''' </summary>
    Private Const EMPTY_CONNECTION_STRING As String = "Server=.\SQLEXPRESS;Integrated Security=True;Timeout=3;"
    Private Const INTEGRATED_CONNECTION_STRING As String = "Server=.\SQLEXPRESS;Database={1};Integrated Security=True;Timeout=3;"
    Private Const USER_CONNECTION_STRING As String = "Server={0};Database={1};User Id={2};Password={3};Timeout=3;"
    ''' <summary>
    ''' Chosen when the location starts with "1". It fixes port 1433 and the TCP network library.
    ''' </summary>
    Private Const IP_USER_CONNECTION_STRING As String = "Data Source={0},1433;Network Library=DBMSSOCN;Initial Catalog={1};User ID={2};Password={3};"
    ''' <summary>
    ''' findDBs refills this in place, and DbAvailableNamesPT and getDatabaseNames hand out this
    ''' same instance, so callers see later refreshes.
    ''' </summary>
    Private dbNames As New List(Of String)
    Protected conn As SqlConnection
    Protected dbConStr As String = ""

    Property DbLocationPT() As String
        Get
            Return My.Settings.dbLocation
        End Get

        Set(value As String)
            My.Settings.dbLocation = value
            My.Settings.Save()
            OnPropertyChanged(New PropertyChangedEventArgs("DbLocationPT"))
        End Set
    End Property

    Property DbNamePT() As String
        Get
            Return My.Settings.dbName
        End Get

        Set(value As String)
            My.Settings.dbName = value
            My.Settings.Save()
            OnPropertyChanged(New PropertyChangedEventArgs("DbNamePT"))
        End Set
    End Property

    Property DbPassPT() As String
        Get
            Return My.Settings.dbPass
        End Get

        Set(value As String)
            My.Settings.dbPass = value
            My.Settings.Save()
            OnPropertyChanged(New PropertyChangedEventArgs("DbPassPT"))
        End Set
    End Property

    Property DbUserPT() As String
        Get
            Return My.Settings.dbUser
        End Get

        Set(value As String)
            My.Settings.dbUser = value
            My.Settings.Save()
            OnPropertyChanged(New PropertyChangedEventArgs("DbUserPT"))
        End Set
    End Property

    ''' <summary>
    ''' The setter ignores its value, so a two-way binding cannot alter the list.
    ''' </summary>
    Property DbAvailableNamesPT() As Object
        Get
            Return dbNames
        End Get

        Set(ByVal value As Object)
            'DoNothing
        End Set
    End Property

    Property DbUserBasedSecPT() As Boolean
        Get
            Return My.Settings.dbUserBasedSec
        End Get

        Set(ByVal value As Boolean)
            My.Settings.dbUserBasedSec = value
            My.Settings.Save()
            OnPropertyChanged(New PropertyChangedEventArgs("DbUserBasedSecPT"))
        End Set
    End Property

    Sub New()
        ' Upgrade copies user settings from an earlier application version into the current one.
        ' The flag is saved with them, which keeps the copy from repeating.
        If Not My.Settings.isUpgraded Then
            My.Settings.Upgrade()
            My.Settings.isUpgraded = True
            My.Settings.Save()
        End If
    End Sub

    ''' <summary>
    ''' This form skips the settings upgrade, and findDBs and testConnection replace the given
    ''' connection with a new one.
    ''' </summary>
    Public Sub New(ByVal aConn As SqlConnection)
        conn = aConn
    End Sub

    Public Sub findDBs()
        Try
            conn = New SqlConnection()
            conn.ConnectionString = EMPTY_CONNECTION_STRING
            Dim cmd As SqlCommand = conn.CreateCommand()
            ' SQL Server reserves database ids 1 to 4 for its system databases, so only user
            ' databases are listed.
            cmd.CommandText = "select name from sys.databases where database_id > 4;"
            conn.Open()
            Dim dr As SqlDataReader = cmd.ExecuteReader()
            Using (dr)
                ' The list is cleared only after the reader opens, so a failed connection keeps
                ' the previous names.
                dbNames.Clear()
                If dr.HasRows Then
                    Do While dr.Read()
                        dbNames.Add(dr.GetString(0))
                    Loop
                End If
            End Using
            conn.Close()
            OnMessage("Σύνδεση με SQL Server επιτυχής.")
            ' Raised only after a successful read, which replaces the list. On SqlException the
            ' list is left as it was; other exceptions are not caught.
            OnPropertyChanged(New PropertyChangedEventArgs("DbAvailableNamesPT"))
        Catch ex As SqlException
            OnMessage("Αποτυχία σύνδεσης με SQL Server.")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when a connection to the local instance opens. A SqlException yields False
    ''' and a failure message.
    ''' </summary>
    Public Function testConnection() As Boolean
        Dim ret As Boolean = False
        Try
            conn = New SqlConnection
            conn.ConnectionString = EMPTY_CONNECTION_STRING
            conn.Open()
            conn.Close()
            ret = True
            OnMessage("Βρέθηκε SQL Server")
        Catch ex As SqlException
            OnMessage("Αποτυχία σύνδεσης με SQL Server.")
            ret = False
        End Try

        Return ret
    End Function

    Public Function dbExists(ByVal aDbName As String) As Boolean
        ' Each call queries the server anew. If that fails, the check runs against the names from
        ' the last successful read.
        findDBs()
        Dim ret As Boolean = False
        For Each dbName As Object In DbAvailableNamesPT
            If dbName = aDbName Then
                ret = True
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Returns False and leaves dbConStr unchanged when a required detail is blank. With user-based
    ''' security all four settings must be non-blank. Otherwise only the database name is needed,
    ''' and the server is the local SQLEXPRESS instance.
    ''' </summary>
    Protected Function prepareConnStr() As Boolean
        If DbUserBasedSecPT Then
            If DbLocationPT.Trim() <> "" And
                DbNamePT.Trim() <> "" And
                DbUserPT.Trim() <> "" And
                DbPassPT.Trim() <> "" Then

                If DbLocationPT.StartsWith("1") Then
                    dbConStr = IP_USER_CONNECTION_STRING
                Else
                    dbConStr = USER_CONNECTION_STRING
                End If
                ' Placeholders are replaced by plain text substitution. For location "srv\SQL",
                ' database "Stock", user "u" and password "p", the result is
                ' "Server=srv\SQL;Database=Stock;User Id=u;Password=p;Timeout=3;".
                dbConStr = dbConStr.Replace("{0}", DbLocationPT).
                    Replace("{1}", DbNamePT).Replace("{2}", DbUserPT).
                    Replace("{3}", DbPassPT)
            Else
                OnMessage("Σύνδεση απέτυχε: Δεν δώθηκαν όλα τα απαραίτητα στοιχεία σύνδεσης")
                Return False
            End If
        Else
            If DbNamePT.Trim() <> "" Then
                dbConStr = INTEGRATED_CONNECTION_STRING.Replace("{1}", DbNamePT)
            Else
                OnMessage("Σύνδεση απέτυχε: Δεν δώθηκε όνομα βάσης")
                Return False
            End If
        End If

        Return True
    End Function

    Public Function getDatabaseNames() As List(Of String)
        Return dbNames
    End Function

    Public Event Message As IMessagingObject.MessageEventHandler Implements IMessagingObject.Message
    Protected Sub OnMessage(ByVal theMessage As String) Implements IMessagingObject.OnMessage
        ' Raises only when a handler is attached.
        If Not IsNothing(MessageEvent) Then
            RaiseEvent Message(Me, New MessageEventArgs(theMessage))
        End If
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Overridable Sub OnPropertyChanged(e As PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, e)
    End Sub
End Class

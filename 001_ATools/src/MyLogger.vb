Imports System.ComponentModel

Public Class MyLogger
    Implements INotifyPropertyChanged

    ''' Δείχνει πώς να παραστήσουμε την αρχή της κάθε γραμμής του αρχείου.
    Public theCaretType As CaretType
    ''' Η τελευταία γραμμή στο αρχείο Log.
    Private theLastLog As String
    ''' To περιεχόμενο του αρχείου από την αρχή της ορθής λειτουργίας του προγράμματος
    Private theFullLog As String = ""
    ''' Ο ενεργός διαχειριστής του αρχείου Log.
    Private fileLog As FileLogTool
    ''' Αν χρησιμοποιούμε τα αρχεία log ή όχι
    Private enableFile As Boolean = False

    ''' Tα ονόματα από τις επιλογές CaretType
    Public Enum CaretType
        None 'Typing ""
        Time 'Typing 14:31:15:
        Console 'Typing "> "
    End Enum

    Public Sub New()
        Call Me.New(False)
    End Sub

    Public Sub New(ByVal isFilelog As Boolean)
        ' The time prefix is the default for every constructor.
        theCaretType = CaretType.Time
        enableFile = isFilelog
        If enableFile Then
            fileLog = New FileLogTool()
        End If
    End Sub

    Public Property LastLog As String
        Get
            Return theLastLog
        End Get
        Set(ByVal value As String)
            'to nothing, it is read only. just provides an update event.
        End Set
    End Property

    Public Sub addLog(ByVal aNewLine As String)
        theLastLog = aNewLine
        ' The in-memory log grows for the life of the object. The caret is computed again for the
        ' file line, so the two times can differ.
        theFullLog += Me.getCaret() + aNewLine + vbNewLine

        'τα events ανανέωσης

        OnPropertyChanged(New PropertyChangedEventArgs("LastLog"))
        ' Both events are raised before the file write, so a file failure never holds back the
        ' on-screen log.
        OnPropertyChanged(New PropertyChangedEventArgs("FullLog"))

        addToFile(aNewLine)
    End Sub

    Public Property FullLog As String
        Get
            Return theFullLog
        End Get
        Set(ByVal value As String)
            'to nothing, it is read only. just provides an update event.
        End Set
    End Property

    Public Function addToFile(ByVal aNewLine As String) As Boolean
        If Me.enableFile Then
            Try
                fileLog.appendLine(Me.getCaret() + aNewLine)
                Return True
            Catch ex As Exception
                ' The first failed write turns file logging off for the rest of this object's
                ' life. Later calls return False without trying.
                Me.enableFile = False
                Return False
            End Try
        End If
        ' Also returns False when file logging was never enabled.
        Return False
    End Function

    ''' Γυρίζει το κατάλληλο κείμενο αναλόγου με το CaretType
    Private Function getCaret() As String
        Select Case theCaretType
            Case CaretType.Time
                ' TimeString gives the current time as HH:mm:ss, e.g. "14:31:15: ".
                Return TimeString + ": "
            Case CaretType.Console
                Return "> "
            Case Else
                Return ""
        End Select
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Overridable Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, e)
    End Sub
End Class

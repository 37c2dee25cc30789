' Sends raw printer-language text such as ZPL to a chosen Windows printer through the spooler
' functions in winspool.drv. reloadPrinters builds the list of installed printers and can keep
' only names containing "(EPL)". SelectedPrinterPT stores the chosen printer in application
' settings. printZPL copies the text to unmanaged ANSI memory and walks the spooler sequence:
' open, start document, start page, write, end page, end document, close. resetPrinter and
' alignPrinter reuse it for fixed one-command jobs. Outcomes go out through the Message event, and
' property changes through PropertyChanged for bound views.
Imports System.ComponentModel
Imports System
Imports System.Runtime.InteropServices

Public Class LabelPrinter
    Implements INotifyPropertyChanged, IMessagingObject
    ''' <summary>
    ''' Laid out as the three-string document info block that StartDocPrinter takes at level 1. With
    ''' CharSet.Ansi the strings are marshalled as ANSI.
    ''' </summary>
    Structure DOCINFO
        Public pDocName As String
        Public pOutputFile As String
        Public pDataType As String
    End Structure

    ''' <summary>
    ''' OpenPrinter fills this handle, and each later spooler call in the same job reuses it.
    ''' </summary>
    Dim lhPrinter As IntPtr
    ''' <summary>
    ''' printZPL overwrites its document name with the title on every call.
    ''' </summary>
    Dim MyDocInfo As DOCINFO
    ''' <summary>
    ''' Stays Nothing until reloadPrinters first runs, so AvailablePrintersPT returns Nothing before
    ''' then.
    ''' </summary>
    Private thePrinterNames As List(Of String)

    <DllImport("winspool.drv", EntryPoint:="OpenPrinterA", SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)>
    Shared Function OpenPrinter(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef src As String, ByRef hPrinter As IntPtr, ByVal pd As IntPtr) As Boolean
    End Function

    <DllImport("winspool.drv", EntryPoint:="ClosePrinter", SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)>
    Shared Function ClosePrinter(ByVal hPrinter As IntPtr) As Boolean
    End Function

    <DllImport("winspool.drv", EntryPoint:="EndDocPrinter", SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)>
    Shared Function EndDocPrinter(ByVal hPrinter As IntPtr) As Boolean
    End Function

    <DllImport("winspool.drv", EntryPoint:="EndPagePrinter", SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)>
    Shared Function EndPagePrinter(ByVal hPrinter As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Returns the print job id, or zero on failure. printZPL treats any non-zero value as True.
    ''' </summary>
    <DllImport("winspool.drv", EntryPoint:="StartDocPrinterA", SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)>
    Shared Function StartDocPrinter(ByVal hPrinter As IntPtr, ByVal Level As Int32, ByRef pDocInfo As DOCINFO) As Int32
    End Function

    <DllImport("winspool.drv", EntryPoint:="StartPagePrinter", SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)>
    Shared Function StartPagePrinter(ByVal hPrinter As IntPtr) As Boolean
    End Function

    <DllImport("winspool.drv", EntryPoint:="WritePrinter", SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)>
    Shared Function WritePrinter(ByVal hPrinter As IntPtr, ByVal pBytes As IntPtr, ByVal dwCount As Int32, ByRef dwWritten As Int32) As Boolean
    End Function

    <DllImport("kernel32", EntryPoint:="GetLastError", SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)>
    Shared Function GetLastError() As Int32
    End Function

    Public Sub New()
        If Not My.Settings.isUpgraded Then
            My.Settings.Upgrade()
            My.Settings.isUpgraded = True
            My.Settings.Save()
        End If
        ' Output file and data type are left Nothing, so only the document name is given to the
        ' spooler.
        MyDocInfo = New DOCINFO With {
            .pDocName = "Label Print",
            .pOutputFile = Nothing,
            .pDataType = Nothing
        }
        lhPrinter = New IntPtr(0)
    End Sub

    Property AvailablePrintersPT() As List(Of String)
        Get
            Return thePrinterNames
        End Get
        Set(ByVal value As List(Of String))
            'DoNothing
        End Set
    End Property

    Property CompatibleOnlyPT() As Boolean
        Get
            Return My.Settings.printerCompatibleOnly
        End Get

        Set(value As Boolean)
            ' Saved before reloading, because reloadPrinters reads the filter back through
            ' CompatibleOnlyPT.
            My.Settings.printerCompatibleOnly = value
            My.Settings.Save()
            OnPropertyChanged(New PropertyChangedEventArgs("CompatibleOnlyPT"))
            reloadPrinters()
        End Set
    End Property

    Property SelectedPrinterPT() As String
        Get
            Return My.Settings.printerName
        End Get

        Set(value As String)
            ' Nothing becomes an empty string, so the Trim below cannot fail and the setting never
            ' stores Nothing.
            If IsNothing(value) Then value = ""
            My.Settings.printerName = value
            My.Settings.Save()
            If value.Trim <> "" Then OnMessage("Ο εκτυπωτής άλλαξε σε " + value)
            OnPropertyChanged(New PropertyChangedEventArgs("SelectedPrinterPT"))
        End Set
    End Property

    ''' <summary>
    ''' Φορτώνει και ταξινομεί εκ νέου όλους τους μέσα στο σύστημα εκτυπωτές.
    ''' </summary>
    Public Sub reloadPrinters()
        ' A new list is built instead of clearing the old one, so a list obtained earlier keeps
        ' its old contents.
        thePrinterNames = New List(Of String)
        For Each sPrinterName As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
            ' With the filter on, "Label (EPL)" is kept and "Office Laser" is dropped. With it
            ' off, every installed printer is added.
            If (CompatibleOnlyPT And sPrinterName.Contains("(EPL)")) Or
                Not CompatibleOnlyPT Then
                thePrinterNames.Add(sPrinterName)
            End If
        Next
        ' No message is sent when the list is empty, but PropertyChanged is still raised.
        If thePrinterNames.Count > 0 Then OnMessage("Βρέθηκαν εκτυπωτές")
        OnPropertyChanged(New PropertyChangedEventArgs("AvailablePrintersPT"))
    End Sub

    Public Sub printZPL(ByVal docTitle As String, ByVal zplToPrint As String)
        MyDocInfo.pDocName = docTitle
        If IsNothing(SelectedPrinterPT) Or SelectedPrinterPT = "" Then
            OnMessage("Δεν έχει επιλεχθεί εκτυπωτής")
            Exit Sub
        End If
        Dim bSuccess As Boolean = False ' Assume failure unless you specifically succeed.
        Dim dwWritten As Int32 = 0
        Dim Level As Int32 = 1
        ' Len counts characters. The written byte count matches it when every character converts
        ' to one ANSI byte.
        Dim dwCount As Int32 = Len(zplToPrint)
        ' Freed after the spooler calls, whether or not they succeed.
        Dim pBytes As IntPtr = Marshal.StringToCoTaskMemAnsi(zplToPrint)
        ' Each stage runs only if the one before succeeded. ClosePrinter runs whenever OpenPrinter
        ' succeeded, so the handle is always released. The parentheses pass a copy of the name,
        ' so the ByRef argument is not written back through the setter.
        If OpenPrinter((SelectedPrinterPT), lhPrinter, IntPtr.Zero) Then
            If StartDocPrinter(lhPrinter, Level, MyDocInfo) Then
                If StartPagePrinter(lhPrinter) Then
                    ' Only WritePrinter decides success. The page and document are ended even if
                    ' the write fails.
                    bSuccess = WritePrinter(lhPrinter, pBytes, dwCount, dwWritten)
                    EndPagePrinter(lhPrinter)
                    EndDocPrinter(lhPrinter)
                    ' Raised once the page has started, even when the write failed, so the failure
                    ' message below can follow it.
                    OnMessage("Η εκτύπωση στάλθηκε")
                End If
            End If
            ClosePrinter(lhPrinter)
        End If
        Marshal.FreeCoTaskMem(pBytes)
        If bSuccess = False Then
            OnMessage("Πρόβλημα εκτύπωσης.")
        End If
    End Sub

    Public Sub resetPrinter()
        ' This and alignPrinter each send one fixed command as a whole job through printZPL, so
        ' they also need a selected printer.
        printZPL("Reset", "~JR")
    End Sub

    Public Sub alignPrinter()
        printZPL("Align", "~JC")
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Overridable Sub OnPropertyChanged(e As PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, e)
    End Sub

    Public Event Message As IMessagingObject.MessageEventHandler Implements IMessagingObject.Message
    Sub OnMessage(ByVal theMessage As String) Implements IMessagingObject.OnMessage
        ' RaiseEvent does nothing when no handler is attached, so no check is needed here.
        RaiseEvent Message(Me, New MessageEventArgs(theMessage))
    End Sub
End Class

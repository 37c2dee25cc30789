Imports System.IO
Imports Xunit

' My.Settings and the process environment are shared, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Needs the CUPS queues "Desk(EPL)" and "OfficeLaser" and the winspool stand-in on
''' LD_LIBRARY_PATH, as .ci/run sets them up.
''' </summary>
Public Class LabelPrinterTests
    ''' <summary>
    ''' The name contains "(EPL)", which is the text the compatible-only filter keeps.
    ''' </summary>
    Private Const EplPrinter As String = "Desk(EPL)"
    Private ReadOnly spoolDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly printer As New LabelPrinter()
    Private ReadOnly messages As New List(Of String)

    Public Sub New()
        Directory.CreateDirectory(spoolDir)
        ' The environment variable is process-wide, which is one reason tests run one at a time.
        Environment.SetEnvironmentVariable("WINSPOOL_DIR", spoolDir)
        AddHandler printer.Message, Sub(sender, args) messages.Add(args.Message)
    End Sub

    Private Function printed() As String
        Return File.ReadAllText(Path.Combine(spoolDir, EplPrinter))
    End Function

    <Fact>
    Public Sub ReloadPrintersFiltersOnEpl()
        ' Setting CompatibleOnlyPT refills AvailablePrintersPT: True keeps only "(EPL)" queues,
        ' and False brings OfficeLaser back.
        printer.CompatibleOnlyPT = True
        Assert.Contains(EplPrinter, printer.AvailablePrintersPT)
        Assert.All(printer.AvailablePrintersPT, Sub(name) Assert.Contains("(EPL)", name))

        printer.CompatibleOnlyPT = False
        Assert.Contains(EplPrinter, printer.AvailablePrintersPT)
        Assert.Contains("OfficeLaser", printer.AvailablePrintersPT)
        Assert.Contains("Βρέθηκαν εκτυπωτές", messages)
    End Sub

    <Fact>
    Public Sub PrintZPLSendsTheLabelToTheSelectedPrinter()
        Dim zpl As String = New BarcodeLabelItemText("Γειά").getZPL()
        printer.SelectedPrinterPT = EplPrinter
        ' Clearing here drops any messages raised while selecting the printer, so only the print's
        ' own message is checked.
        messages.Clear()
        printer.printZPL("Label", zpl)
        ' printZPL sends the string exactly as given and adds no ^XA or ^XZ around it.
        Assert.Equal(zpl, printed())
        Assert.Equal({"Η εκτύπωση στάλθηκε"}, messages)
    End Sub

    <Fact>
    Public Sub PrintZPLWithNoPrinterSelectedWritesNothing()
        ' With no printer selected there is one message and no spool file at all.
        printer.SelectedPrinterPT = Nothing
        printer.printZPL("Label", "^XA^XZ")
        Assert.Equal({"Δεν έχει επιλεχθεί εκτυπωτής"}, messages)
        Assert.Empty(Directory.GetFiles(spoolDir))
    End Sub

    <Fact>
    Public Sub PrintZPLReportsAPrinterThatCannotBeOpened()
        printer.SelectedPrinterPT = EplPrinter
        ' Pointing the spool folder at a path that does not exist makes the print fail, and
        ' printZPL reports this as a message instead of throwing.
        Environment.SetEnvironmentVariable("WINSPOOL_DIR", Path.Combine(spoolDir, "missing"))
        printer.printZPL("Label", "^XA^XZ")
        Assert.Contains("Πρόβλημα εκτύπωσης.", messages)
        Assert.DoesNotContain("Η εκτύπωση στάλθηκε", messages)
    End Sub

    <Fact>
    Public Sub ResetAndAlignSendTheirCommands()
        printer.SelectedPrinterPT = EplPrinter
        printer.resetPrinter()
        printer.alignPrinter()
        ' Both jobs go to the same file one after the other: ~JR from resetPrinter, then ~JC from
        ' alignPrinter.
        Assert.Equal("~JR~JC", printed())
    End Sub
End Class

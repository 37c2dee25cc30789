Imports ATools

''' <summary>
''' The library's example: LabelExample PRINTER TEXT... prints a label holding TEXT on PRINTER and
''' shows the library's messages on the console.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim logger As New MyLogger() With {.theCaretType = MyLogger.CaretType.Console}
        Dim printer As New LabelPrinter()
        AddHandler printer.Message, Sub(sender, e) logger.addLog(e.Message)

        printer.SelectedPrinterPT = args(0)
        Dim label As New BarcodeLabelItemText(String.Join(" ", args.Skip(1)))
        printer.printZPL("Label", "^XA" & label.getZPL() & "^XZ")
        Console.Write(logger.FullLog)
    End Sub
End Module

Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

Public Class FileAndLogTests
    <Fact>
    Public Sub AppendLineThenFileToArrayGivesTheLinesBack()
        Dim name As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".csv")
        Dim csv As New FileTool(name)
        ' Before the first appendLine the file does not exist, and fileToArray gives Nothing
        ' instead of an empty array.
        Assert.Null(csv.fileToArray())
        csv.appendLine("1;α")
        csv.appendLine("2;β")
        ' Each appendLine comes back as its own entry, in order, with the Greek letters unchanged.
        Assert.Equal({"1;α", "2;β"}, csv.fileToArray())
        ' The extension is returned with its leading dot.
        Assert.Equal(".csv", csv.getExtention())
        File.Delete(name)
    End Sub

    <Fact>
    Public Sub MyLoggerPrefixesEachLineByItsCaret()
        Dim logger As New MyLogger()
        Dim changed As New List(Of String)
        AddHandler logger.PropertyChanged, Sub(sender, args) changed.Add(args.PropertyName)
        logger.addLog("one")
        logger.theCaretType = MyLogger.CaretType.None
        logger.addLog("two")
        logger.theCaretType = MyLogger.CaretType.Console
        logger.addLog("three")
        ' The caret is applied when each line is added, so later changes leave earlier lines
        ' alone: the default gives an hh:mm:ss time, None gives nothing, and Console gives "> ".
        Assert.Matches("^\d\d:\d\d:\d\d: one" & vbNewLine & "two" & vbNewLine & "> three" & vbNewLine & "$", logger.FullLog)
        Assert.Equal("three", logger.LastLog)
        ' Each addLog raises LastLog and then FullLog, and changing theCaretType raises nothing.
        Assert.Equal({"LastLog", "FullLog", "LastLog", "FullLog", "LastLog", "FullLog"}, changed)
        ' Without a file log nothing is written.
        Assert.False(logger.addToFile("four"))
    End Sub

    <Fact>
    Public Sub MyLoggerWritesTheDaysLogFile()
        ' The program's folder as FileLogTool takes it; under xunit on Mono it has no closing separator.
        Dim logFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory & "log", Date.Now.ToString("yyyy-MM-dd") & ".log")
        Dim line As String = "line " & Guid.NewGuid().ToString()
        Dim logger As New MyLogger(True)
        logger.addLog(line)
        ' Today's file may already hold lines from earlier runs, so only its last line is checked,
        ' and the Guid keeps that line unique.
        Assert.Matches("^\d\d:\d\d:\d\d: " & line & "$", File.ReadAllLines(logFile).Last())
    End Sub
End Class

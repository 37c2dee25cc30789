Imports Xunit

Public Class BarcodeLabelItemTextTests
    <Fact>
    Public Sub GreekTextGivesHexCodesAndLatinPassesThrough()
        ' ά has an accent, ϊ a diaeresis and ς is the final sigma; all print as plain capitals.
        Dim item As New BarcodeLabelItemText("άϊς Z")
        Assert.Equal("^CI28^A@N,30,30,E:TT0003M_^FH^FD_CE_91_CE_99_CE_A3 Z^FS", item.getZPL())
        Assert.Equal(30, item.getHeight())
    End Sub
End Class

' A light-blue WPF canvas that shows appended text lines in Courier New and scrolls them one line
' per mouse-wheel event. addLine stores text and asks for a redraw. OnRender draws from linePos
' down and, when lines are hidden, a drawn scrollbar whose thumb follows linePos. OnMouseWheel and
' OnRender both take the visible line count from availableSpace.
Imports System.Windows.Controls   ' Canvas
Imports System.Windows.Media      ' Brush, Visual, etc...
Imports System.Windows

Public Class TextboxTool
    Inherits Canvas

#Region "Member Variables"

    Private leftGap As Integer
    Private topGap As Integer

    Private fSize As Integer = 12

    Private lineHeight As Integer

    Private lines As New List(Of String)
    ''' <summary>
    ''' Index of the first drawn line; OnMouseWheel never moves it below 0 or above lines.Count
    ''' minus the visible count.
    ''' </summary>
    Private linePos As Integer = 0

    Private scrollActive As Boolean = False
    Private scrollRectUp, scrollRectDown, scrollRectMid As Rect

#End Region

#Region "Construtors"

    Public Sub New()
        leftGap = 4
        topGap = 4
        ' Fixed here at 12 + 4 = 16, so changing fSize later would not change line spacing.
        lineHeight = fSize + 4

        Background = New SolidColorBrush(Brushes.LightBlue.Color)

    End Sub

#End Region

#Region "Canvas Methods"

    Protected Overrides Sub OnRender(ByVal dc As DrawingContext)
        MyBase.OnRender(dc)

        Dim theBrush As Brush
        theBrush = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(50, 0, 0, 50))

        Dim theBrushDarker As Brush
        theBrushDarker = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 0, 0, 30))
        Dim linePen As New Pen(theBrushDarker, 1)

        ' first draw the lines
        Dim totalLines As Integer = lines.Count
        If totalLines > 0 Then
            Dim linesToDisplay As Integer = totalLines - linePos
            Dim spaceAvailable As Integer = availableSpace()
            If linesToDisplay > spaceAvailable Then
                linesToDisplay = spaceAvailable
            End If
            For i As Integer = 0 To linesToDisplay - 1
                dc.DrawText(getFormattedText(lines(linePos + i), fSize), New System.Windows.Point(leftGap, topGap + lineHeight * i))
            Next
            ' draw a vertical scrollbar?
            If (availableSpace() > 0) And (totalLines > linesToDisplay) And (ActualHeight > 50) Then
                scrollActive = True
                ' Up box spans y 5 to 17; down box spans ActualHeight-17 to ActualHeight-5.
                scrollRectUp = New Rect(ActualWidth - 21, 5, 16, 12)
                scrollRectDown = New Rect(ActualWidth - 21, ActualHeight - 17, 16, 12)
                ' first draw scroll up rectangle
                dc.DrawRectangle(theBrush, linePen, scrollRectUp)
                ' 1st ska
                dc.DrawLine(linePen, New Point(scrollRectUp.Left + 3, scrollRectUp.Top + scrollRectUp.Height \ 2), New Point(scrollRectUp.Left + scrollRectUp.Width \ 2, scrollRectUp.Top + 3))
                ' 2nd ska
                dc.DrawLine(linePen, New Point(scrollRectUp.Left + scrollRectUp.Width \ 2, scrollRectUp.Top + 3), New Point(scrollRectUp.Left + scrollRectUp.Width - 3, scrollRectUp.Top + scrollRectUp.Height \ 2))
                ' now draw scroll down rectangle
                dc.DrawRectangle(theBrush, linePen, scrollRectDown)
                dc.DrawLine(linePen, New Point(scrollRectDown.Left + 3, scrollRectDown.Top + scrollRectDown.Height \ 2), New Point(scrollRectDown.Left + scrollRectDown.Width \ 2, scrollRectDown.Top + scrollRectDown.Height - 3))
                dc.DrawLine(linePen, New Point(scrollRectDown.Left + scrollRectDown.Width \ 2, scrollRectDown.Top + scrollRectDown.Height - 3), New Point(scrollRectDown.Left + scrollRectDown.Width - 3, scrollRectDown.Top + scrollRectDown.Height \ 2))
                ' draw the middle scroll rectangle
                Dim scrollFactor As Double = spaceAvailable / totalLines
                ' The factor reaches 1 when linePos is past 0 yet all lines would fit; then no
                ' thumb is drawn.
                If (scrollFactor > 0) And (scrollFactor < 1) Then
                    ' At height 100 the track is 64, giving a thumb of round(64 * 0.3) = 19 for 20
                    ' lines with 6 visible, and 45 to travel.
                    Dim scrollHeight As Double = ActualHeight - 32 - 4
                    Dim scrollMid As Double = Convert.ToInt32(scrollHeight * scrollFactor)
                    Dim scrollOther As Double = scrollHeight - scrollMid

                    ' Drawn from y 18, just below the up box, which ends at 17, and moved down the
                    ' rest of the track as linePos goes from 0 to its last page.
                    scrollRectMid = New Rect(ActualWidth - 21, 18 + scrollOther * linePos / (totalLines - spaceAvailable), 16, scrollMid)
                    dc.DrawRectangle(theBrush, linePen, scrollRectMid)
                End If
            Else
                scrollActive = False
            End If
        End If
    End Sub

#End Region

#Region "Methods"


    Public Sub addLine(newLine As String)
        lines.Add(newLine)
        ' linePos is unchanged, so a line added past the page stays hidden until scrolled to.
        Me.InvalidateVisual()
    End Sub

    Protected Overrides Sub OnMouseWheel(e As System.Windows.Input.MouseWheelEventArgs)
        MyBase.OnMouseWheel(e)
        If (e.Delta > 0) And (linePos > 0) Then
            linePos -= 1
            Me.InvalidateVisual()
        ElseIf (e.Delta < 0) And (linePos < (lines.Count - 1)) Then
            ' Keeps the last page full: 20 lines with room for 6 stop at linePos 14.
            If linePos < (lines.Count - availableSpace()) Then
                linePos += 1
                Me.InvalidateVisual()
            End If
        End If
    End Sub

    Private Function availableSpace() As Integer
        ' Both operands become Long before dividing: height 100 gives 100 \ 16 = 6; before layout,
        ' height 0 gives 0 and hides the scrollbar.
        Return ActualHeight \ lineHeight
    End Function

    Protected Function getFormattedText(text As String, size As Short) As FormattedText
        Return New System.Windows.Media.FormattedText( _
        text, _
        Globalization.CultureInfo.CurrentCulture, _
        FlowDirection.LeftToRight, _
        New System.Windows.Media.Typeface("Courier New"), _
        size, _
        Brushes.Black, _
        VisualTreeHelper.GetDpi(Me).PixelsPerDip)
    End Function

#End Region

End Class

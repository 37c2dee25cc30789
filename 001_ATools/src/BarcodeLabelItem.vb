''' <summary>
''' One element of a label. The subclass sets its ZPL through setContent and gives its height.
''' </summary>
Public MustInherit Class BarcodeLabelItem
    Private content As String = ""

    Protected Sub setContent(c As String)
        content = c
    End Sub

    Public Overridable Function getZPL() As String
        Return content
    End Function

    Public MustOverride Function getHeight() As Short
End Class

''' <summary>
''' Renders one line of text as a ZPL field on a barcode label. The constructors fix the font width,
''' font height and text. getZPL fills the font template with those values and escapes the text
''' letter by letter through getGRTextAsZPLUTF and getGRLetterAsZPLUTF. It then stores the result
''' with setContent and returns whatever the base class builds from it. getHeight reports the font
''' height, so the base layout sees the field as sizeY tall.
''' </summary>
Public Class BarcodeLabelItemText
    Inherits BarcodeLabelItem
    'Default font config
    Private zplContentTemplate = "^CI28^A@N,{SIZEX},{SIZEY},E:TT0003M_^FH^FD{TEXT}^FS"
    ''' <summary>
    ''' Font width and height are substituted into the ^A command of the template; both are 30 when
    ''' the one-argument constructor is used.
    ''' </summary>
    Private sizeX As Short
    Private sizeY As Short
    Private text As String

    Sub New(t As String)
        ' Uses a 30 by 30 font: New("ABC") later produces the content
        ' ^CI28^A@N,30,30,E:TT0003M_^FH^FDABC^FS.
        Me.New(30, 30, t)
    End Sub

    Sub New(sX As Short, sY As Short, t As String)
        Me.sizeX = sX
        sizeY = sY
        text = t
    End Sub

    Public Overrides Function getHeight() As Short
        ' The item's height is the font height alone, and sizeX plays no part in it.
        Return sizeY
    End Function

    ''' <summary>
    ''' The content is rebuilt from the fields on every call and must be set before MyBase.getZPL
    ''' runs, because the base output is built from it. ^CI28 selects UTF-8, and ^FH makes the
    ''' printer read each underscore-prefixed hex pair in {TEXT} as a byte.
    ''' </summary>
    Public Overrides Function getZPL() As String
        'replace base codes
        setContent(zplContentTemplate.replace("{SIZEX}", sizeX).replace("{SIZEY}", sizeY).
                    replace("{TEXT}", getGRTextAsZPLUTF(text)))
        'and get base
        getZPL = MyBase.getZPL()
    End Function

    Private Function getGRTextAsZPLUTF(theText As String)
        ' Starts empty and appends one translated piece per character, so an empty string gives an
        ' empty field.
        getGRTextAsZPLUTF = ""
        For Each letter In theText
            getGRTextAsZPLUTF += getGRLetterAsZPLUTF(letter)
        Next
    End Function

    Private Function getGRLetterAsZPLUTF(aLetter As String)
        ' Any character not listed below, such as a Latin letter, a digit or a space, is returned
        ' unchanged.
        getGRLetterAsZPLUTF = aLetter
        Select Case aLetter
            ' Each Greek letter becomes one fixed two-byte hex escape for ^FH. Capital, small,
            ' tonos and dialytika forms of a letter share that escape, so 'Α', 'α' and 'ά' all
            ' emit the same bytes.
            Case "Α", "Ά"
                getGRLetterAsZPLUTF = "_CE_91"
            Case "α", "ά"
                getGRLetterAsZPLUTF = "_CE_91"
            Case "Β"
                getGRLetterAsZPLUTF = "_CE_92"
            Case "β"
                getGRLetterAsZPLUTF = "_CE_92"
            Case "Γ"
                getGRLetterAsZPLUTF = "_CE_93"
            Case "γ"
                getGRLetterAsZPLUTF = "_CE_93"
            Case "Δ"
                getGRLetterAsZPLUTF = "_CE_94"
            Case "δ"
                getGRLetterAsZPLUTF = "_CE_94"
            Case "Ε", "Έ"
                getGRLetterAsZPLUTF = "_CE_95"
            Case "ε", "έ"
                getGRLetterAsZPLUTF = "_CE_95"
            Case "Ζ"
                getGRLetterAsZPLUTF = "_CE_96"
            Case "ζ"
                getGRLetterAsZPLUTF = "_CE_96"
            Case "Η", "Ή"
                getGRLetterAsZPLUTF = "_CE_97"
            Case "ή", "η"
                getGRLetterAsZPLUTF = "_CE_97"
            Case "Θ"
                getGRLetterAsZPLUTF = "_CE_98"
            Case "θ"
                getGRLetterAsZPLUTF = "_CE_98"
            Case "Ι", "Ί", "Ϊ"
                getGRLetterAsZPLUTF = "_CE_99"
            Case "ι", "ί", "ϊ", "ΐ"
                getGRLetterAsZPLUTF = "_CE_99"
            Case "Κ"
                getGRLetterAsZPLUTF = "_CE_9A"
            Case "κ"
                getGRLetterAsZPLUTF = "_CE_9A"
            Case "Λ"
                getGRLetterAsZPLUTF = "_CE_9B"
            Case "λ"
                getGRLetterAsZPLUTF = "_CE_9B"
            Case "Μ"
                getGRLetterAsZPLUTF = "_CE_9C"
            Case "μ"
                getGRLetterAsZPLUTF = "_CE_9C"
            Case "Ν"
                getGRLetterAsZPLUTF = "_CE_9D"
            Case "ν"
                getGRLetterAsZPLUTF = "_CE_9D"
            Case "Ξ"
                getGRLetterAsZPLUTF = "_CE_9E"
            Case "ξ"
                getGRLetterAsZPLUTF = "_CE_9E"
            Case "Ο", "Ό"
                getGRLetterAsZPLUTF = "_CE_9F"
            Case "ο", "ό"
                getGRLetterAsZPLUTF = "_CE_9F"
            Case "Π"
                getGRLetterAsZPLUTF = "_CE_A0"
            Case "π"
                getGRLetterAsZPLUTF = "_CE_A0"
            Case "Ρ"
                getGRLetterAsZPLUTF = "_CE_A1"
            Case "ρ"
                getGRLetterAsZPLUTF = "_CE_A1"
            Case "Σ"
                getGRLetterAsZPLUTF = "_CE_A3"
            ' The final form 'ς' folds onto the same escape as 'σ' and 'Σ'.
            Case "σ", "ς"
                getGRLetterAsZPLUTF = "_CE_A3"
            Case "Τ"
                getGRLetterAsZPLUTF = "_CE_A4"
            Case "τ"
                getGRLetterAsZPLUTF = "_CE_A4"
            Case "Υ", "Ύ", "Ϋ"
                getGRLetterAsZPLUTF = "_CE_A5"
            Case "υ", "ύ", "ϋ", "ΰ"
                getGRLetterAsZPLUTF = "_CE_A5"
            Case "Φ"
                getGRLetterAsZPLUTF = "_CE_A6"
            Case "φ"
                getGRLetterAsZPLUTF = "_CE_A6"
            Case "Χ"
                getGRLetterAsZPLUTF = "_CE_A7"
            Case "χ"
                getGRLetterAsZPLUTF = "_CE_A7"
            Case "Ψ"
                getGRLetterAsZPLUTF = "_CE_A8"
            Case "ψ"
                getGRLetterAsZPLUTF = "_CE_A8"
            Case "Ω", "Ώ"
                getGRLetterAsZPLUTF = "_CE_A9"
            Case "ώ", "ω"
                getGRLetterAsZPLUTF = "_CE_A9"
        End Select
    End Function
End Class

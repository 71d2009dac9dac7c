Imports System.Linq

''' <summary>
''' A text box that holds its input to a mask. A numeric box (FieldType NUMERIC, or a mask with
''' "#") takes digits, sign and separators only, and a mask with "#" formats the number on leaving,
''' as a .NET format, e.g. "#,##0". Any other mask is positional: "9" takes a digit, "L" a letter, "A" a
''' letter or digit, "C" any character, and every other character is a literal that is put in by
''' itself as the user types (e.g. "99/99/9999" turns 14122026 into 14/12/2026). With
''' MaskCharInclude False the literals are left out of the text and only the positions are checked.
''' </summary>
Public Class FlexMaskEditBox
    Inherits TextBox

    Public Enum _FieldType
        NUMERIC
        ALFA
        DATE_
    End Enum

    Private Const c_PositionChars As String = "9LAC"

#Region "Properties"
    Public Property Mask As String = String.Empty
    Public Property MaskCharInclude As Boolean = True
    Private mv_FieldType As _FieldType = _FieldType.ALFA

    Public Property FieldType As _FieldType
        Get
            Return mv_FieldType
        End Get
        Set(ByVal value As _FieldType)
            mv_FieldType = value
        End Set
    End Property
    ''' <summary>The character that marks an unfilled position; the box shows only what is typed.</summary>
    Public Property PromptChar As Char = "_"c
#End Region

#Region "Input"
    Private ReadOnly Property IsNumericMask As Boolean
        Get
            Return FieldType = _FieldType.NUMERIC OrElse Mask.Contains("#")
        End Get
    End Property

    ''' <summary>The positional mask as the text follows it: without literals when they are left out.</summary>
    Private ReadOnly Property TextMask As String
        Get
            If MaskCharInclude Then Return Mask
            Return New String(Mask.Where(Function(c) c_PositionChars.Contains(c)).ToArray())
        End Get
    End Property

    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        If Char.IsControl(e.KeyChar) Then
        ElseIf IsNumericMask Then
            e.Handled = Not (Char.IsDigit(e.KeyChar) OrElse "-.,".Contains(e.KeyChar))
        ElseIf Mask <> String.Empty Then
            e.Handled = True
            Dim v_strMask As String = TextMask
            Dim v_intPos As Integer = SelectionStart
            Dim v_strText As String = Text.Remove(v_intPos, SelectionLength)
            Dim v_strInsert As String = String.Empty
            If v_intPos < v_strMask.Length AndAlso e.KeyChar <> v_strMask(v_intPos) Then
                Do While v_intPos + v_strInsert.Length < v_strMask.Length AndAlso Not c_PositionChars.Contains(v_strMask(v_intPos + v_strInsert.Length))
                    v_strInsert &= v_strMask(v_intPos + v_strInsert.Length)
                Loop
            End If
            Dim v_intSlot As Integer = v_intPos + v_strInsert.Length
            If v_intSlot >= v_strMask.Length OrElse Not Fits(e.KeyChar, v_strMask(v_intSlot)) Then Return
            v_strText = v_strText.Insert(v_intPos, v_strInsert & e.KeyChar)
            If v_strText.Length > v_strMask.Length OrElse v_strText.Length > MaxLength Then Return
            Text = v_strText
            SelectionStart = v_intSlot + 1
        End If
        MyBase.OnKeyPress(e)
    End Sub

    ''' <summary>Whether the character may stand at a position of the mask.</summary>
    Private Function Fits(ByVal pv_chrInput As Char, ByVal pv_chrMask As Char) As Boolean
        Select Case pv_chrMask
            Case "9"c : Return Char.IsDigit(pv_chrInput)
            Case "L"c : Return Char.IsLetter(pv_chrInput)
            Case "A"c : Return Char.IsLetterOrDigit(pv_chrInput)
            Case "C"c : Return True
        End Select
        Return pv_chrInput = pv_chrMask
    End Function

    ''' <summary>Formats a number with a numeric mask before the Validating handlers see the text.</summary>
    Protected Overrides Sub OnValidating(ByVal e As System.ComponentModel.CancelEventArgs)
        If Mask.Contains("#") AndAlso IsNumeric(Text) Then Text = CDbl(Text).ToString(Mask)
        MyBase.OnValidating(e)
    End Sub
#End Region

End Class

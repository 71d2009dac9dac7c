Imports System.Windows.Forms

''' <summary>
''' A combo filled from the rows of a reply (see modCoreLib.FillComboEx): it shows DISPLAY and its
''' SelectedValue is the row's VALUE. It has its own BindingContext, so SelectedValue works before
''' the combo is placed on a form.
''' </summary>
Public Class ComboBoxEx
    Inherits ComboBox

    Public Sub New()
        BindingContext = New BindingContext()
    End Sub

    ''' <summary>A read-only combo still takes the focus, but no key or list changes its choice.</summary>
    Public Property [ReadOnly] As Boolean

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        e.Handled = [ReadOnly] AndAlso Array.IndexOf({Keys.Up, Keys.Down, Keys.PageUp, Keys.PageDown, Keys.Delete, Keys.Back}, e.KeyCode) >= 0
        If Not e.Handled Then MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        If [ReadOnly] Then e.Handled = True
        MyBase.OnKeyPress(e)
    End Sub

    Protected Overrides Sub OnDropDown(ByVal e As EventArgs)
        If [ReadOnly] Then BeginInvoke(New MethodInvoker(Sub() DroppedDown = False))
        MyBase.OnDropDown(e)
    End Sub
End Class

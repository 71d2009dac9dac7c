Imports System.Windows.Forms

''' <summary>
''' A combo filled from the rows of a reply (see modCoreLib.FillComboEx): it shows DISPLAY and its
''' SelectedValue is the row's VALUE. It has its own BindingContext, so SelectedValue works before
''' the combo is placed on a form. Filling it raises no SelectedIndexChanged: the screens handle
''' that event as a change of the field's value.
''' </summary>
Public Class ComboBoxEx
    Inherits ComboBox

    Friend mv_blnFilling As Boolean

    Public Sub New()
        BindingContext = New BindingContext()
    End Sub

    Protected Overrides Sub OnSelectedIndexChanged(ByVal e As EventArgs)
        If Not mv_blnFilling Then MyBase.OnSelectedIndexChanged(e)
    End Sub
End Class

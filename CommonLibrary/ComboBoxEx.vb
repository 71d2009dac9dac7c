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
End Class

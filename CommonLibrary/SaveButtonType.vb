''' <summary>
''' The button that started a save or a close of a master screen.
''' </summary>
Public Enum SaveButtonType
    OKButton
    ApplyButton
    CancelButton
    ExternalButton
    NavigateButton
    RejectButton
    ApproveButton
End Enum

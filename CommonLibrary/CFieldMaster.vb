''' <summary>
''' One field of a screen, as FLDMASTER describes it, with where the screen placed it and the
''' value it holds.
''' </summary>
Public Class CFieldMaster

#Region "Definition"
    ''' <summary>
    ''' Each string property in this region starts as Nothing, not as an empty string as FieldValue
    ''' does, so code that reads one before it is set gets Nothing.
    ''' </summary>
    Public Property FieldName As String
    Public Property ColumnName As String
    Public Property Caption As String
    Public Property EnCaption As String
    ''' <summary>
    ''' DisplayOrder and FieldLength start at 0 until set.
    ''' </summary>
    Public Property DisplayOrder As Integer
    Public Property FieldType As String
    Public Property ControlType As String
    Public Property InputMask As String
    Public Property FieldFormat As String
    Public Property FieldLength As Integer
    Public Property FldRound As String
    Public Property LookupList As String
    Public Property LookupCheck As String
    Public Property LookUp As String
    Public Property LookupName As String
    Public Property SearchCode As String
    Public Property SrModCode As String
    Public Property DefaultValue As String
    ''' <summary>
    ''' The Boolean flags start as False until set.
    ''' </summary>
    Public Property Visible As Boolean
    Public Property Enabled As Boolean
    Public Property Mandatory As Boolean
    Public Property OnlyRead As Boolean
    Public Property RiskField As Boolean
    Public Property AmtExp As String
    Public Property ValidTag As String
    Public Property DataType As String
    Public Property GroupName As String
    Public Property TagField As String
    Public Property TagValue As String
    Public Property TagList As String
    Public Property TagListData As String
    Public Property TagLookUpDesc As String
    Public Property TagUpdate As String
    Public Property InvName As String
    Public Property InvFormat As String
    Public Property FldSource As String
    Public Property FldDesc As String
    Public Property PrintInfo As String
    Public Property PDefName As String
    Public Property PDefValue As String
    Public Property SubField As String
    Public Property DefDesc As String
    Public Property DefParam As String
#End Region

#Region "Placement and value"
    ''' <summary>
    ''' Each index in this region starts at 0 until set.
    ''' </summary>
    Public Property TabIndex As Integer
    Public Property GroupIndex As Integer
    Public Property ControlIndex As Integer
    Public Property CaptionIndex As Integer
    Public Property LabelIndex As Integer
    Public Property ButtonIndex As Integer
    ''' <summary>The value the field holds; empty until one is set.</summary>
    Public Property FieldValue As String = String.Empty
#End Region

End Class

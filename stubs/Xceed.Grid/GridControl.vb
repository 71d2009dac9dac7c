' Stands in for the grid control Xceed.Grid (a commercial product, not to be had): a small
' working grid with the members the screens call, showing its rows in a DataGridView.
Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' Horizontal alignment of a column's cells.
''' </summary>
Public Enum HorizontalAlignment
    Left = 0
    Center = 1
    Right = 2
End Enum

''' <summary>
''' A grid of typed columns and data rows. Rows are shown in a DataGridView that fills the control;
''' column headers show once a ColumnManagerRow is added to FixedHeaderRows. Clicks, double clicks
''' and key releases on a data cell are raised on the matching cell of DataRowTemplate (sender =
''' the data cell); a key release with no cell handler goes to DataRowTemplate.KeyUp (sender = the
''' data row), and a double click outside the data cells raises the control's DoubleClick.
''' </summary>
Public Class GridControl
    Inherits Control
    Implements ISupportInitialize

    Friend ReadOnly mv_dgvView As New DataGridView()
    Private ReadOnly mv_Columns As ColumnList
    Private ReadOnly mv_DataRows As DataRowList
    Private ReadOnly mv_FixedHeaderRows As New FixedRowList(Me)
    Private ReadOnly mv_DataRowTemplate As New DataRow(Me, Nothing)

    Public Sub New()
        mv_Columns = New ColumnList(Me)
        mv_DataRows = New DataRowList(Me)
        With mv_dgvView
            .Dock = DockStyle.Fill
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .RowHeadersVisible = False
            .ColumnHeadersVisible = False
            .EnableHeadersVisualStyles = False
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
        End With
        AddHandler mv_dgvView.CellClick, AddressOf View_CellClick
        AddHandler mv_dgvView.MouseDoubleClick, AddressOf View_MouseDoubleClick
        AddHandler mv_dgvView.KeyUp, AddressOf View_KeyUp
        Controls.Add(mv_dgvView)
    End Sub

#Region "Properties"
    Public ReadOnly Property Columns As ColumnList
        Get
            Return mv_Columns
        End Get
    End Property

    Public ReadOnly Property DataRows As DataRowList
        Get
            Return mv_DataRows
        End Get
    End Property

    Public ReadOnly Property FixedHeaderRows As FixedRowList
        Get
            Return mv_FixedHeaderRows
        End Get
    End Property

    ''' <summary>The row whose cells carry the handlers for every data row's cells.</summary>
    Public ReadOnly Property DataRowTemplate As DataRow
        Get
            Return mv_DataRowTemplate
        End Get
    End Property

    ''' <summary>The data row holding the current cell, or Nothing.</summary>
    Public ReadOnly Property CurrentRow As DataRow
        Get
            If mv_dgvView.CurrentRow Is Nothing Then Return Nothing
            Return CType(mv_dgvView.CurrentRow.Tag, DataRow)
        End Get
    End Property

    ''' <summary>The data rows selected now, in row order.</summary>
    Public ReadOnly Property SelectedRows As List(Of DataRow)
        Get
            Dim v_lstRows As New List(Of DataRow)
            For Each v_Row As DataRow In mv_DataRows
                If v_Row.mv_dgvRow.Selected Then v_lstRows.Add(v_Row)
            Next
            Return v_lstRows
        End Get
    End Property

    Public Property [ReadOnly] As Boolean
        Get
            Return mv_dgvView.ReadOnly
        End Get
        Set(ByVal value As Boolean)
            mv_dgvView.ReadOnly = value
        End Set
    End Property
#End Region

#Region "Initialization"
    ''' <summary>
    ''' A grid filling a tab page takes the display area of the page's TabControl: .NET gives a page
    ''' that area as it is added, Mono only once the TabControl is shown.
    ''' </summary>
    Protected Overrides Sub SetBoundsCore(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal specified As BoundsSpecified)
        Dim v_tabControl As TabControl = If(TypeOf Parent Is TabPage, TryCast(Parent.Parent, TabControl), Nothing)
        If Dock = DockStyle.Fill AndAlso v_tabControl IsNot Nothing AndAlso Not v_tabControl.IsHandleCreated Then
            width = v_tabControl.DisplayRectangle.Width
            height = v_tabControl.DisplayRectangle.Height
        End If
        MyBase.SetBoundsCore(x, y, width, height, specified)
    End Sub

    Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        mv_dgvView.SuspendLayout()
    End Sub

    Public Sub EndInit() Implements ISupportInitialize.EndInit
        mv_dgvView.ResumeLayout()
    End Sub
#End Region

#Region "Events"
    Private Function DataCell(ByVal pv_intRow As Integer, ByVal pv_intColumn As Integer) As Cell
        If pv_intRow < 0 OrElse pv_intColumn < 0 Then Return Nothing
        Return CType(mv_dgvView.Rows(pv_intRow).Tag, DataRow).Cells(pv_intColumn)
    End Function

    Private Sub View_CellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        Dim v_Cell As Cell = DataCell(e.RowIndex, e.ColumnIndex)
        If v_Cell IsNot Nothing Then mv_DataRowTemplate.Cells(e.ColumnIndex).RaiseClick(v_Cell)
    End Sub

    Private Sub View_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim v_Hit As DataGridView.HitTestInfo = mv_dgvView.HitTest(e.X, e.Y)
        Dim v_Cell As Cell = DataCell(v_Hit.RowIndex, v_Hit.ColumnIndex)
        If v_Cell Is Nothing Then
            OnDoubleClick(EventArgs.Empty)
        Else
            mv_DataRowTemplate.Cells(v_Hit.ColumnIndex).RaiseDoubleClick(v_Cell)
        End If
    End Sub

    Private Sub View_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
        If mv_dgvView.CurrentCell Is Nothing Then Return
        Dim v_Cell As Cell = DataCell(mv_dgvView.CurrentCell.RowIndex, mv_dgvView.CurrentCell.ColumnIndex)
        If Not mv_DataRowTemplate.Cells(v_Cell.mv_Column.Index).RaiseKeyUp(v_Cell, e) Then
            mv_DataRowTemplate.RaiseKeyUp(v_Cell.mv_Row, e)
        End If
    End Sub
#End Region
End Class

''' <summary>
''' A column: its field name, value type, title, width, visibility, alignment and display format.
''' </summary>
Public Class Column
    Friend ReadOnly mv_dgvColumn As New DataGridViewTextBoxColumn()
    Private ReadOnly mv_strFieldName As String
    Private ReadOnly mv_DataType As Type

    Public Sub New(ByVal pv_strFieldName As String, ByVal pv_DataType As Type)
        mv_strFieldName = pv_strFieldName
        mv_DataType = pv_DataType
        mv_dgvColumn.Name = pv_strFieldName
        mv_dgvColumn.HeaderText = pv_strFieldName
        mv_dgvColumn.ValueType = pv_DataType
    End Sub

    Public ReadOnly Property FieldName As String
        Get
            Return mv_strFieldName
        End Get
    End Property

    Public ReadOnly Property DataType As Type
        Get
            Return mv_DataType
        End Get
    End Property

    Friend ReadOnly Property Index As Integer
        Get
            Return mv_dgvColumn.Index
        End Get
    End Property

    Public Property Title As String
        Get
            Return mv_dgvColumn.HeaderText
        End Get
        Set(ByVal value As String)
            mv_dgvColumn.HeaderText = value
        End Set
    End Property

    Public Property Width As Integer
        Get
            Return mv_dgvColumn.Width
        End Get
        Set(ByVal value As Integer)
            mv_dgvColumn.Width = value
        End Set
    End Property

    Public Property Visible As Boolean
        Get
            Return mv_dgvColumn.Visible
        End Get
        Set(ByVal value As Boolean)
            mv_dgvColumn.Visible = value
        End Set
    End Property

    Public Property [ReadOnly] As Boolean
        Get
            Return mv_dgvColumn.ReadOnly
        End Get
        Set(ByVal value As Boolean)
            mv_dgvColumn.ReadOnly = value
        End Set
    End Property

    ''' <summary>The .NET format string the cells are shown with, e.g. "#,##0" or "dd/MM/yyyy".</summary>
    Public Property FormatSpecifier As String
        Get
            Return mv_dgvColumn.DefaultCellStyle.Format
        End Get
        Set(ByVal value As String)
            mv_dgvColumn.DefaultCellStyle.Format = value
        End Set
    End Property

    Public Property HorizontalAlignment As HorizontalAlignment
        Get
            Select Case mv_dgvColumn.DefaultCellStyle.Alignment
                Case DataGridViewContentAlignment.MiddleCenter : Return HorizontalAlignment.Center
                Case DataGridViewContentAlignment.MiddleRight : Return HorizontalAlignment.Right
            End Select
            Return HorizontalAlignment.Left
        End Get
        Set(ByVal value As HorizontalAlignment)
            mv_dgvColumn.DefaultCellStyle.Alignment = IIf(value = HorizontalAlignment.Center, DataGridViewContentAlignment.MiddleCenter, _
                IIf(value = HorizontalAlignment.Right, DataGridViewContentAlignment.MiddleRight, DataGridViewContentAlignment.MiddleLeft))
        End Set
    End Property
End Class

''' <summary>
''' The grid's columns, by position or by field name.
''' </summary>
Public Class ColumnList
    Private ReadOnly mv_Grid As GridControl
    Private ReadOnly mv_lstColumns As New List(Of Column)

    Friend Sub New(ByVal pv_Grid As GridControl)
        mv_Grid = pv_Grid
    End Sub

    ''' <summary>Adds the column after the others, with its cell in every row and in the template.</summary>
    Public Sub Add(ByVal pv_Column As Column)
        mv_lstColumns.Add(pv_Column)
        mv_Grid.mv_dgvView.Columns.Add(pv_Column.mv_dgvColumn)
        mv_Grid.DataRowTemplate.Cells.Add(New Cell(mv_Grid.DataRowTemplate, pv_Column))
        For Each v_Row As DataRow In mv_Grid.DataRows
            v_Row.Cells.Add(New Cell(v_Row, pv_Column))
        Next
    End Sub

    ''' <summary>Removes every column, and with them every data row.</summary>
    Public Sub Clear()
        mv_Grid.DataRows.Clear()
        mv_Grid.mv_dgvView.Columns.Clear()
        mv_Grid.DataRowTemplate.Cells.Clear()
        mv_lstColumns.Clear()
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return mv_lstColumns.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal pv_intIndex As Integer) As Column
        Get
            Return mv_lstColumns(pv_intIndex)
        End Get
    End Property

    ''' <summary>The column of that field name, or Nothing.</summary>
    Default Public ReadOnly Property Item(ByVal pv_strFieldName As String) As Column
        Get
            Return mv_lstColumns.Find(Function(c) c.FieldName = pv_strFieldName)
        End Get
    End Property
End Class

''' <summary>
''' One cell of a row. Its value is held in the shown grid, converted to the column's type when
''' set. Cells of DataRowTemplate hold no value; they raise the events for their column.
''' </summary>
Public Class Cell
    Friend ReadOnly mv_Row As CellRow
    Friend ReadOnly mv_Column As Column

    Public Event Click As EventHandler
    Public Event DoubleClick As EventHandler
    Public Event KeyUp As KeyEventHandler

    Friend Sub New(ByVal pv_Row As CellRow, ByVal pv_Column As Column)
        mv_Row = pv_Row
        mv_Column = pv_Column
    End Sub

    Public Property Value As Object
        Get
            Return mv_Row.mv_dgvRow.Cells(mv_Column.Index).Value
        End Get
        Set(ByVal value As Object)
            If value IsNot Nothing AndAlso Not TypeOf value Is DBNull AndAlso Not mv_Column.DataType.IsInstanceOfType(value) Then
                value = Convert.ChangeType(value, mv_Column.DataType, CultureInfo.InvariantCulture)
            End If
            mv_Row.mv_dgvRow.Cells(mv_Column.Index).Value = value
        End Set
    End Property

    Friend Sub RaiseClick(ByVal pv_Cell As Cell)
        RaiseEvent Click(pv_Cell, EventArgs.Empty)
    End Sub

    Friend Sub RaiseDoubleClick(ByVal pv_Cell As Cell)
        RaiseEvent DoubleClick(pv_Cell, EventArgs.Empty)
    End Sub

    ''' <summary>Raises KeyUp; False when no handler is attached.</summary>
    Friend Function RaiseKeyUp(ByVal pv_Cell As Cell, ByVal e As KeyEventArgs) As Boolean
        If KeyUpEvent Is Nothing Then Return False
        RaiseEvent KeyUp(pv_Cell, e)
        Return True
    End Function
End Class

''' <summary>
''' A row's cells, by position or by column field name.
''' </summary>
Public Class CellList
    Private ReadOnly mv_lstCells As New List(Of Cell)

    Friend Sub Add(ByVal pv_Cell As Cell)
        mv_lstCells.Add(pv_Cell)
    End Sub

    Friend Sub Clear()
        mv_lstCells.Clear()
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return mv_lstCells.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal pv_intIndex As Integer) As Cell
        Get
            Return mv_lstCells(pv_intIndex)
        End Get
    End Property

    ''' <summary>The cell of the column of that field name, or Nothing.</summary>
    Default Public ReadOnly Property Item(ByVal pv_strFieldName As String) As Cell
        Get
            Return mv_lstCells.Find(Function(c) c.mv_Column.FieldName = pv_strFieldName)
        End Get
    End Property
End Class

''' <summary>
''' A row made of cells, one for each column of the grid.
''' </summary>
Public Class CellRow
    Friend ReadOnly mv_dgvRow As DataGridViewRow
    Private ReadOnly mv_Cells As New CellList()

    Public Event KeyUp As KeyEventHandler

    Friend Sub New(ByVal pv_Grid As GridControl, ByVal pv_dgvRow As DataGridViewRow)
        mv_dgvRow = pv_dgvRow
        If pv_dgvRow Is Nothing Then Return
        pv_dgvRow.Tag = Me
        For i As Integer = 0 To pv_Grid.Columns.Count - 1
            mv_Cells.Add(New Cell(Me, pv_Grid.Columns(i)))
        Next
    End Sub

    Public ReadOnly Property Cells As CellList
        Get
            Return mv_Cells
        End Get
    End Property

    ''' <summary>Commits the values being edited in the row.</summary>
    Public Sub EndEdit()
        If mv_dgvRow.DataGridView IsNot Nothing Then mv_dgvRow.DataGridView.EndEdit()
    End Sub

    Friend Sub RaiseKeyUp(ByVal pv_Row As CellRow, ByVal e As KeyEventArgs)
        RaiseEvent KeyUp(pv_Row, e)
    End Sub
End Class

''' <summary>
''' A row of data in the grid.
''' </summary>
Public Class DataRow
    Inherits CellRow

    Friend Sub New(ByVal pv_Grid As GridControl, ByVal pv_dgvRow As DataGridViewRow)
        MyBase.New(pv_Grid, pv_dgvRow)
    End Sub
End Class

''' <summary>
''' The grid's data rows, in the order shown.
''' </summary>
Public Class DataRowList
    Implements IEnumerable(Of DataRow)

    Private ReadOnly mv_Grid As GridControl
    Private ReadOnly mv_lstRows As New List(Of DataRow)

    Friend Sub New(ByVal pv_Grid As GridControl)
        mv_Grid = pv_Grid
    End Sub

    ''' <summary>Adds an empty row at the end and returns it.</summary>
    Public Function AddNew() As DataRow
        Dim v_intIndex As Integer = mv_Grid.mv_dgvView.Rows.Add()
        Dim v_Row As New DataRow(mv_Grid, mv_Grid.mv_dgvView.Rows(v_intIndex))
        mv_lstRows.Add(v_Row)
        Return v_Row
    End Function

    Public Sub Clear()
        mv_Grid.mv_dgvView.Rows.Clear()
        mv_lstRows.Clear()
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return mv_lstRows.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal pv_intIndex As Integer) As DataRow
        Get
            Return mv_lstRows(pv_intIndex)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of DataRow) Implements IEnumerable(Of DataRow).GetEnumerator
        Return mv_lstRows.GetEnumerator()
    End Function

    Private Function GetEnumeratorObject() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class

''' <summary>
''' The header row that shows the column titles, in its own colours and font.
''' </summary>
Public Class ColumnManagerRow
    Public Property BackColor As Color = SystemColors.Control
    Public Property Font As Font
End Class

''' <summary>
''' The rows fixed above the data. Adding a ColumnManagerRow shows the column headers in its style.
''' </summary>
Public Class FixedRowList
    Private ReadOnly mv_Grid As GridControl

    Friend Sub New(ByVal pv_Grid As GridControl)
        mv_Grid = pv_Grid
    End Sub

    Public Sub Add(ByVal pv_Row As ColumnManagerRow)
        With mv_Grid.mv_dgvView
            .ColumnHeadersVisible = True
            .ColumnHeadersDefaultCellStyle.BackColor = pv_Row.BackColor
            If pv_Row.Font IsNot Nothing Then .ColumnHeadersDefaultCellStyle.Font = pv_Row.Font
        End With
    End Sub
End Class

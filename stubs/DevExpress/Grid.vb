' Stand-in for the commercial DevExpress WinForms grid, which no registry serves: only the types
' and members that CDD801A uses. A GridControl shows its GridView in a plain DataGridView.
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid

Namespace DevExpress.Data
    Public Enum ColumnSortOrder
        None
        Ascending
        Descending
    End Enum
End Namespace

Namespace DevExpress.XtraGrid
    ''' <summary>
    ''' Holds the DataGridView that its MainView fills from DataSource.
    ''' </summary>
    Public Class GridControl
        Inherits Control
        Implements ISupportInitialize

        Friend ReadOnly Table As New DataGridView With {.Dock = DockStyle.Fill, .RowHeadersVisible = False,
            .AllowUserToDeleteRows = False, .AllowUserToResizeRows = False, .MultiSelect = False}
        Private _dataSource As Object
        Private _mainView As BaseView

        Public ReadOnly Property RepositoryItems As New List(Of RepositoryItem)
        Public ReadOnly Property ViewCollection As New List(Of BaseView)

        Public Sub New()
            Controls.Add(Table)
        End Sub

        Public ReadOnly Property Views As List(Of BaseView)
            Get
                Return ViewCollection
            End Get
        End Property

        Public Property MainView As BaseView
            Get
                Return _mainView
            End Get
            Set(ByVal value As BaseView)
                _mainView = value
                If Not ViewCollection.Contains(value) Then ViewCollection.Add(value)
                value.GridControl = Me
            End Set
        End Property

        Public Property DataSource As Object
            Get
                Return _dataSource
            End Get
            Set(ByVal value As Object)
                _dataSource = value
                If _mainView IsNot Nothing Then _mainView.RefreshData()
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            If _mainView IsNot Nothing Then _mainView.RefreshData()
        End Sub
    End Class
End Namespace

Namespace DevExpress.XtraGrid.Columns
    Public Class OptionsColumn
        Public Property AllowFocus As Boolean = True
        Public Property [ReadOnly] As Boolean
    End Class

    Public Class OptionsColumnFilter
        ''' <summary>
        ''' Never read, so this stub offers no column filtering at all, unlike a DevExpress grid,
        ''' whose headers offer filter buttons while AllowFilter is True.
        ''' </summary>
        Public Property AllowFilter As Boolean = True
    End Class

    Public Class GridColumn
        Private _width As Integer = 75

        Public Property Name As String = ""
        Public Property FieldName As String = ""
        Public Property Caption As String = ""
        Public Property Visible As Boolean
        Public Property VisibleIndex As Integer = -1

        ''' <summary>
        ''' A new width also applies to the column as shown.
        ''' </summary>
        Public Property Width As Integer
            Get
                Return _width
            End Get
            Set(ByVal value As Integer)
                _width = value
                Dim view = TryCast(Me.View, GridView)
                If view IsNot Nothing AndAlso view.GridControl IsNot Nothing Then
                    For Each shown As DataGridViewColumn In view.GridControl.Table.Columns
                        If shown.Tag Is Me Then shown.Width = value
                    Next
                End If
            End Set
        End Property
        Public Property ColumnEdit As RepositoryItem
        ''' <summary>
        ''' Never read here, so no editor buttons are ever shown; DevExpress uses it to decide when
        ''' a cell shows its editor's buttons.
        ''' </summary>
        Public Property ShowButtonMode As ShowButtonModeEnum
        Public ReadOnly Property OptionsColumn As New OptionsColumn
        Public ReadOnly Property OptionsFilter As New OptionsColumnFilter
        Public Property View As BaseView
    End Class

    Public Class GridColumnCollection
        Inherits System.Collections.ObjectModel.Collection(Of GridColumn)

        Private ReadOnly _view As BaseView

        Public Sub New(ByVal view As BaseView)
            _view = view
        End Sub

        Public Sub AddRange(ByVal columns As GridColumn())
            For Each column In columns
                Add(column)
            Next
        End Sub

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As GridColumn)
            item.View = _view
            MyBase.InsertItem(index, item)
        End Sub
    End Class

    Public Class GridColumnSortInfo
        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property SortOrder As Data.ColumnSortOrder

        Public Sub New(ByVal column As GridColumn, ByVal sortOrder As Data.ColumnSortOrder)
            Me.Column = column
            Me.SortOrder = sortOrder
        End Sub
    End Class
End Namespace

Namespace DevExpress.XtraGrid.Views.Base
    Public Enum ShowButtonModeEnum
        [Default]
        ShowAlways
        ShowForFocusedRow
        ShowForFocusedCell
        ShowOnlyInEditor
    End Enum

    Public Class CellValueChangedEventArgs
        Inherits EventArgs

        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property Value As Object

        Public Sub New(ByVal rowHandle As Integer, ByVal column As GridColumn, ByVal value As Object)
            Me.RowHandle = rowHandle
            Me.Column = column
            Me.Value = value
        End Sub
    End Class

    Public Class FocusedRowChangedEventArgs
        Inherits EventArgs

        Public ReadOnly Property PrevFocusedRowHandle As Integer
        Public ReadOnly Property FocusedRowHandle As Integer

        Public Sub New(ByVal prevFocusedRowHandle As Integer, ByVal focusedRowHandle As Integer)
            Me.PrevFocusedRowHandle = prevFocusedRowHandle
            Me.FocusedRowHandle = focusedRowHandle
        End Sub
    End Class

    Public MustInherit Class BaseView
        Inherits Component
        Implements ISupportInitialize

        Private _gridControl As GridControl

        Public Property Name As String = ""

        Public Property GridControl As GridControl
            Get
                Return _gridControl
            End Get
            Set(ByVal value As GridControl)
                If _gridControl Is value Then Return
                _gridControl = value
                OnGridControlChanged()
            End Set
        End Property

        Protected MustOverride Sub OnGridControlChanged()

        Public MustOverride Sub RefreshData()

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace

Namespace DevExpress.XtraGrid.Views.Grid
    Public Class ColumnHeaderCustomDrawEventArgs
        Inherits EventArgs

        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property Bounds As Rectangle

        Public Sub New(ByVal column As GridColumn, ByVal bounds As Rectangle)
            Me.Column = column
            Me.Bounds = bounds
        End Sub
    End Class

    Public Class AppearanceOptions
        Public Property UseFont As Boolean
    End Class

    Public Class AppearanceObject
        Public Property Font As Font
        Public ReadOnly Property Options As New AppearanceOptions
    End Class

    Public Class GridViewAppearances
        Public ReadOnly Property HeaderPanel As New AppearanceObject
    End Class

    Public Class GridOptionsBehavior
        Public Property AllowAddRows As Utils.DefaultBoolean = Utils.DefaultBoolean.Default
    End Class

    Public Class GridOptionsView
        ''' <summary>
        ''' Both are kept but never read, so columns keep their set widths and no group panel
        ''' appears; in DevExpress ColumnAutoWidth stretches the columns to fill the view and
        ''' ShowGroupPanel shows the panel used for grouping.
        ''' </summary>
        Public Property ColumnAutoWidth As Boolean = True
        Public Property ShowGroupPanel As Boolean = True
    End Class

    ''' <summary>
    ''' Shows its visible columns in VisibleIndex order and the DataSource's items ordered by
    ''' SortInfo; edits are written into the items.
    ''' </summary>
    Public Class GridView
        Inherits BaseView

        Private _rows As New List(Of Object)
        Private _refreshing As Boolean
        Private _focusedRow As Integer = -1

        Public ReadOnly Property Columns As GridColumnCollection
        ''' <summary>
        ''' A plain list, read only when RefreshData rebuilds the rows, so adding or removing an
        ''' entry changes nothing until the next rebuild; in DevExpress a change to SortInfo
        ''' re-sorts the view at once.
        ''' </summary>
        Public ReadOnly Property SortInfo As New List(Of GridColumnSortInfo)
        Public ReadOnly Property Appearance As New GridViewAppearances
        Public ReadOnly Property OptionsBehavior As New GridOptionsBehavior
        Public ReadOnly Property OptionsView As New GridOptionsView
        Public Property ShowButtonMode As ShowButtonModeEnum

        Public Event CellValueChanged As EventHandler(Of CellValueChangedEventArgs)
        Public Event FocusedRowChanged As EventHandler(Of FocusedRowChangedEventArgs)
        Public Event CustomDrawColumnHeader As EventHandler(Of ColumnHeaderCustomDrawEventArgs)

        Public Sub New()
            Columns = New GridColumnCollection(Me)
        End Sub

        Public ReadOnly Property DataSource As Object
            Get
                Return GridControl.DataSource
            End Get
        End Property

        Public ReadOnly Property RowCount As Integer
            Get
                Return _rows.Count
            End Get
        End Property

        Public Function GetFocusedRow() As Object
            Dim cell = GridControl.Table.CurrentCell
            If cell Is Nothing OrElse cell.RowIndex >= _rows.Count Then Return Nothing
            Return _rows(cell.RowIndex)
        End Function

        Protected Overrides Sub OnGridControlChanged()
            Dim table = GridControl.Table
            AddHandler table.CellValueChanged, AddressOf Table_CellValueChanged
            AddHandler table.UserAddedRow, AddressOf Table_UserAddedRow
            AddHandler table.CurrentCellChanged, AddressOf Table_CurrentCellChanged
            AddHandler table.CellPainting, AddressOf Table_CellPainting
            AddHandler table.EditingControlShowing, AddressOf Table_EditingControlShowing
            AddHandler table.CellBeginEdit, AddressOf Table_CellBeginEdit
            AddHandler table.DataError, Sub(s, e) e.ThrowException = False
        End Sub

        ''' <summary>
        ''' Rebuilds the shown columns and rows from the columns, SortInfo and DataSource.
        ''' </summary>
        Public Overrides Sub RefreshData()
            If GridControl Is Nothing Then Return
            Dim table = GridControl.Table
            _refreshing = True
            table.Rows.Clear()
            table.Columns.Clear()
            table.AllowUserToAddRows = (OptionsBehavior.AllowAddRows = Utils.DefaultBoolean.True)
            If Appearance.HeaderPanel.Options.UseFont Then table.ColumnHeadersDefaultCellStyle.Font = Appearance.HeaderPanel.Font
            For Each column In Columns.Where(Function(c) c.Visible).OrderBy(Function(c) c.VisibleIndex)
                Dim shown As New DataGridViewTextBoxColumn()
                shown.HeaderText = If(column.Caption = "", column.FieldName, column.Caption)
                shown.Width = column.Width
                shown.ReadOnly = column.OptionsColumn.ReadOnly
                ' Every shown column is a plain text column with sorting turned off, so clicking a
                ' header never sorts, unlike a DevExpress GridView, where a user sorts by clicking
                ' a header.
                shown.SortMode = DataGridViewColumnSortMode.NotSortable
                shown.Tag = column
                table.Columns.Add(shown)
            Next

            Dim items As IEnumerable(Of Object) = If(TryCast(DataSource, IEnumerable), New Object() {}).Cast(Of Object)()
            ' OrderBy is stable, so sorting by the last key first leaves the first key leading.
            For Each info In Enumerable.Reverse(SortInfo)
                Dim fieldName = info.Column.FieldName
                If info.SortOrder = Data.ColumnSortOrder.Descending Then
                    items = items.OrderByDescending(Function(item) GetValue(item, fieldName))
                Else
                    items = items.OrderBy(Function(item) GetValue(item, fieldName))
                End If
            Next
            _rows = items.ToList()
            For Each item In _rows
                table.Rows.Add(table.Columns.Cast(Of DataGridViewColumn)().Select(Function(c) CellValue(CType(c.Tag, GridColumn), item)).ToArray())
            Next
            _refreshing = False
        End Sub

        Private Shared Function GetValue(ByVal item As Object, ByVal fieldName As String) As Object
            Return TypeDescriptor.GetProperties(item)(fieldName).GetValue(item)
        End Function

        Private Shared Function LookUpItems(ByVal lookUp As RepositoryItemLookUpEdit) As IEnumerable(Of Object)
            Return If(TryCast(lookUp.DataSource, IEnumerable), New Object() {}).Cast(Of Object)()
        End Function

        ''' <summary>
        ''' What a cell shows: a look-up column shows the DisplayMember of the DataSource item whose
        ''' ValueMember equals the value, or NullText when none does.
        ''' </summary>
        Private Shared Function CellValue(ByVal column As GridColumn, ByVal item As Object) As Object
            Dim value = GetValue(item, column.FieldName)
            Dim lookUp = TryCast(column.ColumnEdit, RepositoryItemLookUpEdit)
            If lookUp Is Nothing Then Return value
            Dim match = LookUpItems(lookUp).FirstOrDefault(Function(entry) Equals(GetValue(entry, lookUp.ValueMember), value))
            Return If(match Is Nothing, lookUp.NullText, GetValue(match, lookUp.DisplayMember))
        End Function

        Private Sub Table_UserAddedRow(ByVal sender As Object, ByVal e As DataGridViewRowEventArgs)
            Dim list = CType(DataSource, IBindingList)
            Dim item = list.AddNew()
            CType(list, ICancelAddNew).EndNew(list.IndexOf(item))
            _rows.Add(item)
        End Sub

        Private Sub Table_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
            If _refreshing OrElse e.RowIndex < 0 OrElse e.RowIndex >= _rows.Count Then Return
            Dim column = CType(GridControl.Table.Columns(e.ColumnIndex).Tag, GridColumn)
            Dim item = _rows(e.RowIndex)
            Dim value = GridControl.Table.Rows(e.RowIndex).Cells(e.ColumnIndex).Value
            Dim lookUp = TryCast(column.ColumnEdit, RepositoryItemLookUpEdit)
            If lookUp IsNot Nothing Then
                Dim match = LookUpItems(lookUp).FirstOrDefault(Function(entry) Equals(GetValue(entry, lookUp.DisplayMember), value))
                value = If(match Is Nothing, Nothing, GetValue(match, lookUp.ValueMember))
            End If
            Dim target = TypeDescriptor.GetProperties(item)(column.FieldName)
            Dim targetType = If(Nullable.GetUnderlyingType(target.PropertyType), target.PropertyType)
            If value Is Nothing OrElse TypeOf value Is DBNull OrElse (TypeOf value Is String AndAlso value = "" AndAlso targetType IsNot GetType(String)) Then
                target.SetValue(item, Nothing)
            Else
                target.SetValue(item, Convert.ChangeType(value, targetType))
            End If
            RaiseEvent CellValueChanged(Me, New CellValueChangedEventArgs(e.RowIndex, column, value))
        End Sub

        ''' <summary>
        ''' Moves focus off a column that can't take it and reports a change of focused row.
        ''' </summary>
        Private Sub Table_CurrentCellChanged(ByVal sender As Object, ByVal e As EventArgs)
            Dim table = GridControl.Table
            Dim cell = table.CurrentCell
            If cell Is Nothing Then Return
            If Not CType(table.Columns(cell.ColumnIndex).Tag, GridColumn).OptionsColumn.AllowFocus Then
                Dim focusable = table.Columns.Cast(Of DataGridViewColumn)().FirstOrDefault(Function(c) CType(c.Tag, GridColumn).OptionsColumn.AllowFocus)
                If focusable IsNot Nothing AndAlso table.IsHandleCreated Then
                    Dim rowIndex = cell.RowIndex
                    table.BeginInvoke(New Action(Sub() table.CurrentCell = table.Rows(rowIndex).Cells(focusable.Index)))
                End If
            End If
            If cell.RowIndex <> _focusedRow Then
                Dim previous = _focusedRow
                _focusedRow = cell.RowIndex
                RaiseEvent FocusedRowChanged(Me, New FocusedRowChangedEventArgs(previous, _focusedRow))
            End If
        End Sub

        ''' <summary>
        ''' The args carry only the column and its bounds, offset into GridControl coordinates, and
        ''' are raised before the DataGridView paints the header, with no way to stop that painting;
        ''' DevExpress's args also give the Graphics and a Handled flag that replaces the default
        ''' drawing.
        ''' </summary>
        Private Sub Table_CellPainting(ByVal sender As Object, ByVal e As DataGridViewCellPaintingEventArgs)
            If e.RowIndex <> -1 OrElse e.ColumnIndex < 0 Then Return
            Dim bounds = e.CellBounds
            bounds.Offset(GridControl.Table.Location)
            RaiseEvent CustomDrawColumnHeader(Me, New ColumnHeaderCustomDrawEventArgs(CType(GridControl.Table.Columns(e.ColumnIndex).Tag, GridColumn), bounds))
        End Sub

        ''' <summary>
        ''' A look-up cell is edited in a drop-down list of its DataSource items' DisplayMember.
        ''' </summary>
        Private Sub Table_CellBeginEdit(ByVal sender As Object, ByVal e As DataGridViewCellCancelEventArgs)
            Dim table = GridControl.Table
            Dim lookUp = TryCast(CType(table.Columns(e.ColumnIndex).Tag, GridColumn).ColumnEdit, RepositoryItemLookUpEdit)
            If lookUp Is Nothing Then Return
            e.Cancel = True
            Dim cell = table.Rows(e.RowIndex).Cells(e.ColumnIndex)
            Dim list As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Bounds = table.GetCellDisplayRectangle(e.ColumnIndex, e.RowIndex, False)}
            list.Items.AddRange(LookUpItems(lookUp).Select(Function(entry) GetValue(entry, lookUp.DisplayMember)).ToArray())
            list.SelectedItem = cell.Value
            AddHandler list.SelectionChangeCommitted, Sub() cell.Value = list.SelectedItem
            AddHandler list.LostFocus, Sub() list.Dispose()
            table.Controls.Add(list)
            list.Focus()
            list.DroppedDown = True
        End Sub

        ''' <summary>
        ''' A Numeric mask takes digits only, no more of them than the mask's #s.
        ''' </summary>
        Private Sub Table_EditingControlShowing(ByVal sender As Object, ByVal e As DataGridViewEditingControlShowingEventArgs)
            Dim box = TryCast(e.Control, TextBox)
            If box Is Nothing Then Return
            Dim textEdit = TryCast(CType(GridControl.Table.CurrentCell.OwningColumn.Tag, GridColumn).ColumnEdit, RepositoryItemTextEdit)
            Dim numeric = textEdit IsNot Nothing AndAlso textEdit.Mask.MaskType = XtraEditors.Mask.MaskType.Numeric
            box.MaxLength = If(numeric, textEdit.Mask.EditMask.Count(Function(c) c = "#"c), 32767)
            RemoveHandler box.KeyPress, AddressOf DigitsOnly
            If numeric Then AddHandler box.KeyPress, AddressOf DigitsOnly
        End Sub

        Private Shared Sub DigitsOnly(ByVal sender As Object, ByVal e As KeyPressEventArgs)
            e.Handled = Not (Char.IsDigit(e.KeyChar) OrElse Char.IsControl(e.KeyChar))
        End Sub
    End Class
End Namespace

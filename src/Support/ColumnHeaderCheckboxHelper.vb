Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.ViewInfo
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid

Namespace Support
''' <summary>
''' Keeps a CheckEdit positioned over a grid column header. All state is static and shared across
''' every form.
''' </summary>
Public NotInheritable Class ColumnHeaderCheckboxHelper
#Region "Private Shared Variables"
    Private Shared _checkEditDictionary As Dictionary(Of String, CheckEdit)
    Private Shared _gridColumnKeys As Dictionary(Of String, List(Of String))
    Private Shared _offsetY As Integer
#End Region

#Region "Public Shared Methods"
    Public Shared Sub SetupCheckAllGridColumnHeader(ByVal checkBox As CheckEdit, ByVal targetColumn As GridColumn, Optional ByVal offsetY As Integer = 2)

        If checkBox Is Nothing Then
            Throw New ArgumentNullException("checkBox")
        End If

        If targetColumn Is Nothing Then
            Throw New ArgumentNullException("targetColumn")
        End If

        ' A single shared value, so the offsetY from the most recent call applies to every
        ' registered header.
        _offsetY = offsetY

        ' Lazily initialize the check edit dictionary
        If _checkEditDictionary Is Nothing Then
            _checkEditDictionary = New Dictionary(Of String, CheckEdit)()
        End If

        '****************************************************************************
        ' Blocking keys are used to determine whether the form has multiple grids.
        ' Grids will start firing their handle destroyed before the containing form, 
        ' so be careful how you remove these or they'll fire in the wrong spot.
        ' They should be removed when the grids controlling form is closing.
        '****************************************************************************

        ' Lazily initialize the gridcolumn list
        If _gridColumnKeys Is Nothing Then
            _gridColumnKeys = New Dictionary(Of String, List(Of String))()
        End If

        Dim grid As GridControl = targetColumn.View.GridControl
      
        ' Fixed width so that the 19x19 check box fits in the header.
        targetColumn.Width = 40

        checkBox.TabStop = False
        ' Parenting to the grid makes Left and Top relative to the grid, which matches e.Bounds in
        ' the draw handler.
        checkBox.Parent = grid
        checkBox.Text = String.Empty
        checkBox.Size = New Size(19, 19)
        checkBox.BringToFront()

        ' The key joins the form and grid names, the grid instance and the column name, so open
        ' instances of one form keep their own entries. Only the first CheckEdit registered under a
        ' key is kept.
        Dim key As String = grid.TopLevelControl.Name & grid.Name & grid.GetHashCode() & targetColumn.Name
        ' Associate the gridcolumn with the actual check edit
        If Not _checkEditDictionary.ContainsKey(key) Then
            ' Register for the column's custom draw event, once per view
            RemoveHandler DirectCast(targetColumn.View, GridView).CustomDrawColumnHeader, AddressOf Generic_CustomDrawColumnHeader
            AddHandler DirectCast(targetColumn.View, GridView).CustomDrawColumnHeader, AddressOf Generic_CustomDrawColumnHeader

            ' Store these in a dictionary for post drawing
            _checkEditDictionary.Add(key, checkBox)
        End If

        Dim gridkey As String = grid.TopLevelControl.Name & grid.Name & grid.GetHashCode()
        ' Subscribes to HandleDestroyed once per grid. Later columns on the same grid only add
        ' their key to its list.
        If Not _gridColumnKeys.ContainsKey(gridkey) Then
            ' Register the gs.HandleDisposed event for the disposing the gridcolumn reference from the check edit dictionary
            AddHandler grid.HandleDestroyed, AddressOf Generic_HandleDestroyed
            _gridColumnKeys.Add(gridkey, New List(Of String)())
        End If
        ' Add the column to the grid's key list for disposal time
        _gridColumnKeys(gridkey).Add(key)
    End Sub
#End Region

#Region "Private Shared Methods"
    Private Shared Sub Generic_CustomDrawColumnHeader(ByVal sender As Object, ByVal e As ColumnHeaderCustomDrawEventArgs)

        If sender Is Nothing OrElse e.Column Is Nothing Then
            Return
        End If

        ' Must build the key exactly as SetupCheckAllGridColumnHeader does, or the lookup misses.
        Dim key As String = e.Column.View.GridControl.TopLevelControl.Name & e.Column.View.GridControl.Name & e.Column.View.GridControl.GetHashCode() & e.Column.Name

        ' Find the correct check box
        If _checkEditDictionary IsNot Nothing AndAlso _checkEditDictionary.ContainsKey(key) Then
            ' Track the height & width
            Dim checkEdit As CheckEdit = _checkEditDictionary(key)
            Dim checkBoxSize As Size
            Using checkEditViewInfo As CheckEditViewInfo = DirectCast(checkEdit.GetViewInfo(), CheckEditViewInfo)
                ' Uses the glyph size rather than the control size, so the visible box is what
                ' gets centred.
                checkBoxSize = New Size(checkEditViewInfo.CheckInfo.GlyphRect.Width, checkEditViewInfo.CheckInfo.GlyphRect.Height)
            End Using
            ' Center the check edit in the custom drawn area
            checkEdit.Left = e.Bounds.Left + (e.Bounds.Width - checkBoxSize.Width) \ 2 - 2
            ' Integer division centres the glyph. Left is nudged by a fixed 2 and Top by _offsetY.
            ' Example: Top 0, Height 25, glyph 13, offset 2 gives 0 + 6 - 2 = 4.
            checkEdit.Top = e.Bounds.Top + (e.Bounds.Height - checkBoxSize.Height) \ 2 - _offsetY
        End If

    End Sub
    ''' <summary>
    ''' Drops the draw handler and every header entry for the grid when its handle is destroyed.
    ''' </summary>
    Private Shared Sub Generic_HandleDestroyed(ByVal sender As Object, ByVal e As EventArgs)

        Dim grid As GridControl = DirectCast(sender, GridControl)

        Dim key As String = grid.TopLevelControl.Name & grid.Name & grid.GetHashCode()
        ' Is this grid one of our santioned keys?
        If _gridColumnKeys.ContainsKey(key) Then

            ' Reset the grid's views so our custom drawing doesn't happen again
            For Each view As BaseView In grid.Views
                If TypeOf view Is GridView Then RemoveHandler DirectCast(view, GridView).CustomDrawColumnHeader, AddressOf Generic_CustomDrawColumnHeader
            Next

            ' Unhook our event so we don't get called again when the view is destroyed twice.
            RemoveHandler grid.HandleDestroyed, AddressOf Generic_HandleDestroyed

            If _gridColumnKeys.ContainsKey(key) Then
                ' Copies the keys first so the entries can be removed without iterating the live
                ' list.
                Dim columnKeys As New List(Of String)()
                For Each colKey As String In _gridColumnKeys(key)
                    columnKeys.Add(colKey)
                Next
                ' Set the column reference to null
                For Each columnKey As String In columnKeys
                    If _checkEditDictionary.ContainsKey(columnKey) Then
                        _checkEditDictionary.Remove(columnKey)
                    End If
                Next

                ' Remove the active gridColumn's container
                _gridColumnKeys.Remove(key)
            End If

            ' Lazily remove the containers once all the columns are disposed
            If _gridColumnKeys.Count < 1 Then
                ' Reset to Nothing so that the next setup call lazily creates a new container.
                _gridColumnKeys = Nothing
            End If
            If _checkEditDictionary.Count < 1 Then
                _checkEditDictionary = Nothing
            End If

        End If
    End Sub
#End Region


End Class
End Namespace

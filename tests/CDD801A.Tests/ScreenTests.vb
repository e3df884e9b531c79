Imports System.ComponentModel
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid

''' <summary>
''' The 70% State Median Income screen and the Support helpers on the grid stand-in, under Xvfb.
''' </summary>
Public Class ScreenTests

    ''' <summary>
    ''' The GridControl here draws through one child DataGridView. The tests read and drive that
    ''' table directly.
    ''' </summary>
    Private Shared Function Table(ByVal grid As GridControl) As DataGridView
        Return grid.Controls.OfType(Of DataGridView)().Single()
    End Function

    ''' <summary>
    ''' A shown form holding one grid whose only column is column.
    ''' </summary>
    Private Shared Function GridForm(ByVal column As GridColumn, ByVal dataSource As Object, ByRef grid As GridControl) As Form
        Dim form As New Form With {.Name = "FrmTest"}
        grid = New GridControl With {.Name = "GridTest", .Dock = DockStyle.Fill}
        Dim view As New GridView()
        ' The column only gets a header and cells once it is visible and placed at index 0.
        column.Visible = True
        column.VisibleIndex = 0
        view.Columns.Add(column)
        grid.MainView = view
        form.Controls.Add(grid)
        ' The form is shown and its messages pumped before returning, so binding and layout are
        ' complete before callers measure or read cells.
        grid.DataSource = dataSource
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>
    ''' Runs action while a timer answers each message box: the unsaved-changes question with
    ''' answer, any other with OK.
    ''' </summary>
    Private Shared Sub AnswerMessages(ByVal answer As DialogResult, ByVal action As Action)
        ' A Windows Forms timer ticks on the UI thread. It still fires while a modal box runs its
        ' own message loop inside action, so it can close boxes action opens.
        Using timer As New Windows.Forms.Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList()
                                           ' Setting DialogResult on a modal form closes it and
                                           ' returns that value to the code that showed it.
                                           box.DialogResult = If(box.Text = "Unsaved Changes", answer, DialogResult.OK)
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
    End Sub

    <Fact>
    Public Sub IncomeScreenListsEditsAndSaves()
        Using New StandIn()
            ' The screen reads its rows from the shared ExtraDataDictionary, so that must be
            ' filled before the form loads.
            SharedObjects.ExtraDataDictionary = ExtraDataCollections.GetExtrasDataRecords()
            Using form As New FrmStateMedianIncome()
                form.Show()
                Application.DoEvents()
                Dim rows = Table(form.GridControl1)
                Assert.Equal({"Family Size", "Family Income"}, rows.Columns.Cast(Of DataGridViewColumn)().Select(Function(c) c.HeaderText).ToArray())
                ' The first twelve rows list family sizes 1 to 12, and the size column cannot be
                ' edited.
                Assert.Equal(Enumerable.Range(1, 12).Select(Function(i) CStr(i)).ToArray(),
                             rows.Rows.Cast(Of DataGridViewRow)().Take(12).Select(Function(r) CStr(r.Cells(0).Value)).ToArray())
                Assert.True(rows.Columns(0).ReadOnly)

                ' Row index 2 is family size 3, which is why the save below is checked under key
                ' "3".
                rows.CurrentCell = rows.Rows(2).Cells(1)
                rows.BeginEdit(True)
                rows.EditingControl.Text = "4321"
                rows.EndEdit()
                Dim edited = CType(form.GridView1.GetFocusedRow(), ExtraData)
                Assert.Equal("4321", edited.Data1)
                Assert.True(edited.IsDirty)
                ' Committing the edit marks the bound entry dirty and enables Save. A successful
                ' save disables it again.
                Assert.True(form.BtnSave.Enabled)

                form.BtnSave.PerformClick()
                Assert.False(form.BtnSave.Enabled)
                Assert.Equal("4321", ExtraDataCollections.GetExtrasDataRecords()("3").Data1)

                ' A new row has no family size, so its save fails: Yes on closing keeps the screen
                ' open with the edit, and No closes it.
                rows.CurrentCell = rows.Rows(12).Cells(1)
                rows.BeginEdit(True)
                rows.EditingControl.Text = "1000"
                rows.EndEdit()
                ' The timer answers the save failure with OK and the unsaved-changes question with
                ' Yes or No.
                AnswerMessages(DialogResult.Yes, AddressOf form.Close)
                Assert.True(form.Visible)
                Assert.True(form.BtnSave.Enabled)
                AnswerMessages(DialogResult.No, AddressOf form.Close)
                Assert.False(form.Visible)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub CheckAllBoxSitsCentredOverItsHeader()
        ' The layout is checked twice with the same control names, once per fresh form.
        For Each attempt In {1, 2}
            Dim grid As GridControl = Nothing
            Dim column As New GridColumn With {.Name = "colSubmit", .FieldName = "Submit"}
            Using form = GridForm(column, New BindingList(Of ChildRecord) From {New ChildRecord()}, grid)
                Dim box As New CheckEdit()
                Support.ColumnHeaderCheckboxHelper.SetupCheckAllGridColumnHeader(box, column)
                grid.Refresh()
                Application.DoEvents()
                Dim header = Table(grid).GetCellDisplayRectangle(0, -1, False)
                Dim glyph = box.GetViewInfo().CheckInfo.GlyphRect
                ' The box is placed at the centre of the 40-pixel header, less 2 pixels. For
                ' example, a 12-pixel glyph gives header.Left + 14 - 2 = header.Left + 12.
                Assert.Equal(40, header.Width)
                Assert.Equal(header.Left + (header.Width - glyph.Width) \ 2 - 2, box.Left)
                Assert.Equal(header.Top + (header.Height - glyph.Height) \ 2 - 2, box.Top)
                ' Closing forgets the grid, so the same names on a new form take a new box.
                form.Close()
            End Using
        Next

        ' Two open instances of one form keep their own boxes, and closing one keeps the other's.
        Dim records As New BindingList(Of ChildRecord) From {New ChildRecord()}
        Dim firstColumn As New GridColumn With {.Name = "colSubmit", .FieldName = "Submit"}
        ' Both columns share the name "colSubmit", so boxes must be told apart by their grid, not
        ' by the column name.
        Dim secondColumn As New GridColumn With {.Name = "colSubmit", .FieldName = "Submit"}
        Dim first As GridControl = Nothing, second As GridControl = Nothing
        Using firstForm = GridForm(firstColumn, records, first), secondForm = GridForm(secondColumn, records, second)
            Support.ColumnHeaderCheckboxHelper.SetupCheckAllGridColumnHeader(New CheckEdit(), firstColumn)
            Dim box As New CheckEdit()
            Support.ColumnHeaderCheckboxHelper.SetupCheckAllGridColumnHeader(box, secondColumn)
            ' Closing the first form must not remove or move the box on the second, which is still
            ' checked after a refresh.
            firstForm.Close()
            second.Refresh()
            Application.DoEvents()
            Dim header = Table(second).GetCellDisplayRectangle(0, -1, False)
            Assert.Equal(header.Left + (header.Width - box.GetViewInfo().CheckInfo.GlyphRect.Width) \ 2 - 2, box.Left)
            secondForm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub RegionLookUpShowsRegionNames()
        Using New StandIn()
            SharedObjects.LoadRegionSchoolDictionaries()
            ' The lookup is built by the Support helper and bound to the region list, so a region
            ' id is shown as its name.
            Dim lookUp = Support.EditorSetups.SetupLookUpEditForSchoolCodeReadOnlyList()
            lookUp.DataSource = SharedObjects.RegionsList
            Dim grid As GridControl = Nothing
            ' Region 9 is not in the list, so that row shows empty text instead of the id.
            Dim schools As New BindingList(Of School) From {SharedObjects.SchoolsBySchoolIDDictionary(2), New School With {.RegionId = 9}}
            Using form = GridForm(New GridColumn With {.FieldName = "RegionId", .ColumnEdit = lookUp}, schools, grid)
                Assert.Equal("South", Table(grid).Rows(0).Cells(0).FormattedValue)
                Assert.Equal("", Table(grid).Rows(1).Cells(0).FormattedValue)
                form.Close()
            End Using
        End Using
    End Sub

End Class

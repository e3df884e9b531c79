' Shows the income records held in the shared ExtraData dictionary in an editable grid and writes
' changed rows back. LoadTable copies each IncomeData record, sets its sort order from its
' family-size key and binds the list to the grid. A cell edit marks the row dirty and enables
' Save. Save writes the dirty rows, reloads the shared dictionary from the store and rebinds the
' grid. Closing checks the enabled Save button as its unsaved-changes flag.
Imports System.ComponentModel
Imports CDD801A.Data
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Mask
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.Utils
Imports Zalnevel.LockScreenHelper

Public Class FrmStateMedianIncome

#Region " Event Handlers "

    Private Sub FrmStateMedianIncome_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' Yes saves before closing, No closes and drops the edits, and Cancel keeps the form open.
        If BtnSave.Enabled Then
            Dim result As DialogResult = MessageBox.Show("Do you want to save your changes?", "Unsaved Changes", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button3)
            If (result = DialogResult.Yes) Then
                BtnSave_Click(Nothing, Nothing)
                ' A failed save leaves Save enabled, so the form stays open with the edits.
                e.Cancel = BtnSave.Enabled
            ElseIf (result = DialogResult.Cancel) Then
                e.Cancel = True
            End If
        End If

    End Sub

    Private Sub FrmStateMedianIncome_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        Try
            LoadTable()
        Catch ex As Exception
            ' If loading fails, the form still opens after the message, with whatever the grid
            ' already held.
            MessageBox.Show(String.Format("Unable to initialize 70% State Median Income screen.  Error message: {0}", ex.Message), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try


    End Sub

    Private Sub BtnSave_Click(sender As System.Object, e As System.EventArgs) Handles BtnSave.Click
        Try
            ' Only dirty rows are written: a positive primary key means the row already exists and
            ' is updated, otherwise it is inserted.
            For Each item As ExtraData In CType(GridView1.DataSource, IEnumerable)
                If item.IsDirty Then
                    If item.ExtrasDataIdPk > 0 Then
                        ExtraDataCollections.UpdateIncomeData(item)
                    Else
                        'KeyValue represents the family size in ExtraData table for State Median Income records.
                        ExtraDataCollections.SaveIncomeData(item)
                    End If
                End If
            Next

            ' The dictionary is reloaded, and not patched, so that newly inserted rows come back
            ' with their stored keys before the grid is rebuilt.
            SharedObjects.ExtraDataDictionary = ExtraDataCollections.GetExtrasDataRecords()
            LoadTable()

            ' Save is disabled only once every write and the reload succeed; any exception leaves
            ' it enabled.
            BtnSave.Enabled = False

        Catch ex As Exception
            MessageBox.Show(String.Format("Save failed.  Error message: {0}", ex.Message), "Save", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub BtnExit_Click(sender As System.Object, e As System.EventArgs) Handles BtnExit.Click
        Me.Close()
    End Sub

    Private Sub GridView1_CellValueChanged(sender As Object, e As DevExpress.XtraGrid.Views.Base.CellValueChangedEventArgs) Handles GridView1.CellValueChanged
        Try
            Dim item As ExtraData = GridView1.GetFocusedRow
            item.IsDirty = True
            BtnSave.Enabled = True

            If e.Column.FieldName = colKeyValue.FieldName _
                    OrElse e.Column.FieldName = colData1.FieldName Then

                BtnSave.Enabled = True
                ' A row that is not yet saved takes its sort order from its family-size key, so
                ' KeyValue 4 gives SortOrder 4, the same as LoadTable derives.
                If item.ExtrasDataIdPk = 0 Then
                    item.SortOrder = item.KeyValue
                End If

            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub GridView1_FocusedRowChanged(sender As Object, e As DevExpress.XtraGrid.Views.Base.FocusedRowChangedEventArgs) Handles GridView1.FocusedRowChanged
        Dim rowCount As Integer

        If GridView1 IsNot Nothing Then
            rowCount = GridView1.RowCount
        End If


    End Sub


#End Region

#Region " Methods "

    ''' <summary>
    ''' Builds a new binding list on each call, so the grid always shows the current dictionary
    ''' contents.
    ''' </summary>
    Private Sub LoadTable()
        Dim bl As BindingList(Of ExtraData)

        Try

            bl = New BindingList(Of ExtraData)

            For Each kvp As KeyValuePair(Of String, ExtraData) In SharedObjects.ExtraDataDictionary
                If kvp.Value.RecordType = SharedObjects.RecType.IncomeData Then
                    ' The grid holds the CloneExtraData results, not the dictionary entries
                    ' themselves.
                    Dim rec As Data.ExtraData = kvp.Value.CloneExtraData
                    ' A non-numeric key makes Integer.Parse throw, which reaches the caller
                    ' through the rethrow.
                    rec.SortOrder = Integer.Parse(kvp.Value.KeyValue)
                    bl.Add(rec)
                End If
            Next

            Me.GridControl1.DataSource = bl
            Me.GridView1.RefreshData()


        Catch ex As Exception
            ' Rethrown so that Load and Save each report the failure with their own message.
            Throw



        End Try

    End Sub

#End Region

End Class

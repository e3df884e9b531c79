<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmStateMedianIncome
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.GridControl1 = New DevExpress.XtraGrid.GridControl()
        Me.ExtraDataBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.GridView1 = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.colExtrasDataIdPk = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colExtraID = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colRecordType = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colSchoolId = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colKeyValue = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colData1 = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.GridTEFamilyIncome = New DevExpress.XtraEditors.Repository.RepositoryItemTextEdit()
        Me.colData2 = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colDelete = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colIsDirty = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colSortOrder = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.GridTEFamilySize = New DevExpress.XtraEditors.Repository.RepositoryItemTextEdit()
        Me.BtnExit = New DevExpress.XtraEditors.SimpleButton()
        Me.BtnSave = New DevExpress.XtraEditors.SimpleButton()
        CType(Me.GridControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ExtraDataBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GridTEFamilyIncome, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GridTEFamilySize, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GridControl1
        '
        Me.GridControl1.DataSource = Me.ExtraDataBindingSource
        Me.GridControl1.Dock = System.Windows.Forms.DockStyle.Top
        Me.GridControl1.Location = New System.Drawing.Point(0, 0)
        Me.GridControl1.MainView = Me.GridView1
        Me.GridControl1.Name = "GridControl1"
        Me.GridControl1.RepositoryItems.AddRange(New DevExpress.XtraEditors.Repository.RepositoryItem() {Me.GridTEFamilySize, Me.GridTEFamilyIncome})
        Me.GridControl1.Size = New System.Drawing.Size(231, 282)
        Me.GridControl1.TabIndex = 0
        Me.GridControl1.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.GridView1})
        '
        'ExtraDataBindingSource
        '
        Me.ExtraDataBindingSource.DataSource = GetType(CDD801A.Data.ExtraData)
        '
        'GridView1
        '
        Me.GridView1.Appearance.HeaderPanel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.GridView1.Appearance.HeaderPanel.Options.UseFont = True
        Me.GridView1.Columns.AddRange(New DevExpress.XtraGrid.Columns.GridColumn() {Me.colExtrasDataIdPk, Me.colExtraID, Me.colRecordType, Me.colSchoolId, Me.colKeyValue, Me.colData1, Me.colData2, Me.colDelete, Me.colIsDirty, Me.colSortOrder})
        Me.GridView1.GridControl = Me.GridControl1
        Me.GridView1.Name = "GridView1"
        Me.GridView1.OptionsBehavior.AllowAddRows = DevExpress.Utils.DefaultBoolean.[True]
        Me.GridView1.OptionsView.ColumnAutoWidth = False
        Me.GridView1.OptionsView.ShowGroupPanel = False
        Me.GridView1.ShowButtonMode = DevExpress.XtraGrid.Views.Base.ShowButtonModeEnum.ShowForFocusedRow
        Me.GridView1.SortInfo.AddRange(New DevExpress.XtraGrid.Columns.GridColumnSortInfo() {New DevExpress.XtraGrid.Columns.GridColumnSortInfo(Me.colSortOrder, DevExpress.Data.ColumnSortOrder.Ascending)})
        '
        'colExtrasDataIdPk
        '
        Me.colExtrasDataIdPk.FieldName = "ExtrasDataIdPk"
        Me.colExtrasDataIdPk.Name = "colExtrasDataIdPk"
        '
        'colExtraID
        '
        Me.colExtraID.FieldName = "ExtraID"
        Me.colExtraID.Name = "colExtraID"
        '
        'colRecordType
        '
        Me.colRecordType.FieldName = "RecordType"
        Me.colRecordType.Name = "colRecordType"
        '
        'colSchoolId
        '
        Me.colSchoolId.FieldName = "SchoolId"
        Me.colSchoolId.Name = "colSchoolId"
        '
        'colKeyValue
        '
        Me.colKeyValue.Caption = "Family Size"
        Me.colKeyValue.FieldName = "KeyValue"
        Me.colKeyValue.Name = "colKeyValue"
        Me.colKeyValue.OptionsColumn.AllowFocus = False
        Me.colKeyValue.OptionsColumn.ReadOnly = True
        Me.colKeyValue.OptionsFilter.AllowFilter = False
        Me.colKeyValue.ShowButtonMode = DevExpress.XtraGrid.Views.Base.ShowButtonModeEnum.ShowForFocusedCell
        Me.colKeyValue.Visible = True
        Me.colKeyValue.VisibleIndex = 0
        Me.colKeyValue.Width = 76
        '
        'colData1
        '
        Me.colData1.Caption = "Family Income"
        Me.colData1.ColumnEdit = Me.GridTEFamilyIncome
        Me.colData1.FieldName = "Data1"
        Me.colData1.Name = "colData1"
        Me.colData1.Visible = True
        Me.colData1.VisibleIndex = 1
        Me.colData1.Width = 134
        '
        'GridTEFamilyIncome
        '
        Me.GridTEFamilyIncome.AutoHeight = False
        Me.GridTEFamilyIncome.Mask.EditMask = "####"
        Me.GridTEFamilyIncome.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.Numeric
        Me.GridTEFamilyIncome.Name = "GridTEFamilyIncome"
        '
        'colData2
        '
        Me.colData2.FieldName = "Data2"
        Me.colData2.Name = "colData2"
        '
        'colDelete
        '
        Me.colDelete.FieldName = "Delete"
        Me.colDelete.Name = "colDelete"
        '
        'colIsDirty
        '
        Me.colIsDirty.FieldName = "IsDirty"
        Me.colIsDirty.Name = "colIsDirty"
        '
        'colSortOrder
        '
        Me.colSortOrder.Caption = "GridColumn1"
        Me.colSortOrder.FieldName = "SortOrder"
        Me.colSortOrder.Name = "colSortOrder"
        '
        'GridTEFamilySize
        '
        Me.GridTEFamilySize.AutoHeight = False
        Me.GridTEFamilySize.EditFormat.FormatString = "##"
        Me.GridTEFamilySize.EditFormat.FormatType = DevExpress.Utils.FormatType.Numeric
        Me.GridTEFamilySize.Mask.EditMask = "##"
        Me.GridTEFamilySize.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.Numeric
        Me.GridTEFamilySize.MaxLength = 2
        Me.GridTEFamilySize.Name = "GridTEFamilySize"
        '
        'BtnExit
        '
        Me.BtnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnExit.Location = New System.Drawing.Point(156, 290)
        Me.BtnExit.Name = "BtnExit"
        Me.BtnExit.Size = New System.Drawing.Size(63, 23)
        Me.BtnExit.TabIndex = 2
        Me.BtnExit.Text = "Exit"
        '
        'BtnSave
        '
        Me.BtnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnSave.Enabled = False
        Me.BtnSave.Location = New System.Drawing.Point(87, 290)
        Me.BtnSave.Name = "BtnSave"
        Me.BtnSave.Size = New System.Drawing.Size(63, 23)
        Me.BtnSave.TabIndex = 1
        Me.BtnSave.Text = "Save"
        '
        'FrmStateMedianIncome
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(231, 325)
        Me.Controls.Add(Me.BtnExit)
        Me.Controls.Add(Me.BtnSave)
        Me.Controls.Add(Me.GridControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmStateMedianIncome"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "70% State Median Income"
        CType(Me.GridControl1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ExtraDataBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GridView1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GridTEFamilyIncome, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GridTEFamilySize, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GridControl1 As DevExpress.XtraGrid.GridControl
    Friend WithEvents GridView1 As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents ExtraDataBindingSource As System.Windows.Forms.BindingSource
    Friend WithEvents colExtrasDataIdPk As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colExtraID As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colRecordType As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colSchoolId As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colKeyValue As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colData1 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colData2 As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colDelete As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colIsDirty As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colSortOrder As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents BtnExit As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnSave As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents GridTEFamilySize As DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
    Friend WithEvents GridTEFamilyIncome As DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
End Class

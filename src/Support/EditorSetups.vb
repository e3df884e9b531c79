' Builds a lookup editor that stores a RegionID while showing only RegionName, with the header,
' footer and null text cleared.
Imports DevExpress.XtraEditors.Repository

Namespace Support
Public Class EditorSetups

    Public Shared Function SetupLookUpEditForSchoolCodeReadOnlyList() As RepositoryItemLookUpEdit
        Dim ritlue As New RepositoryItemLookUpEdit

        ritlue.Columns.Add(New DevExpress.XtraEditors.Controls.LookUpColumnInfo("RegionID", "RegionID", 5))
        ritlue.Columns.Add(New DevExpress.XtraEditors.Controls.LookUpColumnInfo("RegionName", "RegionName", 60))
        ritlue.Columns("RegionID").Visible = False
        ritlue.Columns("RegionName").Visible = True
        ritlue.HighlightedItemStyle = DevExpress.XtraEditors.HighlightStyle.Skinned
        ritlue.NullText = String.Empty
        ritlue.ShowFooter = False
        ritlue.ShowHeader = False
        ritlue.PopupFormMinSize = New Size(22, 22)
        ' No data source is assigned here, so the caller's items must expose RegionID and
        ' RegionName properties for these member names to resolve.
        ritlue.ValueMember = "RegionID"
        ritlue.DisplayMember = "RegionName"
        Return ritlue
    End Function


End Class
End Namespace

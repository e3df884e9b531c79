Imports CDD801A.DataAccessLayer

Namespace Data
Public Class ExtraDataCollections
    ''' <summary>
    ''' Builds the working set of extra-data entries keyed by KeyValue. Rows read from the database
    ''' come first, then any base field with no stored row is filled with a default. A stored row
    ''' always wins over a default. For example, a table holding "ProviderCode" but not
    ''' "FTEInMinutes" yields the stored ProviderCode entry plus a new FTEInMinutes entry with Data1
    ''' "240".
    ''' </summary>
    Friend Shared Function GetExtrasDataRecords() As Dictionary(Of String, ExtraData)
        Dim aExtraDataRecords As New Dictionary(Of String, ExtraData)
        ' The Using block disposes the data access layer once the read finishes, before the
        ' defaults are added, so the connection is not held during the in-memory work below.
        Using pvDataAccessLayer As New SqlDataAccessLayer
            pvDataAccessLayer.CreateConnection(DatabaseHelper.GetConnectionString, Nothing)

            pvDataAccessLayer.Query = "G_ExtrasData_GetInfoByExtraId"
            ' The only filter passed is the constant EXTRA_ID, the same constant the default
            ' entries below receive as their ExtraID.
            pvDataAccessLayer.AddParameter("@ExtraID", Support.Constants.EXTRA_ID)

            ' The Using disposes the returned table after its rows have been copied into ExtraData
            ' objects, so nothing in the returned dictionary refers to it.
            Using pvDataTable As DataTable = pvDataAccessLayer.ExecuteDataTable
                ' A missing table yields only the default entries added below.
                If pvDataTable IsNot Nothing Then
                    ' On an empty table the upper bound is -1 and the loop body never runs.
                    For vRowIx As Integer = 0 To pvDataTable.Rows.Count - 1
                        Dim aExtraData As New ExtraData

                        ' The primary key is kept as the column's text form and later compared
                        ' with 0 and checked for sign in StoreExtrasDataRecords, so its value
                        ' decides whether a stored entry is updated, deleted or left alone.
                        aExtraData.ExtrasDataIdPk = pvDataTable.Rows(vRowIx)("ExtraDataID").ToString
                        ' Values above 255 overflow the byte conversion. Non-numeric text in this
                        ' or the other numeric columns throws on conversion.
                        aExtraData.ExtraID = CByte(pvDataTable.Rows(vRowIx)("ExtraID").ToString)
                        ' RecordType, SchoolId and KeyValue are not trimmed, unlike Data1 and
                        ' Data2, so KeyValue is used as the dictionary key exactly as stored.
                        aExtraData.RecordType = pvDataTable.Rows(vRowIx)("RecordType").ToString
                        aExtraData.SchoolId = pvDataTable.Rows(vRowIx)("SchoolID").ToString
                        aExtraData.KeyValue = pvDataTable.Rows(vRowIx)("KeyValue").ToString
                        ' DBNull converts to an empty string, so null columns load as "" and not
                        ' Nothing.
                        aExtraData.Data1 = pvDataTable.Rows(vRowIx)("Data1").ToString.Trim
                        aExtraData.Data2 = pvDataTable.Rows(vRowIx)("Data2").ToString.Trim

                        ' KeyValue must be unique among the stored rows. A duplicate makes
                        ' Dictionary.Add throw and aborts the load.
                        aExtraDataRecords.Add(aExtraData.KeyValue, aExtraData)
                    Next
                End If
            End Using
        End Using

        ' Every base field missing from the table gets a default entry with key 0 and IsDirty
        ' True. The next StoreExtrasDataRecords call therefore inserts it.
        For Each aBasekey As String In SharedObjects.BaseExtraDataFields
            ' The check compares the base field name with the untrimmed KeyValue keys added above,
            ' and it is case-sensitive. A stored "ProviderCode " with a trailing space would not
            ' match, and a default would be added beside it.
            If Not aExtraDataRecords.ContainsKey(aBasekey) Then
                Dim aExtraData As New ExtraData
                aExtraData.ExtraID = Support.Constants.EXTRA_ID
                aExtraData.Data1 = ""
                aExtraData.Data2 = ""
                ' ExtrasDataIdPk and Delete are not set here, so each default keeps the ExtraData
                ' defaults for those members.
                aExtraData.IsDirty = True

                ' Each Case sets KeyValue to the same text as the base key. A base key that
                ' matches no Case is still added below, with KeyValue and RecordType left at their
                ' ExtraData defaults.
                Select Case aBasekey

                    Case "ProviderVendor"
                        aExtraData.KeyValue = "ProviderVendor"
                        aExtraData.RecordType = SharedObjects.RecType.ProviderData
                    Case "ProviderCode"
                        aExtraData.KeyValue = "ProviderCode"
                        aExtraData.RecordType = SharedObjects.RecType.ProviderData
                    Case "ProviderFIPS"
                        aExtraData.KeyValue = "ProviderFIPS"
                        aExtraData.RecordType = SharedObjects.RecType.ProviderData
                    Case "ProviderFEINSSN"
                        aExtraData.KeyValue = "ProviderFEINSSN"
                        aExtraData.RecordType = SharedObjects.RecType.ProviderData
                    Case "ProviderZipCode"
                        aExtraData.KeyValue = "ProviderZipCode"
                        aExtraData.RecordType = SharedObjects.RecType.ProviderData
                    Case "ClientFIPS"
                        aExtraData.KeyValue = "ClientFIPS"
                        aExtraData.RecordType = SharedObjects.RecType.ProviderData
                    Case "ProviderTypeOfCare"
                        aExtraData.KeyValue = "ProviderTypeOfCare"
                        aExtraData.RecordType = SharedObjects.RecType.ProviderData
                    Case "FTEInMinutes"
                        aExtraData.KeyValue = "FTEInMinutes"
                        ' This is the only provider default with a non-empty Data1 other than the
                        ' "-1" and "F" entries below. The other provider fields start as "".
                        aExtraData.Data1 = "240"
                        aExtraData.RecordType = SharedObjects.RecType.ProviderData
                    Case "TrackingCategoryID"
                        aExtraData.KeyValue = "TrackingCategoryID"
                        ' TrackingCategoryID, TrackingItemID, QRISID and AccreditationID all
                        ' default Data1 to "-1".
                        aExtraData.Data1 = "-1"
                        aExtraData.RecordType = SharedObjects.RecType.ProviderData
                    Case "TrackingItemID"
                        aExtraData.KeyValue = "TrackingItemID"
                        aExtraData.Data1 = "-1"
                        aExtraData.RecordType = SharedObjects.RecType.ProviderData
                    Case "QRISID"
                        aExtraData.KeyValue = "QRISID"
                        aExtraData.Data1 = "-1"
                        aExtraData.RecordType = SharedObjects.RecType.ProviderData
                    Case "AccreditationID"
                        aExtraData.KeyValue = "AccreditationID"
                        aExtraData.Data1 = "-1"
                        aExtraData.RecordType = SharedObjects.RecType.ProviderData
                    Case "UseZalnevelID"
                        aExtraData.KeyValue = "UseZalnevelID"
                        ' UseZalnevelID defaults Data1 to the single character "F".
                        aExtraData.Data1 = "F"
                        aExtraData.RecordType = SharedObjects.RecType.ProviderData
                    Case "DefaultPath"
                        aExtraData.KeyValue = "DefaultPath"
                        aExtraData.RecordType = SharedObjects.RecType.ProviderData

                    ' Keys "1" to "12" are RecordType 2 rows with the whole-number defaults below
                    ' in Data1. Provider fields above are RecordType 1.
                    Case "1"
                        aExtraData.KeyValue = "1"
                        aExtraData.Data1 = "3283"
                        aExtraData.RecordType = SharedObjects.RecType.IncomeData
                    Case "2"
                        aExtraData.KeyValue = "2"
                        aExtraData.Data1 = "3283"
                        aExtraData.RecordType = SharedObjects.RecType.IncomeData
                    Case "3"
                        aExtraData.KeyValue = "3"
                        aExtraData.Data1 = "3518"
                        aExtraData.RecordType = SharedObjects.RecType.IncomeData
                    Case "4"
                        aExtraData.KeyValue = "4"
                        aExtraData.Data1 = "3908"
                        aExtraData.RecordType = SharedObjects.RecType.IncomeData
                    Case "5"
                        aExtraData.KeyValue = "5"
                        aExtraData.Data1 = "4534"
                        aExtraData.RecordType = SharedObjects.RecType.IncomeData
                    Case "6"
                        aExtraData.KeyValue = "6"
                        aExtraData.Data1 = "5159"
                        aExtraData.RecordType = SharedObjects.RecType.IncomeData
                    Case "7"
                        aExtraData.KeyValue = "7"
                        aExtraData.Data1 = "5276"
                        aExtraData.RecordType = SharedObjects.RecType.IncomeData
                    Case "8"
                        aExtraData.KeyValue = "8"
                        aExtraData.Data1 = "5394"
                        aExtraData.RecordType = SharedObjects.RecType.IncomeData
                    Case "9"
                        aExtraData.KeyValue = "9"
                        aExtraData.Data1 = "5511"
                        aExtraData.RecordType = SharedObjects.RecType.IncomeData
                    Case "10"
                        aExtraData.KeyValue = "10"
                        aExtraData.Data1 = "5628"
                        aExtraData.RecordType = SharedObjects.RecType.IncomeData
                    Case "11"
                        aExtraData.KeyValue = "11"
                        aExtraData.Data1 = "5745"
                        aExtraData.RecordType = SharedObjects.RecType.IncomeData
                    Case "12"
                        aExtraData.KeyValue = "12"
                        aExtraData.Data1 = "5863"

                        aExtraData.RecordType = SharedObjects.RecType.IncomeData

                End Select

                ' The entry is keyed by the base field name, so later lookups use the same keys as
                ' the loaded rows.
                aExtraDataRecords.Add(aBasekey, aExtraData)

            End If

        Next

        ' The caller receives one dictionary that holds the loaded entries and the dirty defaults.
        ' Passing it to StoreExtrasDataRecords persists the defaults.
        Return aExtraDataRecords
    End Function

    ''' <summary>
    ''' Only dirty entries are written, and all of them share one transaction. Nothing is committed
    ''' until every entry succeeds. Any exception triggers a rollback and is rethrown, so a partial
    ''' save never persists.
    ''' </summary>
    Friend Shared Sub StoreExtrasDataRecords(ByRef extraDataDictionary As Dictionary(Of String, ExtraData))
        ' The layer is created outside the Try so the Catch block can still reach its Transaction
        ' after the Using has ended.
        Dim pvDataAccessLayer As New SqlDataAccessLayer
        Try
            Using pvDataAccessLayer
                pvDataAccessLayer.CreateConnection(DatabaseHelper.GetConnectionString, Nothing)
                ' The transaction begins before the loop, so DeleteExtraData, SaveExtraData and
                ' UpdateExtraData all run inside it through the shared objDAL argument.
                pvDataAccessLayer.BeginTransaction()

                ' Entries are only read here. Neither IsDirty nor ExtrasDataIdPk is changed, so
                ' each entry keeps the state it had when it was passed in, and the ByRef
                ' dictionary reference is never reassigned.
                For Each pvItem As KeyValuePair(Of String, ExtraData) In extraDataDictionary
                    Dim aExtraDataTarget As ExtraData = pvItem.Value

                    ' A dirty entry with a negative key that is not marked for deletion matches no
                    ' branch and is left alone.
                    If aExtraDataTarget.IsDirty Then
                        ' Delete is checked before the key, so it takes precedence. A dirty entry
                        ' with key 57 and Delete True is removed, with key 57 and Delete False it
                        ' is updated, and with key 0 and Delete False it is inserted.
                        If aExtraDataTarget.Delete Then
                            ' An entry marked for deletion but never stored (key 0) has no row to
                            ' remove, so it is skipped.
                            If aExtraDataTarget.ExtrasDataIdPk <> 0 Then DeleteExtraData(aExtraDataTarget, pvDataAccessLayer)
                        ElseIf aExtraDataTarget.ExtrasDataIdPk = 0 Then
                            ' New entries go through the insert procedure, which takes no
                            ' @ExtraDataID. The row's key is produced by the database and is not
                            ' read back into the entry.
                            SaveExtraData(aExtraDataTarget, pvDataAccessLayer)
                        ElseIf aExtraDataTarget.ExtrasDataIdPk > 0 AndAlso aExtraDataTarget.IsDirty Then
                            UpdateExtraData(aExtraDataTarget, pvDataAccessLayer)
                        End If
                    End If

                Next
                ' The commit is reached only if every command in the loop completed without
                ' throwing.
                pvDataAccessLayer.CommitTransaction()
            End Using
        Catch ex As Exception
            ' The exception is rethrown unchanged after the rollback, so callers see the original
            ' error.
            pvDataAccessLayer.Transaction.Rollback()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Callers pass in the transaction-bearing layer, so the delete commits or rolls back together
    ''' with the rest of the batch.
    ''' </summary>
    Private Shared Sub DeleteExtraData(ByRef targetData As ExtraData, ByRef objDAL As SqlDataAccessLayer)
        objDAL.Query = "G_ExtrasData_DeleteRecord"
        ' The same data access layer runs every command in the loop. Clearing stops parameters
        ' from an earlier delete, update or insert from piling onto this one.
        objDAL.Parameters.Clear()
        objDAL.AddParameter("@ExtraDataID", targetData.ExtrasDataIdPk)

        ' The row is identified only by @ExtraDataID. KeyValue and the other fields play no part
        ' in the delete.
        objDAL.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Rewrites every column of the row named by ExtrasDataIdPk from the entry, so fields left
    ''' unchanged are written back with their current values.
    ''' </summary>
    Private Shared Sub UpdateExtraData(ByRef targetData As ExtraData, ByRef objDAL As SqlDataAccessLayer)
        objDAL.Query = "G_ExtrasData_UpdateRecord"
        objDAL.Parameters.Clear()
        objDAL.AddParameter("@ExtraDataID", targetData.ExtrasDataIdPk)
        ' ExtraID is sent as held on the entry, which is the byte converted at load time or
        ' EXTRA_ID for a default.
        objDAL.AddParameter("@ExtraID", targetData.ExtraID)
        objDAL.AddParameter("@RecordType", targetData.RecordType)
        ' SchoolID is always written as -1, whatever the entry's SchoolId holds.
        objDAL.AddParameter("@SchoolID", -1)
        objDAL.AddParameter("@KeyValue", targetData.KeyValue)
        objDAL.AddParameter("@Data1", targetData.Data1)
        objDAL.AddParameter("@Data2", targetData.Data2)
        objDAL.ExecuteNonQuery()
    End Sub

    Private Shared Sub SaveExtraData(ByRef targetData As ExtraData, ByRef objDAL As SqlDataAccessLayer)
        objDAL.Query = "G_ExtrasData_InsertRecord"
        objDAL.Parameters.Clear()
        objDAL.AddParameter("@ExtraID", targetData.ExtraID)
        objDAL.AddParameter("@RecordType", targetData.RecordType)
        ' As in the update, SchoolID is fixed at -1 rather than taken from the entry.
        objDAL.AddParameter("@SchoolID", -1)
        objDAL.AddParameter("@KeyValue", targetData.KeyValue)
        objDAL.AddParameter("@Data1", targetData.Data1)
        objDAL.AddParameter("@Data2", targetData.Data2)
        ' Runs within the caller's transaction. Unlike SaveIncomeData, this does not commit on its
        ' own.
        objDAL.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Inserts a single row in its own connection and transaction. A failure rolls back and
    ''' rethrows.
    ''' </summary>
    Public Shared Sub SaveIncomeData(ByRef targetData As ExtraData)
        ' Unlike StoreExtrasDataRecords, this ignores IsDirty, Delete and ExtrasDataIdPk and
        ' always inserts, so calling it twice for one entry produces two rows.
        Dim pvDataAccessLayer As New SqlDataAccessLayer
        Try
            Using pvDataAccessLayer
                pvDataAccessLayer.CreateConnection(DatabaseHelper.GetConnectionString, Nothing)
                pvDataAccessLayer.BeginTransaction()
                pvDataAccessLayer.Query = "G_ExtrasData_InsertRecord"
                ' The layer is new, so clearing finds nothing to remove. The call mirrors the
                ' batch helpers.
                pvDataAccessLayer.Parameters.Clear()
                pvDataAccessLayer.AddParameter("@ExtraID", targetData.ExtraID)
                pvDataAccessLayer.AddParameter("@RecordType", targetData.RecordType)
                pvDataAccessLayer.AddParameter("@SchoolID", -1)
                pvDataAccessLayer.AddParameter("@KeyValue", targetData.KeyValue)
                pvDataAccessLayer.AddParameter("@Data1", targetData.Data1)
                pvDataAccessLayer.AddParameter("@Data2", targetData.Data2)
                pvDataAccessLayer.ExecuteNonQuery()
                ' The commit covers this single insert only. It is independent of any batch that
                ' StoreExtrasDataRecords runs.
                pvDataAccessLayer.CommitTransaction()
            End Using
        Catch ex As Exception
            pvDataAccessLayer.Transaction.Rollback()
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Updates the row identified by ExtrasDataIdPk in its own connection and transaction.
    ''' </summary>
    Public Shared Sub UpdateIncomeData(ByRef targetData As ExtraData)
        ' Sends the same parameters as UpdateExtraData, including SchoolID -1, but commits at once
        ' in its own transaction instead of joining a batch.
        Dim pvDataAccessLayer As New SqlDataAccessLayer
        Try
            Using pvDataAccessLayer
                pvDataAccessLayer.CreateConnection(DatabaseHelper.GetConnectionString, Nothing)
                pvDataAccessLayer.BeginTransaction()
                pvDataAccessLayer.Query = "G_ExtrasData_UpdateRecord"
                ' The layer is fresh, so no earlier parameters are present and no clearing is
                ' needed before the first AddParameter.
                pvDataAccessLayer.AddParameter("@ExtraDataID", targetData.ExtrasDataIdPk)
                pvDataAccessLayer.AddParameter("@ExtraID", targetData.ExtraID)
                pvDataAccessLayer.AddParameter("@RecordType", targetData.RecordType)
                pvDataAccessLayer.AddParameter("@SchoolID", -1)
                pvDataAccessLayer.AddParameter("@KeyValue", targetData.KeyValue)
                pvDataAccessLayer.AddParameter("@Data1", targetData.Data1)
                pvDataAccessLayer.AddParameter("@Data2", targetData.Data2)
                pvDataAccessLayer.ExecuteNonQuery()
                pvDataAccessLayer.CommitTransaction()
            End Using
        Catch ex As Exception
            pvDataAccessLayer.Transaction.Rollback()
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the row identified by ExtrasDataIdPk in its own connection and transaction.
    ''' </summary>
    Public Shared Sub DeleteIncomeData(ByRef targetData As ExtraData)
        ' The row is removed whatever the entry's Delete or IsDirty flags hold. Only
        ' ExtrasDataIdPk is sent.
        Dim pvDataAccessLayer As New SqlDataAccessLayer
        Try
            Using pvDataAccessLayer
                pvDataAccessLayer.CreateConnection(DatabaseHelper.GetConnectionString, Nothing)
                pvDataAccessLayer.BeginTransaction()
                pvDataAccessLayer.Query = "G_ExtrasData_DeleteRecord"
                ' An entry that was never stored passes its unset key here. Unlike the batch path,
                ' no check against 0 is made first.
                pvDataAccessLayer.AddParameter("@ExtraDataID", targetData.ExtrasDataIdPk)
                pvDataAccessLayer.ExecuteNonQuery()
                pvDataAccessLayer.CommitTransaction()
            End Using
        Catch ex As Exception
            pvDataAccessLayer.Transaction.Rollback()
            Throw
        End Try
    End Sub

End Class
End Namespace

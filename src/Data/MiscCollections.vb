' Loads reference data from stored procedures into in-memory dictionaries: regions by ID, schools
' grouped by region, tracking categories with their items, two user-defined-field type IDs, and
' user-defined-field descriptions that begin with "cdd-". Each method opens its own
' SqlDataAccessLayer with the connection string from DatabaseHelper. It then sets a procedure name
' and parameters and reads the returned DataTable row by row. Several methods write into
' SharedObjects instead of returning, so callers read results from there afterwards. The tracking
' loader rebuilds its two dictionaries from scratch on each call, while the school loader only
' adds to the shared school-by-ID lookup.
Imports CDD801A.DataAccessLayer
Imports System.Data.SqlClient
Namespace Data
    Public Class MiscCollections
        ''' <summary>
        ''' Returns an empty dictionary when the procedure yields no table. A repeated RegionID
        ''' makes Dictionary.Add throw, so region IDs must be unique in the result.
        ''' </summary>
        Public Shared Function RegionDictionary() As Dictionary(Of Integer, Region)
            Dim regionDict As New Dictionary(Of Integer, Region)

            Using dal As New SqlDataAccessLayer
                dal.CreateConnection(DatabaseHelper.GetConnectionString, Nothing)

                dal.Query = "G_Regions_GetInfoDetailAll"
                ' Only ID and name are read from each row below, so logo data is not requested.
                dal.AddParameter("@IncludeLogos", False)
                Using dt = dal.ExecuteDataTable()
                    If dt IsNot Nothing Then
                        Dim r As Region
                        For i = 0 To dt.Rows.Count - 1
                            r = New Region()
                            r.RegionID = CType(dt.Rows(i)("RegionID"), Integer)
                            r.RegionName = CType(dt.Rows(i)("RegionName"), String)
                            regionDict.Add(r.RegionID, r)
                        Next
                    End If
                End Using
            End Using
            Return regionDict
        End Function

        ''' <summary>
        ''' Builds a two-level lookup whose outer key is the region ID and inner key the school ID.
        ''' For example, rows (region 1, school 10), (region 1, school 11) and (region 2, school 20)
        ''' give {1: {10, 11}, 2: {20}}. A school ID repeated within one region makes the inner Add
        ''' throw.
        ''' </summary>
        Public Shared Function SchoolByRegionDictionary() As Dictionary(Of Integer, Dictionary(Of Integer, School))
            Dim schoolDict As New Dictionary(Of Integer, Dictionary(Of Integer, School))
            Using dal As New SqlDataAccessLayer
                dal.CreateConnection(DatabaseHelper.GetConnectionString, Nothing)
                dal.Query = "G_Schools_GetInfoDetailAll"
                dal.AddParameter("@IncludeLogos", False)
                Using dt = dal.ExecuteDataTable()
                    If dt IsNot Nothing Then
                        Dim s As School
                        For i = 0 To dt.Rows.Count - 1
                            s = New School()
                            s.RegionId = CType(dt.Rows(i)("regionId"), Integer)
                            s.SchoolID = CType(dt.Rows(i)("SchoolID"), Integer)
                            ' Code, name and postal code are trimmed of surrounding padding before
                            ' they are stored.
                            s.Code = CType(dt.Rows(i)("Code"), String).Trim
                            s.SchoolName = CType(dt.Rows(i)("SchoolName"), String).Trim
                            s.ZipCode = CType(dt.Rows(i)("PostalCode"), String).Trim
                            ' Dashes are stripped from the postal code, so "12345-6789" becomes
                            ' "123456789".
                            If s.ZipCode IsNot Nothing AndAlso s.ZipCode.Length > 0 Then
                                s.ZipCode = s.ZipCode.Replace("-", "")
                            End If
                            ' The first school seen for a region creates that region's inner
                            ' dictionary, and later schools for the same region are added to it.
                            If schoolDict.ContainsKey(s.RegionId) Then
                                schoolDict(s.RegionId).Add(s.SchoolID, s)
                            Else
                                Dim childDict As New Dictionary(Of Integer, School)
                                childDict.Add(s.SchoolID, s)
                                schoolDict.Add(s.RegionId, childDict)
                            End If
                            ' Also fills the shared school-by-ID lookup as a side effect. An ID
                            ' already present keeps its first entry, and nothing here clears that
                            ' lookup, so repeated calls only add schools not seen before.
                            If Not SharedObjects.SchoolsBySchoolIDDictionary.ContainsKey(s.SchoolID) Then
                                SharedObjects.SchoolsBySchoolIDDictionary.Add(s.SchoolID, s)
                            End If
                        Next
                    End If
                End Using
            End Using
            Return schoolDict
        End Function

        ''' <summary>
        ''' Categories must load before items, because an item is kept only when its category was
        ''' loaded. Both shared dictionaries are replaced up front, so if a query throws they are
        ''' left empty or partly filled.
        ''' </summary>
        Public Shared Sub LoadTrackDictionarys()
            SharedObjects.CategoryItemDictionary = New Dictionary(Of Integer, TrackingCategory)
            SharedObjects.TrackingItemDictionary = New Dictionary(Of Integer, List(Of TrackingItem))

            ' Type ID of the Child tracking group, used below to decide which categories are kept.
            Dim trackExTId As Integer
            Try
                Using dal As New SqlDataAccessLayer()
                    dal.CreateConnection(DatabaseHelper.GetConnectionString(), Nothing)

                    dal.Query = "G_TypesTable_ReadByGroupNameAndTypeDescription"
                    dal.AddParameter("@GroupName", "TrackingEx")
                    dal.AddParameter("@TypeDescription", "Child")
                    Using dt As DataTable = dal.ExecuteDataTable()
                        ' Exactly one row is required. Zero rows or more than one raise an
                        ' exception, which aborts the whole load.
                        If dt.Rows.Count = 1 Then
                            trackExTId = CType(dt.Rows(0)("TypeID"), Integer)
                        Else
                            If dt.Rows.Count = 0 Then
                                Throw New Exception("Unable to locate Child Tracking Category Type ID")
                            ElseIf dt.Rows.Count > 1 Then
                                Throw New Exception("Duplicate Child Tracking Category Type ID")
                            End If
                        End If
                    End Using
                    ' Clears the type-lookup parameters so they are not sent with the next
                    ' procedures run on the same data access object.
                    dal.Parameters.Clear()

                    'Begin Tracking Category
                    dal.Query = "G_TrackingCategories_GetInfo"
                    Using dt2 As DataTable = dal.ExecuteDataTable()
                        If dt2 IsNot Nothing Then
                            Dim key As Integer
                            Dim newCategoryItem As TrackingCategory
                            For i As Integer = 0 To dt2.Rows.Count - 1
                                ' Only categories whose TrackingExTID equals the Child type ID are
                                ' kept. For example, with a type ID of 5, rows carrying
                                ' TrackingExTID 5 are added and all others are skipped. A repeated
                                ' TrackingCategoryID among the kept rows makes Add throw.
                                If trackExTId = CType(dt2.Rows(i)("TrackingExTID"), Integer) Then
                                    key = CType(dt2.Rows(i)("TrackingCategoryID"), Integer)

                                    newCategoryItem = New TrackingCategory(key, CType(dt2.Rows(i)("Description"), String))
                                    SharedObjects.CategoryItemDictionary.Add(key, newCategoryItem)
                                End If
                            Next
                        End If
                    End Using


                    'End Tracking Category
                    'Begin Tracking Items
                    dal.Query = "G_TrackingItems_GetInfo"
                    Using dt3 = dal.ExecuteDataTable()
                        If dt3 IsNot Nothing Then
                            Dim categoryId As Integer
                            Dim tItem As TrackingItem

                            For i As Integer = 0 To dt3.Rows.Count - 1
                                categoryId = CType(dt3.Rows(i)("TrackingCategoryID"), Integer)
                                ' Items whose category was filtered out above are dropped. The
                                ' rest are grouped into one list per category in table order, and
                                ' the first item for a category creates its list.
                                If SharedObjects.CategoryItemDictionary.ContainsKey(categoryId) Then
                                    If SharedObjects.TrackingItemDictionary.ContainsKey(categoryId) Then
                                        tItem = New TrackingItem()
                                        tItem.TrackingCategoryID = categoryId
                                        tItem.TrackingItemID = CType(dt3.Rows(i)("TrackingItemId"), Integer)
                                        tItem.Description = CType(dt3.Rows(i)("Description"), String)
                                        SharedObjects.TrackingItemDictionary(categoryId).Add(tItem)
                                    Else
                                        tItem = New TrackingItem()
                                        tItem.TrackingCategoryID = categoryId
                                        tItem.TrackingItemID = CType(dt3.Rows(i)("TrackingItemId"), Integer)
                                        tItem.Description = CType(dt3.Rows(i)("Description"), String)

                                        Dim tList As List(Of TrackingItem) = New List(Of TrackingItem)
                                        tList.Add(tItem)
                                        SharedObjects.TrackingItemDictionary.Add(categoryId, tList)
                                    End If
                                End If
                            Next
                        End If
                    End Using
                    'End Tracking Items
                End Using
            Catch ex As Exception
                ' Rethrows unchanged, so callers see the original exception and its stack trace.
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Looks up the type IDs for the Child and Account user-defined-field groups and stores
        ''' them in SharedObjects. Each lookup must return exactly one row or an exception is
        ''' thrown, and a failure on Child stops the method before Account is read.
        ''' </summary>
        Public Shared Sub LoadChildAndAccountUDFTID()
            Try
                Using dal As New SqlDataAccessLayer
                    dal.CreateConnection(DatabaseHelper.GetConnectionString, Nothing)
                    dal.Query = "G_TypesTable_ReadByGroupNameAndTypeDescription"
                    dal.AddParameter("@GroupName", "UserDefinedEx")
                    dal.AddParameter("@TypeDescription", "Child")
                    Using dt As DataTable = dal.ExecuteDataTable()
                        If dt.Rows.Count = 1 Then
                            SharedObjects.ChildUDFTid = CType(dt.Rows(0)("TypeID"), Integer)
                        Else
                            If dt.Rows.Count = 0 Then
                                Throw New Exception("Unable to locate Child User Defined Type ID")
                            ElseIf dt.Rows.Count > 1 Then
                                Throw New Exception("Duplicate Child User Defined Type ID")
                            End If
                        End If
                    End Using

                    ' Reuses the same procedure and @GroupName, changing only the type description
                    ' value for the second lookup.
                    dal.Parameters("@TypeDescription").Value = "Account"
                    Using dt As DataTable = dal.ExecuteDataTable()
                        If dt.Rows.Count = 1 Then
                            SharedObjects.AccountUDFTid = CType(dt.Rows(0)("TypeID"), Integer)
                        Else
                            If dt.Rows.Count = 0 Then
                                Throw New Exception("Unable to locate Account User Defined Type ID")
                            ElseIf dt.Rows.Count > 1 Then
                                Throw New Exception("Duplicate Account User Defined Type ID")
                            End If
                        End If
                    End Using
                End Using
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Appends to the caller's list rather than returning a new one, so existing entries stay
        ''' and repeated calls can add the same description again.
        ''' </summary>
        Public Shared Sub Load801UDFByTypeID(ByVal tid As Integer, ByVal targetList As List(Of String))
            Try
                Using dal As New SqlDataAccessLayer()
                    dal.CreateConnection(DatabaseHelper.GetConnectionString(), Nothing)
                    dal.Query = "G_UserDefinedField_GetInfoAllSchoolsByTID"
                    dal.AddParameter("@UserDefinedExTID", tid)
                    Using dt As DataTable = dal.ExecuteDataTable()
                        Dim desc As String
                        For i As Integer = 0 To dt.Rows.Count - 1
                            desc = CType(dt.Rows(i)("Description"), String)
                            ' Matching ignores surrounding spaces and letter case, so " CDD-Race "
                            ' is accepted. The stored value is trimmed but keeps its original
                            ' case.
                            If desc.Trim.ToLower.StartsWith("cdd-") Then
                                targetList.Add(desc.Trim)
                            End If
                        Next
                    End Using
                End Using
            Catch ex As Exception
                Throw
            End Try
        End Sub
    End Class
End Namespace

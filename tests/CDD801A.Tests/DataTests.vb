Imports System.Data.SqlClient

''' <summary>
''' The data jobs, each through the add-on's own code on the SQL Server stand-in.
''' </summary>
Public Class DataTests

    ''' <summary>
    ''' Each base extra-data field gets exactly one entry. Fields found in the data keep their
    ''' stored key and come back clean. Fields that are absent are filled with defaults, get key 0
    ''' and are marked dirty.
    ''' </summary>
    <Fact>
    Public Sub GetExtrasDataRecordsLoadsStoredRowsAndAddsDefaults()
        ' Each StandIn starts its own server on the next port and points DatabaseHelper at it. Its
        ' Dispose clears the connection pools and stops that server, so tests share no connection
        ' state.
        Using New StandIn()
            Dim records = ExtraDataCollections.GetExtrasDataRecords()
            ' Stored and defaulted entries together must add up to the base field list, so no
            ' field is dropped or duplicated.
            Assert.Equal(SharedObjects.BaseExtraDataFields.Count, records.Count)
            Assert.Equal(1, records("ProviderVendor").ExtrasDataIdPk)
            Assert.Equal("ABCD", records("ProviderVendor").Data1)
            Assert.False(records("ProviderVendor").IsDirty)
            ' Key 0 with IsDirty True marks an entry that a later StoreExtrasDataRecords will
            ' insert, as entry "12" shows in the next test.
            Assert.Equal(0, records("2").ExtrasDataIdPk)
            Assert.True(records("2").IsDirty)
            Assert.Equal("3283", records("2").Data1)
            Assert.Equal(2, records("2").RecordType)
            Assert.Equal("240", records("FTEInMinutes").Data1)
        End Using
    End Sub

    <Fact>
    Public Sub StoreExtrasDataRecordsWritesInOneTransaction()
        Using New StandIn()
            Dim records = ExtraDataCollections.GetExtrasDataRecords()
            ' The test sets IsDirty itself next to each change, because the store acts on entries
            ' flagged dirty.
            records("ProviderVendor").Data1 = "WXYZ"
            records("ProviderVendor").IsDirty = True
            records("3").Delete = True
            records("3").IsDirty = True
            ExtraDataCollections.StoreExtrasDataRecords(records)

            Dim stored = ExtraDataCollections.GetExtrasDataRecords()
            Assert.Equal("WXYZ", stored("ProviderVendor").Data1)
            ' Entry "12" was a dirty default from the load. The store inserted it, so it reads
            ' back with a real key above 3 and no longer dirty.
            Assert.True(stored("12").ExtrasDataIdPk > 3)
            Assert.False(stored("12").IsDirty)
            ' Deleting entry "3" removes its row, so the reload rebuilds it as a default with key
            ' 0.
            Assert.Equal(0, stored("3").ExtrasDataIdPk)

            ' A failing entry after good ones: the caller gets that failure and nothing is stored.
            stored("ProviderVendor").Data1 = "LOST"
            stored("ProviderVendor").IsDirty = True
            ' This entry leaves KeyValue unset and is added last, so the valid update to
            ' "ProviderVendor" runs before the failing insert.
            stored.Add("Broken", New ExtraData With {.ExtraID = 80, .RecordType = 1, .IsDirty = True})
            Dim failure = Assert.Throws(Of DataAccessLayerException)(Sub() ExtraDataCollections.StoreExtrasDataRecords(stored))
            ' The data layer wraps the server's SqlException as the inner exception, and its
            ' message names the rejected @KeyValue parameter.
            Assert.Contains("@KeyValue", failure.Message)
            Assert.IsType(Of SqlException)(failure.InnerException)
            ' After the reload, "3" was again a dirty default, so the failed store would have
            ' inserted it too. Key 0 and the unchanged "WXYZ" show the whole batch was rolled
            ' back.
            Dim after = ExtraDataCollections.GetExtrasDataRecords()
            Assert.Equal("WXYZ", after("ProviderVendor").Data1)
            Assert.Equal(0, after("3").ExtrasDataIdPk)
        End Using
    End Sub

    <Fact>
    Public Sub IncomeRowsAreSavedUpdatedAndDeleted()
        Using New StandIn()
            ExtraDataCollections.SaveIncomeData(New ExtraData With {.ExtraID = 80, .RecordType = 2, .KeyValue = "5", .Data1 = "4400"})
            ' Reading the row back gives it the primary key it was stored under. UpdateIncomeData
            ' and DeleteIncomeData act on that saved object.
            Dim saved = ExtraDataCollections.GetExtrasDataRecords()("5")
            Assert.Equal("4400", saved.Data1)

            saved.Data1 = "4500"
            ExtraDataCollections.UpdateIncomeData(saved)
            Assert.Equal("4500", ExtraDataCollections.GetExtrasDataRecords()("5").Data1)

            ExtraDataCollections.DeleteIncomeData(saved)
            ' Once its row is deleted, key "5" falls back to a default entry with key 0.
            Assert.Equal(0, ExtraDataCollections.GetExtrasDataRecords()("5").ExtrasDataIdPk)
        End Using
    End Sub

    <Fact>
    Public Sub LoadChildRecordsBuildsValidatedReportRows()
        Using New StandIn()
            ' The schools must be loaded first. Each record takes its school code and zip from the
            ' school, so "958141234" replaces the "958140000" passed below.
            SharedObjects.LoadRegionSchoolDictionaries()
            ChildRecordCollections.LoadChildRecords(1, 11, 2026, "1234ABC", "06067", "123456789", "958140000", "06067", "2", True, -1, 1, 1)

            ' Records are grouped by an outer key (1 and 2) and then by an inner key (501, 502).
            Assert.Equal({1, 2}, SharedObjects.CDD801ADictionary.Keys.OrderBy(Function(k) k).ToArray())
            Dim maya = SharedObjects.CDD801ADictionary(1)(501)
            Assert.Equal("", maya.ValidateMesssage)
            Assert.True(maya.ValidRecord)
            Assert.Equal("Maya", maya.ChildFirstName)
            Assert.Equal("N1", maya.SchoolCode)
            Assert.Equal("958141234", maya.ProviderZipCode)
            ' The month and year arguments (11, 2026) are combined into "11/2026".
            Assert.Equal("11/2026", maya.ReportMonthYear)
            Assert.Equal("N", maya.ChildIsPartTimeCare)
            Assert.Equal("Rosa", maya.HeadOfHouseholdFirstName)
            Assert.Equal("958145678", maya.HeadOfHouseholdZipCode)
            Assert.Equal("2001", maya.FICN)
            Assert.Equal(3, maya.FamilySize)
            Assert.Equal(4100, maya.FamilyMonthlyIncome)
            Assert.Equal("A", maya.ReasonForService)
            Assert.Equal("Y", maya.ChildRaceAsian)
            Assert.Equal("N", maya.ChildHasIEP)
            Assert.Equal(New Date(2025, 9, 3), maya.ServiceDate)

            Dim leo = SharedObjects.CDD801ADictionary(2)(502)
            Assert.Equal("Y", leo.ChildIsPartTimeCare)
            Assert.Equal(2, leo.FamilySize)
            ' Leo has no child start date, so validation marks the record invalid and records the
            ' reason in its message.
            Assert.False(leo.ValidRecord)
            Assert.Contains("Child Start Date is required", leo.ValidateMesssage)
        End Using
    End Sub

    <Fact>
    Public Sub LoadRegionSchoolDictionariesGroupsSchoolsByRegion()
        Using New StandIn()
            SharedObjects.LoadRegionSchoolDictionaries()
            ' RegionsList comes out ordered North then South. SchoolsByRegionDictionary is indexed
            ' by region id, then by school id.
            Assert.Equal({"North", "South"}, SharedObjects.RegionsList.Select(Function(r) r.RegionName).ToArray())
            Assert.Equal("South One", SharedObjects.SchoolsByRegionDictionary(2)(2).SchoolName)
            Assert.Equal("N1", SharedObjects.SchoolsBySchoolIDDictionary(1).Code)
            Assert.Equal("958141234", SharedObjects.SchoolsBySchoolIDDictionary(1).ZipCode)
        End Using
    End Sub

    <Fact>
    Public Sub InitializeTrackingKeysKeepsTheChildCategories()
        Using New StandIn()
            SharedObjects.InitializeTrackingKeys()
            ' Only category 1 is kept, and its tracking items keep their stored order.
            Assert.Equal({1}, SharedObjects.CategoryItemDictionary.Keys.ToArray())
            Assert.Equal({"Subsidized", "Private"}, SharedObjects.TrackingItemDictionary(1).Select(Function(i) CStr(i.Description)).ToArray())
        End Using
        ' This data file holds no types at all, so the category id lookup cannot succeed.
        Dim noTypes = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NoTypes.xml")
        IO.File.WriteAllText(noTypes, "<Data />")
        Using New StandIn("NoTypes.xml")
            ' Assert.Throws matches the exact type, so the helper must throw a plain Exception,
            ' not a subclass.
            Dim failure = Assert.Throws(Of Exception)(Sub() SharedObjects.InitializeTrackingKeys())
            Assert.Equal("Unable to locate Child Tracking Category Type ID", failure.Message)
        End Using
    End Sub

    <Fact>
    Public Sub MissingUserDefinedFieldsAreFoundAndCreated()
        Using New StandIn()
            MiscCollections.LoadChildAndAccountUDFTID()
            Assert.Equal(11, SharedObjects.ChildUDFTid)
            Assert.Equal(12, SharedObjects.AccountUDFTid)
            Dim childFields As New List(Of String)
            ' Load801UDFByTypeID appends to the list it is given rather than returning a new one.
            MiscCollections.Load801UDFByTypeID(SharedObjects.ChildUDFTid, childFields)
            Assert.Equal(7, childFields.Count)
            Assert.DoesNotContain("Allergies", childFields)

            ' "CDD-Race" already exists for this type, so only its insert fails. The other two
            ' names are still inserted, and the returned text reports the one failure.
            Dim message = UDFBuilder.BuildAndInsertMissingUDFS(New List(Of String) From {"CDD-TypeOfCare", "CDD-QRISCode", "CDD-Race"}, SharedObjects.ChildUDFTid)
            Assert.StartsWith("Attempt to insert CDD-Race has failed.  Error Message: Violation of UNIQUE KEY", message)
            ' Splitting on the phrase gives one piece more than the number of failures, so one
            ' failure gives two pieces.
            Assert.Equal(1, message.Split({"Attempt to insert"}, StringSplitOptions.None).Length - 1)
            ' The loader appends, so the list is cleared before the reload. The count then rises
            ' from 7 to 9.
            childFields.Clear()
            MiscCollections.Load801UDFByTypeID(SharedObjects.ChildUDFTid, childFields)
            Assert.Contains("CDD-TypeOfCare", childFields)
            Assert.Contains("CDD-QRISCode", childFields)
            Assert.Equal(9, childFields.Count)
        End Using
    End Sub

    <Fact>
    Public Sub DatabaseFactsComeFromExtendedProperties()
        Using New StandIn()
            Assert.Equal(New Version(6, 2, 1, 0), DatabaseHelper.GetDatabaseVersion())
            Assert.Equal("KEY-42", DatabaseHelper.GetDatabaseInstallmentKey())
        End Using
    End Sub

    <Fact>
    Public Sub ServerErrorsSurfaceAsDataAccessLayerKinds()
        Using standIn As New StandIn()
            Using dal As New SqlDataAccessLayer()
                dal.CreateConnection(DatabaseHelper.GetConnectionString())
                ' Type 11 with "CDD-Race" repeats an existing field, so the server's unique key
                ' violation reaches the caller as the specific exception type.
                Dim duplicate As New UserDefinedField With {.UserDefinedExTId = 11, .Description = "CDD-Race", .DataClass = "dec", .Active = True}
                Assert.Throws(Of DataAccessLayerUniqueConstraintException)(Sub() duplicate.Insert(dal))
            End Using
            Using dal As New SqlDataAccessLayer()
                ' A wrong password surfaces as the login exception type, and its inner
                ' SqlException keeps SQL Server's login-failed number, 18456.
                Dim failure = Assert.Throws(Of DataAccessLayerLoginException)(Sub() dal.CreateConnection(standIn.ConnectionString("wrong")))
                Assert.Equal(18456, CType(failure.InnerException, SqlException).Number)
            End Using
        End Using
    End Sub

End Class

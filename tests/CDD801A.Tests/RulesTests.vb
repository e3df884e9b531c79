''' <summary>
''' ChildRecord's rules and DatabaseHelper's value helpers, which need no server.
''' </summary>
Public Class RulesTests

    ''' <summary>
    ''' Builds a record that passes every rule. Some codes are lowercase ("n", "a", "y") so Validate
    ''' can be seen uppercasing them.
    ''' </summary>
    Private Shared Function ValidRecord() As ChildRecord
        Dim record As New ChildRecord(1, 1001, "N1", 501, "A501", "Maya", "R", "Lopez", New Date(2021, 4, 12), "F", "11/2026",
                                      "1234ABC", "123456789", "06067", "958140000", "06067", "02", 1, 1) With {
            .FICN = "F1", .HeadOfHouseholdFirstName = "Rosa", .HeadOfHouseholdLastName = "Lopez", .HeadOfHouseholdZipCode = "958145678",
            .TANFCalWorkCashAidRecipient = "n", .FamilySize = 3, .FamilyMonthlyIncome = 4000, .ReasonForService = "a",
            .ChildEthnicity = "y", .ChildHasIEP = "N", .ChildPrimaryLanguage = "02", .ChildStartDate = New Date(2025, 9, 2),
            .FamilyStartDate = New Date(2025, 9, 1), .ServiceDate = New Date(2025, 9, 3), .ProgramCode1 = "CCTR", .Submit = True}
        ' Race(2) sets the second race flag (Asian, in the order checked below) to "Y", which
        ' satisfies the rule requiring at least one race.
        record.Race(2)
        Return record
    End Function

    <Fact>
    Public Sub ValidateAcceptsACompleteRecordAndNormalizesCodes()
        Dim record = ValidRecord()
        ' Validation also uppercases codes in place, so "n" and "a" read back as "N" and "A".
        record.Validate()
        Assert.Equal("", record.ValidateMesssage)
        Assert.True(record.ValidRecord)
        Assert.True(record.Submit)
        Assert.Equal("N", record.TANFCalWorkCashAidRecipient)
        Assert.Equal("A", record.ReasonForService)
    End Sub

    <Fact>
    Public Sub ValidateCollectsEveryFailure()
        ' Each of the following lines breaks one rule. They show that Validate keeps checking
        ' after the first failure and joins every message.
        Dim record = ValidRecord()
        ' 16 characters, one past the 15-character limit.
        record.FICN = "1234567890123456"
        record.HeadOfHouseholdSSN = "12345678A"
        record.FamilySize = 13
        ' 10000 is one past the top of the 0 to 9999 range.
        record.FamilyMonthlyIncome = 10000
        record.ChildIsEnglishLearner = "X"
        record.ProgramCode1 = ""
        record.ProgramCode2 = "AB"
        record.QRISParticipation = 2
        record.TypeOfChildCare = ""
        ' NULLDATE counts as a missing date, so the required-date rule fires.
        record.FamilyStartDate = Support.Constants.NULLDATE
        record.Validate()

        Assert.False(record.ValidRecord)
        ' A failed validation also clears Submit.
        Assert.False(record.Submit)
        For Each expected In {"When used, FICN cannot exceed 15 characters.", "When used, Head of Household SSN must be nine digits.",
                              "Family Size must be in range 1-12.", "The monthly must be in range 0 and 9999.",
                              "Child is English Learner must be Y, N or blank.", "Program Code 1 is required",
                              "Program code 2 cannot be used if Program Code 1 is blank.", "QRIS Participation must be 0,1,7,8.",
                              "Family Start Date is required", "Type of Child Care must be"}
            Assert.Contains(expected, record.ValidateMesssage)
        Next
        ' FICN is still present, so the rule needing either FICN or its alternative does not fire.
        ' The race flag from ValidRecord is also still set.
        Assert.DoesNotContain("Either FICN", record.ValidateMesssage)
        Assert.DoesNotContain("Race", record.ValidateMesssage)
    End Sub

    <Fact>
    Public Sub RaceSetsOneFlagAndAnUnknownIndexNone()
        Dim record = ValidRecord()
        ' Race(3) sets the third flag and resets the others to "N", including the Asian flag set
        ' by ValidRecord.
        record.Race(3)
        Assert.Equal({"N", "N", "Y", "N", "N"}, {record.ChildRaceAmericanIndianOrAlaskNative, record.ChildRaceAsian,
                     record.ChildRaceBlackOrAfricanAmerican, record.ChildRaceNativeHawaiianOrPacificIslander, record.ChildRaceWhite})
        ' An index outside 1 to 5 leaves every flag "N". The race rule then fails alone, and its
        ' message ends with a new line.
        record.Race(9)
        record.Validate()
        Assert.Equal("At least one child race field must contain a Y." & Environment.NewLine, record.ValidateMesssage)
    End Sub

    <Fact>
    Public Sub IncomeGreater70PercentComparesWithTheFamilySizeLimit()
        ' The limit is looked up in the shared ExtraDataDictionary by family size as a string key.
        ' Only size 3 has a limit here, 5000.
        SharedObjects.ExtraDataDictionary = New Dictionary(Of String, ExtraData) From {{"3", New ExtraData With {.KeyValue = "3", .Data1 = "5000"}}}
        Dim record As New ChildRecord With {.FamilyMonthlyIncome = 5000}
        ' FamilySize is still 0, and there is no key "0", so the result is unknown ("U").
        Assert.Equal("U", record.IncomeGreater70Percent)
        record.FamilySize = 3
        ' Income 5000 against limit 5000 is not greater, so the result is "N". At 5001 it becomes
        ' "Y". Size 4 has no limit and gives "U" again.
        Assert.Equal("N", record.IncomeGreater70Percent)
        record.FamilyMonthlyIncome = 5001
        Assert.Equal("Y", record.IncomeGreater70Percent)
        record.FamilySize = 4
        Assert.Equal("U", record.IncomeGreater70Percent)
    End Sub

    <Fact>
    Public Sub NullableHelpersMapDatabaseNulls()
        ' Strings are trimmed at both ends. DBNull becomes Nothing for strings, booleans and
        ' decimals, but becomes NULLDATE for dates.
        Assert.Equal("a b", DatabaseHelper.NullableString(" a b "))
        Assert.Null(DatabaseHelper.NullableString(DBNull.Value))
        Assert.Equal(Support.Constants.NULLDATE, DatabaseHelper.NullableDate(DBNull.Value))
        Assert.Equal(New Date(2026, 1, 2), DatabaseHelper.NullableDate(New Date(2026, 1, 2)))
        Assert.Null(DatabaseHelper.NullableBoolean(DBNull.Value))
        Assert.True(DatabaseHelper.NullableBoolean(True))
        Assert.Null(DatabaseHelper.NullableDecimal(Nothing))
        Assert.Equal(2.5D, DatabaseHelper.NullableDecimal(2.5D))
        ' A non-string value is not converted, and the cast fails.
        Assert.Throws(Of InvalidCastException)(Function() DatabaseHelper.NullableString(5))
    End Sub

    <Fact>
    Public Sub CompareByteArraysComparesLengthAndContent()
        ' Two Nothing arrays count as equal. Nothing against an empty array does not. Arrays of
        ' different length are unequal before their contents are even compared.
        Assert.True(DatabaseHelper.CompareByteArrays(Nothing, Nothing))
        Assert.False(DatabaseHelper.CompareByteArrays(Nothing, New Byte() {}))
        Assert.False(DatabaseHelper.CompareByteArrays({1, 2}, {1, 2, 3}))
        Assert.False(DatabaseHelper.CompareByteArrays({1, 2}, {1, 3}))
        Assert.True(DatabaseHelper.CompareByteArrays({1, 2}, {1, 2}))
    End Sub

End Class

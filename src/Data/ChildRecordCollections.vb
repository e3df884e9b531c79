Imports System.Collections.Generic
Imports CDD801A.DataAccessLayer
Imports System.Data
Imports System.Data.SqlClient


Namespace Data
''' <summary>
''' Loads the report rows for one region and month into SharedObjects.CDD801ADictionary. The outer
''' key is ChildSchoolID and the inner key is AccountID.
''' </summary>
Public Class ChildRecordCollections
    ''' <summary>
    ''' Callers receive the result through SharedObjects.CDD801ADictionary. Every record is
    ''' validated before return.
    ''' </summary>
    Public Shared Sub LoadChildRecords(regionId As Integer, month As Integer, year As Integer, providerNumber As String, providerFIPS As String, providerFEINSNN As String, providerZipCode As String, clientFIPS As String, typeOfCare As String, useZalnevelID As Boolean, trackingCategoryID As Integer, qrisID As Integer, accreditation As Integer)
        Try
            'create the Dictionary here since it is populated in a number of methods
            SharedObjects.CDD801ADictionary = New Dictionary(Of Integer, Dictionary(Of Integer, ChildRecord))

            Using dal As New SqlDataAccessLayer
                dal.CreateConnection(DatabaseHelper.GetConnectionString(), Nothing)

                dal.Query = "AR_CDD810A"
                dal.AddParameter("@RegionID", regionId)
                dal.AddParameter("@Month", month)
                dal.AddParameter("@Year", year)
                dal.AddParameter("@TrackingID", trackingCategoryID)

                Using ds As DataSet = dal.ExecuteDataSet

                    ' The five tables are read by position, so the stored procedure's result-set
                    ' order must match the indexes used below.
                    If ds.Tables.Count <> 5 Then
                        Throw New System.ArgumentException(ds.Tables.Count & " tables created but 5 required")
                    End If

                    'declare the dictionary used for Child UDF assignments later
                    Dim personIDChildSchoolIDsDict As New Dictionary(Of Integer, List(Of Integer))

                    'declare the dictionary used for accountID - for populating account level UDFs
                    Dim accountKeyChildSchoolIDsDict As New Dictionary(Of Integer, List(Of Integer))

                    'create the month year string once
                    Dim reportMonthYear As String = month.ToString("00") & "/" & year.ToString("0000")

                    'process the base level information
                    ProcessChildBaseTable(ds.Tables(0),
                                          reportMonthYear,
                                          providerNumber,
                                          providerFIPS,
                                          providerFEINSNN,
                                          providerZipCode,
                                          clientFIPS,
                                          typeOfCare,
                                          qrisID,
                                          accreditation,
                                          personIDChildSchoolIDsDict)

                    'process the child time cards
                    ProcessChildTimeCards(ds.Tables(1))

                    'process the Account Payer data so we can get the account details
                    ProcessAccountPayer(ds.Tables(2), useZalnevelID, accountKeyChildSchoolIDsDict)

                    'process the child UDF data
                    ProcessChildUDF(ds.Tables(3), personIDChildSchoolIDsDict)

                    ProcessAccountUDF(ds.Tables(4), accountKeyChildSchoolIDsDict)
                End Using

                'run through the CDD801A dictionary and call each ChildRecord's Validate method
                For Each childRecordDict In SharedObjects.CDD801ADictionary
                    For Each childRecord In childRecordDict.Value
                        childRecord.Value.Validate()
                    Next
                Next
            End Using
        Catch ex As Exception
            ' Rethrows with the original stack, so any bad row aborts the whole load.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Creates one ChildRecord per ChildSchoolID/AccountID pair and fills the
    ''' PersonID-to-ChildSchoolIDs map used by child UDFs.
    ''' </summary>
    Private Shared Sub ProcessChildBaseTable(ByRef table As DataTable, reportMonthYear As String, providerNumber As String, providerFIPS As String, providerFEINSNN As String, providerZipCode As String, headOfHouseholdFIPSCode As String, typeOfChildCare As String, qrisID As Integer, accreditationId As Integer, ByRef personIDChildSchoolIDsDict As Dictionary(Of Integer, List(Of Integer)))
        'NOTE that this method adds to the SharedObjects.CDD801ADictionary
        Try
            Dim childSchoolID As Integer
            Dim personID As Integer
            Dim schoolID As Integer
            Dim locationCode As String
            Dim accountKey As String
            Dim accountID As Integer
            Dim firstName As String
            Dim middleInit As String
            Dim lastName As String
            Dim DOB As DateTime
            Dim gender As String
            Dim locationZipCode As String

            Dim childRecord As ChildRecord

            For Each dataRow As DataRow In table.Rows
                childSchoolID = dataRow("ChildSchoolID")
                personID = dataRow("PersonID")
                schoolID = dataRow("SchoolID")
                ' The dictionary indexer throws if a SchoolID from the table is not loaded in
                ' SchoolsBySchoolIDDictionary.
                locationCode = SharedObjects.SchoolsBySchoolIDDictionary(schoolID).Code
                accountKey = dataRow("AccountKey")
                accountID = dataRow("AccountID")
                ' CStr throws on DBNull, so these columns must be non-null.
                firstName = CStr(dataRow("FirstName")).Trim
                middleInit = CStr(dataRow("MiddleInit")).Trim
                lastName = CStr(dataRow("LastName")).Trim
                DOB = dataRow("DOB")
                gender = CStr(dataRow("Gender")).Trim

                'use the schoolID to call into the Schools dictionary and get the zip code
                If SharedObjects.SchoolsBySchoolIDDictionary(schoolID).ZipCode IsNot Nothing AndAlso SharedObjects.SchoolsBySchoolIDDictionary(schoolID).ZipCode.Trim.Length > 0 Then
                    locationZipCode = SharedObjects.SchoolsBySchoolIDDictionary(schoolID).ZipCode
                Else
                    locationZipCode = providerZipCode
                End If

                childRecord = New ChildRecord(childSchoolID, personID, locationCode, accountID, accountKey, firstName, middleInit, lastName, DOB, gender, reportMonthYear, providerNumber, providerFEINSNN, providerFIPS, locationZipCode, headOfHouseholdFIPSCode, typeOfChildCare, qrisID, accreditationId)

                'this table can have duplicate rows, only add the child record if it is not already in the dictionary
                If SharedObjects.CDD801ADictionary.ContainsKey(childSchoolID) Then
                    If Not SharedObjects.CDD801ADictionary(childSchoolID).ContainsKey(accountID) Then
                        'they key is composed of the two fields, so don't try to querty the dictionary before adding it, because two keys can reference different objects
                        SharedObjects.CDD801ADictionary(childSchoolID).Add(accountID, childRecord)
                    Else
                        'don't add the record because it already exists
                    End If
                Else
                    'the outer key - ChildSchoolID - is not in the dictionary, since the value is a Dictionary, an instance needs to be created BEFORE checking for the inner key's existence
                    Dim tempDict As New Dictionary(Of Integer, ChildRecord)
                    tempDict.Add(accountID, childRecord)
                    SharedObjects.CDD801ADictionary.Add(childSchoolID, tempDict)
                End If

                'populate the dictionary needed for UDF assignment since they join on person and not child and school - both at the account level yet the value for each is different
                If Not personIDChildSchoolIDsDict.ContainsKey(personID) Then
                    Dim tempList As New List(Of Integer)
                    tempList.Add(childSchoolID)
                    personIDChildSchoolIDsDict.Add(personID, tempList)
                Else
                    If Not personIDChildSchoolIDsDict(personID).Contains(childSchoolID) Then
                        personIDChildSchoolIDsDict(personID).Add(childSchoolID)
                    End If
                End If

            Next

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Sets ChildIsPartTimeCare from the month's time cards. ChildSchoolIDs with time cards but no
    ''' base record are skipped, and records with no time cards keep their existing value.
    ''' </summary>
    Private Shared Sub ProcessChildTimeCards(ByRef dataTable As DataTable)
        'NOTE: THIS METHOD USES SharedObjects.FTE to determine the level of part time/full time care status for each child at the location in the given month
        Try
            'keys are ChildSchoolIDs; Dictionary values are TargetDates & total minutes, since more than 1 attendance entry can exist for a child for a target date, the date total minutes for a target date are combined
            Dim childSchoolTimeCardsDict As New Dictionary(Of Integer, Dictionary(Of Date, Integer))

            Dim childSchoolID As Integer
            Dim punchInDate As Date
            Dim punchInMinute As Integer
            Dim punchOutDate As Date
            Dim punchOutMinute As Integer
            'a single day can have no more than 1440 minutes (24hours * 60 minutes)
            Dim actualMinutes As Integer

            For Each dataRow As DataRow In dataTable.Rows
                childSchoolID = dataRow("ChildSchoolID")
                punchInDate = CDate(dataRow("PunchInDate")).Date
                punchInMinute = dataRow("PunchInMinute")
                punchOutDate = CDate(dataRow("PunchOutDate")).Date
                punchOutMinute = dataRow("PunchOutMinute")

                ' Minutes are treated as minutes since midnight, and only the date part of each
                ' punch is compared.
                If punchInDate = punchOutDate Then
                    'subtract the punchInMinutes from the punchOutMinutes
                    actualMinutes = punchOutMinute - punchInMinute
                    'add this information to the dictionary
                    AddToChildTimeCardDictionary(childSchoolTimeCardsDict, childSchoolID, punchInDate, actualMinutes)
                Else
                    'get the total minutes for the first day
                    actualMinutes = 1440 - punchInMinute
                    AddToChildTimeCardDictionary(childSchoolTimeCardsDict, childSchoolID, punchInDate, actualMinutes)
                    'get the total minutes for the last day
                    AddToChildTimeCardDictionary(childSchoolTimeCardsDict, childSchoolID, punchOutDate, punchOutMinute)
                End If
            Next
            Dim totaldaysOfCare As Integer
            Dim actualsDayMinutes As Integer
            Dim actualsIsFullDay As Boolean

            'the childSchoolTimeCardsDict dictionary is a master list of school/date actuals
            For Each KVPchildSchoolIDs In childSchoolTimeCardsDict
                ' Reset for each ChildSchoolID so one child's net count never carries into the
                ' next.
                totaldaysOfCare = 0

                'get the child from the CDD801ADictionary dictionary
                If SharedObjects.CDD801ADictionary.ContainsKey(KVPchildSchoolIDs.Key) Then
                    'add the total days to the totaldaysOfCare variable
                    For Each KVPActuals In KVPchildSchoolIDs.Value
                        actualsDayMinutes = KVPActuals.Value
                        'set the actualsIsFullDay flag
                        actualsIsFullDay = (actualsDayMinutes > SharedObjects.FTEInMinutes)
                        ' Each full day adds one and each part day subtracts one, so the sign of
                        ' the total decides the status. The count of days is not the measure.
                        If actualsIsFullDay Then
                            totaldaysOfCare += 1
                        Else
                            'part time care
                            totaldaysOfCare -= 1
                        End If
                    Next

                    'find the child's record for the school in CDD801ADictionary
                    'use the ChildID to reference the CDD801ADictionary dictionary
                    For Each KVPaccountKeys In SharedObjects.CDD801ADictionary(KVPchildSchoolIDs.Key)

                        'the child's full day and part day counts for the month determine their care status at the school
                        KVPaccountKeys.Value.ChildIsPartTimeCare = IIf(totaldaysOfCare <= 0, "Y", "N")
                    Next
                Else
                    'not found in the CDD801ADictionary dictionary
                End If
            Next

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Adds minutes to a child's date total, creating the inner dictionary or the date entry on
    ''' first use.
    ''' </summary>
    Private Shared Sub AddToChildTimeCardDictionary(ByRef childSchoolTimeCardsDict As Dictionary(Of Integer, Dictionary(Of Date, Integer)), childSchoolID As Integer, targetDate As Date, actualMinutes As Integer)
        If childSchoolTimeCardsDict.ContainsKey(childSchoolID) Then
            If childSchoolTimeCardsDict(childSchoolID).ContainsKey(targetDate) Then
                ' Several punches on the same date are summed before the full/part-day test, so
                ' two 3-hour visits count as one 6-hour day.
                childSchoolTimeCardsDict(childSchoolID)(targetDate) += actualMinutes
            Else
                childSchoolTimeCardsDict(childSchoolID).Add(targetDate, actualMinutes)
            End If
        Else
            Dim tempDict As New Dictionary(Of Date, Integer)
            tempDict.Add(targetDate, actualMinutes)
            childSchoolTimeCardsDict.Add(childSchoolID, tempDict)
        End If
    End Sub

    ''' <summary>
    ''' Copies head-of-household details onto existing records and builds the
    ''' AccountID-to-ChildSchoolIDs map used by account UDFs.
    ''' </summary>
    Private Shared Sub ProcessAccountPayer(ByRef dataTable As DataTable, useZalnevelID As Boolean, ByRef accountIDChildSchoolIDsDict As Dictionary(Of Integer, List(Of Integer)))
        'NOTE THAT THIS METHOD CANNOT ADD NEW OBJECTS TO THE CDD801ADictionary dictionary because it does not have an amount or payment date

        Try
            Dim childSchoolID As Integer
            Dim accountID As Integer
            Dim firstName As String
            Dim lastName As String
            Dim middleInit As String
            Dim personID As Integer
            Dim postalCode As String

            For Each dataRow As DataRow In dataTable.Rows
                childSchoolID = dataRow("ChildSchoolID")
                accountID = dataRow("AccountID")
                ' Assigning DBNull to a String throws, so these columns must be non-null.
                firstName = dataRow("FirstName")
                lastName = dataRow("LastName")
                middleInit = dataRow("MiddleInit")
                personID = dataRow("PersonID")
                postalCode = dataRow("PostalCode")
                ' For example, "12345-6789" becomes "123456789".
                postalCode = postalCode.Replace("-", "")

                'this dictionary should only have records created from amount, payment date, TIPS and relation code
                If SharedObjects.CDD801ADictionary.ContainsKey(childSchoolID) Then
                    'reference the object for the key and set the values
                    Dim dict As Dictionary(Of Integer, ChildRecord) = SharedObjects.CDD801ADictionary(childSchoolID)

                    'the first ZalneVelID is only first at this level
                    If dict.ContainsKey(accountID) Then

                        dict(accountID).HeadOfHouseholdFirstName = firstName.Trim
                        dict(accountID).HeadOfHouseholdLastName = lastName.Trim
                        dict(accountID).HeadOfHouseholdMiddleInitial = middleInit.Trim
                        'flag indicating to use UDF data if it exists
                        If useZalnevelID Then dict(accountID).FICN = personID
                        'the PostalCode is stored in the database without the hyphen
                        dict(accountID).HeadOfHouseholdZipCode = postalCode
                    End If

                    ' The account map is filled even when this AccountID has no record under the
                    ' ChildSchoolID. ProcessAccountUDF filters by AccountID later. Unlike the
                    ' person map, ChildSchoolIDs are not deduplicated here.
                    If accountIDChildSchoolIDsDict.ContainsKey(accountID) Then
                        accountIDChildSchoolIDsDict(accountID).Add(childSchoolID)
                    Else
                        Dim tempList As New List(Of Integer)
                        tempList.Add(childSchoolID)
                        accountIDChildSchoolIDsDict.Add(accountID, tempList)
                    End If
                End If

            Next
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Groups child UDF rows by PersonID, then applies them to all of that person's records.
    ''' </summary>
    Private Shared Sub ProcessChildUDF(dataTable As DataTable, personIDChildSchoolIDsDict As Dictionary(Of Integer, List(Of Integer)))
        'NOTE THAT THIS METHOD CANNOT ADD NEW OBJECTS TO THE CDD801ADictionary dictionary because it does not have an amount or payment date

        Try
            'this dictionary takes all the UDFObjects for each TargetID - PersonID
            Dim personIDUDFObjectsDict As New Dictionary(Of Integer, List(Of UDFObject))


            'process the data and create a dictionary of Key = PersonID; Value = List of UDFObject instances for this PersonID
            'in can be the case that the same person has two child records at the location - different ZalnevelIDs due to being transferred
            For Each dataRow As DataRow In dataTable.Rows

                Dim udfObject As New UDFObject
                With udfObject
                    .TargetID = dataRow("TargetID")
                    .Description = dataRow("Description")
                    .Value = GetValueFromUDFRecord(dataRow)
                End With
                'if the user removed the UDF data only use the UDFObject if it has data
                'only use the udfObject if its TargetID - PersonID are in the personIDChildSchoolIDsDict dictionary
                If udfObject.Value IsNot Nothing AndAlso personIDChildSchoolIDsDict.ContainsKey(udfObject.TargetID) Then

                    'don't check if the collection already has an entry, UDF data can be added more than once by accident and
                    'therefore it is possible that two records exist with different child values
                    If personIDUDFObjectsDict.ContainsKey(udfObject.TargetID) Then
                        'add it to the list
                        personIDUDFObjectsDict(udfObject.TargetID).Add(udfObject)
                    Else
                        'create a new entry
                        'create the list and add the UDFObject instance to it
                        Dim tempList As New List(Of UDFObject)
                        tempList.Add(udfObject)

                        'add it to the dictionary
                        personIDUDFObjectsDict.Add(udfObject.TargetID, tempList)
                    End If
                End If
            Next

            'assign the UDFObject values for each child at the school for the target year
            For Each personIDUDFObjects In personIDUDFObjectsDict
                ' The filter above guarantees the PersonID key exists, so this indexer cannot
                ' miss.
                ProcessUDFAssignments(personIDUDFObjects.Value, personIDChildSchoolIDsDict(personIDUDFObjects.Key))
            Next
        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Groups account UDF rows by AccountID, then applies them only to records with that AccountID.
    ''' </summary>
    Private Shared Sub ProcessAccountUDF(dataTable As DataTable, accountIDChildSchoolIDsDict As Dictionary(Of Integer, List(Of Integer)))
        'NOTE THAT THIS METHOD CANNOT ADD NEW OBJECTS TO THE CDD801ADictionary dictionary because it does not have an amount or payment date

        Try
            'this dictionary takes all the UDFObjects for each TargetID - accountID
            Dim accountIDUDFObjectsDict As New Dictionary(Of Integer, List(Of UDFObject))


            'process the data and create a dictionary of Key = accountID; Value = List of UDFObject instances for this accountID
            'in can be the case that the same person has two child records at the location - different ZalnevelIDs due to being transferred
            For Each dataRow As DataRow In dataTable.Rows

                Dim udfObject As New UDFObject
                With udfObject
                    .TargetID = dataRow("TargetID")
                    .Description = dataRow("Description")
                    .Value = GetValueFromUDFRecord(dataRow)
                End With
                'if the user removed the UDF data only use the UDFObject if it has data
                'only use the udfObject if its TargetID - accountID are in the accountIDChildSchoolIDsDict dictionary
                If udfObject.Value IsNot Nothing AndAlso accountIDChildSchoolIDsDict.ContainsKey(udfObject.TargetID) Then

                    'don't check if the collection already has an entry, UDF data can be added more than once by accident and
                    'therefore it is possible that two records exist with different child values
                    If accountIDUDFObjectsDict.ContainsKey(udfObject.TargetID) Then
                        'add it to the list
                        accountIDUDFObjectsDict(udfObject.TargetID).Add(udfObject)
                    Else
                        'create a new entry
                        'create the list and add the UDFObject instance to it
                        Dim tempList As New List(Of UDFObject)
                        tempList.Add(udfObject)

                        'add it to the dictionary
                        accountIDUDFObjectsDict.Add(udfObject.TargetID, tempList)
                    End If
                End If
            Next

            'assign the UDFObject values for each account for the target year
            For Each accountIDUDFObjects In accountIDUDFObjectsDict
                'check that the accountID is in the dictionary
                If accountIDChildSchoolIDsDict.ContainsKey(accountIDUDFObjects.Key) Then
                    'use the accountID to get the account's child(ren) at the location
                    Dim childSchoolIDs As List(Of Integer) = accountIDChildSchoolIDsDict(accountIDUDFObjects.Key)
                    'these childSchoolIDs are the parent fields for the account
                    'get the account's children from the CDD801ADictionary dictionary
                    Dim tempDict As Dictionary(Of Integer, ChildRecord)
                    For Each childSchoolID As Integer In childSchoolIDs
                        'there is no joing to UDF found for the child so the UDF data has been captured for the account BUT NOT AT THE CHILD LEVEL
                        If SharedObjects.CDD801ADictionary.ContainsKey(childSchoolID) Then
                            tempDict = SharedObjects.CDD801ADictionary(childSchoolID)
                            'find the record with the matching AccountID

                            For Each KVP As KeyValuePair(Of Integer, ChildRecord) In tempDict
                                ' Only the record for this account is updated. Other accounts'
                                ' records for the same ChildSchoolID are left alone.
                                If KVP.Value.AccountID = accountIDUDFObjects.Key Then SetUDFValue(KVP.Value, accountIDUDFObjects.Value)
                            Next
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Applies one person's UDF list to every record under each of the person's ChildSchoolIDs.
    ''' Missing ChildSchoolIDs are skipped.
    ''' </summary>
    Private Shared Sub ProcessUDFAssignments(udfList As List(Of UDFObject), childSchoolsIDList As List(Of Integer))
        'get the child records in the CDD801ADictionary dictionary using the key
        'update the UDF fields in the dictionary with the generic UDFObject list values
        Dim dict As Dictionary(Of Integer, ChildRecord)
        Try
            For Each childSchoolID As Integer In childSchoolsIDList
                'get the dictionary by the ChildSchoolID - a child can appear twice in a month at a location - a transfer - therefore they should have the same ZalnevelID, School and policy data - only the Account data & income data should be missing - the Account data comes from the Account payer data - the income data comes
                'if the ChildID does not exist in CDD801ADictionary do nothing
                If SharedObjects.CDD801ADictionary.ContainsKey(childSchoolID) Then
                    dict = SharedObjects.CDD801ADictionary(childSchoolID)
                    ' Every account record of the ChildSchoolID receives the same person-level
                    ' values.
                    For Each KVP As KeyValuePair(Of Integer, ChildRecord) In dict
                        'the UDF data could be assigned to the incorrect UDF value for the child, so don't test its existence by KVP.Key - this is the counter and not the UDFObject.TargetID
                        SetUDFValue(KVP.Value, udfList)
                    Next
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Maps UDF descriptions to ChildRecord fields. A conversion failure propagates to the caller.
    ''' </summary>
    Private Shared Sub SetUDFValue(childRecord As ChildRecord, udfObjects As List(Of UDFObject))
        'assign the UDF values found in the dictionary to the ChildRecord instance by base UDF value key
        'the key is not enumerated in any control structure so no key exists errors will not occur
        Try
            For Each udfObject As UDFObject In udfObjects
                ' Descriptions are matched case-insensitively. Unknown descriptions are ignored.
                Select Case udfObject.Description.ToLower
                    Case "cdd-accreditationstatus"
                        ' Convert.ToInt32 on a Decimal rounds half to even, so 2.5 becomes 2 and
                        ' 3.5 becomes 4. A value that is not numeric throws and aborts the load.
                        childRecord.AccreditationStatus = Convert.ToInt32(CDec(udfObject.Value))
                    Case "cdd-childservicedate"
                        ' CDate throws on a value that is not a date.
                        childRecord.ServiceDate = CDate(udfObject.Value)
                    Case "cdd-childstartdate"
                        childRecord.ChildStartDate = CDate(udfObject.Value)
                    Case "cdd-englishlearner"
                        childRecord.ChildIsEnglishLearner = CStr(udfObject.Value).Trim.ToUpper
                    Case "cdd-ethnicity"
                        ' CBool throws on text that is not a Boolean or number.
                        childRecord.ChildEthnicity = IIf(CBool(udfObject.Value), "Y", "N")
                    Case "cdd-familymonthlyincome"
                        childRecord.FamilyMonthlyIncome = Convert.ToInt32(CDec(udfObject.Value))
                    Case "cdd-familysize"
                        childRecord.FamilySize = Convert.ToInt32(CDec(udfObject.Value))
                    Case "cdd-familystartdate"
                        childRecord.FamilyStartDate = CDate(udfObject.Value)
                    Case "cdd-ficn"
                        childRecord.FICN = CStr(udfObject.Value).Trim
                    Case "cdd-hasiep"
                        childRecord.ChildHasIEP = IIf(CBool(udfObject.Value), "Y", "N")
                    Case "cdd-headofhouseholdfipscode"
                        childRecord.HeadOfHouseholdFIPSCode = CStr(udfObject.Value).Trim
                    Case "cdd-headofhouseholdssn"
                        childRecord.HeadOfHouseholdSSN = CStr(udfObject.Value).Trim
                    Case "cdd-primarylanguage"
                        childRecord.ChildPrimaryLanguage = CStr(udfObject.Value).Trim
                    Case "cdd-programcode1"
                        childRecord.ProgramCode1 = CStr(udfObject.Value).Trim
                    Case "cdd-programcode2"
                        childRecord.ProgramCode2 = CStr(udfObject.Value).Trim
                    Case "cdd-programcode3"
                        childRecord.ProgramCode3 = CStr(udfObject.Value).Trim
                    Case "cdd-qriscode"
                        childRecord.QRISParticipation = Convert.ToInt32(CDec(udfObject.Value))
                    Case "cdd-race"
                        ' The value is passed to Race rather than assigned.
                        childRecord.Race(Convert.ToInt32(CDec(udfObject.Value)))
                    Case "cdd-reasonforservice"
                        childRecord.ReasonForService = CStr(udfObject.Value).Trim.ToUpper
                    Case "cdd-tanf"
                        childRecord.TANFCalWorkCashAidRecipient = CStr(udfObject.Value).Trim.ToUpper
                    Case "cdd-typeofcare"
                        childRecord.TypeOfChildCare = CStr(udfObject.Value).Trim
                    Case "cdd-headofhouseholdfirstname"
                        childRecord.HeadOfHouseholdFirstName = CStr(udfObject.Value).Trim
                    Case "cdd-headofhouseholdinitial"
                        childRecord.HeadOfHouseholdMiddleInitial = CStr(udfObject.Value).Trim
                    Case "cdd-headofhouseholdlastname"
                        childRecord.HeadOfHouseholdLastName = CStr(udfObject.Value).Trim
                    Case "cdd-headofhouseholdzipcode"
                        childRecord.HeadOfHouseholdZipCode = CStr(udfObject.Value).Trim
                End Select
            Next
        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Returns the first populated typed value column of a UDF row, or Nothing.
    ''' </summary>
    Private Shared Function GetValueFromUDFRecord(dataRow As DataRow) As Object
        Try
            ' The first non-null column wins in this order: text, date, Boolean, decimal.
            If Not IsDBNull(dataRow("TxtValue")) Then Return dataRow("TxtValue")
            If Not IsDBNull(dataRow("DatValue")) Then Return dataRow("DatValue")
            If Not IsDBNull(dataRow("BooValue")) Then Return dataRow("BooValue")
            If Not IsDBNull(dataRow("DecValue")) Then Return dataRow("DecValue")
        Catch ex As Exception
            Throw
        End Try
        ' Reached when all four columns are DBNull. Callers treat Nothing as "no value" and skip
        ' the row.
        Return Nothing
    End Function

End Class
End Namespace

' Holds process-wide shared state: lookup dictionaries, binding lists and field-name lists are
' filled by the Load and Initialize subs and then read elsewhere through the shared properties.
' The region and school lookups and the QRIS and accreditation lists are replaced each time their
' loader runs. Properties without an initializer stay Nothing until their loader is called.
' ValidateUDFExistance checks for the required account and child user defined fields, offers to
' create any that are missing, and closes the application once the user agrees.
Imports CDD801A.Data

Public Class SharedObjects

#Region "Globally Defined Constants For CCD"
    Public Enum RecType
        ProviderData = 1
        IncomeData = 2
    End Enum
#End Region

#Region "Global Variables"

    Public Shared Property CDDVersion As String = ""

    ''' <summary>
    ''' The default is 4 * 60 = 240 minutes; it is a settable property, not a constant.
    ''' </summary>
    Public Shared Property FTEInMinutes As Integer = 4 * 60          'hours * minutes

    Public Shared Property CDD801ADictionary As System.Collections.Generic.Dictionary(Of Integer, System.Collections.Generic.Dictionary(Of Integer, ChildRecord))

    Public Shared Property ExtraDataDictionary As System.Collections.Generic.Dictionary(Of String, Data.ExtraData)

    Public Shared Property RegionsDictionary As System.Collections.Generic.Dictionary(Of Integer, Data.Region)

    Public Shared Property SchoolsByRegionDictionary As System.Collections.Generic.Dictionary(Of Integer, System.Collections.Generic.Dictionary(Of Integer, Data.School))

    Public Shared Property SchoolsBySchoolIDDictionary As Dictionary(Of Integer, School)

    Public Shared Property RegionsList As System.ComponentModel.BindingList(Of Data.Region)

    Public Shared Property BaseExtraDataFields As List(Of String)

    ''' <summary>
    ''' This property and TrackingItemDictionary start as empty dictionaries rather than Nothing,
    ''' unlike the other lookups here.
    ''' </summary>
    Public Shared Property CategoryItemDictionary As New Dictionary(Of Integer, Data.TrackingCategory)

    Public Shared Property TrackingItemDictionary As New Dictionary(Of Integer, List(Of Data.TrackingItem))

    ''' <summary>
    ''' ChildUDFTid and AccountUDFTid default to 0; ValidateUDFExistance passes them both to the
    ''' field lookups and to the builder.
    ''' </summary>
    Public Shared Property ChildUDFTid As Integer

    Public Shared Property AccountUDFTid As Integer

#End Region

#Region "Global Constants"

    ''' <summary>
    ''' The {0} placeholder takes the search text when the string is formatted.
    ''' </summary>
    Public Shared BaseHelpSearchUriFormat As String = "https://support.example/desktop/en/search?query={0}"

    Public Shared QrisList As System.ComponentModel.BindingList(Of Support.GenericLUEItem)

    Public Shared AccreditationList As System.ComponentModel.BindingList(Of Support.GenericLUEItem)

#End Region

#Region "Public Subs"

    Public Shared Sub LoadRegionSchoolDictionaries()
        ' RegionsList is built from the dictionary's values in enumeration order, so bound
        ' controls see the same Region objects the dictionary holds.
        RegionsDictionary = Data.MiscCollections.RegionDictionary()
        RegionsList = New System.ComponentModel.BindingList(Of Data.Region)
        For Each kvp In RegionsDictionary
            RegionsList.Add(kvp.Value)
        Next
        ' Reset to an empty dictionary on each load, so any schools cached earlier are discarded
        ' and none are added here.
        SchoolsBySchoolIDDictionary = New Dictionary(Of Integer, School)
        SchoolsByRegionDictionary = Data.MiscCollections.SchoolByRegionDictionary
    End Sub

    Public Shared Sub InitializeCCDProviderFields()
        ' Fourteen named keys are followed by "1" through "12", giving 26 entries; each call
        ' replaces the list.
        BaseExtraDataFields = New System.Collections.Generic.List(Of String)(New String() { _
                                                                             "ProviderVendor", _
                                                                             "ProviderCode", _
                                                                             "ProviderFIPS", _
                                                                             "ProviderFEINSSN", _
                                                                             "ProviderZipCode", _
                                                                             "ClientFIPS", _
                                                                             "ProviderTypeOfCare", _
                                                                             "FTEInMinutes", _
                                                                             "UseZalnevelID", _
                                                                             "DefaultPath", _
                                                                             "TrackingCategoryID", _
                                                                             "TrackingItemID", _
                                                                             "AccreditationID", _
                                                                             "QRISID", _
                                                                             "1", "2", "3", "4", "5", "6", "7", "8", "9", "10", "11", "12"})
    End Sub

    Public Shared Sub InitializeTrackingKeys()
        MiscCollections.LoadTrackDictionarys()
    End Sub

    Public Shared Sub ValidateUDFExistance()
        Dim AccountUDFsToCheck As New List(Of String)
        Dim ChildUDFsToCheck As New List(Of String)

        ' The two type ids are read only after LoadChildAndAccountUDFTID has run, and the lists
        ' passed in are then searched with Contains for names already present.
        Data.MiscCollections.LoadChildAndAccountUDFTID()
        MiscCollections.Load801UDFByTypeID(ChildUDFTid, ChildUDFsToCheck)
        MiscCollections.Load801UDFByTypeID(AccountUDFTid, AccountUDFsToCheck)

        ' These are the required names; whatever remains after the removal loops is reported as
        ' missing and is later created.
        Dim baseAccountUDFFields As List(Of String) = {"CDD-FICN",
                                                      "CDD-FamilySize",
                                                      "CDD-FamilyMonthlyIncome",
                                                      "CDD-ReasonForService",
                                                      "CDD-FamilyStartDate",
                                                      "CDD-AccreditationStatus",
                                                      "CDD-QRISCode",
                                                      "CDD-TANF",
                                                      "CDD-HeadOfHouseholdSSN",
                                                      "CDD-HeadOfHouseholdFIPSCode",
                                                      "CDD-HeadOfHouseholdLastName",
                                                      "CDD-HeadOfHouseholdFirstName",
                                                      "CDD-HeadOfHouseholdInitial",
                                                      "CDD-HeadOfHouseholdZipCode"}.ToList

        Dim baseChildUDFFields As List(Of String) = {"CDD-Ethnicity",
                                                    "CDD-Race",
                                                    "CDD-HasIEP",
                                                    "CDD-PrimaryLanguage",
                                                    "CDD-EnglishLearner",
                                                    "CDD-ChildStartDate",
                                                    "CDD-ProgramCode1",
                                                    "CDD-ProgramCode2",
                                                    "CDD-ProgramCode3",
                                                    "CDD-ChildServiceDate",
                                                    "CDD-TypeOfCare"}.ToList

        'Remove existing fields 
        Dim udfField As String
        ' Walking backward keeps the indices not yet visited valid after RemoveAt; removing index
        ' 13, for example, does not shift index 12.
        For x As Integer = baseAccountUDFFields.Count - 1 To 0 Step -1
            udfField = baseAccountUDFFields(x)
            If AccountUDFsToCheck.Contains(udfField) Then
                baseAccountUDFFields.RemoveAt(x)
            End If
        Next
        For x As Integer = baseChildUDFFields.Count - 1 To 0 Step -1
            udfField = baseChildUDFFields(x)
            If ChildUDFsToCheck.Contains(udfField) Then
                baseChildUDFFields.RemoveAt(x)
            End If
        Next
        Dim message As String = ""
        ' Each non-empty list adds a heading, one name per line and a blank line; if both lists
        ' are empty, the message stays empty and no dialog appears.
        If baseAccountUDFFields.Count > 0 Then
            message &= "The following Account User Defined Fields are missing:" & System.Environment.NewLine
            For Each udfField In baseAccountUDFFields
                message &= udfField & System.Environment.NewLine
            Next
            message &= System.Environment.NewLine
        End If
        If baseChildUDFFields.Count > 0 Then
            message &= "The following Child User Defined Fields are missing:" & System.Environment.NewLine
            For Each udfField In baseChildUDFFields
                message &= udfField & System.Environment.NewLine
            Next
            message &= System.Environment.NewLine
        End If
        If message.Trim.Length > 0 Then
            message &= System.Environment.NewLine & "Would you like the program to install them at this time?"
            ' Choosing No returns with nothing changed; choosing Yes attempts creation and then
            ' exits the application whether or not creation succeeded.
            If System.Windows.Forms.MessageBox.Show(message, "Missing User Defined Fields", System.Windows.Forms.MessageBoxButtons.YesNo,
                System.Windows.Forms.MessageBoxIcon.Question, System.Windows.Forms.MessageBoxDefaultButton.Button1) = System.Windows.Forms.DialogResult.Yes Then
                ' The builder results are concatenated; only an all-blank result counts as success
                ' and is replaced by the next-steps text, otherwise the returned text is shown as
                ' it is.
                message = ""
                If baseAccountUDFFields.Count > 0 Then
                    message &= UDFBuilder.BuildAndInsertMissingUDFS(baseAccountUDFFields, AccountUDFTid)
                End If
                If baseChildUDFFields.Count > 0 Then
                    message &= UDFBuilder.BuildAndInsertMissingUDFS(baseChildUDFFields, ChildUDFTid)
                End If
                If message.Trim.Length = 0 Then
                    message = String.Format(" The User Defined Fields have been created.{0}{0}Your Next Steps:{0}1.  From the Zalnevel Home screen go to Configuration > System > Data Management > Tracking Items & User Defined Fields > User Defined Fields.{0}2.  On the Account and Child tabs, use the 'Expose' button to make each field available.{0}3.  Go to each family and child to enter the information in their User Defined Fields.{0}{0} This program will now close.", System.Environment.NewLine)
                End If
                System.Windows.Forms.MessageBox.Show(message, "User Defined Fields", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
                System.Windows.Forms.Application.Exit()
            End If
        End If
    End Sub

    Public Shared Sub LoadQrisAndAccreditationStatus()
        ' Each item's ID matches the leading number of its label, so the stored value and the
        ' shown text agree; QRIS ids run from 0 through 9.
        QrisList = New System.ComponentModel.BindingList(Of Support.GenericLUEItem)
        QrisList.Add(New Support.GenericLUEItem(0, "0. No: Provider is eligible but does not participate in QRIS"))
        QrisList.Add(New Support.GenericLUEItem(1, "1. Yes: Provider does participate in the QRIS and tier rank is 1"))
        QrisList.Add(New Support.GenericLUEItem(2, "2. Yes: Provider does participate in the QRIS and tier rank is 2"))
        QrisList.Add(New Support.GenericLUEItem(3, "3. Yes: Provider does participate in the QRIS and tier rank is 3"))
        QrisList.Add(New Support.GenericLUEItem(4, "4. Yes: Provider does participate in the QRIS and tier rank is 4"))
        QrisList.Add(New Support.GenericLUEItem(5, "5. Yes: Provider does participate in the QRIS and tier rank is 5"))
        QrisList.Add(New Support.GenericLUEItem(6, "6. Yes: Provider does participate in the QRIS but not rated yet"))
        QrisList.Add(New Support.GenericLUEItem(7, "7. There is an operating QRIS in the provider’s area, but the provider is not eligible to participate"))
        QrisList.Add(New Support.GenericLUEItem(8, "8. There is no operating QRIS in the provider’s area"))
        QrisList.Add(New Support.GenericLUEItem(9, "9. The State has an operating QRIS in the provider's area, but the information is currently unavailable at the provider level"))
        ' Accreditation ids skip from 4 to 9, matching their labels; both lists are replaced on
        ' each call.
        AccreditationList = New System.ComponentModel.BindingList(Of Support.GenericLUEItem)
        AccreditationList.Add(New Support.GenericLUEItem(0, "0. No"))
        AccreditationList.Add(New Support.GenericLUEItem(1, "1. Yes: National Accreditation"))
        AccreditationList.Add(New Support.GenericLUEItem(2, "2. Yes: State Accreditation"))
        AccreditationList.Add(New Support.GenericLUEItem(3, "3. Yes: Other Accreditation (not National or State Level)"))
        AccreditationList.Add(New Support.GenericLUEItem(4, "4. Yes: Level/Type of Accreditation Unavailable"))
        AccreditationList.Add(New Support.GenericLUEItem(9, "9. NA: Information Currently Unavailable"))
    End Sub

#End Region

End Class

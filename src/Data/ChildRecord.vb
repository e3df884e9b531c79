' Holds one child's care-report record as flat fields that are filled by the constructor or
' property setters and then checked by Validate. Race turns a single index into the five Y/N race
' flags. Validate counts those flags, so Race (or setting the flags directly) must come before
' Validate, or the record fails the at-least-one-race rule. Validate gathers every failed rule
' into one newline-separated message instead of stopping at the first one, uppercases some fields
' in place, and then sets ValidRecord and ValidateMesssage, clearing Submit only on failure.
' IncomeGreater70Percent is computed on each read from FamilySize, FamilyMonthlyIncome and a
' SharedObjects.ExtraDataDictionary entry keyed by the family size as text.
Namespace Data

    Public Class ChildRecord
        ''' <summary>
        ''' Allowed ReasonForService codes. Validate uppercases the reason but does not trim it
        ''' before the case-sensitive Contains check, so "a" passes and "A " fails.
        ''' </summary>
        Private Shared ReadOnly ServiceCodeList As List(Of String) = New List(Of String) From {"A", "B", "D", "E", "F", "G", "H", "J", "Q"}

        ''' <summary>
        ''' Allowed child-care type codes as integers. Validate converts TypeOfChildCare with CInt
        ''' before looking it up, so leading zeros in the text make no difference.
        ''' </summary>
        Private Shared ReadOnly TypeOfCareCodeList As List(Of Integer) = New List(Of Integer) From {2, 3, 4, 5, 6, 7, 8, 11}
        ''' <summary>
        ''' Allowed AccreditationStatus values, matched exactly against the integer property.
        ''' </summary>
        Private Shared ReadOnly AccreditationCodeList As List(Of Integer) = New List(Of Integer) From {0, 1, 2, 3, 4, 9}

        ''' <summary>
        ''' Allowed QRISParticipation values. A new record holds 0, which is in the list, so it
        ''' passes unless set to something else.
        ''' </summary>
        Private Shared ReadOnly QRISParticipationCodes As List(Of Integer) = New List(Of Integer) From {0, 1, 7, 8}

        ''' <summary>
        ''' Validate sets this to False when a record fails but never sets it to True, so a passing
        ''' record keeps whatever value the caller gave it.
        ''' </summary>
        Public Property Submit As Boolean

        Public Property SchoolCode As String

        Public Property AccountKey As String

        Public Property AccountID As Integer

        Public Property ChildSchoolID As Integer

        Public Property ChildPersonID As Integer

        ''' <summary>
        ''' Most string fields default to "" so that the Trim and Length calls in Validate work on
        ''' records that never had the field set.
        ''' </summary>
        Public Property ReportMonthYear As String = ""

        Public Property VenderInfoNumberAndCode As String = ""

        ''' <summary>
        ''' Validate requires either FICN or HeadOfHouseholdSSN to be non-blank. When FICN is used
        ''' it may be at most 15 characters after trimming.
        ''' </summary>
        Public Property FICN As String = ""

        Public Property HeadOfHouseholdSSN As String = ""

        Public Property HeadOfHouseholdLastName As String = ""

        Public Property HeadOfHouseholdFirstName As String = ""

        Public Property HeadOfHouseholdMiddleInitial As String = ""

        Public Property HeadOfHouseholdZipCode As String = ""

        Public Property TANFCalWorkCashAidRecipient As String = ""

        ''' <summary>
        ''' Computed on each read, with no caching. It returns "U" when the family size is 0 or when
        ''' the dictionary has no entry for that size. Otherwise it parses the entry's Data1 as an
        ''' integer and returns "Y" only when income is strictly greater. For example, size 4 with
        ''' Data1 "5000" gives "N" for income 5000 and "Y" for 5001. Integer.Parse throws if Data1
        ''' is not integer text.
        ''' </summary>
        Public ReadOnly Property IncomeGreater70Percent As String
            Get
                ' Reads the auto-property backing field directly. This gives the same value as
                ' FamilySize.
                If _FamilySize = 0 Then
                    Return "U"
                End If

                If SharedObjects.ExtraDataDictionary.ContainsKey(CStr(_FamilySize)) Then
                    Dim incomeFigure = Integer.Parse(SharedObjects.ExtraDataDictionary(CStr(_FamilySize)).Data1)


                    If FamilyMonthlyIncome > incomeFigure Then
                        Return "Y"
                    End If
                    Return "N"
                End If
                Return "U"
            End Get
        End Property

        Public Property ReasonForService As String = ""

        Public Property HeadOfHouseholdFIPSCode As String = ""

        ''' <summary>
        ''' Validate treats any date whose year is 1900 as missing. This applies to this field,
        ''' ChildStartDate and ServiceDate.
        ''' </summary>
        Public Property FamilyStartDate As Date = Support.Constants.NULLDATE

        Public Property ChildLastName As String = ""

        Public Property ChildFirstName As String = ""

        Public Property ChildMiddleInitial As String = ""

        Public Property ChildEthnicity As String = ""

        Public Property ChildRaceAmericanIndianOrAlaskNative As String = ""

        Public Property ChildRaceAsian As String = ""

        Public Property ChildRaceBlackOrAfricanAmerican As String = ""

        Public Property ChildRaceNativeHawaiianOrPacificIslander As String = ""

        Public Property ChildRaceWhite As String = ""

        Public Property ChildGender As String = ""

        Public Property ChildDOB As Date = Support.Constants.NULLDATE

        Public Property ChildHasIEP As String = ""

        Public Property ChildPrimaryLanguage As String = ""

        Public Property ChildIsEnglishLearner As String = ""

        Public Property ChildStartDate As Date = Support.Constants.NULLDATE

        Public Property ChildIsPartTimeCare As String = ""

        Public Property ProviderFEINSSN As String = ""

        Public Property ProviderFipsCode As String = ""

        Public Property ProviderZipCode As String = ""


        ''' <summary>
        ''' Integer fields start at 0. That value fails Validate's 1–12 family-size range and makes
        ''' IncomeGreater70Percent return "U".
        ''' </summary>
        Public Property FamilySize As Integer

        Public Property FamilyMonthlyIncome As Integer

        Public Property QRISParticipation As Integer

        Public Property AccreditationStatus As Integer

        ''' <summary>
        ''' Stored as text but validated as a number, so "2" and "02" both match code 2.
        ''' </summary>
        Public Property TypeOfChildCare As String = ""

        Public Property ProgramCode1 As String = ""

        Public Property ProgramCode2 As String = ""

        Public Property ProgramCode3 As String = ""

        Public Property ServiceDate As Date = Support.Constants.NULLDATE

        ''' <summary>
        ''' Both of these are written only by Validate. Before Validate runs, ValidRecord is False
        ''' and ValidateMesssage is Nothing.
        ''' </summary>
        Public Property ValidRecord As Boolean

        Public Property ValidateMesssage As String

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Copies the identity, provider, coding and child fields that are passed in. The
        ''' household, income, family-size, race, language, date and program fields stay at their
        ''' defaults, and the caller must set them before Validate or they fail its checks.
        ''' </summary>
        Public Sub New(ByVal childSchoolID As Integer, ByVal childPersonID As Integer, ByVal schoolCode As String,
                       ByVal accountID As Integer, ByVal accountKey As String,
                       ByVal childFirstName As String, ByVal childMiddleInitial As String, ByVal childLastName As String,
                       ByVal childDOB As Date, ByVal childGender As String, ByVal reportMonthYear As String,
                       ByVal venderInfoNumberAndCode As String, ByVal providerFEINSSN As String, ByVal providerFIPSCode As String,
                       ByVal providerZipCode As String, ByVal headofhouseholdFIPSCode As String, ByVal typeOfChildCare As String, ByVal qrisID As Integer, accreditationId As Integer)
            Me.ChildSchoolID = childSchoolID
            Me.ChildPersonID = childPersonID
            Me.SchoolCode = schoolCode
            Me.AccountID = accountID
            Me.AccountKey = accountKey
            Me.ChildFirstName = childFirstName
            Me.ChildMiddleInitial = childMiddleInitial
            Me.ChildLastName = childLastName
            Me.ChildDOB = childDOB
            Me.ChildGender = childGender
            Me.ReportMonthYear = reportMonthYear
            Me.VenderInfoNumberAndCode = venderInfoNumberAndCode
            Me.ProviderFEINSSN = providerFEINSSN
            Me.ProviderFipsCode = providerFIPSCode
            Me.ProviderZipCode = providerZipCode
            Me.HeadOfHouseholdFIPSCode = headofhouseholdFIPSCode
            Me.TypeOfChildCare = typeOfChildCare
            Me.AccreditationStatus = accreditationId
            Me.QRISParticipation = qrisID

        End Sub

        ''' <summary>
        ''' Resets all five race flags to "N" and then marks at most one as "Y", so a second call
        ''' replaces the first choice. Any index outside 1–5 leaves every flag "N", which Validate
        ''' then reports as a missing race.
        ''' </summary>
        Public Sub Race(ByVal raceIndex As Integer)


            Me.ChildRaceAmericanIndianOrAlaskNative = "N"
            Me.ChildRaceAsian = "N"
            Me.ChildRaceBlackOrAfricanAmerican = "N"
            Me.ChildRaceNativeHawaiianOrPacificIslander = "N"
            Me.ChildRaceWhite = "N"

            Select Case raceIndex
                Case 1
                    Me.ChildRaceAmericanIndianOrAlaskNative = "Y"


                Case 2
                    Me.ChildRaceAsian = "Y"


                Case 3
                    Me.ChildRaceBlackOrAfricanAmerican = "Y"


                Case 4
                    Me.ChildRaceNativeHawaiianOrPacificIslander = "Y"


                Case 5
                    Me.ChildRaceWhite = "Y"

            End Select


        End Sub

        Public Sub Validate()
            Dim message = ""
            ' Only the trimmed length is checked here, not which characters are used.
            If Me.VenderInfoNumberAndCode.Trim().Length <> 7 Then
                message = message & "The Vendor field must be seven alphanumeric characters composed of the four character Vendor number and the 3 character submission code." & Environment.NewLine
            End If

            ' A value of only spaces counts as blank for both fields.
            If Me.FICN.Trim.Length = 0 AndAlso Me.HeadOfHouseholdSSN.Trim.Length = 0 Then
                message = message & "Either FICN or Head of Household SSN must contain valid information." & Environment.NewLine
            End If

            ' The first condition is implied by the second, so this fires only when the trimmed
            ' FICN is longer than 15.
            If Me.FICN.Trim.Length > 0 AndAlso Me.FICN.Trim.Length > 15 Then
                message = message & "When used, FICN cannot exceed 15 characters." & Environment.NewLine
            End If

            If Me.HeadOfHouseholdSSN.Trim.Length > 0 Then
                ' The digit rule relies on IsNumeric plus a length of nine. Any nine-character
                ' text that VB can convert to a number passes.
                If Not IsNumeric(Me.HeadOfHouseholdSSN.Trim()) OrElse Me.HeadOfHouseholdSSN.Trim().Length <> 9 Then
                    message = message & "When used, Head of Household SSN must be nine digits." & Environment.NewLine
                End If
            End If

            ' Both name checks use the trimmed length, so padding spaces do not count toward the
            ' 2–50 range.
            If Me.HeadOfHouseholdLastName.Trim.Length < 2 OrElse Me.HeadOfHouseholdLastName.Trim().Length > 50 Then
                message = message & "Head of Household Last Name is required and must be at least 2 characters and no more than 50 characters" & Environment.NewLine
            End If

            If Me.HeadOfHouseholdFirstName.Trim.Length < 2 OrElse Me.HeadOfHouseholdFirstName.Trim().Length > 50 Then
                message = message & "Head of Household First Name is required and must be at least 2 characters and no more than 50 characters" & Environment.NewLine
            End If

            If Me.HeadOfHouseholdZipCode.Trim.Length <> 9 OrElse Not IsNumeric(Me.HeadOfHouseholdZipCode) Then
                message = message & "Head of Household Zip Code must be 9 digits." & Environment.NewLine
            End If

            If Me.HeadOfHouseholdFIPSCode.Trim.Length <> 5 OrElse Not IsNumeric(Me.HeadOfHouseholdFIPSCode) Then
                message = message & "Head of Household FIPS Code must be a five digit number." & Environment.NewLine
            End If

            ' Uppercasing is written back to the record before the check, so "y" is stored as "Y"
            ' and passes. The change stays even when the record fails overall.
            Me.TANFCalWorkCashAidRecipient = Me.TANFCalWorkCashAidRecipient.ToUpper()
            If Me.TANFCalWorkCashAidRecipient.Trim.Length <> 1 OrElse (Me.TANFCalWorkCashAidRecipient <> "Y" AndAlso Me.TANFCalWorkCashAidRecipient <> "N" AndAlso Me.TANFCalWorkCashAidRecipient <> "U") Then
                message = message & "TANF/CalWorks Cask Aid Recipient must be Y, N or U." & Environment.NewLine
            End If

            ' Family size must be 1–12 here. This same value is the key IncomeGreater70Percent
            ' uses for its dictionary lookup.
            If Me.FamilySize < 1 OrElse Me.FamilySize > 12 Then
                message = message & "Family Size must be in range 1-12." & Environment.NewLine
            End If

            ' The income range is inclusive, so 0 and 9999 both pass.
            If Me.FamilyMonthlyIncome < 0 OrElse Me.FamilyMonthlyIncome > 9999 Then
                message &= "The monthly must be in range 0 and 9999." & Environment.NewLine
            End If

            ' Uppercased in place but not trimmed before the lookup in ServiceCodeList.
            Me.ReasonForService = Me.ReasonForService.ToUpper()

            If Not ServiceCodeList.Contains(Me.ReasonForService) Then
                message = message & "Reason for Receiving Services must be A,B,D,E,F,G,H,J,Q." & Environment.NewLine
            End If

            Me.ChildEthnicity = Me.ChildEthnicity.ToUpper()

            ' The length check uses the trimmed value, but the Y/N comparison uses the untrimmed
            ' value, so "Y " fails.
            If Me.ChildEthnicity.Trim.Length <> 1 OrElse (Me.ChildEthnicity <> "Y" AndAlso Me.ChildEthnicity <> "N") Then
                message = message & "Child Ethnicity must be Y or N." & Environment.NewLine
            End If

            ' The race flags are not uppercased here, so "y" fails. Race always writes uppercase
            ' values.
            If Me.ChildRaceAmericanIndianOrAlaskNative.Trim.Length <> 1 OrElse (Me.ChildRaceAmericanIndianOrAlaskNative <> "Y" AndAlso Me.ChildRaceAmericanIndianOrAlaskNative <> "N") Then
                message = message & "Child Race American Indian Or Alaska Native must be Y or N." & Environment.NewLine
            End If

            If Me.ChildRaceAsian.Trim.Length <> 1 OrElse (Me.ChildRaceAsian <> "Y" AndAlso Me.ChildRaceAsian <> "N") Then
                message = message & "Child Race Asian   must be Y or N." & Environment.NewLine
            End If

            If Me.ChildRaceBlackOrAfricanAmerican.Trim.Length <> 1 OrElse (Me.ChildRaceBlackOrAfricanAmerican <> "Y" AndAlso Me.ChildRaceBlackOrAfricanAmerican <> "N") Then
                message = message & "Child Race Black Or African American must be Y or N." & Environment.NewLine
            End If

            If Me.ChildRaceNativeHawaiianOrPacificIslander.Trim.Length <> 1 OrElse (Me.ChildRaceNativeHawaiianOrPacificIslander <> "Y" AndAlso Me.ChildRaceNativeHawaiianOrPacificIslander <> "N") Then
                message = message & "Child Race Native Hawaiian Or Pacific Islander  must be Y or N." & Environment.NewLine
            End If

            If Me.ChildRaceWhite.Trim.Length <> 1 OrElse (Me.ChildRaceWhite <> "Y" AndAlso Me.ChildRaceWhite <> "N") Then
                message = message & "Child Race White must be Y or N." & Environment.NewLine
            End If

            If Me.ChildHasIEP.Trim.Length <> 1 OrElse (Me.ChildHasIEP <> "Y" AndAlso Me.ChildHasIEP <> "N") Then
                message = message & "Child has IEP must be Y or N." & Environment.NewLine
            End If

            ' The code needs two characters after trimming that IsNumeric accepts. The value
            ' itself is not matched against a list.
            If Me.ChildPrimaryLanguage.Trim.Length <> 2 OrElse Not IsNumeric(Me.ChildPrimaryLanguage) Then
                message = message & "Child Primary Language must be a two digit code(00,02,03,41,99,etc)." & Environment.NewLine
            End If

            ' Blank is allowed. A value of only spaces passes the length test but fails the
            ' comparison, because that comparison uses the untrimmed text.
            If Me.ChildIsEnglishLearner.Trim.Length > 1 OrElse (Me.ChildIsEnglishLearner <> "" AndAlso Me.ChildIsEnglishLearner <> "Y" AndAlso Me.ChildIsEnglishLearner <> "N") Then
                message = message & "Child is English Learner must be Y, N or blank." & Environment.NewLine
            End If

            ' A date left at a year-1900 value is reported as required.
            If Me.ChildStartDate.Year = 1900 Then
                message = message & "Child Start Date is required" & Environment.NewLine
            End If


            If Me.FamilyStartDate.Year = 1900 Then
                message = message & "Family Start Date is required" & Environment.NewLine
            End If

            ' Provider identifiers use the same pattern as the household ones: the trimmed length
            ' must match and IsNumeric must pass on the untrimmed value.
            If Me.ProviderFEINSSN.Trim.Length <> 9 OrElse Not IsNumeric(Me.ProviderFEINSSN) Then
                message = message & "Provider FEIN/SSN must be a nine digit number" & Environment.NewLine
            End If

            If Me.ProviderFipsCode.Trim.Length <> 5 OrElse Not IsNumeric(Me.ProviderFipsCode) Then
                message = message & "Provider FIPS Code must be a five digit number" & Environment.NewLine
            End If

            If Me.ProviderZipCode.Trim.Length <> 9 OrElse Not IsNumeric(Me.ProviderZipCode) Then
                message = message & "Provider Zip Code must be 9 digits." & Environment.NewLine
            End If


            If Not QRISParticipationCodes.Contains(Me.QRISParticipation) Then
                message = message & "QRIS Participation must be 0,1,7,8." & Environment.NewLine
            End If


            If Not AccreditationCodeList.Contains(Me.AccreditationStatus) Then
                message = message & "Accreditation Status  must be 0,1,2,3,4,9." & Environment.NewLine
            End If

            ' Blank or non-numeric text fails the rule. The value is compared as a number, so
            ' "02" and "2" are both accepted.
            If Not IsNumeric(Me.TypeOfChildCare) OrElse Not TypeOfCareCodeList.Contains(CInt(Me.TypeOfChildCare)) Then
                message = message & "Type of Child Care must be 02,03,04,05,06,07,08,11)." & Environment.NewLine
            End If

            ' ServiceDate follows the same year-1900 missing-date rule.
            If Me.ServiceDate.Year = 1900 Then
                message = message & "Service Date is required" & Environment.NewLine
            End If


            ' Program code 1 must have 1–4 characters after trimming.
            If Me.ProgramCode1.Trim.Length < 1 OrElse Me.ProgramCode1.Trim.Length > 4 Then
                message = message & "Program Code 1 is required and can have no more then four characters." & Environment.NewLine
            End If

            ' Program codes must be filled in order. Code 2 needs code 1, and code 3 needs code 2,
            ' so codes "AB", "", "CD" fail at the next rule. A blank code 1 with a code 2 adds
            ' this message on top of the required-code message.
            If Me.ProgramCode2.Trim.Length > 0 AndAlso Me.ProgramCode1.Trim.Length = 0 Then
                message = message & "Program code 2 cannot be used if Program Code 1 is blank. " & Environment.NewLine
            End If

            If Me.ProgramCode3.Trim.Length > 0 AndAlso Me.ProgramCode2.Trim.Length = 0 Then
                message = message & "Program code 3 cannot be used if Program Code 2 is blank. " & Environment.NewLine
            End If

            ' Codes 2 and 3 are optional, but when present they follow the same four-character
            ' limit as code 1.
            If Me.ProgramCode2.Trim.Length > 4 Then
                message = message & "Program Code 2 can have no more than four characters." & Environment.NewLine
            End If

            If Me.ProgramCode3.Trim.Length > 4 Then
                message = message & "Program Code 3 can have no more then four characters." & Environment.NewLine
            End If

            ' Counts only flags that are exactly "Y". Several races may be marked, and only a
            ' count of zero fails.
            Dim totalRaces = 0


            If Me.ChildRaceAmericanIndianOrAlaskNative = "Y" Then
                totalRaces += 1
            End If

            If Me.ChildRaceAsian = "Y" Then
                totalRaces += 1
            End If

            If Me.ChildRaceBlackOrAfricanAmerican = "Y" Then
                totalRaces += 1
            End If

            If Me.ChildRaceNativeHawaiianOrPacificIslander = "Y" Then
                totalRaces += 1
            End If

            If Me.ChildRaceWhite = "Y" Then
                totalRaces += 1
            End If


            If totalRaces = 0 Then
                message = message & "At least one child race field must contain a Y." & Environment.NewLine
            End If


            ' Every message that can be appended is longer than five characters, so any single
            ' failure marks the record invalid. A passing record clears the message, and Submit is
            ' left as it was.
            If message.Trim().Length > 5 Then
                ValidRecord = False
                ValidateMesssage = message
                Submit = False
            Else
                ValidRecord = True
                ValidateMesssage = ""
            End If
        End Sub
    End Class
End Namespace

' Creates one user-defined field record for each description in a list, with a fixed tooltip and
' data-class code chosen by the description. Each record is inserted through one shared data
' access object. Insert failures are collected into a returned message instead of stopping the
' loop, so an empty result means no insert failed.
Imports CDD801A.DataAccessLayer
Namespace Data
    Public Class UDFBuilder
        ''' <summary>
        ''' tid becomes the UserDefinedExTId of every field created. Descriptions are matched below
        ''' without regard to case, so "CDD-Race" falls into the "cdd-race" case.
        ''' </summary>
        Public Shared Function BuildAndInsertMissingUDFS(ByVal targetList As List(Of String), ByVal tid As Integer) As String
            Dim newUDF As UserDefinedField
            Dim errorMessage As String = ""
            ' One connection is opened for the whole batch and passed into each Insert call.
            Using dal As New SqlDataAccessLayer
                dal.CreateConnection(DatabaseHelper.GetConnectionString(), Nothing)
                For Each desc As String In targetList
                    newUDF = New UserDefinedField()
                    newUDF.UserDefinedExTId = tid
                    newUDF.Description = desc
                    newUDF.Active = True


                    ' Each case sets the tooltip for the field and a three-letter DataClass code.
                    ' Date fields get "dat", yes/no fields get "boo", numeric-code and
                    ' numeric-range fields such as family size get "dec", and free or coded text
                    ' gets "txt".
                    Select Case desc.ToLower
                        Case "cdd-accreditationstatus"
                            newUDF.ToolTip = "The field must contain a single digit. The six valid entries are: 0,1,2,3,4,9. This is optional to overrides the CDD-801A default setting."
                            newUDF.DataClass = "dec"
                        Case "cdd-childservicedate"
                            newUDF.ToolTip = "The date on which a child begins receiving services: If Program changes, date " &
                                "must reflect the effective date of the change."
                            newUDF.DataClass = "dat"
                        Case "cdd-childstartdate"
                            newUDF.ToolTip = "Actual date on which the child began receiving CDD-subsidized services through " &
                                "your agency."
                            newUDF.DataClass = "dat"
                        Case "cdd-englishlearner"
                            newUDF.ToolTip = "Enter one of the three (3 )valid entries; Y (yes) or N (no), or blank."
                            newUDF.DataClass = "txt"
                        Case "cdd-ethnicity" 'boolean
                            newUDF.ToolTip = "Indicates whether the child is of Hispanic or Latino origin."
                            newUDF.DataClass = "boo"
                        Case "cdd-familymonthlyincome"
                            newUDF.ToolTip = "Family Monthly Income.  Must be in range 0 - 9999"
                            newUDF.DataClass = "dec"
                        Case "cdd-familysize"
                            newUDF.ToolTip = "Number of family members.  Must be in range 1-12"
                            newUDF.DataClass = "dec"
                        Case "cdd-familystartdate"
                            newUDF.ToolTip = "The actual date on which the family began receiving CDD-subsidized services " &
                                "through your agency"
                            newUDF.DataClass = "dat"
                        Case "cdd-ficn"
                            newUDF.ToolTip = "This is optional if your organization is using the Zalnevel Person ID as FICN.  Otherwise, this field is alphanumeric (A-Z,a-z,0-9). Max Size 15."
                            newUDF.DataClass = "txt"
                        Case "cdd-hasiep" ' boolean
                            newUDF.ToolTip = "Child has Individualized Education Program (IEP).  Select True/False"
                            newUDF.DataClass = "boo"
                        Case "cdd-primarylanguage"
                            newUDF.ToolTip = "This field must contain 2 digits. Leading zero must be included. Example: 00, 02, 04, 99 etc.  See list of language codes on CD-9600 Confidential Application"
                            newUDF.DataClass = "txt"
                        Case "cdd-programcode1"
                            newUDF.ToolTip = "Program Code 1 is required and has a max length of 4"
                            newUDF.DataClass = "txt"
                        Case "cdd-programcode2"
                            newUDF.ToolTip = "This field should only contain data if the child receives services from more than one program code."
                            newUDF.DataClass = "txt"
                        Case "cdd-programcode3"
                            newUDF.ToolTip = "This field should only contain data if the child receives services from more than two program codes."
                            newUDF.DataClass = "txt"
                        Case "cdd-qriscode"
                            newUDF.ToolTip = "Enter one of the four (4) valid entries are: 0,1,7,8. This is optional to overrides the CDD-801A default setting."
                            newUDF.DataClass = "dec"
                        Case "cdd-race"
                            newUDF.ToolTip = "Enter one of the following five codes. 1 American Indian/Alaskan Native;2 Asian; 3 Black/African American;4 Native Hawaiian/Pacific Islander; 5 White."
                            newUDF.DataClass = "dec"
                        Case "cdd-reasonforservice"
                            newUDF.ToolTip = "Enter one of the nine (9) valid entries: A,B,D,E,F,G,H,J,Q."
                            newUDF.DataClass = "txt"
                        Case "cdd-tanf"
                            newUDF.ToolTip = "Enter one of the three (3) valid entries are: Y (yes), N (no), or U (unknown)"
                            newUDF.DataClass = "txt"
                        Case "cdd-typeofcare"
                            newUDF.ToolTip = "There are only eight possible 2 digit choices: 02, 03, 04, 05, 06, 07, 08 or 11. This is optional to overrides the CDD-801A default setting. "
                            newUDF.DataClass = "txt"
                        Case "cdd-headofhouseholdfirstname"
                            newUDF.ToolTip = "If not using Primary Payer as Head of Household, this field is required. Minimum of 2 characters. Maximum of 50 characters."
                            newUDF.DataClass = "txt"
                        Case "cdd-headofhouseholdinitial"
                            newUDF.ToolTip = "If not using Primary Payer as Head of Household, Middle Initial is required. May be blank or one character"
                            newUDF.DataClass = "txt"
                        Case "cdd-headofhouseholdlastname"
                            newUDF.ToolTip = "If not using Primary Payer as Head of Household, this field is required. Minimum of 2 characters. Maximum of 50 characters."
                            newUDF.DataClass = "txt"
                        Case "cdd-headofhouseholdzipcode"
                            newUDF.ToolTip = "If not using Primary Payer as Head of Household (with valid address) this is a required field. Must be Nine digits ; do not include dashes (-)."
                            newUDF.DataClass = "txt"
                        Case "cdd-headofhouseholdfipscode"
                            newUDF.ToolTip = "This field must contain five digits. Example: 06001, 06003. Leading zero must be included. IF EMPTY, will use default on CDD801A Screen for report"
                            newUDF.DataClass = "txt"
                        Case "cdd-headofhouseholdssn"
                            newUDF.ToolTip = "You must report the FICN or Head Of Household SSN, or you may report both. Nine digits only; do not include dashes (-). SEE CD9600/9600A"
                            newUDF.DataClass = "txt"
                    End Select

                    ' Insert runs only when DataClass holds a three-character code, which each
                    ' case above sets.
                    If newUDF.DataClass.Trim.Length = 3 Then
                        Try
                            newUDF.Insert(dal)
                        Catch ex As Exception
                            ' A failed insert appends a line naming the field and the error
                            ' message, and the loop moves on to the next description.
                            errorMessage &= "Attempt to insert " & newUDF.Description & " has failed.  Error Message: " & ex.Message & Environment.NewLine
                        End Try
                    End If
                Next
            End Using
            ' Empty when no insert failed; otherwise holds one line per failed field.
            Return errorMessage
        End Function
    End Class
End Namespace

' Shared constants: 1/1/1900 serves as both NULLDATE and MIN_DATE, the sentinel NullableDate
' returns for missing values, alongside MAX_DATE and date format strings.
Namespace Support
Public NotInheritable Class Constants

    Public Const EXTRA_ID As Integer = 80
    Public Const NULLSTRING As String = Nothing
    Public Const NULLDATE As Date = #1/1/1900#
    Public Const MIN_DATE As Date = #1/1/1900#

    Public Const MAX_DATE As Date = #12/31/2070#
    Public Const SHORT_DATE_ONLY_FORMAT As String = "MM/dd/yyyy"
    Public Const LONG_DATE_ONLY_FORMAT As String = "MMMM dd, yyyy"
    Public Const UNIVERSAL_DATE_FORMAT As String = "dd MMM yyyy"

    Public Const UNKNOWN As String = "Unknown"


End Class
End Namespace

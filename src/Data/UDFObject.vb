Namespace Data
''' <summary>
''' One user-defined field value read for the report: TargetID is the PersonID (child fields) or
''' the AccountID (account fields), Description the field's name.
''' </summary>
Public Class UDFObject
    Public Property TargetID As Integer
    Public Property Description As String
    Public Property Value As Object
End Class
End Namespace

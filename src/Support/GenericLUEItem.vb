' Pairs an integer ID with display text; QrisList and AccreditationList are built from these.
Namespace Support
Public Class GenericLUEItem
    Public Property ID As Integer
    Public Property Description As String

    Public Sub New()

    End Sub
    Public Sub New(id As Integer, description As String)
        Me.ID = id
        Me.Description = description
    End Sub

End Class
End Namespace

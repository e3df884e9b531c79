' Holds one extra-data record as settable properties and can duplicate itself field by field.
Namespace Data
Public Class ExtraData
#Region "Properties"
    Public Property ExtrasDataIdPk As Integer
    Public Property ExtraID As Integer
    Public Property RecordType As Byte
    ''' <summary>
    ''' Starts at -1, not 0, when never assigned.
    ''' </summary>
    Public Property SchoolId As Integer = -1
    Public Property KeyValue As String
    Public Property Data1 As String
    Public Property Data2 As String
    Public Property Delete As Boolean
    Public Property IsDirty As Boolean
    Public Property SortOrder As Integer
#End Region

#Region "Methods"
    ''' <summary>
    ''' Copies all ten properties into a new instance; shared strings are immutable, so changing the
    ''' copy never alters this object.
    ''' </summary>
    Public Function CloneExtraData() As ExtraData
        Try
            Return New ExtraData With {
                     .ExtrasDataIdPk = ExtrasDataIdPk,
                     .ExtraID = ExtraID,
                     .RecordType = RecordType,
                     .SchoolId = SchoolId,
                     .KeyValue = KeyValue,
                     .Data1 = Data1,
                     .Data2 = Data2,
                     .Delete = Delete,
                     .IsDirty = IsDirty,
                     .SortOrder = SortOrder
            }
        Catch ex As Exception
            ' Rethrows with the original stack trace intact.
            Throw
        End Try
    End Function
#End Region
End Class
End Namespace

' Plain data holders filled by the loaders: regions and schools from their lookup tables, and
' tracking categories with their items. None of them has behaviour beyond the category
' constructor.
Namespace Data
    Public Class Region
        Property RegionID As Integer
        Property RegionName As String
    End Class

    Public Class School
        Property SchoolID As Integer
        Property RegionId As Integer
        Property Code As String
        Property SchoolName As String
        Property ZipCode As String
    End Class

    Public Class TrackingCategory
        Public Property TrackingCategoryID As Integer
        Public Property Description As String

        ''' <summary>
        ''' Required for parameterless creation, because declaring the two-argument constructor
        ''' removes the implicit default one.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Sub New(trackingCategoryID As Integer, description As String)
            Me.TrackingCategoryID = trackingCategoryID
            Me.Description = description
        End Sub
    End Class

    Public Class TrackingItem
        ''' <summary>
        ''' Typed as Object; the loader stores Integer IDs and String descriptions in these
        ''' properties.
        ''' </summary>
        Public Property TrackingItemID As Object
        Public Property Description As Object
        Public Property TrackingCategoryID As Object
    End Class
End Namespace

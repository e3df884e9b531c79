' Shared helpers for the data layer. The connection string is set once through DatabaseConnection,
' and GetConnectionString hands it to each query, which opens its own SqlDataAccessLayer, reads
' one scalar and disposes it. Two queries read database extended properties: one is returned as a
' string key and the other is parsed into a Version. The Nullable converters and ReadBytes turn
' reader values, including DBNull, into .NET values.
Imports System.Data.SqlClient

Namespace DataAccessLayer
Public NotInheritable Class DatabaseHelper

#Region " Public Class Methods "

    ''' <summary>
    ''' Shared by the whole process; GetConnectionString returns it unchanged, so no query can
    ''' connect until it is set.
    ''' </summary>
    Private Shared _databaseConnection As String
    Public Shared WriteOnly Property DatabaseConnection() As String
        Set(ByVal value As String)
            DatabaseHelper._databaseConnection = value
        End Set
    End Property

#End Region

#Region " Public Shared Methods "
    Public Shared Sub ClearConnectionPools()
        SqlClient.SqlConnection.ClearAllPools()
    End Sub
    Public Shared Function GetDatabaseInstallmentKey() As String
        Dim ikn As String = ""

        ' Any exception, including a failed connection or a non-string value rejected by
        ' DirectCast, is swallowed, and the initial empty string is returned.
        Try
            ' Create data access layer
            Using dbLayer As New SqlDataAccessLayer()
                dbLayer.CreateConnection(DatabaseHelper.GetConnectionString)
                dbLayer.Query = "SELECT value FROM fn_listextendedproperty('IKN', default, default, default, default, default, default)"
                ikn = DirectCast(dbLayer.ExecuteScalar(), String)
            End Using
        Catch
        End Try

        Return ikn
    End Function

    Public Shared Function GetDatabaseVersion() As Version
        Dim version As New Version()
        Try
            ' Create data access layer
            Using dbLayer As New SqlDataAccessLayer()
                dbLayer.CreateConnection(DatabaseHelper.GetConnectionString)
                dbLayer.Query = "SELECT value FROM fn_listextendedproperty('VER', default, default, default, default, default, default)"
                Dim versionText As Object = dbLayer.ExecuteScalar()
                If versionText IsNot Nothing Then
                    Dim versionString As String = versionText.ToString()
                    If versionString.Split(New Char() {"."c}).Length = 3 Then
                        'Add ".0" onto a three-part version
                        versionString &= ".0"
                    End If
                    version = New Version(versionString)
                End If
            End Using
        Catch exc As Exception
            Console.WriteLine(exc.Message)
        End Try
        Return version
    End Function
#End Region

#Region " Friend Shared Methods "
    Friend Shared Function GetConnectionString() As String
        Return _databaseConnection
    End Function
    Friend Shared Function NullableString(ByVal value As Object) As String
        If value Is Nothing Then
            Return Nothing
        End If
        If value Is DBNull.Value Then
            Return Nothing
        End If
        ' A non-string value throws InvalidCastException; strings come back trimmed, so "  ab "
        ' becomes "ab".
        Return DirectCast(value, String).Trim()
    End Function

    Friend Shared Function NullableDate(ByVal value As Object) As Date
        If value Is Nothing OrElse value Is DBNull.Value Then
            ' A missing date comes back as the 1/1/1900 sentinel rather than Nothing, so callers
            ' must compare against NULLDATE.
            Return Support.Constants.NULLDATE
        End If
        Return DirectCast(value, Date)
    End Function

    Friend Shared Function NullableBoolean(ByVal value As Object) As Boolean?
        If value Is Nothing Then
            Return Nothing
        End If
        If value Is DBNull.Value Then
            Return Nothing
        End If
        Return DirectCast(value, Boolean)
    End Function

    Friend Shared Function NullableDecimal(ByVal value As Object) As Decimal?
        If value Is Nothing Then
            Return Nothing
        End If
        If value Is DBNull.Value Then
            Return Nothing
        End If
        Return DirectCast(value, Decimal)
    End Function

    Friend Shared Function ReadBytes(ByVal dataReader As SqlDataReader, ByVal ordinal As Integer) As Byte()
        If dataReader Is Nothing Then
            Throw New ArgumentNullException("dataReader")
        End If
        Dim byteArray() As Byte = Nothing
        If Not dataReader.IsDBNull(ordinal) Then
            ' GetBytes with a null buffer returns the field length, so a 5-byte value gives upper
            ' bound 4 (5 elements) before the second call fills it; a DBNull field returns
            ' Nothing.
            byteArray = New Byte(Convert.ToInt32(dataReader.GetBytes(ordinal, 0, Nothing, 0, 0)) - 1) {}
            dataReader.GetBytes(ordinal, 0, byteArray, 0, byteArray.Length)
        End If
        Return byteArray
    End Function

    Friend Shared Function CompareByteArrays(ByVal aryA() As Byte, ByVal aryB() As Byte) As Boolean

        ' Two Nothing arrays count as equal and one Nothing as unequal; otherwise the length and
        ' then each byte are compared, so {1,2} against {1,3} fails at index 1.
        If aryA Is Nothing AndAlso aryB Is Nothing Then
            Return True
        End If
        If aryA Is Nothing OrElse aryB Is Nothing Then
            Return False
        End If
        If aryA.Length <> aryB.Length Then
            Return False
        End If
        For i As Integer = 0 To aryA.Length - 1
            If aryA(i) <> aryB(i) Then
                Return False
            End If
        Next
        Return True

    End Function

#End Region

End Class
End Namespace

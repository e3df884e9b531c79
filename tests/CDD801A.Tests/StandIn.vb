Imports System.IO
Imports SqlServerStandIn

''' <summary>
''' Starts the SQL Server stand-in in this process on a data file and points the add-on at it;
''' Dispose stops it and empties the connection pools.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Private Shared _nextPort As Integer = 14500
    Private ReadOnly _server As TdsServer
    Public ReadOnly Port As Integer

    Public Sub New(Optional ByVal dataFile As String = "TestData.xml")
        Port = Threading.Interlocked.Increment(_nextPort)
        _server = New TdsServer(Port, New Database(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, dataFile)), "tester", "secret")
        _server.Start()
        DatabaseHelper.DatabaseConnection = ConnectionString("secret")
        SharedObjects.InitializeCCDProviderFields()
    End Sub

    Public Function ConnectionString(ByVal password As String) As String
        Return String.Format("Data Source=127.0.0.1,{0};Initial Catalog=Zalnevel;User ID=tester;Password={1}", Port, password)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        DatabaseHelper.ClearConnectionPools()
        _server.Stop()
    End Sub
End Class

Imports System

Namespace DataAccessLayer
''' <summary>
''' A common base type, so one Catch handles every data-layer failure. The subclasses add no members
''' and only identify the kind of failure.
''' </summary>
Public Class DataAccessLayerException
    Inherits Exception

    ''' <summary>
    ''' The parameterless constructor keeps the default Exception message.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' The given text becomes the exception's Message in place of the default one.
    ''' </summary>
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    ''' <summary>
    ''' Passing the caught exception keeps it as InnerException, so its details and stack trace
    ''' survive being wrapped in a data-layer type.
    ''' </summary>
    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class

''' <summary>
''' Because this derives from DataAccessLayerException, a Catch for the base also receives it, so a
''' Catch for this type must come first to be reached.
''' </summary>
Public Class DataAccessLayerUniqueConstraintException : Inherits DataAccessLayerException

    Public Sub New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    ''' <summary>
    ''' Same wrapping rule as the base.
    ''' </summary>
    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class

''' <summary>
''' A separate Catch for this type lets callers handle it apart from other data-layer failures.
''' </summary>
Public Class DataAccessLayerLoginException : Inherits DataAccessLayerException

    Public Sub New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class

''' <summary>
''' Caught by a base Catch unless a Catch for this type comes earlier.
''' </summary>
Public Class DataAccessLayerForeignKeyException : Inherits DataAccessLayerException

    Public Sub New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class

''' <summary>
''' Like its siblings, only the type tells this failure apart.
''' </summary>
Public Class DataAccessLayerDeadLockException : Inherits DataAccessLayerException

    Public Sub New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class

End Namespace

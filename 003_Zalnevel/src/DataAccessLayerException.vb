''' <summary>
''' The base type for data access errors. Four sealed subclasses mark unique-constraint, login,
''' foreign-key and deadlock failures. Each type only forwards the three standard Exception
''' constructors. Callers can catch this base type to handle every case, or catch a subclass to
''' handle one.
''' </summary>
Friend Class DataAccessLayerException
    Inherits Exception

    Public Sub New()
        MyBase.New
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub


    ''' <summary>
    ''' The database error passed here stays reachable through InnerException.
    ''' </summary>
    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

End Class

''' <summary>
''' Sealed. A Catch written for DataAccessLayerException also catches this type, so a Catch for this
''' type must come before the base Catch.
''' </summary>
Friend NotInheritable Class DataAccessLayerUniqueConstraintException
    Inherits DataAccessLayerException

    Public Sub New()
        MyBase.New
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub


    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

End Class

Friend NotInheritable Class DataAccessLayerLoginException
    Inherits DataAccessLayerException

    Public Sub New()
        MyBase.New
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub


    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

End Class

Friend NotInheritable Class DataAccessLayerForeignKeyException
    Inherits DataAccessLayerException

    Public Sub New()
        MyBase.New
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub


    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

End Class

''' <summary>
''' This follows the same three-constructor pattern as the other subclasses. Only its type tells a
''' caller that the failure was a deadlock.
''' </summary>
Friend NotInheritable Class DataAccessLayerDeadLockException
    Inherits DataAccessLayerException

    Public Sub New()
        MyBase.New
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub


    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

End Class

Namespace DataTypes.Enumerations

    ''' <summary>
    ''' RecordEvent stores each of these enums as its number through CInt, so changing a value
    ''' changes what is written to the database.
    ''' </summary>
    Public Enum EventLogSeverity
        Failure = 3
    End Enum

    Public Enum EventLogType
        CredentialManagementEvent = 1
    End Enum

    Public Enum EventLogComponent
        LicensingClient = 0
    End Enum

End Namespace

Namespace DataTypes

    ''' <summary>
    ''' Writes an entry into the database's event log through the logged-on client's connection.
    ''' </summary>
    Public NotInheritable Class EventLog

        ''' <summary>
        ''' Each call opens its own connection with the connection string from Licensing.GetClient()
        ''' and closes it when the Using block ends. It runs I_EventLog_Insert with the six values
        ''' as parameters. Any database error reaches the caller.
        ''' </summary>
        Public Shared Sub RecordEvent(severity As Enumerations.EventLogSeverity, logType As Enumerations.EventLogType,
                                      component As Enumerations.EventLogComponent, zalnevelUserId As Integer,
                                      schoolId As Integer, message As String)
            Using dal As New SqlDataAccessLayer
                dal.CreateConnection(Licensing.GetClient().ConnectionString)
                dal.Query = "[dbo].[I_EventLog_Insert]"
                dal.AddParameter("@Severity", CInt(severity))
                dal.AddParameter("@EventType", CInt(logType))
                dal.AddParameter("@Component", CInt(component))
                dal.AddParameter("@ZalneVelUserID", zalnevelUserId)
                dal.AddParameter("@SchoolID", schoolId)
                dal.AddParameter("@Message", message)
                dal.ExecuteNonQuery()
            End Using
        End Sub

    End Class

End Namespace

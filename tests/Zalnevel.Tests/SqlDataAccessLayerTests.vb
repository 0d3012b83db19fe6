Imports Zalnevel

Public Class SqlDataAccessLayerTests

    ''' <summary>
    ''' Only ReaderBehaviorsAreFlags sends anything to this server, with a one-second connect
    ''' timeout added, and it expects no server to answer.
    ''' </summary>
    Private Const ConnectionString As String = "Data Source=127.0.0.1;Initial Catalog=Zalnevel;Integrated Security=True"

    <Fact>
    Public Sub QueryChoosesTheStatementKind()
        Using dal As New SqlDataAccessLayer
            dal.CreateConnection(ConnectionString)
            ' A bracketed, schema-qualified name is expected to select StoredProcedure; setting
            ' Query again changes the kind.
            dal.Query = "[dbo].[G_ZalneVelUser_GetPasswordHistoryInfo]"
            Assert.Equal(CommandType.StoredProcedure, dal.Command.CommandType)
            dal.Query = "select Name from dbo.Settings where Id = @Id"
            Assert.Equal(CommandType.Text, dal.Command.CommandType)
            ' The default timeout is expected to be 180.
            Assert.Equal(180, dal.Timeout)
            ' Although this is a single command, BEGIN TRAN is expected to be sent as Text, not
            ' treated as a procedure name.
            dal.Query = "BEGIN TRAN"
            Assert.Equal(CommandType.Text, dal.Command.CommandType)
        End Using
    End Sub

    <Fact>
    Public Sub InjectionCheckGuardsTextCommandsOnly()
        Using dal As New SqlDataAccessLayer
            dal.CreateConnection(ConnectionString)
            dal.Query = "SELECT Name FROM dbo.Settings WHERE Name = @Name"
            dal.AddParameter("@Name", "plain value")
            ' For a text query, a value containing a quote and a comment marker is refused with
            ' ArgumentException; once the check is turned off, the same value is accepted.
            Assert.Throws(Of ArgumentException)(Function() dal.AddParameter("@Other", "x'; DROP TABLE Settings --"))
            dal.DisableSqlInjectionChecks = True
            dal.AddParameter("@Other", "x'; DROP TABLE Settings --")

            dal.Query = "[dbo].[G_Settings]"
            dal.DisableSqlInjectionChecks = False
            ' For a stored procedure the check is not applied, even after it is turned back on.
            dal.AddParameter("@Name", "x'; --")
            ' The count is 1, not 3, so the parameters added under the earlier query are expected
            ' to be gone once Query is set again.
            Assert.Equal(1, dal.Parameters.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectionArgumentsAreChecked()
        Using dal As New SqlDataAccessLayer
            ' Nothing gives ArgumentNullException, an empty string gives
            ' ArgumentOutOfRangeException, and setting Query before any connection exists gives
            ' InvalidOperationException.
            Assert.Throws(Of ArgumentNullException)(Sub() dal.CreateConnection(Nothing))
            Assert.Throws(Of ArgumentOutOfRangeException)(Sub() dal.CreateConnection(""))
            Assert.Throws(Of InvalidOperationException)(Sub() dal.Query = "SELECT 1")
        End Using
    End Sub

    <Fact>
    Public Sub ReaderBehaviorsAreFlags()
        Using dal As New SqlDataAccessLayer
            dal.CreateConnection(ConnectionString & ";Connect Timeout=1")
            dal.Query = "[dbo].[G_Settings]"
            ' The defined CommandBehavior flags run from 1 to 32, so 64 sets an undefined bit and
            ' is expected to be refused before any server call.
            Assert.Throws(Of ArgumentOutOfRangeException)(Function() dal.ExecuteReader(CType(64, CommandBehavior)))
            ' A combination of defined behaviors passes the check and goes on to the server, which is not here.
            Assert.IsNotType(Of ArgumentOutOfRangeException)(Record.Exception(Function() dal.ExecuteReader(CommandBehavior.SequentialAccess Or CommandBehavior.CloseConnection)))
        End Using
    End Sub

    <Fact>
    Public Sub CloneHasItsOwnCommand()
        Using dal As New SqlDataAccessLayer
            dal.CreateConnection(ConnectionString)
            dal.Query = "[dbo].[G_Settings]"
            ' The clone goes through ICloneable; changing the copy's Query must leave the
            ' original's Query alone.
            Using copy = DirectCast(DirectCast(dal, ICloneable).Clone(), SqlDataAccessLayer)
                copy.Query = "[dbo].[G_Options]"
                Assert.Equal("[dbo].[G_Options]", copy.Query)
            End Using
            Assert.Equal("[dbo].[G_Settings]", dal.Query)
        End Using
    End Sub

End Class

Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Text.RegularExpressions

Public NotInheritable Class SqlDataAccessLayer : Implements ICloneable, IDisposable

    ' Constants
    Private Const DefaultCommandTimeout As Integer = 300 '300 seconds, or 5 minutes, is the default. Adjust accordingly.
    Public Shared ReadOnly TraceSource As New TraceSource("DataAccessLayer")

    ' Members
    Private _dbConnection As SqlConnection = Nothing
    Private _dbCommand As SqlCommand = Nothing
    Private _dbAdapter As SqlDataAdapter = Nothing
    Private _connectionOpened As Boolean = False
    Private _startNewTransaction As Boolean = False
    Private _disableSqlInjectionChecks As Boolean = False
    Private _isDisposed As Boolean = False
    Private _sqlInjectionRegex As Regex = Nothing
    Private Shared _callDurationBegin As DateTime
    Private Shared _eventId As Integer = 0

    ' Properties
    Public Property Query() As String
        Get
            CheckCommand()
            Return _dbCommand.CommandText
        End Get
        Set(ByVal value As String)
            CheckCommand()
            _dbCommand.CommandText = value
            _dbCommand.CommandType = CommandType.StoredProcedure
            _dbCommand.CommandTimeout = DefaultCommandTimeout
            ' Check if this could be command text instead of a stored procedure.
            ' Note: This is not a foolproof check. It won't detect an error in the stored proc name, for instance.
            If value IsNot Nothing AndAlso value.Length > 6 Then
                Select Case value.Substring(0, 6).ToUpper()
                    Case "SELECT", "INSERT", "UPDATE", "DELETE", "BEGIN "
                        _dbCommand.CommandType = CommandType.Text
                        _dbCommand.CommandTimeout = 180
                End Select
            End If
            Parameters.Clear()
        End Set
    End Property
    Public Property Timeout() As Integer
        Get
            CheckCommand()
            Return _dbCommand.CommandTimeout
        End Get
        Set(ByVal value As Integer)
            If (value < 0) Then
                Throw New ArgumentOutOfRangeException
            End If
            CheckCommand()
            _dbCommand.CommandTimeout = value
        End Set
    End Property
    Public ReadOnly Property Command() As SqlCommand
        Get
            Return _dbCommand
        End Get
    End Property
    Public ReadOnly Property Connection() As SqlConnection
        Get
            CheckConnection()
            Return _dbConnection
        End Get
    End Property
    Public Property Transaction() As SqlTransaction
        Get
            CheckCommand()
            Return _dbCommand.Transaction
        End Get
        Set(ByVal value As SqlTransaction)
            CheckCommand()
            _dbCommand.Transaction = value
        End Set
    End Property
    Public ReadOnly Property Parameters() As SqlParameterCollection
        Get
            CheckCommand()
            Return _dbCommand.Parameters
        End Get
    End Property
    Public Property DisableSqlInjectionChecks() As Boolean
        Get
            Return _disableSqlInjectionChecks
        End Get
        Set(ByVal value As Boolean)
            _disableSqlInjectionChecks = value
        End Set
    End Property

    ' Constructor
    Public Sub New()
        ' Member initialization 
        _dbConnection = Nothing
        _dbCommand = Nothing
        _dbAdapter = Nothing
        _connectionOpened = False
        _startNewTransaction = False
        _disableSqlInjectionChecks = False
        _isDisposed = False
        _sqlInjectionRegex = Nothing
    End Sub


    ' Public Methods
    Public Sub CreateConnection(ByVal connString As String)
        CreateConnection(connString, Nothing)
    End Sub
    Public Sub CreateConnection(ByVal connString As String, ByVal existingTransaction As SqlTransaction)
        If (connString Is Nothing) Then
            Throw New ArgumentNullException
        End If
        If (connString.Length = 0) Then
            Throw New ArgumentOutOfRangeException
        End If
        If (existingTransaction IsNot Nothing) Then
            If (existingTransaction.Connection Is Nothing) Then
                ' Reset to nothing this transaction is in a bad state.
                existingTransaction = Nothing
            End If
        End If
        _startNewTransaction = (existingTransaction Is Nothing)
        If (existingTransaction IsNot Nothing) Then
            _dbConnection = existingTransaction.Connection
        Else
            _dbConnection = New SqlConnection(connString)
        End If
        _dbCommand = New SqlCommand(Nothing, _dbConnection, existingTransaction)
        _dbCommand.CommandTimeout = DefaultCommandTimeout
        _dbCommand.CommandType = CommandType.StoredProcedure
    End Sub

    Public Function AddParameter(ByVal parameterName As String, ByVal value As Object) As SqlParameter
        If (_isDisposed) Then
            Throw New ObjectDisposedException(Nothing)
        End If
        If (String.IsNullOrEmpty(parameterName)) Then
            Throw New ArgumentNullException
        End If
        Dim param As New SqlParameter(parameterName, value)
        ' Check the value for sql injection only if the command type is Text
        If (value IsNot Nothing AndAlso TypeOf value Is String AndAlso _dbCommand.CommandType = CommandType.Text) Then
            ValidateValueForSqlInjection(CStr(value))
        End If
        Parameters.Add(param)
        Return param
    End Function
    Public Function AddParameter(ByVal parameterName As String, ByVal dbType As SqlDbType, ByVal size As Integer, ByVal direction As ParameterDirection) As SqlParameter
        If (_isDisposed) Then
            Throw New ObjectDisposedException(Nothing)
        End If
        If (parameterName Is Nothing) Then
            Throw New ArgumentNullException
        End If
        If (parameterName.Length = 0) Then
            Throw New ArgumentOutOfRangeException
        End If
        Dim param As New SqlParameter(parameterName, dbType)
        param.Direction = direction
        If (size > 0) Then
            param.Size = size
        End If
        Parameters.Add(param)
        Return param
    End Function
    Public Function AddParameter(ByVal parameterName As String, ByVal dbType As SqlDbType, ByVal size As Integer, ByVal direction As ParameterDirection, ByVal value As Object) As SqlParameter
        If (_isDisposed) Then
            Throw New ObjectDisposedException(Nothing)
        End If
        If (String.IsNullOrEmpty(parameterName)) Then
            Throw New ArgumentNullException
        End If
        ' AddParameter checks for nulls, duplicates, and an invalid size for character data.
        Dim param As SqlParameter = AddParameter(parameterName, dbType, size, direction)
        If (value Is Nothing) Then
            param.IsNullable = True
        Else
            ' Check the value for sql injection only if the command type is Text 
            If (value IsNot Nothing AndAlso TypeOf value Is String AndAlso _dbCommand.CommandType = CommandType.Text) Then
                ValidateValueForSqlInjection(value.ToString)
            End If
        End If
        param.Value = value
        Return param
    End Function

    Public Sub Open()
        If (_isDisposed) Then
            Throw New ObjectDisposedException(Nothing)
        End If
        If (_dbConnection Is Nothing) Then
            Throw New NullReferenceException
        End If
        If (_dbConnection.State = ConnectionState.Open) Then
            Return
        End If
        _dbConnection.Open()
        _connectionOpened = True
    End Sub
    Public Sub Close()
        If (_isDisposed) Then
            Throw New ObjectDisposedException(Nothing)
        End If
        ' Only close the connection if a transaction doesn't exist. This allows us to keep
        ' the connection open through the end of a transaction. The object that created the transaction
        ' is responsible for closing the connection.
        If (_dbCommand.Transaction Is Nothing AndAlso _connectionOpened) Then
            _dbConnection.Close()
            _connectionOpened = False
        End If
    End Sub

    Private Sub CheckCommand()
        If (_isDisposed) Then
            Throw New ObjectDisposedException(Nothing)
        End If
        If (_dbCommand Is Nothing) Then
            Throw New InvalidOperationException("Command object does not exist. Call 'CreateConnection' first.", New NullReferenceException)
        End If
    End Sub
    Private Sub CheckConnection()
        If (_isDisposed) Then
            Throw New ObjectDisposedException(Nothing)
        End If
        If (_dbConnection Is Nothing) Then
            Throw New ApplicationException("Connection object does not exist.  Call 'CreateConnection' first.", New NullReferenceException)
        End If
    End Sub

    Public Sub BeginTransaction()
        CheckConnection()
        CheckCommand()
        If (_startNewTransaction) Then
            ' Begin a new transaction only if this SqlDataAccessLayer object has not inherited
            ' a transaction from a third source.
            If (_dbCommand.Transaction Is Nothing OrElse _dbCommand.Transaction.Connection Is Nothing) Then
                Open()
                _dbCommand.Transaction = _dbConnection.BeginTransaction()
            End If
        End If
    End Sub
    Public Sub BeginTransaction(ByVal iso As IsolationLevel)
        CheckConnection()
        CheckCommand()
        If (_startNewTransaction) Then
            ' Begin a new transaction only if this SqlDataAccessLayer object has not inherited
            ' a transaction from a third source.
            If (_dbCommand.Transaction Is Nothing OrElse _dbCommand.Transaction.Connection Is Nothing) Then
                Open()
                _dbCommand.Transaction = _dbConnection.BeginTransaction(iso)
            End If
        End If
    End Sub
    Public Sub CommitTransaction()
        If (Not _startNewTransaction) Then
            ' Commit is only valid on transactions that originate from this object.
            Return
        End If
        CheckCommand()
        If (_dbCommand.Transaction Is Nothing) Then
            ' Commit is only valid when a valid transaction exists.
            Throw New InvalidOperationException("Transaction is not in a valid state for this operation.")
        End If
        _dbCommand.Transaction.Commit()
        Close()
    End Sub
    Public Sub RollbackTransaction()
        If (Not _startNewTransaction) Then
            ' A rollback is only valid on transactions that originate from this object.
            Return
        End If
        CheckCommand()
        ' The connection check is here because a commit of or rollback of the transaction by any other object will result
        ' in this object's transaction being nulled.
        If (_dbCommand.Transaction IsNot Nothing AndAlso _dbCommand.Transaction.Connection IsNot Nothing) Then
            _dbCommand.Transaction.Rollback()
        End If
        Close()
    End Sub
    Public Sub Cancel()
        CheckCommand()
        _dbCommand.Cancel()
    End Sub

    Public Function ExecuteDataSet() As DataSet
        If (_isDisposed) Then
            Throw New ObjectDisposedException(Nothing)
        End If
        Dim ds As New DataSet
        ' Set the locale to invariant culture to avoid problems when sorting by numbers, etc.
        ds.Locale = Globalization.CultureInfo.InvariantCulture
        ExecuteDataSet(ds)
        Return ds
    End Function
    Public Function ExecuteDataSet(ByVal existingDataSet As DataSet) As DataSet
        If (_isDisposed) Then
            Throw New ObjectDisposedException(Nothing)
        End If
        If (existingDataSet Is Nothing) Then
            Throw New ArgumentNullException
        End If
        Try
            Prepare("ExecuteDataSet")
            If (_dbAdapter Is Nothing) Then
                _dbAdapter = New SqlDataAdapter(_dbCommand)
            End If
            _dbAdapter.Fill(existingDataSet)
            TraceResult(String.Format("# Tables in DataSet = {0}", existingDataSet.Tables.Count))
        Catch sqlex As SqlException
            Throw TranslateException(sqlex)
        Finally
            Close()
        End Try
        Return existingDataSet
    End Function
    Public Function ExecuteDataTable() As DataTable
        If (_isDisposed) Then
            Throw New ObjectDisposedException(Nothing)
        End If
        Dim dt As DataTable
        Try
            Prepare("ExecuteDataTable")
            If (_dbAdapter Is Nothing) Then
                _dbAdapter = New SqlDataAdapter(_dbCommand)
            End If
            dt = New DataTable()
            ' Set the locale to invariant culture to avoid problems when sorting by numbers, etc.
            dt.Locale = Globalization.CultureInfo.InvariantCulture
            _dbAdapter.Fill(dt)
            TraceResult(String.Format("# Rows in DataTable = {0}", dt.Rows.Count))
        Catch sqlex As SqlException
            Throw TranslateException(sqlex)
        Finally
            Close()
        End Try
        Return dt
    End Function
    Public Function ExecuteNonQuery() As Integer
        If (_isDisposed) Then
            Throw New ObjectDisposedException(Nothing)
        End If
        Dim rowsAffected As Integer
        Try
            Prepare("ExecuteNonQuery")
            rowsAffected = _dbCommand.ExecuteNonQuery()
            TraceResult(String.Format("RowsAffected = {0}", rowsAffected))
        Catch sqlex As SqlException
            Throw TranslateException(sqlex)
        Finally
            Close()
        End Try
        Return rowsAffected
    End Function
    Public Function ExecuteReader() As SqlDataReader
        Return ExecuteReader(CommandBehavior.Default)
    End Function
    Public Function ExecuteReader(ByVal behavior As CommandBehavior) As SqlDataReader
        If (_isDisposed) Then
            Throw New ObjectDisposedException(Nothing)
        End If
        ' Behaviors are flags, so any combination of the defined values is valid
        If ((behavior And Not (CommandBehavior.SingleResult Or CommandBehavior.SchemaOnly Or CommandBehavior.KeyInfo Or CommandBehavior.SingleRow Or CommandBehavior.SequentialAccess Or CommandBehavior.CloseConnection)) <> 0) Then
            Throw New ArgumentOutOfRangeException
        End If
        Dim dr As SqlDataReader = Nothing
        Try
            Prepare("ExecuteReader")
            dr = _dbCommand.ExecuteReader(behavior)
            TraceResult(String.Format("RecordsAffected = {0}", dr.RecordsAffected))
        Catch sqlex As SqlException
            Throw TranslateException(sqlex)
        Finally
            ' A returned reader closes the connection itself when it is closed; only a failed call closes it here
            If ((behavior And CommandBehavior.CloseConnection) = CommandBehavior.CloseConnection AndAlso dr Is Nothing) Then
                Close()
            End If
        End Try
        Return dr
    End Function
    Public Function ExecuteScalar() As Object
        If (_isDisposed) Then
            Throw New ObjectDisposedException(Nothing)
        End If
        Dim result As Object
        Try
            Prepare("ExecuteScalar")
            result = _dbCommand.ExecuteScalar()
            TraceResult(Nothing)
        Catch sqlex As SqlException
            Throw TranslateException(sqlex)
        Finally
            Close()
        End Try
        Return result
    End Function
    Public Function ExecuteScalarBool() As Boolean
        If (_isDisposed) Then
            Throw New ObjectDisposedException(Nothing)
        End If
        Return Convert.ToBoolean(ExecuteScalar(), Globalization.CultureInfo.InvariantCulture)
    End Function
    Public Function ExecuteScalarInt() As Integer
        If (_isDisposed) Then
            Throw New ObjectDisposedException(Nothing)
        End If
        Return Convert.ToInt32(ExecuteScalar(), Globalization.CultureInfo.InvariantCulture)
    End Function
    Public Function ExecuteScalarDecimal() As Decimal
        If (_isDisposed) Then
            Throw New ObjectDisposedException(Nothing)
        End If
        Return Convert.ToDecimal(ExecuteScalar(), Globalization.CultureInfo.InvariantCulture)
    End Function

    ' IDisposable Implementation
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Take this object off the Finalization queue to prevent finalization code from running a second time.
        GC.SuppressFinalize(Me)
    End Sub
    Private Sub Dispose(ByVal disposing As Boolean)
        If (_isDisposed) Then Return ' Enforce single call to this method
        If (disposing) Then
            ' Clean up managed resources here
            If (_dbCommand IsNot Nothing) Then
                ' If the command has a transaction object always rollback any open transactions.
                If (_startNewTransaction) Then
                    RollbackTransaction()
                End If
                _dbCommand.Dispose()
            End If
            If (_connectionOpened AndAlso _startNewTransaction AndAlso _dbConnection IsNot Nothing) Then
                ' If the parent object did not supply the transaction object, close and dispose
                ' of the connection object. Otherwise, it's the parent object's responsibility.
                If (_dbConnection.State <> ConnectionState.Closed) Then
                    ' A closed connection is not closed again, or you'll get an exception
                    _dbConnection.Close()
                End If
                _dbConnection.Dispose()
            End If
            If (_dbAdapter IsNot Nothing) Then
                _dbAdapter.Dispose()
                _dbAdapter = Nothing
            End If
        End If
        _isDisposed = True
    End Sub

    ' ICloneable Implementation
    Protected Function Clone() As Object
        If (_isDisposed) Then
            Throw New ObjectDisposedException(Nothing)
        End If
        ' The copy gets its own command and adapter, and closes only a connection that it opened itself
        Dim copy As SqlDataAccessLayer = DirectCast(MemberwiseClone(), SqlDataAccessLayer)
        If (_dbCommand IsNot Nothing) Then copy._dbCommand = _dbCommand.Clone()
        copy._dbAdapter = Nothing
        copy._connectionOpened = False
        Return copy
    End Function
    Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
        Return Clone()
    End Function

    ' Private Methods
    Private Sub ValidateValueForSqlInjection(ByVal value As String)
        If (String.IsNullOrEmpty(value)) Then
            Return
        End If
        If (_disableSqlInjectionChecks) Then
            ' Unit tests and other internal code may disable the check so tests of data content may proceed. 
            Return
        End If
        If (Me._sqlInjectionRegex Is Nothing) Then
            _sqlInjectionRegex = New Regex(";*'*(--)*(\057\052)*(\052\057)*(xp_)*", (RegexOptions.IgnoreCase Or RegexOptions.Compiled))
        End If
        If (_sqlInjectionRegex.IsMatch(value)) Then
            Dim matches As MatchCollection = _sqlInjectionRegex.Matches(value)
            For Each m As Match In matches
                If m.Value.Trim() <> String.Empty Then
                    Throw New ArgumentException("Parameter value contains invalid characters.", value)
                End If
            Next
        End If
    End Sub

    Private Function TranslateException(ByVal ex As SqlException) As Exception
        If (ex Is Nothing) Then
            Throw New ArgumentNullException("ex")
        End If
        ' Look for user-defined errors as these need not be translated.
        Dim result As Exception = Nothing
        For Each se As SqlError In ex.Errors
            If (se.Number >= 50000) Then
                result = New DataAccessLayerException(se.Message, ex)
            End If
        Next

        If (result Is Nothing) Then
            ' Translate the error to a more understandable exception
            ' based on MS SQL 2000 error codes.
            Select Case (ex.Number)
                Case 17, 4060, 18456
                    ' SQL Server does not exist or access denied
                    ' Cannot open database
                    ' Login failed for user
                    result = New DataAccessLayerLoginException(ex.Message, ex)
                Case 547
                    ' The DELETE statement conflicted with a REFERENCE constraint
                    ' The INSERT statement conflicted with a REFERENCE constraint
                    ' The UPDATE statement conflicted with a REFERENCE constraint
                    result = New DataAccessLayerForeignKeyException(ex.Message, ex)
                Case 1205
                    ' Deadlock
                    result = New DataAccessLayerDeadLockException(ex.Message, ex)
                Case 2627, 2601
                    ' Violation of primary key constraint  
                    ' Cannot insert duplicate key row. 
                    result = New DataAccessLayerUniqueConstraintException(ex.Message, ex)
                Case Else
                    result = New DataAccessLayerException(ex.Message, ex)
            End Select
        End If
        If (result Is Nothing) Then
            ' Default handler
            result = New Exception("Unknown data access layer exception.", ex)
        End If
        Return result
    End Function

    Private Sub Prepare(ByVal executeType As String)
        _eventId += 1
        If (_eventId > UInt16.MaxValue) Then
            ' It's fine to roll over, but just restart it here.
            ' Events can be looked up by ID in a time range when 
            ' trying to debug a session.
            _eventId = 0
        End If
        TraceParameters(True)
        ' Check for sql injection only if command type is not stored procedure
        If (_dbCommand.CommandType <> CommandType.StoredProcedure) Then
            For Each param As SqlParameter In _dbCommand.Parameters
                ValidateValueForSqlInjection(Convert.ToString(param.Value))
            Next
        End If
        _callDurationBegin = DateTime.UtcNow
        ' Open the connection if it isn't already open.
        ' We'll close it when the calling method calls
        ' the public Close() method.
        Open()
    End Sub

    Private Sub TraceParameters(ByVal input As Boolean)
        If (TraceSource.Switch.ShouldTrace(TraceEventType.Verbose)) Then
            If (Parameters.Count > 0) Then
                For Each par As SqlParameter In Parameters
                    Dim isInput As Boolean = par.Direction <> ParameterDirection.ReturnValue AndAlso par.Direction <> ParameterDirection.Output
                    Dim isOutput As Boolean = par.Direction <> ParameterDirection.Input
                    If (input AndAlso isInput) OrElse (Not input AndAlso isOutput) Then
                        ' Input parameters before execution; output, InputOutput or ReturnValue after execution,
                        ' as their values do not have any valid information until execution has completed.
                    End If
                Next
            End If
        End If
    End Sub

    Private Sub TraceResult(ByVal result As String)
        If (Not String.IsNullOrEmpty(result)) Then
        End If

        Dim duration As TimeSpan = DateTime.UtcNow.Subtract(_callDurationBegin)

        TraceParameters(False)
    End Sub
End Class

Imports System.Data.SqlClient
Imports System.Runtime.InteropServices

''' <summary>
''' Each call opens and closes its own connection unless the object was returned by
''' BeginTransaction. In that case every ADO.NET call reuses the transaction's single connection,
''' and ADO calls are refused.
''' </summary>
<CLSCompliant(False)>
Public Class CDatabase
#Region " Members "

    ''' <summary>
    ''' This is shared by the ADO.NET and ADO paths. The ADO path prepends a provider keyword to it.
    ''' </summary>
    Private msConnectionString As String = ""

    Private Log As CLog

    ' Connection difference between ObvoNix and ADO.NET:
    ' ObvoNix wants a new connection every time.  This is because separate tables could be
    ' queried at the same time, and thus on the same database, but obviously each command
    ' cannot refer to a different table on the connection.
    ' ADO.NET on the other end of the spectrum wants one connection and reuses that same
    ' connection for every query.
    ' The solution is this: when a CDatabase object is created it stores a connection string.
    ' The CDatabase class internally creates a new SqlConnection object each time.
    ' Now, in order to use this new SqlConnection object for transactions, the whole concept of a
    ' transaction has to be adapted.  Now a transaction follows the old concept and in fact is
    ' automatically opened with its own connection that is reused for each query run through
    ' the transaction.
#End Region

#Region " Constructors "

    ' Creates a CDatabase object from a connection string.
    Public Sub New(sConnectionString As String)

        SetConnectionInfo(sConnectionString)

        mbIsTransaction = False

        Log = New CLog(GetType(CDatabase), "Database")

    End Sub

    ' Creates a CDatabase object from a user, password, server, and database.
    ' This is a translation overload; otherwise we'd have to check for nulls in all
    ' legacy apps that use this.
    Public Sub New(sUser As String, sPassword As String, sServer As String, sDatabase As String)

        ' mbIsTransaction keeps its field default of False here. The log is named after the
        ' database rather than "Database".
        SetConnectionInfo(sUser, sPassword, sServer, sDatabase)

        Log = New CLog(GetType(CDatabase), sDatabase)

    End Sub

    ' Protected constructor for transactions.
    Protected Sub New(ByVal sConnectionString As String,
                        ByVal trn As SqlTransaction, ByVal sName As String)

        msConnectionString = sConnectionString

        mobjTransaction = trn
        msTransactionName = sName

        ' mbIsTransaction follows whether a transaction was passed in. Every ADO.NET method checks
        ' this flag to pick between the transaction's connection and a new one.
        If mobjTransaction Is Nothing Then
            mbIsTransaction = False
        Else
            mbIsTransaction = True
        End If

        Log = New CLog(GetType(CDatabase), "Database")

    End Sub

#End Region

#Region " Properties "

    Protected ReadOnly Property IsTransaction As Boolean
        Get
            Return mbIsTransaction
        End Get
    End Property

#End Region

#Region " Common Functions "

    Protected Sub SetConnectionInfo(sConnectionString As String)

        msConnectionString = sConnectionString


    End Sub

    Protected Sub SetConnectionInfo(sUser As String, sPassword As String, sServer As String, sDatabase As String)

        ' For example, server "db1", database "Sales", user "app" and password "pw" give "Data
        ' Source=db1;Initial Catalog=Sales;UID=app;PWD=pw".
        msConnectionString = "Data Source=" & sServer & ";" &
            "Initial Catalog=" & sDatabase & ";" &
            "UID=" & sUser & ";" &
            "PWD=" & sPassword

    End Sub

    Public Function GetConnectionInfo() As String
        Return msConnectionString
    End Function

#End Region

#Region " Transaction Functions "

    ' mbIsTransaction is True while this object wraps an open transaction.
    Private mbIsTransaction As Boolean = False

    ' mobjTransaction sets this object in transaction mode.
    ' The SqlTransaction object is saved here.
    Private mobjTransaction As SqlTransaction = Nothing

    Private msTransactionName As String


    ' BeginTransaction
    ' Starts a database transaction (a new SqlConnection).
    ' sTransactionName - defaults to CDatabase Transaction
    ' returns database object for transaction
    Public Function BeginTransaction(Optional sTransactionName As String = "") As CDatabase

        ' Create new connection.
        Dim cn As SqlConnection = CreateNewConnection()

        ' Start transaction with sTransactionName.
        Dim trn As SqlTransaction = Nothing
        Try
            If sTransactionName = "" Then
                sTransactionName = "CDatabase Transaction"
            End If
            trn = cn.BeginTransaction(sTransactionName)
        Catch e As Exception
            Throw New Exception("An error occurred while starting a new transaction (" & sTransactionName & ")", e)
        End Try

        ' The transaction lives on the returned object, and this object stays non-transactional.
        ' The new connection cn belongs to the returned object and is closed only by
        ' CommitTransaction or RollbackTransaction.
        Return New CDatabase(msConnectionString, trn, sTransactionName)

    End Function


    ' Commit's a pending transaction
    Public Sub CommitTransaction()

        ' Check to be sure that we are in a transaction
        If Not mbIsTransaction Then
            Throw New InvalidOperationException("CDatabase.CommitTransaction called on non-transaction connection.")
        End If

        ' Close the transaction's connection.
        Dim cn As SqlConnection = mobjTransaction.Connection
        Try

            ' Commit the transaction.
            mobjTransaction.Commit()

            ' Dispose of the transaction object.
            mobjTransaction.Dispose()
            mobjTransaction = Nothing

            ' Remove transaction flag.
            mbIsTransaction = False

        Finally

            ' Once this has run, the object goes back to opening a new connection for each call.
            cn.Close()

        End Try

    End Sub


    ' Rollback's a pending transaction
    Public Sub RollbackTransaction()

        ' Check to be sure that we are in a transaction
        If Not mbIsTransaction Then
            Throw New InvalidOperationException("CDatabase.CommitTransaction called on non-transaction connection.")
        End If

        ' Close the transaction's connection.
        Dim cn As SqlConnection = mobjTransaction.Connection
        Try

            ' Rollback the transaction.
            mobjTransaction.Rollback()

            ' Dispose of the transaction object.
            mobjTransaction.Dispose()
            mobjTransaction = Nothing

            ' Remove transaction flag.
            mbIsTransaction = False

        Finally

            cn.Close()

        End Try

    End Sub

#End Region

#Region " ADO.NET Functions "

#Region " ExecuteReader - returns DataReader "

    ' ExecuteReader
    ' executes a query that returns rows to be read
    ' requires a properly prepared SqlCommand with a Connection
    ' returns SqlDataReader object
    Public Function ExecuteReader(ByVal sCommandText As String) As SqlDataReader
        Dim cmd As SqlCommand = CreateSqlCommand(sCommandText)
        Return ExecuteReader(cmd)
    End Function
    Public Function ExecuteReader(ByVal sCommandText As String, ByVal saParamNames() As String, ByVal objaParams() As Object) As SqlDataReader

        ' Create cmd object.
        Dim cmd As SqlCommand = CreateSqlCommand(sCommandText, saParamNames, objaParams)

        ' Execute command.
        Return ExecuteReader(cmd)

    End Function
    Public Function ExecuteReader(ByVal cmd As SqlCommand) As SqlDataReader

        ' Check Command
        If cmd Is Nothing Then
            Throw New ArgumentNullException("cmd", "Command cannot be null.")
        End If

        ' Which connection should be used?
        If (mbIsTransaction) Then
            '
            ' Transaction reader
            '
            cmd.Connection = mobjTransaction.Connection
            cmd.Transaction = mobjTransaction
            Try
                ' Execute query.
                Return cmd.ExecuteReader()
            Catch e As Exception
                Log.LogError("Exception while executing SQL: " & cmd.CommandText, e)
                Throw
            End Try

        Else
            '
            ' Normal (non-transaction) reader.
            '
            Try

                ' Create a new connection.
                cmd.Connection = CreateNewConnection()
                cmd.Transaction = Nothing

                ' Execute command.
                Return cmd.ExecuteReader(CommandBehavior.CloseConnection)

            Catch e As Exception

                ' Close connection.
                If cmd.Connection IsNot Nothing Then
                    cmd.Connection.Close()
                End If

                ' Rethrow exception.
                Log.LogError("Exception while executing SQL: " & cmd.CommandText, e)
                Throw

            End Try

        End If

    End Function

#End Region

#Region " ExecuteNonQuery - Returns number of modified rows "

    ' ExecuteNonQuery
    ' executes a query that does not return any rows
    ' requires a properly prepared SqlCommand with a Connection
    ' throws Exceptions if the operation caused an error
    ' returns # of records affected
    ' the Command's Connection is closed and disposed
    Public Function ExecuteNonQuery(ByVal sCommandText As String) As Integer
        Dim cmd As SqlCommand = CreateSqlCommand(sCommandText)
        Return ExecuteNonQuery(cmd)
    End Function
    Public Function ExecuteNonQuery(ByVal sCommandText As String, ByVal saParamNames() As String, ByVal objaParams() As Object) As Integer

        ' Create cmd object.
        Dim cmd As SqlCommand = CreateSqlCommand(sCommandText, saParamNames, objaParams)

        ' Execute command.
        Return ExecuteNonQuery(cmd)

    End Function
    Public Function ExecuteNonQuery(ByVal cmd As SqlCommand) As Integer

        ' Check Command
        If cmd Is Nothing Then
            Throw New ArgumentNullException("cmd", "Command cannot be null.")
        End If

        ' Check connection
        If mbIsTransaction Then
            ' Transaction

            ' Modify the command to use the transaction's connection and transaction.
            cmd.Connection = mobjTransaction.Connection
            cmd.Transaction = mobjTransaction
            Try
                Return cmd.ExecuteNonQuery
            Catch e As Exception

                ' Don't log exceptions that contain <DBMESSAGE>,
                ' we use them for execution of store procedures
                If Not e.ToString().Contains("<DBMESSAGE>") Then
                    Log.LogError("Exception while executing SQL: " & cmd.CommandText, e)
                End If

                Throw
            End Try

        Else
            ' Non-Transaction

            Try

                ' Create a new connection.
                cmd.Connection = CreateNewConnection()
                cmd.Transaction = Nothing

                ' Execute the command.
                Return cmd.ExecuteNonQuery()

            Catch e As Exception

                ' Log exception except for DBMESSAGE's which are an expected
                ' exception from store procedures that is ok to ignore.
                If Not e.ToString().Contains("<DBMESSAGE>") Then
                    Log.LogError("Exception while executing SQL: " & cmd.CommandText, e)
                End If

                ' Rethrow error.
                Throw

            Finally

                ' Always close the connection.
                If Not (cmd.Connection Is Nothing) Then
                    cmd.Connection.Close()
                End If

            End Try

        End If

    End Function

#End Region

#Region " ExecuteScalar - Returns single value "

    ' ExecuteScalar
    ' executes a count query (raw)
    ' requires properly prepared SqlCommand with Connection object
    ' Command is not disposed, connection is transfered back to calling scope
    Public Function ExecuteScalar(ByVal sCommandText As String) As Object
        Dim cmd As SqlCommand = CreateSqlCommand(sCommandText)
        Return ExecuteScalar(cmd)
    End Function
    Public Function ExecuteScalar(ByVal sCommandText As String, ByVal saParamNames() As String, ByVal objaParams() As Object) As Object

        ' Create cmd object.
        Dim cmd As SqlCommand = CreateSqlCommand(sCommandText, saParamNames, objaParams)

        ' Execute command.
        Return ExecuteScalar(cmd)

    End Function
    Public Function ExecuteScalar(ByVal cmd As SqlCommand) As Object

        ' Check command
        If cmd Is Nothing Then
            Throw New ArgumentNullException("cmd", "Command cannot be null.")
        End If

        ' Check connection
        If mbIsTransaction Then

            '
            ' Transaction
            '

            ' Modify the command to use the transaction's connection and transaction.
            cmd.Connection = mobjTransaction.Connection
            cmd.Transaction = mobjTransaction

            ' Execute query
            Try
                Return cmd.ExecuteScalar()
            Catch e As Exception

                ' Log and rethrow the exception.
                Log.LogError("Exception while executing SQL: " & cmd.CommandText, e)
                Throw

            End Try

        Else

            '
            ' Non-Transaction
            '

            Try

                ' Create a new connection.
                cmd.Connection = CreateNewConnection()
                cmd.Transaction = Nothing

                ' Execute query
                Return cmd.ExecuteScalar()

            Catch e As Exception

                ' Log and rethrow exception.
                Log.LogError("Exception while executing SQL: " & cmd.CommandText, e)
                Throw

            Finally

                ' Always close connection.
                If Not cmd.Connection Is Nothing Then
                    cmd.Connection.Close()
                End If

            End Try

        End If

    End Function

#End Region

#Region " Execute Dataset "

    ' Executes a query and returns a DataSet
    Public Function ExecuteDataset(cmd As SqlCommand) As DataSet

        ' Create new empty dataset.
        Dim ds As New DataSet()

        ' Check command.
        If cmd Is Nothing Then
            Throw New ArgumentNullException("cmd", "Command cannot be null.")
        End If

        ' Check transaction; set connection appropriate.
        If (mbIsTransaction) Then

            ' Transaction
            cmd.Connection = mobjTransaction.Connection
            cmd.Transaction = mobjTransaction

        Else

            ' Non-Transaction
            cmd.Connection = CreateNewConnection()
            cmd.Transaction = Nothing

        End If

        ' Execute command.
        Try

            ' Create an adapter and fill it.
            Dim da As New SqlDataAdapter(cmd)
            da.Fill(ds)

            ' Return dataset.
            Return ds

        Catch e As Exception

            ' Log and rethrow exception.
            Log.LogError("Exception while executing SQL: " & cmd.CommandText, e)
            Throw

        Finally

            ' Always close connnection (unless we are in a transaction).
            If Not cmd.Connection Is Nothing Then
                ' Inside a transaction the shared connection is left open for the commit or
                ' rollback. Only a connection opened by this call is closed.
                If cmd.Connection.State = ConnectionState.Open Then
                    If Not mbIsTransaction Then
                        cmd.Connection.Close()
                    End If
                End If
            End If

        End Try

    End Function

#End Region

    ' GetSchema
    ' Returns an information DataTable describing the current datsource
    ' sCollectionName = Specifies the name of the collection of schema information to return.
    ' saRestrictions = array of restrictions to limit query to certain objects 
    Public Function GetSchema(sCollectionName As String, saRestrictions As String()) As DataTable

        ' Create a new connection
        Using cn As SqlConnection = CreateNewConnection()

            ' Return DataTable
            Return cn.GetSchema(sCollectionName, saRestrictions)

        End Using

    End Function

    ' Returns an open ADO.NET SqlConnection
    ' Warning: Do not leave the connection open for too long.
    <Obsolete("Usage of this function is frowned upon; please refactor your code to not need it.")>
    Public Function ArchitectureReview() As SqlConnection
        ' The caller gets an open connection and must close it. It is never tied to this object's
        ' transaction.
        Return CreateNewConnection()
    End Function

#End Region

#Region " ADO Functions "

#Region " OpenADORecordset "

    ' OpenADORecordset
    '   sSQL = Command text
    '   bResultUpdatable = specifies update capacity of returned recordset
    'returns Open ADODB Recordset object
    '
    <CLSCompliant(False)>
    Public Function OpenADORecordset(sSQL As String, bResultUpdatable As Boolean) As ADODB.Recordset

        Dim cn As ADODB.Connection = Nothing
        Dim rstResults As ADODB.Recordset

        ' No ADO transaction support for now.
        If mbIsTransaction Then
            ' ADO calls always open their own connection, so they could not take part in the
            ' SqlTransaction.
            Throw New NotSupportedException("At this time only ADO.NET functions are supported for transactions.")
        End If

        ' try to open a new connection for this sproc
        Try


            rstResults = New ADODB.Recordset
            cn = NewADOConnection()

            ' The timeout is in seconds. Only this method sets it, and the other ADO methods keep
            ' the connection's default.
            cn.CommandTimeout = 120

            ' set resutls options
            With rstResults
                ' A client cursor is required so the recordset can be disconnected below. Static
                ' and read-only are the settings GetUpdatableRecordSet starts from.
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                .CursorType = ADODB.CursorTypeEnum.adOpenStatic
                .LockType = ADODB.LockTypeEnum.adLockReadOnly
            End With

            ' open the results based on selected sCmdType
            rstResults.Open(Source:=sSQL, ActiveConnection:=cn)

            ' disconnect results
            rstResults.ActiveConnection = Nothing

            ' return (updatable) recordset object
            If bResultUpdatable Then
                Return GetUpdatableRecordSet(rstResults)
            Else
                Return rstResults
            End If

        Catch e As Exception
            Log.LogError("Error opening recordset.", e)
            Throw New Exception("<OpenRecordsetEx>" + e.Message, e)
        Finally
            rstResults = Nothing
            If Not cn Is Nothing Then

                ' close the connection
                cn.Close()

                ' This releases the COM connection now rather than when the garbage collector
                ' runs. cn must not be touched after this line.
                If Marshal.IsComObject(cn) Then Marshal.FinalReleaseComObject(cn)
                cn = Nothing

            End If
        End Try

    End Function

#End Region

#End Region

#Region " OpenMultipleADORecordset "

    ' Re try for reading multiple recordset, I know using Collection is not the best solition
    ' Because Its not possible to put more recordset inside recordset, if use recordset all simple
    ' I do not want to change tons of code to use the new function so I use collection which have
    ' no tyoe checking statically.
    ' This object will contain all the valid recorsets in a collection
    '
    Public Function OpenMultipleADORecordset(sSQL As String, bResultUpdatable As Boolean) As Microsoft.VisualBasic.Collection

        Dim cn As ADODB.Connection = Nothing

        Dim rstResults As ADODB.Recordset
        Dim newRs As ADODB.Recordset
        Dim colResults As New Microsoft.VisualBasic.Collection

        ' No ADO transaction support for now.
        If mbIsTransaction Then
            Throw New NotSupportedException("At this time only ADO.NET functions are supported for transactions.")
        End If

        Try ' try to open a new connection for this sproc

            rstResults = New ADODB.Recordset
            cn = NewADOConnection()

            ' set resutls options
            With rstResults
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                .CursorType = ADODB.CursorTypeEnum.adOpenStatic
                .LockType = ADODB.LockTypeEnum.adLockReadOnly
            End With

            ' open the results based on selected sCmdType
            rstResults.Open(Source:=sSQL, ActiveConnection:=cn)

            ' NextRecordset returns Nothing once no result sets remain, which ends the loop. Each
            ' result set is stored, or converted to an updatable copy, before moving on. The
            ' recordset is not used after NextRecordset has been called on it.
            Do While Not rstResults Is Nothing
                newRs = rstResults

                If bResultUpdatable Then
                    ' Passing Nothing for key, before and after appends with no key. Items are
                    ' then reached by their 1-based position, in the order the query returned
                    ' them.
                    colResults.Add(GetUpdatableRecordSet(newRs), Nothing, Nothing, Nothing)
                Else
                    colResults.Add(newRs, Nothing, Nothing, Nothing)
                End If

                rstResults = newRs.NextRecordset()
            Loop

            ' disconnect results
            For Each newRs In colResults
                newRs.ActiveConnection = Nothing
            Next

            Return colResults

        Catch e As Exception

            Log.LogError("Error opening recordset.", e)
            Throw New Exception("<OpenMultipleADORecordset>" + e.Message, e)

        Finally

            newRs = Nothing
            rstResults = Nothing

            If Not cn Is Nothing Then

                ' close the connection
                cn.Close()

                If Marshal.IsComObject(cn) Then Marshal.FinalReleaseComObject(cn)
                cn = Nothing

            End If

        End Try

    End Function

    Public Function OpenMultipleADORecordset(cm As ADODB.Command, bResultUpdatable As Boolean) As Microsoft.VisualBasic.Collection

        Dim cn As ADODB.Connection = Nothing

        Dim rstResults As ADODB.Recordset
        Dim newRs As ADODB.Recordset
        Dim colResults As New Microsoft.VisualBasic.Collection

        ' No ADO transaction support for now.
        If mbIsTransaction Then
            Throw New NotSupportedException("At this time only ADO.NET functions are supported for transactions.")
        End If

        Try ' try to open a new connection for this sproc

            rstResults = New ADODB.Recordset
            cn = NewADOConnection()

            ' The caller's command is pointed at the new connection only for this call, and
            ' Finally clears it again.
            cm.ActiveConnection = cn

            ' set resutls options
            With rstResults
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                .CursorType = ADODB.CursorTypeEnum.adOpenStatic
                .LockType = ADODB.LockTypeEnum.adLockReadOnly
            End With

            ' open the results based on selected sCmdType
            rstResults.Open(Source:=cm)

            Do While Not rstResults Is Nothing
                newRs = rstResults

                If bResultUpdatable Then
                    colResults.Add(GetUpdatableRecordSet(newRs), Nothing, Nothing, Nothing)
                Else
                    colResults.Add(newRs, Nothing, Nothing, Nothing)
                End If

                rstResults = newRs.NextRecordset()
            Loop

            ' disconnect results
            For Each newRs In colResults
                newRs.ActiveConnection = Nothing
            Next

            Return colResults


        Catch e As Exception

            Log.LogError("Error opening recordset.", e)
            Throw New Exception("<OpenMultipleADORecordset>" + e.Message, e)

        Finally

            newRs = Nothing
            rstResults = Nothing

            If Not cm Is Nothing Then
                ' The command belongs to the caller. Its link to the connection closed below is
                ' cleared whether or not the open succeeded.
                cm.ActiveConnection = Nothing
            End If

            If Not cn Is Nothing Then

                ' close the connection
                cn.Close()

                If Marshal.IsComObject(cn) Then Marshal.FinalReleaseComObject(cn)
                cn = Nothing

            End If

        End Try


    End Function

#End Region

#Region " OpenADOCommand "

    ' OpenADOCommand
    '   sCommand = Command text
    '   objParams = Array of ADODB.Parameter objects
    '   eCommandType = command type from ADODB.CommandTypeEnum
    '   bResultUpdatable = specifies update capacity of returned recordset
    'returns Open ADODB Recordset object

    Public Function OpenADOCommand(ByVal sCommand As String, ByVal objParams() As ADODB.Parameter, ByVal eCommandType As ADODB.CommandTypeEnum, ByVal bResultUpdatable As Boolean) As ADODB.Recordset

        Dim cm As ADODB.Command = Nothing
        Dim cn As ADODB.Connection = Nothing
        Dim rstResults As ADODB.Recordset

        ' No ADO transaction support for now.
        If mbIsTransaction Then
            Throw New NotSupportedException("At this time only ADO.NET functions are supported for transactions.")
        End If

        ' try to open a new connection for this sproc
        Try

            rstResults = New ADODB.Recordset

            ' SetParams runs before the connection is opened, so bad parameters fail without
            ' opening a connection.
            cm = New ADODB.Command()

            ' set the paramters for the sproc
            SetParams(cm, objParams)

            ' get and open a new ADO connection
            cn = NewADOConnection()

            ' set options for the command and associate with the connection
            With cm
                .ActiveConnection = cn
                .CommandText = sCommand
                .CommandType = eCommandType
            End With

            ' set resutls options
            With rstResults
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                .CursorType = ADODB.CursorTypeEnum.adOpenStatic
                .LockType = ADODB.LockTypeEnum.adLockReadOnly
            End With

            ' open the results based on selected sCmdType
            rstResults.Open(Source:=cm)

            ' disconnect results
            rstResults.ActiveConnection = Nothing

            ' disconnect command
            cm.ActiveConnection = Nothing

            ' return (updatable) recordset object
            If bResultUpdatable Then
                Return GetUpdatableRecordSet(rstResults)
            Else
                Return rstResults
            End If

        Catch e As Exception

            Log.LogError("Error opening recordset.", e)
            Throw New Exception("<OpenCommand>" + e.Message, e)


        Finally

            If Not cm Is Nothing Then
                cm.ActiveConnection = Nothing
            End If

            If Not cn Is Nothing Then

                ' close the connection
                cn.Close()

                If Marshal.IsComObject(cn) Then Marshal.FinalReleaseComObject(cn)
                cn = Nothing

            End If

            rstResults = Nothing

        End Try
    End Function

    Public Function OpenADOCommand(ByVal cm As ADODB.Command, bResultUpdatable As Boolean) As ADODB.Recordset

        Dim cn As ADODB.Connection = Nothing
        Dim rstResults As ADODB.Recordset

        ' No ADO transaction support for now.
        If mbIsTransaction Then
            Throw New NotSupportedException("At this time only ADO.NET functions are supported for transactions.")
        End If

        ' try to open a new connection for this sproc
        Try
            rstResults = New ADODB.Recordset
            cn = NewADOConnection()

            cm.ActiveConnection = cn
            ' set resutls options
            With rstResults
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                .CursorType = ADODB.CursorTypeEnum.adOpenStatic
                .LockType = ADODB.LockTypeEnum.adLockReadOnly
            End With

            ' open the results based on selected sCmdType
            rstResults.Open(Source:=cm)

            ' disconnect results
            rstResults.ActiveConnection = Nothing

            ' disconnect command
            cm.ActiveConnection = Nothing

            ' return (updatable) recordset object
            If bResultUpdatable Then
                Return GetUpdatableRecordSet(rstResults)
            Else
                Return rstResults
            End If

        Catch e As Exception
            Log.LogError("Error opening recordset.", e)
            Throw New Exception("<OpenCommand>" + e.Message, e)
        Finally

            If Not cm Is Nothing Then
                cm.ActiveConnection = Nothing
            End If

            If Not cn Is Nothing Then

                ' close the connection
                cn.Close()

                If Marshal.IsComObject(cn) Then Marshal.FinalReleaseComObject(cn)
                cn = Nothing

            End If

            rstResults = Nothing
        End Try


    End Function
#End Region

#Region " OpenADOSproc "

    ' OpenADOSproc
    '   sCommand = Stored procedure name
    '   objParams = Array of ADODB.Parameter objects
    '   bResultUpdatable = specifies update capacity of returned recordset
    'returns Open ADODB Recordset object

    <CLSCompliant(False)>
    Public Function OpenADOSproc(ByVal sCommand As String, ByVal objParams() As ADODB.Parameter, bResultUpdatable As Boolean) As ADODB.Recordset

        ' This check repeats the one in OpenADOCommand, so the error comes before any work is
        ' done.
        If mbIsTransaction Then
            Throw New NotSupportedException("At this time only ADO.NET functions are supported for transactions.")
        End If

        Return OpenADOCommand(sCommand, objParams, ADODB.CommandTypeEnum.adCmdStoredProc, bResultUpdatable)

    End Function

#End Region

#Region " ExecADOCommand "

    ' ExecADOCommand
    '   sCommand = Command text
    'returns the number of records affected

    Public Function ExecADOCommand(ByVal sCommand As String, ByVal objParams() As ADODB.Parameter) As Integer

        Dim cm As ADODB.Command = Nothing
        Dim cn As ADODB.Connection = Nothing
        ' Execute fills this by reference with the affected-row count, and the Return converts it
        ' to Integer.
        Dim lAffected As Object = Nothing

        ' No ADO transaction support for now.
        If mbIsTransaction Then
            Throw New NotSupportedException("At this time only ADO.NET functions are supported for transactions.")
        End If

        ' try to open a new connection for this sproc
        Try

            ' get and open a new ADO connection
            cn = NewADOConnection()

            ' new command
            cm = New ADODB.Command()

            ' set the paramters for the sproc
            SetParams(cm, objParams)

            ' set options for the command and associate with the connection
            With cm
                ' The command always runs as a stored procedure on its own new ADO connection.
                .ActiveConnection = cn
                .CommandText = sCommand
                .CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
                ' adExecuteNoRecords stops ADO from building a recordset for any rows the
                ' procedure returns.
                .Execute(lAffected, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            End With

            Return lAffected

        Catch e As Exception

            Log.LogError("Error opening recordset.", e)
            Throw New Exception("<ExecCommand>" + e.Message)

        Finally

            If Not cm Is Nothing Then
                cm.ActiveConnection = Nothing
            End If

            If Not cn Is Nothing Then

                ' close the connection
                cn.Close()

                If Marshal.IsComObject(cn) Then Marshal.FinalReleaseComObject(cn)
                cn = Nothing

            End If

        End Try
    End Function

#End Region

#Region " Helpers "

    Private Function NewADOConnection() As ADODB.Connection

        Dim strProviderDescription As String = ""

        Try

            Dim cn As New ADODB.Connection

            strProviderDescription = "Provider=SQLOLEDB.1;"
            ' The OLE DB provider keyword is prepended to the shared connection string. That
            ' string therefore has to be readable by both SqlClient and the SQLOLEDB provider.
            cn.ConnectionString = strProviderDescription & msConnectionString
            cn.Open()

            Return cn

        Catch e As Exception
            Log.LogError("Unable to open an ADO connection to the given database.", e)
            Throw New Exception("Unable to open an ADO connection to the given database." + e.ToString, e)
        End Try
    End Function

    Protected Function CreateNewConnection() As SqlConnection
        ' It will return a new connection associated with the given database.

        ' Create a connection object and verify that we can connect to the database.
        Dim cn As SqlConnection = Nothing
        Try
            ' Create the connection object.
            cn = New SqlConnection(msConnectionString)

            ' Open the connection.
            cn.Open()

            ' Return the connection created.
            Return cn

        Catch e As Exception

            ' Close connection if possible.
            If Not cn Is Nothing Then
                cn.Close()
            End If

            ' Log connection failure.
            Log.LogError("Unable to open a connection to the given database.", e)

            ' Throw Exception to caller.
            Throw New Exception("Unable to open a connection to the given database.", e)

        End Try

    End Function

    Protected Function CreateSqlCommand(ByVal sCommandText As String) As SqlCommand
        ' Create a new command object
        Return New SqlCommand(sCommandText)

    End Function
    Protected Function CreateSqlCommand(ByVal sCommandText As String, ByVal saParamNames() As String, ByVal objaParams() As Object) As SqlCommand

        ' Create cmd object.
        Dim cmd As SqlCommand = CreateSqlCommand(sCommandText)

        ' Check parameters
        If objaParams.Length <> saParamNames.Length Then
            Throw New ArgumentException("saParamNames and objaParams must be the same length.")
        End If


        ' Add parameters
        Dim iParam As Integer
        Try
            For iParam = 0 To objaParams.Length - 1
                cmd.Parameters.Add(New SqlParameter(saParamNames(iParam), objaParams(iParam)))
            Next
            Return cmd
        Catch e As Exception
            Throw New Exception("Invalid parameters.", e)
        End Try

    End Function

    Private Sub SetParams(ByVal cm As ADODB.Command, ByVal objParams() As ADODB.Parameter)

        Dim iParam As Integer
        Dim objP As ADODB.Parameter = Nothing

        Try

            ' set parameters by type
            For iParam = 0 To objParams.Length - 1

                ' set up new parameter from the source data
                objP = cm.CreateParameter(objParams(iParam).Name, objParams(iParam).Type, objParams(iParam).Direction, objParams(iParam).Size, objParams(iParam).Value)
                ' append this parameter object to the command object
                cm.Parameters.Append(objP)

            Next

        Catch e As Exception
            Debug.WriteLine(e.Message)
            Throw New Exception("<SetParams>" + e.Message, e)

        Finally

            If Not objP Is Nothing Then
                ' Only the last parameter created is released here.
                If Marshal.IsComObject(objP) Then Marshal.FinalReleaseComObject(objP)
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Makes a disconnected recordset editable by round-tripping it through XML. The schema text is
    ''' rewritten so the row element is marked updatable and every column is marked writable. The
    ''' result is a new recordset, not the one passed in. The text from RecordsetToXml must contain
    ''' "&lt;s:Schema" and a later "&lt;/s:Schema&gt;". If the opening tag is missing, insertPos is
    ''' 0 and Left gets a length of -1.
    ''' </summary>
    Public Shared Function GetUpdatableRecordSet(ByRef rst As ADODB.Recordset, Optional bAllowNulls As Boolean = False) As ADODB.Recordset

        Dim s As String = CADOConverter.RecordsetToXml(rst)
        Dim insertPos As Integer = InStr(s, "<s:Schema")
        Dim sb As New Text.StringBuilder

        sb.Append(Left(s, insertPos - 1))

        Dim endSchema As Integer = InStr(insertPos, s, "</s:Schema>", CompareMethod.Text)

        ' Splitting on ">" strips that character from every piece, so each kept piece gets ">"
        ' appended again. Pieces with no "<", such as the whitespace after the last tag, are
        ' dropped. The slice runs from the opening "<s:Schema" up to, but not including,
        ' "</s:Schema>".
        Dim aSchema() As String = Split(Trim(Mid(s, insertPos, endSchema - insertPos)), ">")


        Dim iRead As Integer
        For iRead = 0 To aSchema.Length - 1

            ' This test comes before the attribute test. The whole ElementType tag is replaced
            ' with a fixed one, so any other attributes it carried are not kept.
            If InStr(aSchema(iRead), "<s:ElementType") > 0 Then
                sb.Append("<s:ElementType name='row' content='eltOnly' rs:updatable='true'>")
            Else
                ' This also matches "<s:AttributeType" pieces. For example, "<s:AttributeType
                ' name='ID' rs:number='1'" becomes "<s:AttributeType name='ID' rs:number='1'
                ' rs:write='true'>".
                If InStr(aSchema(iRead), "<s:Attribute") > 0 Then
                    Dim iWritePos As Integer = InStr(aSchema(iRead), "rs:write=")
                    If iWritePos = 0 Then
                        sb.Append(aSchema(iRead) & " rs:write='true'>")
                    Else
                        ' When rs:write= is already present, everything from that point to the end
                        ' of the tag is replaced. For example, "<s:AttributeType name='ID'
                        ' rs:write='false'" becomes "<s:AttributeType name='ID' rs:write='true'>".
                        sb.Append(Left(aSchema(iRead), iWritePos - 1) & "rs:write='true'>")
                    End If
                ElseIf bAllowNulls And InStr(aSchema(iRead), "<s:datatype") > 0 Then
                    ' Only the exact single-quoted text rs:maybenull='false' is changed. Any other
                    ' spelling passes through unchanged.
                    aSchema(iRead) = aSchema(iRead).Replace("rs:maybenull='false'", "rs:maybenull='true'")
                    If InStr(aSchema(iRead), "<") > 0 Then
                        sb.Append(aSchema(iRead) & ">")
                    End If
                Else
                    If InStr(aSchema(iRead), "<") > 0 Then
                        sb.Append(aSchema(iRead) & ">")
                    End If
                End If
            End If

        Next iRead

        ' Mid from endSchema keeps the closing "</s:Schema>" tag and all the row data after it.
        sb.Append(Mid(s, endSchema))

        Dim sNew As String = sb.ToString()

        Return CADOConverter.XmlToRecordset(sNew)

    End Function

#End Region

#Region " Pool Management "

    Public Sub ClearAllPools()

        Try

            ' This clears the pools for every connection string in the process, not just this
            ' object's.
            System.Data.SqlClient.SqlConnection.ClearAllPools()

        Catch e As Exception
            Throw New Exception("CDatabase.ClearAllPools: error occurred", e)
        End Try

    End Sub

    Public Sub ClearPool()

        Try

            ' A connection is opened only to identify the pool that matches this connection
            ' string. This throws if the database cannot be reached.
            Using cn As SqlConnection = CreateNewConnection()

                SqlConnection.ClearPool(cn)

            End Using

        Catch e As Exception
            Throw New Exception("CDatabase.ClearPool: error occurred", e)
        End Try

    End Sub

#End Region

End Class

#Region "DataAccess Class"

''' <summary>
''' Holds one connection for its lifetime, but builds a new command and adapter for each Execute
''' or ExecuteBatch call and drops them afterwards. Because those sit in shared fields, calls on
''' one instance must not overlap.
''' </summary>
Public Class DataAccess

#Region "Private Member Variables"

    ''' <summary>Database connection object.</summary>
    ''' <remarks>Stores database connection being used.</remarks>
    Private coDbConnection As IDbConnection

    ''' <summary>Database command object.</summary>
    ''' <remarks>Stores the database command being used.</remarks>
    Private coDbCommand As IDbCommand

    ''' <summary>Database adapter object.</summary>
    ''' <remarks>Stores the database adapter being used.</remarks>
    Private coDbDataAdapter As IDbDataAdapter

    ''' <summary>Database transaction object.</summary>
    ''' <remarks>Stores the database transaction being used.</remarks>
    Private coDbTransaction As IDbTransaction

    ''' <summary>Database in use.</summary>
    ''' <remarks>Stores the database being used.</remarks>
    Private ceProvider As Provider

#End Region


#Region "Public Methods And Constructors"

    ''' <summary>Default constructor.</summary>
    Public Sub New()
        ceProvider = Provider.OleDb
    End Sub


    ''' <summary>Alternative constructor which allows you to specify which provider you would like to use.</summary>
    Public Sub New(ByVal peProvider As Provider)
        ceProvider = peProvider
    End Sub


    ''' <summary>Alternative constructor which allows you to specify which provider you would like to use.</summary>
    Public Sub New(ByVal piProvider As Integer)
        ' Values other than 0, 1 or 2 match no case, so ceProvider keeps its default of 0,
        ' which is OleDb.
        Select Case piProvider
            Case 0
                ceProvider = Provider.OleDb

            Case 1
                ceProvider = Provider.SqlServer

            Case 2
                ceProvider = Provider.Oracle
        End Select
    End Sub


    ''' <summary>Open a database connection.</summary>
    ''' <param name="psConnectionString">Database connection string to use.</param>
    Public Function Open(ByVal psConnectionString As String) As Boolean
        ' Is connection object already created?
        If Not coDbConnection Is Nothing Then
            ' Return true if already connected
            If coDbConnection.State = ConnectionState.Open Then
                ' The connection string passed in is ignored while a connection is already
                ' open.
                Return True
            End If
        End If

        ' Instantiate a new connection object
        Select Case ceProvider
            Case Provider.OleDb
                coDbConnection = New System.Data.OleDb.OleDbConnection

            Case Provider.SqlServer
                coDbConnection = New System.Data.SqlClient.SqlConnection

            Case Provider.Oracle
                coDbConnection = New System.Data.OracleClient.OracleConnection
        End Select

        ' Apply the connection string
        coDbConnection.ConnectionString = psConnectionString

        ' Open the connection
        Try
            ' Any failure here is swallowed and reported only as False, so callers must test
            ' the return value.
            coDbConnection.Open()     ' Attempt to open the connection
            Return True               ' Return true if successful
        Catch loException As Exception
            Return False              ' Unable to open connection
        End Try
    End Function


    ''' <summary>Close the database connection.</summary>
    Public Sub Close()
        ' Is connection object already created?
        If Not coDbConnection Is Nothing Then
            ' Check for open connection
            If coDbConnection.State <> ConnectionState.Closed Then
                ' Attempt to close the database connection
                Try
                    ' Errors on close are ignored so that Dispose below still runs.
                    coDbConnection.Close()
                Catch loException As Exception
                    ' Do Nothing
                End Try
            End If

            ' Release the database connection object
            coDbConnection.Dispose()
        End If
    End Sub


    ''' <summary>SQL query to perform.</summary>
    ''' <param name="psSQL">The SQL command to execute.</param>
    ''' <remarks>Automatically detects whether to use DataAdapter.Fill() or Command.ExecuteNonQuery() based upon the type of query that is being executed.</remarks>
    Public Function Execute(ByVal psSQL As String) As DataSet
        ' Initialize data components
        InitializeDataComponents()

        ' Instantiate a new dataset
        Dim loDataSet As DataSet = New DataSet

        ' Extract the first word from the SQL
        Dim lsFirstWord As String
        ' Only a space ends the first word. With no space, or with a leading space, the word
        ' is empty and the text is run as a stored procedure. For example, "SELECT * FROM T"
        ' gives "SELECT", but "usp_List" gives "".
        If psSQL.IndexOf(" ") < 0 Then
            lsFirstWord = ""
        Else
            lsFirstWord = psSQL.Substring(0, psSQL.IndexOf(" "))
        End If

        ' Assign command text
        coDbCommand.CommandText = psSQL

        ' Process the SQL query
        Select Case lsFirstWord.Trim.ToUpper
            Case "SELECT"
                coDbCommand.CommandType = CommandType.Text
                coDbDataAdapter.Fill(loDataSet)

            ' No rows are read here, so the returned DataSet has no tables and Tables(0) on it
            ' fails.
            Case "DELETE", "UPDATE", "TRUNCATE", "INSERT"
                coDbCommand.CommandType = CommandType.Text
                coDbCommand.ExecuteNonQuery()

            ' Any other word, including EXEC or an empty word, sends the whole text as a
            ' stored procedure name.
            Case Else
                coDbCommand.CommandType = CommandType.StoredProcedure
                coDbDataAdapter.Fill(loDataSet)
        End Select

        ' Finalize data components
        FinalizeDataComponents()

        ' Return the resulting dataset
        Return loDataSet
    End Function


    ''' <summary>Execute a batch of SQL in a transaction.</summary>
    Public Function ExecuteBatch(ByVal psSQL() As String) As Boolean
        ' Initialize the return value
        Dim lbRetVal As Boolean = False

        ' Initialize data components
        InitializeDataComponents()

        ' Begin the transaction
        coDbTransaction = coDbConnection.BeginTransaction()
        ' Every command run inside the transaction must carry it. BeginTransaction above also
        ' needs a connection already opened through Open.
        coDbCommand.Transaction = coDbTransaction

        ' Run the batch
        Dim lsSQL As String
        ' An empty array commits nothing and still returns True.
        Try
            ' Run through the SQL statements
            For Each lsSQL In psSQL
                coDbCommand.CommandText = lsSQL
                coDbCommand.CommandType = CommandType.Text
                coDbCommand.ExecuteNonQuery()
            Next lsSQL

            ' If at this point then assume successful
            coDbTransaction.Commit()
            lbRetVal = True
        Catch loException As Exception
            ' Rollback the transaction
            coDbTransaction.Rollback()
            ' The first failing statement rolls back every earlier one in the batch. The error
            ' is not rethrown.
            lbRetVal = False
        End Try

        ' Release the transaction
        coDbTransaction.Dispose()
        coDbTransaction = Nothing

        ' Finalize data components
        FinalizeDataComponents()

        ' Return the result
        Return lbRetVal
    End Function

#End Region


#Region "Private Methods"

    ''' <summary>Initialize DataCommand and DataAdapter based upon current provider.</summary>
    Private Sub InitializeDataComponents()
        ' Instantiate component objects
        Select Case ceProvider
            Case Provider.OleDb
                coDbCommand = New System.Data.OleDb.OleDbCommand
                ' The adapter wraps this same command, so Fill uses the CommandText and
                ' CommandType that Execute sets later.
                coDbDataAdapter = New System.Data.OleDb.OleDbDataAdapter(CType(coDbCommand, System.Data.OleDb.OleDbCommand))

            Case Provider.SqlServer
                coDbCommand = New System.Data.SqlClient.SqlCommand
                coDbDataAdapter = New System.Data.SqlClient.SqlDataAdapter(CType(coDbCommand, System.Data.SqlClient.SqlCommand))

            Case Provider.Oracle
                coDbCommand = New System.Data.OracleClient.OracleCommand
                coDbDataAdapter = New System.Data.OracleClient.OracleDataAdapter(CType(coDbCommand, System.Data.OracleClient.OracleCommand))
        End Select

        ' Assign connection
        coDbCommand.Connection = coDbConnection
    End Sub


    ''' <summary>Finalize DataCommand and DataAdapter.</summary>
    Private Sub FinalizeDataComponents()
        ' Release the data adapter
        coDbDataAdapter = Nothing

        ' Release the data command
        If Not coDbCommand Is Nothing Then
            coDbCommand.Dispose()
        End If
        coDbCommand = Nothing
    End Sub

#End Region

End Class

#End Region

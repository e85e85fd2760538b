' Wraps one ADO.NET connection behind the provider-neutral IDb interfaces and picks the OleDb,
' SqlClient or OracleClient classes from the Provider value. Open must come before Execute or
' ExecuteBatch, because each call builds a new command and adapter attached to the current
' connection and drops them when finished. Execute picks the run mode from the first word of the
' SQL and can bind positional values. ExecuteBatch runs several statements in one transaction.
' Close releases the connection so a later Open creates a new one.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.OracleClient

Public Class DataAccess

    ''' <summary>
    ''' Kept across calls until Close clears it, so a single Open serves many Execute calls.
    ''' </summary>
    Private coDbConnection As IDbConnection
    Private coDbCommand As IDbCommand
    Private coDbDataAdapter As IDbDataAdapter
    Private coDbTransaction As IDbTransaction
    Private ceProvider As Provider

    Public Sub New()
        ceProvider = Provider.OleDb
    End Sub

    Public Sub New(ByVal peProvider As Provider)
        ceProvider = peProvider
    End Sub

    ''' <summary>
    ''' Maps 0, 1 and 2 the same way the Provider enum does. Any other number leaves ceProvider at
    ''' its default of 0, which is OleDb.
    ''' </summary>
    Public Sub New(ByVal piProvider As Integer)
        Select Case piProvider
            Case 0
                ceProvider = Provider.OleDb
            Case 1
                ceProvider = Provider.SqlServer
            Case 2
                ceProvider = Provider.Oracle
        End Select
    End Sub

    Public Function Open(ByVal psConnectionString As String) As Boolean
        ' An already open connection is kept and True is returned, so a different connection
        ' string passed here is ignored.
        If Not coDbConnection Is Nothing Then
            If coDbConnection.State = ConnectionState.Open Then
                Return True
            End If
        End If

        Select Case ceProvider
            Case Provider.OleDb
                coDbConnection = New OleDbConnection
            Case Provider.SqlServer
                coDbConnection = New SqlConnection
            Case Provider.Oracle
                coDbConnection = New OracleConnection
        End Select

        coDbConnection.ConnectionString = psConnectionString

        ' Any exception while opening becomes False, and its details are discarded.
        Try
            coDbConnection.Open()

            Return True
        Catch loError As Exception
            Return False
        End Try

    End Function

    Public Sub Close()
        ' Calling this before Open, or twice, does nothing.
        If Not coDbConnection Is Nothing Then
            If Not coDbConnection.State = ConnectionState.Closed Then
                coDbConnection.Close()
            End If
            coDbConnection = Nothing
        End If
    End Sub

#Region "Execute a statment against the database"
    ''' <summary>
    ''' Each adapter is built around the new command, so Fill uses the same text, parameters and
    ''' connection.
    ''' </summary>
    Private Sub InitializeDataComponents()

        Select Case ceProvider
            Case Provider.OleDb
                coDbCommand = New OleDbCommand
                coDbDataAdapter = New OleDbDataAdapter(CType(coDbCommand, OleDbCommand))
            Case Provider.SqlServer
                coDbCommand = New SqlCommand
                coDbDataAdapter = New SqlDataAdapter(CType(coDbCommand, SqlCommand))
            Case Provider.Oracle
                coDbCommand = New OracleCommand
                coDbDataAdapter = New OracleDataAdapter(CType(coDbCommand, OracleCommand))
        End Select

        ' If Open has not been called, the command gets no connection and executing it fails.
        coDbCommand.Connection = coDbConnection

    End Sub

    Private Sub FinalizeDataComponents()
        'Finalize data objects
        coDbDataAdapter = Nothing
        coDbCommand = Nothing

    End Sub

    ''' <summary>
    ''' Values given become the parameters p0, p1 … of the command; the SQL names them {0}, {1} …,
    ''' which are then replaced by the provider's marker.
    ''' </summary>
    Public Function Execute(ByVal psSQL As String, ByVal ParamArray paValues() As Object) As DataSet
        InitializeDataComponents()

        Dim loDataSet As DataSet = New DataSet
        Dim lsFirstWord As String

        ' The first word is whatever comes before the first space. SQL with no space, such as a
        ' bare procedure name, gives "" and runs as a stored procedure.
        If psSQL.IndexOf(" ") < 0 Then
            lsFirstWord = ""
        Else
            lsFirstWord = psSQL.Substring(0, psSQL.IndexOf(" "))
        End If

        'Set the command object
        coDbCommand.CommandText = psSQL

        ' For example, "WHERE A = {0} AND B = {1}" with values 5 and "x" becomes "@p0" and "@p1"
        ' on SqlServer, ":p0" and ":p1" on Oracle, and "?" on OleDb, where order alone binds them.
        ' Literal braces must be doubled only when values are passed.
        If paValues.Length > 0 Then
            Dim laMarkers(paValues.Length - 1) As Object
            For liIndex As Integer = 0 To paValues.Length - 1
                Dim loParameter As IDbDataParameter = coDbCommand.CreateParameter()
                loParameter.ParameterName = "p" & liIndex
                loParameter.Value = paValues(liIndex)
                coDbCommand.Parameters.Add(loParameter)
                Select Case ceProvider
                    Case Provider.OleDb
                        laMarkers(liIndex) = "?"
                    Case Provider.SqlServer
                        laMarkers(liIndex) = "@p" & liIndex
                    Case Provider.Oracle
                        laMarkers(liIndex) = ":p" & liIndex
                End Select
            Next
            coDbCommand.CommandText = String.Format(psSQL, laMarkers)
        End If

        ' Matching ignores case. A SELECT fills the DataSet, the listed data-changing verbs return
        ' an empty DataSet, and any other first word is treated as a stored procedure name whose
        ' results are filled.
        Select Case lsFirstWord.Trim.ToUpper
            Case "SELECT"
                'Fill the dataset
                coDbCommand.CommandType = CommandType.Text
                coDbDataAdapter.Fill(loDataSet)
            Case "DELETE", "UPDATE", "TRUNCATE", "INSERT"
                coDbCommand.CommandType = CommandType.Text
                coDbCommand.ExecuteNonQuery()
            Case Else
                coDbCommand.CommandType = CommandType.StoredProcedure
                coDbDataAdapter.Fill(loDataSet)
        End Select

        ' Reached only on success, because a database exception propagates to the caller.
        FinalizeDataComponents()

        Return loDataSet
    End Function
#End Region

    ''' <summary>
    ''' Runs every statement as Text inside one transaction. The first failure rolls back all of
    ''' them and returns False instead of throwing. An empty array commits nothing and returns True.
    ''' </summary>
    Public Function ExecuteBatch(ByVal psSQL() As String) As Boolean
        Dim lsSQL As String
        ExecuteBatch = False
        InitializeDataComponents()
        ' BeginTransaction needs the connection already open through Open.
        coDbTransaction = coDbConnection.BeginTransaction
        coDbCommand.Transaction = coDbTransaction
        Try
            For Each lsSQL In psSQL
                'Set the command object
                coDbCommand.CommandText = lsSQL
                coDbCommand.CommandType = CommandType.Text
                coDbCommand.ExecuteNonQuery()
            Next
            coDbTransaction.Commit()
            ExecuteBatch = True
        Catch loErr As Exception
            coDbTransaction.Rollback()
            ExecuteBatch = False
        End Try
        coDbTransaction = Nothing
        FinalizeDataComponents()
    End Function


End Class

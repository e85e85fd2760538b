Imports System.Xml

#Region "Configuration Class"

''' <summary>
''' Settings for sending Responses. Only the connection string and provider come from
''' config.xml; the rest is read from the ConfigInfo table.
''' </summary>
Public Class Configuration

#Region "Public Member Variables"

    ''' <summary>FAC Configuration database connection string.</summary>
    ''' <remarks>Read from the configuration file by Load().</remarks>
    Public DatabaseConnectionString As String = ""


    ''' <summary>How many times to retry sending Responses.</summary>
    Public Retries As Long = 0

    ''' <summary>Interval between Response sending attempts in milliseconds.</summary>
    ''' <remarks>(Configured in minutes at the database then multiplied out here.)</remarks>
    Public Interval As Long = 0

    ''' <summary>Time of day at which to start sending Responses.</summary>
    Public StartTime As Long = 0

    ''' <summary>Time of day at which to stop sending Responses.</summary>
    Public StopTime As Long = 0

    ''' <summary>Whether to even send a Response at all.</summary>
    Public SendingEnabled As Boolean = False


    ''' <summary>Data provider to be used.</summary>
    ''' <remarks>.NET enumerator.</remarks>
    Public DatabaseProvider As Provider

#End Region


#Region "Public Methods And Constructors"

    ''' <summary>Load the configuration.</summary>
    ''' <remarks>Reads the connection string from config.xml and then loads the remaining settings from the database.</remarks>
    Public Sub Load()
        ' Declare local variables
        Dim xmlDoc As XmlDocument
        Dim loDatabase As DataAccess
        Dim loDataTable As DataTable


        ' Get the assembly location and strip the assembly name
        Dim lsAssemblyPath As String
        lsAssemblyPath = System.Reflection.Assembly.GetExecutingAssembly.Location
        ' Strips the file name after the last directory separator. For example,
        ' C:\Svc\ResponseService.dll becomes C:\Svc.
        lsAssemblyPath = lsAssemblyPath.Substring(0, _
          lsAssemblyPath.LastIndexOf(IO.Path.DirectorySeparatorChar))

        ' Load the configuration from the xml file
        xmlDoc = New XmlDocument

        ' config.xml is located beside the assembly rather than in the process's current
        ' directory.
        xmlDoc.Load(lsAssemblyPath & "\config.xml")

        ' Assign the application settings
        DatabaseConnectionString = _
          xmlDoc.SelectSingleNode("/Application/Database/Connection[@id='FAC']").InnerText.Trim

        ' A missing provider attribute, or any value other than ORACLE or SQLSERVER in any
        ' letter case, selects OleDb. A missing Connection element with id FAC makes the line
        ' above throw.
        If xmlDoc.SelectSingleNode("/Application/Database/Connection[@id='FAC']/@provider") Is Nothing Then
            DatabaseProvider = Provider.OleDb
        Else
            Select Case xmlDoc.SelectSingleNode("/Application/Database/Connection[@id='FAC']/@provider").InnerText.Trim.ToUpper
                Case "ORACLE"
                    DatabaseProvider = Provider.Oracle

                Case "SQLSERVER"
                    DatabaseProvider = Provider.SqlServer

                Case Else
                    DatabaseProvider = Provider.OleDb
            End Select
        End If

        ' Release the xml document
        xmlDoc = Nothing

        ' Check the configuration
        Check()

        ' Get the settings from the database
        loDatabase = New DataAccess(DatabaseProvider)
        ' Check has already opened and closed a connection with this string, so the result
        ' here is not tested.
        loDatabase.Open(DatabaseConnectionString)

        ' Each key must return at least one row, otherwise Rows(0) throws. Only the first row
        ' is used.
        loDataTable = loDatabase.Execute("SELECT LongValue FROM ConfigInfo WHERE ConfigKey = 'ResponseApp_Retries'").Tables(0)

        Retries = CLng(loDataTable.Rows(0)("LongValue"))
        loDataTable.Dispose()
        ' The stored value is in minutes; for example, 5 becomes 5 * 60 * 1000 = 300000
        ' milliseconds.
        loDataTable = loDatabase.Execute("SELECT LongValue FROM ConfigInfo WHERE ConfigKey = 'ResponseApp_Interval'").Tables(0)

        ' Convert to milliseconds from minutes
        Interval = CLng(loDataTable.Rows(0)("LongValue") * 60 * 1000)
        loDataTable.Dispose()
        loDataTable = loDatabase.Execute("SELECT LongValue FROM ConfigInfo WHERE ConfigKey = 'ResponseApp_StartTime'").Tables(0)

        ' StartTime and StopTime are stored exactly as read, with no conversion.
        StartTime = CLng(loDataTable.Rows(0)("LongValue"))
        loDataTable.Dispose()
        loDataTable = loDatabase.Execute("SELECT LongValue FROM ConfigInfo WHERE ConfigKey = 'ResponseApp_StopTime'").Tables(0)

        StopTime = CLng(loDataTable.Rows(0)("LongValue"))
        loDataTable.Dispose()
        loDataTable = loDatabase.Execute("SELECT LongValue FROM ConfigInfo WHERE ConfigKey = 'SendingEnabled'").Tables(0)

        ' Only a value of exactly 1 enables sending; 0, 2 or any other number disables it.
        If loDataTable.Rows(0)("LongValue") = 1 Then
            SendingEnabled = True
        Else
            SendingEnabled = False
        End If

        ' The connection stays open for all five reads and is closed only here.
        loDatabase.Close()
        loDatabase = Nothing
        loDataTable.Dispose()
        loDataTable = Nothing
    End Sub


    ''' <summary>Check that settings are valid for connectivity purposes.</summary>
    Private Sub Check()
        ' Check connection to FAC Configuration database
        Dim loFACDB As New DataAccess(DatabaseProvider)

        ' When this throws, Load stops before any database setting is read, so those fields
        ' keep their earlier values.
        If Not loFACDB.Open(DatabaseConnectionString) Then
            Throw New Exception("Unable to connect to FAC Console database.")
        End If

        ' Release the database connection object
        loFACDB.Close()
        loFACDB = Nothing
    End Sub

#End Region

End Class

#End Region

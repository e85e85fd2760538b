Public Class Reports

    Private loDataAccess As DataAccess 'Data Access for communicating with database
    Private loUtility As Utility 'Utility defined objects and functions
    Private loConfiguration As Configuration 'Configuration for the project

    ''' <summary>
    ''' Each instance builds its own DataAccess and Utility from the shared configuration.
    ''' </summary>
    Public Sub New(ByVal poConfiguration As Configuration)
        loDataAccess = New DataAccess(poConfiguration.DatabaseProvider)
        loUtility = New Utility(poConfiguration)
        loConfiguration = poConfiguration
    End Sub

    ''' <summary>
    ''' Mails a notice of each queue row that failed since the last report to the case's ceding admin
    ''' contact. Utility.SendEmail logs any failure to send as a warning.
    ''' </summary>
    Public Sub Send()
        Dim loDataTable As DataTable
        Dim loRow As DataRow
        Dim loCaseXML As Xml.XmlDocument
        Dim lsAddress As String

        loDataAccess.Open(loConfiguration.DatabaseConnectionString)
        loDataTable = loDataAccess.Execute("SELECT ID, ContactID, RequestXML, ErrorMessage FROM XMLSendQueue WHERE SendStatus = {0} AND TimeStop >= {1} ORDER BY ID, ContactID", "Failed", loConfiguration.ReportDate).Tables(0)
        loDataAccess.Close()

        For Each loRow In loDataTable.Rows
            loCaseXML = New Xml.XmlDocument
            loCaseXML.LoadXml(CStr(loRow("RequestXML")))
            lsAddress = loCaseXML.SelectSingleNode("/Cases/Case/CedingCompany/CedingAdminContact/@Email").Value.Trim
            loUtility.SendEmail(loConfiguration.EmailServer, "FAC Console Sender Service", lsAddress, lsAddress, lsAddress, _
                "Case " & CStr(loRow("ID")) & ", contact " & CStr(loRow("ContactID")) & " failed to send:" & vbCrLf & vbCrLf & loUtility.CleanDBNull(loRow("ErrorMessage")))
        Next
        loDataTable.Dispose()
    End Sub

End Class

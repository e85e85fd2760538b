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

End Class

#Region "Enumerated Types"

''' <summary>Data provider to be used.</summary>
''' <remarks>.NET enumerator.</remarks>
Public Enum Provider
    ''' <summary>OLE/ODBC provider.</summary>
    ''' <remarks>.NET enumerator.</remarks>
    OleDb = 0

    ''' <summary>SQL Server provider.</summary>
    ''' <remarks>.NET enumerator.</remarks>
    SqlServer = 1

    ''' <summary>Oracle provider.</summary>
    ''' <remarks>.NET enumerator.</remarks>
    Oracle = 2
End Enum

#End Region

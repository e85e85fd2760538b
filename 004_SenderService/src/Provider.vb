''' <summary>
''' Database client families, numbered to match DataAccess's Integer constructor.
''' </summary>
Public Enum Provider As Integer
    OleDb = 0
    SqlServer = 1
    Oracle = 2
End Enum

Module DatabaseState
    ''' <summary>
    ''' Shared for the whole session; stays empty until a path is assigned.
    ''' </summary>
    Public CurrentDatabasePath As String = "" ' začíná prázdná
End Module

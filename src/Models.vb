''' <summary>
''' Plain data holders that map several source field names onto one destination field, plus
''' selectable wrappers for displaying mappings and source fields.
''' </summary>
Public Class FieldMapping
    ''' <summary>
    ''' Starts as an empty list, so it is not Nothing unless reassigned.
    ''' </summary>
    Public Property SourceFields As New List(Of String)
    Public Property DestinationField As String
End Class

Public Class DisplayedFieldMapping
    Public Property Mapping As FieldMapping
    Public Property DisplayText As String
    Public Property IsSelected As Boolean
End Class

Public Class SourceField
    Public Property Name As String
    Public Property IsSelected As Boolean
End Class

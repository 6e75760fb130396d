''' <summary>
''' Pairs a field name with its value held as a string, whatever the field's type.
''' </summary>
Public Structure DataFieldEntity
    Public FieldName3 As String
    Public FieldValue As String  '/encoded field value
End Structure

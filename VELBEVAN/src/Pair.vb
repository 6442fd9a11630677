''' <summary>
''' Pairs a name string with a value string; both fields are public and settable.
''' </summary>
Public Structure Pair
    Public Name As String
    Public Value As String
End Structure

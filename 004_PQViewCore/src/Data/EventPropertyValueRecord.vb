' Copied-by-value record of one event property value, offering number, text and object slots.
Namespace Data
Public Structure EventPropertyValueRecord

    Public eventID As Long
    Public eventPropertyID As Long
    Public valueNumber As Double
    Public valueText As String
    Public valueObject As Object

End Structure
End Namespace

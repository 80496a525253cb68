' Plain record for one point: its identity and text, type, units, latest timestamped value, and
' storage structure as a list of strings.
Namespace Data
    Public Structure PointInfo
        Public ID As Integer
        Public Name As String
        Public Description As String
        Public Type As String 'One of the following: Digital, Test, Numeric
        Public Units As String
        Public LatestTimestamp As DateTime
        Public LatestValue As Object
        Public StorageStructure As List(Of String)
    End Structure
End Namespace

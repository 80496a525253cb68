Namespace Data
    ''' <summary>
    ''' A value type: reading an entry out of a List gives a copy, so setting a field on it leaves
    ''' the stored entry unchanged. Value is an Object reference and is shared between copies.
    ''' </summary>
    Public Structure EventLog
        ''' <summary>
        ''' The ID of the connection containing this event log entry
        ''' </summary>
        Public ConnectionID As Integer
        ''' <summary>
        ''' The name of the tag
        ''' </summary>
        Public TagName As String
        ''' <summary>
        ''' The description of the tag
        ''' </summary>
        Public TagDescription As String
        ''' <summary>
        ''' The Timestamp of the EventLog
        ''' </summary>
        Public TimeStamp As DateTime
        ''' <summary>
        ''' The value of the point in the event log
        ''' </summary>
        Public Value As Object
        ''' <summary>
        ''' The units of this tag
        ''' </summary>
        Public Units As String
        ''' <summary>
        ''' Whether this tag has digital values or not
        ''' </summary>
        ''' <remarks>
        '''  Digital tags have values of 0 or 1 (True or False)
        '''  Tags with numeric values can be used as "channel components"
        '''  Tags with a Digital value of True  ( != 0)  indicates that this point is in an error "special state" 
        ''' </remarks>
        Public Digital As Boolean
    End Structure
End Namespace

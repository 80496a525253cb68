''' <summary>
''' Holds a connection's ID, alias, connection string and type, and shows the alias with its ID for
''' display.
''' </summary>
Public Structure IPQViewConnectionInfo
    Dim ConnID As Integer
    Dim AliasName As String
    Dim ConnectionString As String
    Dim IPQViewConnectionType As String

    ''' <summary>
    ''' For example, "Main [ID=3]".
    ''' </summary>
    Public Overrides Function ToString() As String
        ' A Nothing AliasName joins as empty text, leaving only the bracketed ID.
        Return AliasName & " [ID=" & ConnID.ToString & "]"
    End Function
End Structure

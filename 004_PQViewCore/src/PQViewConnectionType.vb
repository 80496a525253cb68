''' <summary>
''' Connection kinds stored as Short values: SQL is 0 and Jet is 1.
''' </summary>
Public Enum PQViewConnectionType As Short
    ConnectionSQL = 0
    ConnectionJet = 1
End Enum

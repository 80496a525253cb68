' Holds one transient's measurements for an event and channel as public fields with no behaviour;
' being a class, assigned copies share one instance.
Namespace Data
Public Class TransientRecord

    Public eventID As Long
    Public channelID As Long
    ''' <summary>
    ''' Stored as Double, unlike the Single measurement fields below.
    ''' </summary>
    Public startTime As Double
    Public Status As Integer
    Public transientStructureID As Integer
    Public riseTime As Single
    Public Duration As Single
    Public principalFreq As Single
    Public posPkMag As Single
    Public negPkMag As Single
    Public fPosPkMag As Single
    Public fNegPkMag As Single
    Public Area As Single
    Public area2 As Single
    Public Minimum As Single
    Public Maximum As Single
    Public Average As Single

End Class
End Namespace

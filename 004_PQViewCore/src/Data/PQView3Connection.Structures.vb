' Declares a private record, nested in the connection class, that holds one channel's identifier,
' name, description, rank, parent identifier and harmonic flag.
Option Compare Text

Namespace Data

    Partial Public Class PQView3Connection
        Implements IPQViewConnection, IPQViewConnectionDatalog, IPQViewConnectionEvents, IPQViewConnectionFaults, IPQViewConnectionRMSVariations, IPQViewConnectionSystemEvents

#Region "Structures"

        ''' <summary>
        ''' As a Structure, it is copied on assignment, so editing a copy leaves the original's
        ''' fields unchanged.
        ''' </summary>
        Private Structure StructureChannel
            Dim ID As Integer
            Dim Name As String
            Dim Description As String
            Dim Rank As Long
            Dim ParentID As Long
            Dim Harmonic As Boolean
        End Structure

#End Region

    End Class

End Namespace

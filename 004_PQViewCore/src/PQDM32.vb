''' <summary>
''' Fetches the computer ID from PQDM_ADO.dll once and caches it in a shared field. A 255-character
''' buffer filled with nulls is cut at the first null when the call succeeds. A nonzero return
''' caches Nothing, so the next call tries again. An exception caches a fixed error text instead.
''' </summary>
Friend Class PQDM32

    Private Shared m_strComputerID As String

    Private Declare Function PQDM32GetComputerID Lib "PQDM_ADO.dll" Alias "PQDMGetComputerID" (ByRef sID As String, ByVal nIDSize As Short) As Short
    Public Shared Function PQDMGetComputerID() As String

        On Error GoTo PQDMGetComputerID_Error
        If Len(m_strComputerID) = 0 Then
            m_strComputerID = New String(vbNullChar, 255)
            If PQDM32GetComputerID(m_strComputerID, CShort(Len(m_strComputerID))) = 0 Then
                m_strComputerID = PQDMTrim(m_strComputerID)
            Else
                m_strComputerID = Nothing
            End If
        End If
PQDMGetComputerID_Exit:
        Return m_strComputerID

PQDMGetComputerID_Error:
        m_strComputerID = "Error Getting Computer ID"
        Resume PQDMGetComputerID_Exit

    End Function
End Class

' Process-wide status hub for PQDM work. Shared methods keep progress, the latest message, an
' error list, a cancel flag and a success code in one hidden singleton. Progress and status are
' also passed on to optional callbacks. Every accessor locks that singleton, so worker threads and
' a UI thread can report and poll at the same time. A cancel is set through CancelRequest and
' noticed through CancelRequested. Errors build up until ClearErrors is called.
Namespace PQDM
    Public Class PQDMStatus
        ''' <summary>
        ''' This is the only instance, and every shared member locks and writes it; it is never
        ''' exposed outside the class.
        ''' </summary>
        Private Shared Instance As New PQDMStatus
        Private Cancel As Boolean = False
        Private Err As New List(Of String)
        Private Success As Integer
        Private StatusMsg As String
        Private StatusProgress As Integer

        ''' <summary>
        ''' The callbacks run while the lock is held, so a handler that blocks delays every other
        ''' status call; the fields themselves are assigned without locking.
        ''' </summary>
        Public Shared OnReportProgress As Action(Of Integer)
        Public Shared OnReportStatus As Action(Of Integer, String)

        Public Shared Sub ReportStatus(ByVal Progress As Integer, ByVal Message As String)
            SyncLock Instance
                Instance.StatusProgress = Progress
                Instance.StatusMsg = Message
                If OnReportStatus IsNot Nothing Then
                    OnReportStatus(Progress, Message)
                End If
            End SyncLock
        End Sub

        Public Shared Sub ReportProgress(ByVal Progress As Integer)
            SyncLock Instance
                Instance.StatusProgress = Progress
                If OnReportProgress IsNot Nothing Then
                    OnReportProgress(Progress)
                End If
            End SyncLock
        End Sub

        Public Shared Sub LogError(ByVal s As String)
            SyncLock Instance
                Instance.Err.Add(s)
            End SyncLock
        End Sub

        Public Shared Function CancelRequested() As Boolean
            SyncLock Instance
                If Instance.Cancel Then
                    ' Each poll after a cancel adds this message again.
                    LogError("Canceled by the UI thread!")
                    Return True
                End If
            End SyncLock
            Return False
        End Function

        Public Shared Property CancelRequest() As Boolean
            Get
                SyncLock Instance
                    Return Instance.Cancel
                End SyncLock
            End Get
            Set(ByVal value As Boolean)
                SyncLock Instance
                    Instance.Cancel = value
                End SyncLock
            End Set
        End Property

        Public Shared Property SucessCode() As Integer
            Get
                SyncLock Instance
                    Return Instance.Success
                End SyncLock
            End Get
            Set(ByVal value As Integer)
                SyncLock Instance
                    Instance.Success = value
                End SyncLock
            End Set
        End Property

        Public Shared Function GetErrors() As List(Of String)
            SyncLock Instance
                ' Returns a copy, so callers can iterate over it while workers keep logging.
                Return New List(Of String)(Instance.Err)
            End SyncLock
        End Function

        Public Shared Sub ClearErrors()
            SyncLock Instance
                Instance.Err.Clear()
            End SyncLock
        End Sub
    End Class
End Namespace

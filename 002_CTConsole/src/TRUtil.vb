''' <summary>
''' Shared helper for test threads, reached through the lazily created Instance. Each method locks
''' the instance, so counter increments, GUI messages and status updates from different threads run
''' one at a time, and handlers of MessageOut and TestComplete run inside that lock.
''' </summary>
Friend Class TRUtil

#Region "Class Variables"
    Private Shared moInstance As TRUtil
    Private iNextInt As Integer
#End Region

#Region "Constructor"
    Public Sub New()

    End Sub
#End Region

#Region "Class Properties"
    Friend Shared ReadOnly Property Instance() As TRUtil
        Get
            If moInstance Is Nothing Then
                moInstance = New TRUtil
            End If
            Return moInstance
        End Get
    End Property
#End Region

#Region "Auto-increment Code"
    Friend Function GetNextInt() As Integer
        SyncLock (Me)
            iNextInt += 1
            ' The first call returns 1, then 2, and so on across all callers.
            GetNextInt = iNextInt
        End SyncLock
    End Function
#End Region

#Region "Message Output to GUI"
    Friend Event MessageOut(ByVal sMessage As String)

    Friend Sub AppendMsg(ByVal sText As String)
        SyncLock (Me)
            RaiseEvent MessageOut(sText)
        End SyncLock
    End Sub
#End Region

#Region "Thread Status"
    Friend Event TestComplete()

    Friend Sub UpdateThreadStatus(ByRef oStatusHT As Hashtable, ByVal iThreadNum As Integer, ByVal iStatus As Integer)
        SyncLock (Me)
            Try
                ' Entries use ThreadStatus values, and any nonzero status counts as finished.
                oStatusHT(iThreadNum) = iStatus
                Dim bAllComple As Boolean = True
                Dim iEachStatus As Integer
                For Each iEachStatus In oStatusHT.Values
                    If iEachStatus = 0 Then
                        bAllComple = False
                        Exit For
                    End If
                Next
                ' E.g. with statuses {1:1, 2:0}, setting thread 2 to 1 leaves no zero, so
                ' TestComplete fires; it fires again on any later update that also finds no zero.
                If bAllComple = True Then
                    RaiseEvent TestComplete()
                End If
            Catch ex As Exception

            End Try
        End SyncLock
    End Sub
#End Region


    ''' <summary>
    ''' A test thread's state in the status table: 0 while it runs, 1 once it is done.
    ''' </summary>
    Friend Enum ThreadStatus
        Running = 0
        Completed = 1
    End Enum

End Class

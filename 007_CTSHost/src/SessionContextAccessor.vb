' Looks up one session by ID in the host context's session table when constructed, then gives
' callers a cloned copy of that session's Items table to read, plus locked add, update and remove
' access to it. The constructor logs its failures instead of throwing, so an instance may hold no
' session; SessionID and GetSessionContextItems then return empty values. SetSessionContextItem
' and RemoveSessionContextItem return True on success and the default False when the key is
' Nothing or an exception is caught.
Imports LanviTra
Imports CTCSUtils

''' ---------------------------------------------------------------------------------------
''' Class Name:
'''     SessionContextAccessor
''' ---------------------------------------------------------------------------------------
''' <summary>
'''     Accesses (read and write) from/to the current session's collections.
''' </summary>
''' ---------------------------------------------------------------------------------------
Public Class SessionContextAccessor

#Region " Private Data "

    ''' <summary>
    ''' Resolved once in the constructor and never re-read, so it stays Nothing when the session ID
    ''' was not found or the lookup threw.
    ''' </summary>
    Private moSessionContext As SessionContext
    Private moHostContext As HostContext
    Private moLogUtil As LogUtil

#End Region

#Region " Friend Constructors "

    ''' ------------------------------------------------------------------------
    ''' <summary>
    '''     Constructor; sets references to the host and session contexts.
    ''' </summary>
    ''' ------------------------------------------------------------------------
    Friend Sub New(ByVal sSessionID As String)
        ' Records the step in progress so the Catch message names the step that failed.
        Dim sMethodName As String = String.Empty

        Try

            moLogUtil = LogUtil.Instance

            sMethodName = "Getting reference to host context"
            moHostContext = HostContext.Instance

            sMethodName = "Getting reference to session context"
            ' An unknown ID is only logged; the instance is still created with no session
            ' attached.
            If moHostContext.SessionHT.ContainsKey(sSessionID) Then
                moSessionContext = CType(moHostContext.SessionHT.Item(sSessionID), SessionContext)
            Else
                moLogUtil.LogOutput( _
                    Constants.LogLevel.Errors, Constants.LogOpType.SessionMgmt, _
                    "SessionContextAccessor instantiation: Session " & sSessionID & " not found in the server's collection")
            End If

        Catch oException As Exception
            ' LogUtil.Instance itself may have thrown, leaving nothing to log with.
            If Not (moLogUtil Is Nothing) Then
                moLogUtil.LogOutput( _
                    Constants.LogLevel.Errors, Constants.LogOpType.SessionMgmt, _
                    "SessionContextAccessor instantiation: Exception thrown; Session " & sSessionID & "; " & sMethodName & "; " & oException.Message)
            End If

        End Try

    End Sub

#End Region

#Region " Properties "

    ''' ------------------------------------------------------------------------
    ''' <summary>
    '''     The current session's ID.
    ''' </summary>
    ''' ------------------------------------------------------------------------
    Public ReadOnly Property SessionID() As String
        Get
            ' Returns an empty string rather than Nothing, so callers can concatenate or compare
            ' without a null check.
            If moSessionContext Is Nothing OrElse moSessionContext.SessionID Is Nothing Then
                Return String.Empty
            Else
                Return moSessionContext.SessionID
            End If
        End Get
    End Property

#End Region

#Region " Public Methods "

    ''' ------------------------------------------------------------------------
    ''' <summary>
    '''     Returns a clone of the current session's Items collection.
    ''' </summary>
    ''' ------------------------------------------------------------------------
    Public Function GetSessionContextItems() As Hashtable

        If (moSessionContext Is Nothing OrElse moSessionContext.Items Is Nothing) Then
            ' --- If this occurs, it means something is wrong
            Return New Hashtable()
        End If

        ' Hashtable.Clone is shallow: adding or removing keys on the copy leaves the session
        ' untouched, but the values themselves are shared objects.
        Return CType(moSessionContext.Items.Clone, Hashtable)

    End Function

    ''' ------------------------------------------------------------------------
    ''' <summary>
    '''   Adds or updates the value of an item in the current session's Items collection.
    ''' </summary>
    ''' ------------------------------------------------------------------------
    Public Function SetSessionContextItem(ByVal sKey As String, ByVal oObjValue As Object) As Boolean

        If (Not sKey Is Nothing) Then
            Try
                ' Locks on the session context object, so writers that lock the same object are
                ' serialized; with no session, SyncLock on Nothing throws, the exception is
                ' caught, and the method returns False.
                SyncLock moSessionContext
                    If moSessionContext.Items.ContainsKey(sKey) Then
                        moSessionContext.Items.Item(sKey) = oObjValue
                    Else
                        moSessionContext.Items.Add(sKey, oObjValue)
                    End If
                    ' Leaving from inside SyncLock still releases the lock; every other path falls
                    ' through to the default False.
                    Return True
                End SyncLock
            Catch oExc As Exception
            End Try
        End If

    End Function

    ''' ------------------------------------------------------------------------
    ''' <summary>
    '''     Removes an item (if present) from the current session's Items collection.
    ''' </summary>
    ''' ------------------------------------------------------------------------
    Public Function RemoveSessionContextItem(ByVal sKey As String) As Boolean

        If (Not sKey Is Nothing) Then
            Try
                SyncLock moSessionContext
                    If moSessionContext.Items.ContainsKey(sKey) Then
                        moSessionContext.Items.Remove(sKey)
                    End If
                End SyncLock
                ' Returns True even when the key was absent, so removing a missing item counts as
                ' success.
                Return True
            Catch oExc As Exception
            End Try
        End If

    End Function

#End Region

End Class

''' <summary>
''' Carries the outcome of a session request: a success flag, a session id that reads as an empty
''' string instead of Nothing, and a reject code.
''' </summary>
Public Class JSSessionReturnStruct
    Private msSessionID As String
    ''' <summary>
    ''' Starts at 10001 and keeps that value unless a caller sets RejectCode, whatever ReturnValue
    ''' holds.
    ''' </summary>
    Private miRejectCode As Int32 = 10001
    Private mbReturnValue As Boolean

    Public Property ReturnValue() As Boolean
        Get
            Return mbReturnValue
        End Get
        Set(ByVal bValue As Boolean)
            mbReturnValue = bValue
        End Set
    End Property


    Public Property SessionID() As String
        Get
            If msSessionID Is Nothing Then
                msSessionID = String.Empty
            End If
            Return msSessionID
        End Get
        Set(ByVal sValue As String)
            If sValue Is Nothing Then
                sValue = String.Empty
            End If
            msSessionID = sValue
        End Set
    End Property
    Public Property RejectCode() As Int32
        Get
            Return Convert.ToInt32(miRejectCode)
        End Get
        Set(ByVal iValue As Int32)
            miRejectCode = iValue
        End Set
    End Property
End Class   'JSSessionReturnStruct

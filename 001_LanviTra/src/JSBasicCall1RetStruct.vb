'This class accommodates the standard return structure of a method consisting of method-specific custom output, processing errors, 
'and processing warnings. It can be used as a generic class for requests that don't provide method-specific output. 
''' <summary>
''' No list property ever returns Nothing.
''' </summary>
Public Class JSBasicCall1RetStruct
    Private moOutputAL As System.Collections.ArrayList 'method-specific
    Private moErrorAL As System.Collections.ArrayList 'normally just one entry; used to return exception text, usually from the first error
    Private moWarningAL As System.Collections.ArrayList

    Private mbReturnValue As Boolean

    Public Property ReturnValue() As Boolean
        Get
            Return mbReturnValue
        End Get
        Set(ByVal bValue As Boolean)
            mbReturnValue = bValue
        End Set
    End Property

    ''' <summary>
    ''' The getter creates an empty list on first read, and the setter replaces Nothing with a
    ''' new empty list. Callers can add to the returned list directly, since it is the stored
    ''' instance.
    ''' </summary>
    Public Property OutputAL() As System.Collections.ArrayList
        Get
            If moOutputAL Is Nothing Then
                moOutputAL = New System.Collections.ArrayList
            End If
            Return moOutputAL
        End Get
        Set(ByVal oValue As System.Collections.ArrayList)
            If oValue Is Nothing Then
                oValue = New System.Collections.ArrayList
            End If
            moOutputAL = oValue
        End Set
    End Property
    ''' <summary>
    ''' Same rules as OutputAL. It is created empty when read before being set, and Nothing is
    ''' replaced with an empty list.
    ''' </summary>
    Public Property ErrorAL() As System.Collections.ArrayList
        Get
            If moErrorAL Is Nothing Then
                moErrorAL = New System.Collections.ArrayList
            End If
            Return moErrorAL
        End Get
        Set(ByVal oValue As System.Collections.ArrayList)
            If oValue Is Nothing Then
                oValue = New System.Collections.ArrayList
            End If
            moErrorAL = oValue
        End Set
    End Property
    ''' <summary>
    ''' Same rules as OutputAL. It is created empty when read before being set, and Nothing is
    ''' replaced with an empty list.
    ''' </summary>
    Public Property WarningAL() As System.Collections.ArrayList
        Get
            If moWarningAL Is Nothing Then
                moWarningAL = New System.Collections.ArrayList
            End If
            Return moWarningAL
        End Get
        Set(ByVal oValue As System.Collections.ArrayList)
            If oValue Is Nothing Then
                oValue = New System.Collections.ArrayList
            End If
            moWarningAL = oValue
        End Set
    End Property
End Class   'JSBasicCall1RetStruct

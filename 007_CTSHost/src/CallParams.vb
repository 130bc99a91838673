''' <summary>
''' The lists of one routine call: the client's inputs and request origin, and what the routines
''' add as outputs, errors and warnings. A list never read or set before is created empty.
''' </summary>
Friend Class CallParams
    Private moInputArgs, moReqOriginArgs, moOutputArgs, moOutputErrors, moOutputWarnings As ArrayList

    Private Shared Function Ensure(ByRef oList As ArrayList) As ArrayList
        If oList Is Nothing Then oList = New ArrayList
        Return oList
    End Function

    Public Property InputArgs() As ArrayList
        Get
            Return Ensure(moInputArgs)
        End Get
        Set(ByVal Value As ArrayList)
            moInputArgs = Value
        End Set
    End Property

    Public Property ReqOriginArgs() As ArrayList
        Get
            Return Ensure(moReqOriginArgs)
        End Get
        Set(ByVal Value As ArrayList)
            moReqOriginArgs = Value
        End Set
    End Property

    Public Property OutputArgs() As ArrayList
        Get
            Return Ensure(moOutputArgs)
        End Get
        Set(ByVal Value As ArrayList)
            moOutputArgs = Value
        End Set
    End Property

    Public Property OutputErrors() As ArrayList
        Get
            Return Ensure(moOutputErrors)
        End Get
        Set(ByVal Value As ArrayList)
            moOutputErrors = Value
        End Set
    End Property

    Public Property OutputWarnings() As ArrayList
        Get
            Return Ensure(moOutputWarnings)
        End Get
        Set(ByVal Value As ArrayList)
            moOutputWarnings = Value
        End Set
    End Property
End Class

''' <summary>
''' What a routine sees of its call: the very lists of the CallParams, so what it adds reaches the
''' client.
''' </summary>
Public Class CallParamsAccessor
    Private ReadOnly moCallParams As CallParams

    Friend Sub New(ByVal oCallParams As CallParams)
        moCallParams = oCallParams
    End Sub

    Public ReadOnly Property InputArgs() As ArrayList
        Get
            Return moCallParams.InputArgs
        End Get
    End Property

    Public ReadOnly Property ReqOriginArgs() As ArrayList
        Get
            Return moCallParams.ReqOriginArgs
        End Get
    End Property

    Public ReadOnly Property OutputArgs() As ArrayList
        Get
            Return moCallParams.OutputArgs
        End Get
    End Property

    Public ReadOnly Property OutputErrors() As ArrayList
        Get
            Return moCallParams.OutputErrors
        End Get
    End Property

    Public ReadOnly Property OutputWarnings() As ArrayList
        Get
            Return moCallParams.OutputWarnings
        End Get
    End Property
End Class

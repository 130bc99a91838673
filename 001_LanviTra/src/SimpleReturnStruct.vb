''' <summary>
''' Carries a success flag, a result string and error text; both strings read as empty rather than
''' Nothing, because each getter replaces a stored Nothing on first read.
''' </summary>
Public Class SimpleReturnStruct
    Private mbReturnValue As Boolean
    Private msReturnString As String
    Private msErrors As String

    Sub New()

    End Sub

    Property ReturnValue() As Boolean
        Get
            Return mbReturnValue
        End Get
        Set(ByVal bValue As Boolean)
            mbReturnValue = bValue
        End Set
    End Property
    Property ReturnString() As String
        Get
            If msReturnString Is Nothing Then
                msReturnString = String.Empty
            End If
            Return msReturnString
        End Get
        Set(ByVal sValue As String)
            ' Nothing is stored as given and becomes an empty string only on the next read.
            msReturnString = sValue
        End Set
    End Property
    Property Errors() As String
        Get
            If msErrors Is Nothing Then
                msErrors = String.Empty
            End If
            Return msErrors
        End Get
        Set(ByVal sValue As String)
            msErrors = sValue
        End Set
    End Property
End Class

''' <summary>
''' What an FTPClient call (and the host's services built on it) returns instead of throwing:
''' ReturnCode True on success, a value such as a listing, and the error text on failure.
''' </summary>
Public Class BasicRetStruct
    Public ReturnCode As Boolean
    Public ReturnValue As String = String.Empty
    Public Errors As String = String.Empty
End Class

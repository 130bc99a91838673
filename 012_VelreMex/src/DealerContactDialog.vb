Public Class DealerContactDialog

    Private msContactURL As String

    Public Sub New(ByVal sBaseContactURL As String, ByVal sDealerShortName As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Appends the dealer name as the only query parameter.
        msContactURL = sBaseContactURL & "?shortname=" & sDealerShortName
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub DealerContactDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' A navigation error is shown in a message box.
            wbContact.Navigate(msContactURL)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
End Class

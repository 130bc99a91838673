''' <summary>
''' Help, About: the product's name and version.
''' </summary>
Public Class About
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds the dialog in code. The version shown is read from the assembly that holds this
    ''' class, so it always matches the build being run.
    ''' </summary>
    Public Sub New()
        Dim oName As Reflection.AssemblyName = GetType(About).Assembly.GetName()
        Dim lblAbout As New Label With {.Text = "CT Console" & vbCrLf & "Version " & oName.Version.ToString, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}
        ' With DialogResult set to OK, pressing the button closes the modal dialog without needing
        ' a click handler.
        Dim btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
        Me.Text = "About CT Console"
        Me.ClientSize = New System.Drawing.Size(300, 140)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        ' The label is added before the bottom-docked button because docking lays out later-added
        ' controls first. The button therefore takes its bottom strip, and the label fills the
        ' rest.
        Me.Controls.Add(lblAbout)
        Me.Controls.Add(btnOK)
        ' Makes the Enter key press OK.
        Me.AcceptButton = btnOK
    End Sub
End Class

''' <summary>
''' Gathers a dealer's vehicle part request from cascading combo boxes and passes it to the parent
''' GUI for submission. The caller is expected to set the make list, component list and the two
''' hashtables before the form loads, since the load handler reads those fields directly. Choosing a
''' make refills the model box from ModelHT, and choosing a component refills the part box from
''' PartHT. The "{Other}" part entry unlocks a free-text description. On Send, ValidateForm checks
''' every box, and the parent's SubmitDealerVehReq decides whether the dialog closes or shows an
''' error.
''' </summary>
Public Class DealerReqDialog

#Region "Class Constants"
    Private Const MINYEAR As Integer = 1920
    Private Const OTHERSELECTION As String = "{Other}"

#End Region


#Region "Class Data Members"
    ''' <summary>
    ''' Receives the finished request in btnSend_Click, so it must be set before Send is pressed.
    ''' </summary>
    Private moParentGUI As TickerGUIVehicle
    Private moCompList As List(Of String)
    Private moMakesList As List(Of String)
    ''' <summary>
    ''' Keyed by make text, with each value treated as a List(Of String) of models when read in
    ''' cbMake_SelectedIndexChanged.
    ''' </summary>
    Private moModelsHT As Hashtable
    ''' <summary>
    ''' Keyed by component text, with each value read as a List(Of String) of part names for that
    ''' component.
    ''' </summary>
    Private moPartsHT As Hashtable

#End Region


#Region "Public Properties"
    Public Property ParentGUI() As TickerGUIVehicle
        Get
            Return moParentGUI
        End Get
        Set(ByVal value As TickerGUIVehicle)
            moParentGUI = value
        End Set
    End Property
    ''' <summary>
    ''' This getter and the other collection getters create an empty collection on first read, and
    ''' each setter replaces Nothing with an empty one, so callers never get Nothing back.
    ''' </summary>
    Public Property ComponentList() As List(Of String)
        Get
            If moCompList Is Nothing Then
                moCompList = New List(Of String)
            End If
            Return moCompList
        End Get
        Set(ByVal value As List(Of String))
            If value Is Nothing Then
                moCompList = New List(Of String)
            Else
                moCompList = value
            End If
        End Set
    End Property
    Public Property MakeList() As List(Of String)
        Get
            If moMakesList Is Nothing Then
                moMakesList = New List(Of String)
            End If
            Return moMakesList
        End Get
        Set(ByVal value As List(Of String))
            If value Is Nothing Then
                moMakesList = New List(Of String)
            Else
                moMakesList = value
            End If
        End Set
    End Property
    Public Property ModelHT() As Hashtable
        Get
            If moModelsHT Is Nothing Then
                moModelsHT = New Hashtable
            End If
            Return moModelsHT
        End Get
        Set(ByVal Value As Hashtable)
            If Value Is Nothing Then
                moModelsHT = New Hashtable
            Else
                moModelsHT = Value
            End If
        End Set
    End Property
    Public Property PartHT() As Hashtable
        Get
            If moPartsHT Is Nothing Then
                moPartsHT = New Hashtable
            End If
            Return moPartsHT
        End Get
        Set(ByVal Value As Hashtable)
            If Value Is Nothing Then
                moPartsHT = New Hashtable
            Else
                moPartsHT = Value
            End If
        End Set
    End Property

#End Region

#Region "Private functions"
    ''' <summary>
    ''' Collects every missing-field message into sErrors rather than stopping at the first, with
    ''' each message prefixed by two spaces so they read as one line. It returns True only when no
    ''' message was added. Otherwise the function ends without a Return, giving the Boolean default
    ''' False. If an exception occurs, sErrors is replaced with the exception text and False is
    ''' returned.
    ''' </summary>
    Private Function ValidateForm(ByRef sErrors As String) As Boolean
        Try
            sErrors = String.Empty

            If cbMake.Text.Length = 0 Then
                sErrors &= "  Please select a vehicle make."
            End If

            If cbModel.Text.Length = 0 Then
                sErrors &= "  Please select a vehicle model."
            End If

            If cbYear.Text.Length = 0 Then
                sErrors &= "  Please select a vehicle year."
            End If

            If cbComp.Text.Length = 0 Then
                sErrors &= "  Please select a vehicle component."
            End If

            If cbPart.Text.Length = 0 Then
                sErrors &= "  Please select a vehicle part."
            End If

            ' A description is required only when the {Other} entry is the chosen part.
            If cbPart.Text.Equals(OTHERSELECTION) And txtPartDescr.Text.Length = 0 Then
                sErrors &= "  Please enter a description of the required part."
            End If

            If sErrors.Length = 0 Then
                Return True
            End If
        Catch ex As Exception
            sErrors = "Error validating form input: " & ex.Message
        End Try

    End Function
#End Region


#Region "Form Events"

    Private Sub DealerReqDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim sTemp As String = String.Empty
            Dim oDate As DateTime = Now
            Dim iYear As Integer
            Dim sVal As String = String.Empty


            ' Fills the boxes from the fields, not the lazy properties, so the lists must already
            ' be assigned by the time Load runs.
            For Each sTemp In moMakesList
                cbMake.Items.Add(sTemp)
            Next

            'get the years
            For iYear = (oDate.Year + 1) To MINYEAR Step -1
                ' Years run from the next calendar year down to MINYEAR. For a current year N,
                ' that gives N+1, N, and so on down to 1920, newest first.
                cbYear.Items.Add(iYear)
            Next

            For Each sVal In moCompList
                cbComp.Items.Add(sVal)
            Next

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    Private Sub cbMake_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbMake.SelectedIndexChanged

        Try
            Dim sModels As New List(Of String)
            Dim sTemp As String = String.Empty

            ' Clears the old models and any typed text first, so a model from a previous make
            ' can't survive a make change.
            cbModel.Items.Clear()
            cbModel.SelectedIndex = -1
            cbModel.Text = String.Empty

            'check for -1 selection index
            If cbMake.SelectedIndex > -1 Then
                'if no match found do nothing...
                If moModelsHT(cbMake.Text) IsNot Nothing Then
                    ' A Hashtable lookup on a missing key yields Nothing, which the check above
                    ' turns into an empty model list instead of an error.
                    sModels = moModelsHT(cbMake.Text)
                    'add the items to the combo box
                    For Each sTemp In sModels
                        cbModel.Items.Add(sTemp)
                    Next
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub cbComp_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbComp.SelectedIndexChanged

        Try
            Dim sParts As New List(Of String)
            Dim sTemp As String = String.Empty

            ' Resets the part box on every component change, so a previously chosen part or
            ' {Other} doesn't carry over.
            cbPart.Items.Clear()
            cbPart.SelectedIndex = -1
            cbPart.Text = String.Empty

            'check for -1 selection index
            If cbComp.SelectedIndex > -1 Then
                'if no match found do nothing...
                If moPartsHT(cbComp.Text) IsNot Nothing Then
                    ' {Other} is added before the real parts, so it is always index 0 whenever the
                    ' component has a parts entry.
                    sParts = moPartsHT(cbComp.Text)

                    'add the option for other type of part
                    cbPart.Items.Add(OTHERSELECTION)

                    'add the items to the combo box
                    For Each sTemp In sParts
                        cbPart.Items.Add(sTemp)
                    Next

                End If


            End If

            'lock the description until "other" is selected
            txtPartDescr.ReadOnly = True

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Only an actual selection of {Other} unlocks the description. Any other part, or no
    ''' selection, keeps it read-only.
    ''' </summary>
    Private Sub cbPart_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbPart.SelectedIndexChanged
        Try

            If cbPart.SelectedIndex > -1 Then
                'if they selected "other" allow the description
                If cbPart.Text.Equals(OTHERSELECTION) Then
                    txtPartDescr.ReadOnly = False
                Else
                    txtPartDescr.ReadOnly = True
                End If
            Else
                txtPartDescr.ReadOnly = True
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click

        Try
            Dim bIsValid As Boolean
            Dim sError As String = String.Empty
            ' On failure, sError holds the concatenated validation messages, which are shown
            ' further down.
            bIsValid = ValidateForm(sError)

            Dim sPart As String = String.Empty

            If bIsValid = True Then
                ' Cleared so the submit call starts with an empty message to fill.
                sError = String.Empty
                If cbPart.Text.Equals(OTHERSELECTION) Then
                    ' With {Other}, the trimmed free-text description is sent as the part name
                    ' instead of the literal "{Other}".
                    sPart = txtPartDescr.Text.Trim
                Else
                    sPart = cbPart.Text
                End If

                ' The year text is converted to an integer here. Non-numeric text would throw, and
                ' the outer catch shows that message. The dialog closes only when the submit
                ' returns True, and otherwise it stays open and shows sError.
                If moParentGUI.SubmitDealerVehReq(cbMake.Text, cbModel.Text, Convert.ToInt32(cbYear.Text), cbComp.Text, sPart, Me.txtComments.Text.Trim, sError) = True Then
                    MessageBox.Show("Request Submitted")
                    Me.Close()
                Else
                    MessageBox.Show(sError)
                End If

            Else
                MessageBox.Show(sError)
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub
#End Region
End Class

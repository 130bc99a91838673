Imports LanviTra.Common
Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' Form that checks a typed unlock code and, on a match, writes a value derived from it to
''' environ.bin in the Bin folder under the CTSIPC home directory.
''' </summary>
Public Class MainEnterUnlockCode

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Two stages: Degen must accept the code and return the value to store before SetEnviron
    ''' writes it. The form closes only when both stages succeed.
    ''' </summary>
    Private Sub btnValidate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnValidate.Click
        Dim sCode As String = txtCode.Text.Trim
        Dim sEnvironVal As String = String.Empty
        If sCode.Length = 0 Then
            MessageBox.Show("Please enter an unlock code")
            Exit Sub
        End If
        Dim sErrors As String = String.Empty
        If Not Degen(sCode, sEnvironVal, sErrors) Then
            Dim sMsg As String = "The unlock code does not appear to be valid.  Please try again."
            If sErrors.Length > 0 Then
                sMsg &= vbCrLf & "(" & sErrors & ")"
            End If
            MessageBox.Show(sMsg)
            Exit Sub
        End If
        ' Cleared so the message shown for SetEnviron holds only that method's own error.
        sErrors = String.Empty
        If Not SetEnviron(sEnvironVal, sErrors) Then
            MessageBox.Show("Error applying unclock code: " & sErrors)
        Else
            MessageBox.Show("Unlock code accepted")
            Me.Close()
        End If


    End Sub

    ''' <summary>
    ''' Returns True only when the whole write finishes. On any exception it keeps the default False
    ''' and sets sErrors to the current step description plus the exception message.
    ''' </summary>
    Private Function SetEnviron(ByVal sVal As String, ByRef sErrors As String) As Boolean
        Dim bRes As Boolean
        Dim sMessage As String = String.Empty
        Dim fs As FileStream

        Try
            Dim sError As String = String.Empty
            Dim sPath As String

            sMessage = "Getting CTSIPC_HOME registry value"
            sPath = GetCTSIPCHome(sError)
            If sError.Length > 0 Then
                Throw New Exception(sError)
            End If

            ' Adds a trailing separator so "Bin" is joined as a subfolder, not glued onto the last
            ' folder name.
            If Not sPath.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                sPath &= System.IO.Path.DirectorySeparatorChar
            End If

            sMessage = "Getting bytes from string"
            Dim vEnviron As Byte() = System.Text.Encoding.Unicode.GetBytes(sVal)
            Dim i As Integer

            sMessage = "Opening file for writing"
            ' FileMode.Create replaces any existing file, so each accepted code overwrites the
            ' previous one.
            fs = New FileStream(sPath & "Bin" & System.IO.Path.DirectorySeparatorChar & "environ.bin", FileMode.Create)

            ' bRes is True only while the stream is open, so the catch block closes it only when
            ' an error left it open.
            bRes = True
            sMessage = "Writing to file"
            ' Writes one byte per character: the character is parsed as a number and ten times its
            ' position is added. For "09…", '0' at 0 gives 0 and '9' at 1 gives 19. A non-digit
            ' character makes Convert throw, which ends in the catch.
            Do Until i >= sVal.Length
                fs.WriteByte(CByte(System.Convert.ToInt32(sVal.Substring(i, 1)) + (i * 10)))
                i += 1
            Loop
            fs.Close()

            bRes = False
            fs.Dispose()

            SetEnviron = True
        Catch ex As Exception
            sErrors = sMessage & "; " & ex.Message
            If bRes Then
                Try
                    fs.Close()
                    fs.Dispose()
                Catch

                End Try
            End If

        End Try
    End Function
    ''' <summary>
    ''' Accepts the code when it matches, ignoring case, the Base64 SHA-1 of a string built from a
    ''' Monday. On success sDate returns that string with its leading "--" replaced by "09".
    ''' Otherwise it returns False, and sDate holds the last string tried or is empty.
    ''' </summary>
    Private Function Degen(ByVal s As String, ByRef sDate As String, ByRef sErrors As String) As Boolean
        Dim sMessage As String = String.Empty
        Dim bFound As Boolean
        Dim dStart As Date
        Dim dCur As Date
        Dim i As Integer

        Try
            sMessage = "Determining start point date"
            sDate = String.Empty
            ' Moves the current local date forward to the next Monday; a Monday is kept as is. For
            ' example, a Wednesday is moved 5 days ahead.
            dStart = Now
            If dStart.DayOfWeek = DayOfWeek.Tuesday Then
                dStart = DateAdd(DateInterval.Day, 6, dStart)
            ElseIf dStart.DayOfWeek = DayOfWeek.Wednesday Then
                dStart = DateAdd(DateInterval.Day, 5, dStart)
            ElseIf dStart.DayOfWeek = DayOfWeek.Thursday Then
                dStart = DateAdd(DateInterval.Day, 4, dStart)
            ElseIf dStart.DayOfWeek = DayOfWeek.Friday Then
                dStart = DateAdd(DateInterval.Day, 3, dStart)
            ElseIf dStart.DayOfWeek = DayOfWeek.Saturday Then
                dStart = DateAdd(DateInterval.Day, 2, dStart)
            ElseIf dStart.DayOfWeek = DayOfWeek.Sunday Then
                dStart = DateAdd(DateInterval.Day, 1, dStart)
            End If

            sMessage = "Instantiating crypto service provider"
            Dim oSHA1Hasher As New SHA1CryptoServiceProvider

            Dim sHashString As String = String.Empty

            ' Tries 100 consecutive Mondays starting from that one, so the last one is 99 weeks
            ' ahead.
            Do Until i >= 100
                dCur = DateAdd(DateInterval.Day, 7 * i, dStart)
                ' The format is "--", the year, a two-digit month and a two-digit day. Month 3,
                ' day 7 gives "--" plus the year plus "0307". The string is hashed as UTF-16
                ' bytes.
                sDate = "--"
                sDate &= dCur.Year
                If dCur.Month < 10 Then
                    sDate &= "0"
                End If
                sDate &= dCur.Month
                If dCur.Day < 10 Then
                    sDate &= "0"
                End If
                sDate &= dCur.Day

                sMessage = "Computing hash of generated value"
                oSHA1Hasher.ComputeHash(System.Text.Encoding.Unicode.GetBytes(sDate))
                sHashString = Convert.ToBase64String(oSHA1Hasher.Hash)
                ' Both Base64 strings are upper-cased, so letter case in the typed code does not
                ' matter.
                If sHashString.ToUpper = s.ToUpper Then
                    bFound = True
                    Exit Do
                End If

                i += 1
            Loop

            ' If no Monday matches, a second window of 54 Mondays is tried. It starts from the
            ' first Monday on or after the fixed 2099 start, using the same adjustment.
            If Not bFound Then
                dStart = New Date(2099, 1, 1)
                If dStart.DayOfWeek = DayOfWeek.Tuesday Then
                    dStart = DateAdd(DateInterval.Day, 6, dStart)
                ElseIf dStart.DayOfWeek = DayOfWeek.Wednesday Then
                    dStart = DateAdd(DateInterval.Day, 5, dStart)
                ElseIf dStart.DayOfWeek = DayOfWeek.Thursday Then
                    dStart = DateAdd(DateInterval.Day, 4, dStart)
                ElseIf dStart.DayOfWeek = DayOfWeek.Friday Then
                    dStart = DateAdd(DateInterval.Day, 3, dStart)
                ElseIf dStart.DayOfWeek = DayOfWeek.Saturday Then
                    dStart = DateAdd(DateInterval.Day, 2, dStart)
                ElseIf dStart.DayOfWeek = DayOfWeek.Sunday Then
                    dStart = DateAdd(DateInterval.Day, 1, dStart)
                End If
                i = 0
                Do Until i >= 54
                    dCur = DateAdd(DateInterval.Day, 7 * i, dStart)
                    sDate = "--"
                    sDate &= dCur.Year
                    If dCur.Month < 10 Then
                        sDate &= "0"
                    End If
                    sDate &= dCur.Month
                    If dCur.Day < 10 Then
                        sDate &= "0"
                    End If
                    sDate &= dCur.Day

                    oSHA1Hasher.ComputeHash(System.Text.Encoding.Unicode.GetBytes(sDate))
                    sHashString = Convert.ToBase64String(oSHA1Hasher.Hash)
                    If sHashString.ToUpper = s.ToUpper Then
                        bFound = True
                        Exit Do
                    End If

                    i += 1
                Loop
            End If

            If bFound Then
                ' Substring(2) drops "--", leaving "09" followed by eight digits. SetEnviron
                ' writes these as one byte per digit.
                sDate = "09" & sDate.Substring(2, sDate.Length - 2)
                Degen = True
            End If
        Catch ex As Exception
            sErrors = sMessage & "; " & ex.Message
        End Try
    End Function
End Class

' A dialog that registers a new source file and its binary name in AuthorRoutines.config, then can
' seed the source file from a template. The constructor fills the template dropdown with the .txt
' files in the parent form's ARAddSourceReturn.TemplateDirectory. Save asks for confirmation, runs
' ValidateNames against the disk and the config, adds the config node through
' Utils.AddNewSourceNameNode, copies the chosen template and renames its placeholder class, then
' hands a result struct back through the parent's ARAddSourceReturn. Directory values are joined
' to file names with no separator, so the parent must set them, each ending in one, before
' building this form.
Imports System.Xml
Imports System.IO
Imports System.Windows.Forms

Imports LanviTra

Public Class ARAddSourceFile
    ''' <summary>
    ''' Parent form, read for the template, source and binary directories and written back with the
    ''' save result.
    ''' </summary>
    Private moParentForm As CTGUI      'AKA Requester

    Public Sub New(ByRef oParentForm As CTGUI)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        moParentForm = oParentForm

        'Fill template dropdown
        Dim sProcessingStep As String = String.Empty
        Try
            sProcessingStep = "Getting directory listing of " + moParentForm.ARAddSourceReturn.TemplateDirectory + " directory"
            ' GetFiles returns full paths; if the directory is missing, the catch reports the step
            ' and the dropdown stays empty.
            Dim sFiles() As String = System.IO.Directory.GetFiles(moParentForm.ARAddSourceReturn.TemplateDirectory)
            Dim sFile As String
            Dim iPos As Integer
            For Each sFile In sFiles          'Parse the file path for just the file name
                ' Example: "C:\T\Basic.txt" gives the index of the last separator, plus one points
                ' at "B", and the substring is "Basic.txt"; with no separator, -1 + 1 = 0 keeps
                ' the whole string.
                iPos = sFile.LastIndexOf(System.IO.Path.DirectorySeparatorChar)
                iPos = iPos + 1
                ' Upper-casing makes the extension match case-insensitive, so both "a.txt" and
                ' "A.TXT" are listed.
                If sFile.ToUpper.EndsWith(".TXT") Then
                    cbTemplate.Items.Add(sFile.Substring(iPos, sFile.Length - iPos))
                End If
            Next

        Catch oEx As Exception
            MessageBox.Show(sProcessingStep + "; " + oEx.Message)
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Dim sMessage As String = "Save Changes?"
        Dim enuAnswer As DialogResult
        ' No closes without saving, Yes goes on to validate and save, and Cancel falls through,
        ' leaving the dialog open with nothing changed.
        enuAnswer = MessageBox.Show(sMessage, "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
        If enuAnswer = Windows.Forms.DialogResult.No Then
            Me.Close()
        ElseIf enuAnswer = Windows.Forms.DialogResult.Yes Then
            If ValidateNames() Then
                Dim sErr As String
                Dim sSourceFileName As String
                Dim sBinaryFileName As String

                sErr = String.Empty
                ' The user types bare names; the extensions are added here, after trimming,
                ' matching the trimmed values ValidateNames checked.
                sSourceFileName = txtSource.Text.Trim() + ".txt"
                sBinaryFileName = txtBinary.Text.Trim() + ".dll"

                ' The config entry is written before the template copy, so a template failure
                ' below still leaves the entry in place, and the dialog still reports a processed
                ' save.
                If Utils.AddNewSourceNameNode("AuthorRoutines.config", sSourceFileName, sBinaryFileName, sErr) Then
                    If cbTemplate.SelectedIndex > -1 Then
                        'Add the template file to this new spec
                        Dim sProcessingStep As String = String.Empty
                        Dim bRead As Boolean = False
                        Dim bWrite As Boolean = False
                        Dim oStreamReader As StreamReader = Nothing
                        Dim oStreamWriter As StreamWriter = Nothing
                        Try
                            sProcessingStep = "Copying template file to source file directory"
                            ' File.Copy without overwrite throws if the target exists;
                            ' ValidateNames has already rejected an existing source file.
                            File.Copy(moParentForm.ARAddSourceReturn.TemplateDirectory + cbTemplate.Text, _
                            moParentForm.ARAddSourceReturn.SourceDirectory + sSourceFileName)

                            sProcessingStep = "Reading new source file - looking for class name to replace"
                            oStreamReader = New StreamReader(moParentForm.ARAddSourceReturn.SourceDirectory + sSourceFileName)
                            bRead = True
                            Dim sData As String = oStreamReader.ReadToEnd()
                            oStreamReader.Close()
                            oStreamReader.Dispose()
                            bRead = False

                            ' The search is case-sensitive and only the first occurrence of the
                            ' placeholder declaration is renamed.
                            Dim iStart As Integer = sData.IndexOf("public class ChangeThisClassName")
                            If iStart > -1 Then
                                ' 13 is the length of "public class ", so iStart moves to the
                                ' placeholder name; e.g. a match at 100 puts the name at 113, the
                                ' 19-character placeholder spans 113 to 131, and text from 132 on
                                ' is kept after the new class name.
                                iStart = iStart + 13
                                sData = sData.Substring(0, iStart) + _
                                    txtSource.Text.Trim() + _
                                    sData.Substring(iStart + "ChangeThisClassName".Length, sData.Length - (iStart + "ChangeThisClassName".Length))

                                ' False means the file is overwritten with the edited text rather
                                ' than appended to.
                                oStreamWriter = New StreamWriter(moParentForm.ARAddSourceReturn.SourceDirectory + sSourceFileName, False)
                                bWrite = True
                                oStreamWriter.Write(sData)
                                oStreamWriter.Close()
                                oStreamWriter.Dispose()
                                bWrite = False

                            End If

                        Catch oEx As Exception
                            ' bRead and bWrite are True only while a stream is open and not yet
                            ' closed, so the catch closes just the stream that was in use when the
                            ' error hit; after the message, execution still goes on to report the
                            ' save.
                            MessageBox.Show("Error applying template: " + "; " + _
                                sProcessingStep + "; " + oEx.Message)
                            If bRead And Not oStreamReader Is Nothing Then
                                oStreamReader.Close()
                                oStreamReader.Dispose()
                            End If
                            If bWrite And Not oStreamWriter Is Nothing Then
                                oStreamWriter.Close()
                                oStreamWriter.Dispose()
                            End If
                        End Try
                    End If

                    ' The parent's return value is replaced by a new struct in which only these
                    ' two fields are set here.
                    Dim oReturn As Utils.AddSourceFileReturnStruct = New Utils.AddSourceFileReturnStruct
                    oReturn.SourceFileName = sSourceFileName
                    oReturn.SaveProcessed = True
                    moParentForm.ARAddSourceReturn = oReturn

                    Me.Close()
                Else
                    ' sErr is filled by AddNewSourceNameNode when it fails; the dialog stays open
                    ' so the user can retry.
                    MessageBox.Show(sErr)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when every check passes; each failed check shows its own message and
    ''' returns False, and an exception shows the step and leaves bReturn at its default False.
    ''' </summary>
    Private Function ValidateNames() As Boolean
        Dim bReturn As Boolean
        Dim sProcessingStep As String = String.Empty
        Try
            'Make sure the source file name and binary names are not already in the config file and are valid
            Dim bSourceNameExists As Boolean
            Dim bBinaryNameExists As Boolean
            Dim sConfigFilePath As String
            Dim sSourceFileName As String
            Dim sBinaryFileName As String

            sConfigFilePath = String.Empty
            sSourceFileName = txtSource.Text.Trim()
            sBinaryFileName = txtBinary.Text.Trim()

            'Do client-side string validation first
            If sSourceFileName.Length = 0 Then
                MessageBox.Show("Source file name cannot be blank")
                Return False
            End If

            If sBinaryFileName.Length = 0 Then
                MessageBox.Show("Binary file name cannot be blank")
                Return False
            End If

            ' The source name also becomes the class name in the template, so it is held to the
            ' same character rule as the binary name.
            If Not Common.StringIsAlphaNumericOrUBar(sSourceFileName) Then
                MessageBox.Show("Source file name must only contain A-Z, 0-9, _")
                Return False
            End If

            If Not Common.StringIsAlphaNumericOrUBar(sBinaryFileName) Then
                MessageBox.Show("Binary file name must only contain A-Z, 0-9, _")
                Return False
            End If

            'Check for file existence
            If IO.File.Exists(moParentForm.ARAddSourceReturn.SourceDirectory + sSourceFileName + ".txt") Then
                MessageBox.Show("A file already exists with the entered source file name, please enter a different name.")
                Return False
            End If

            If IO.File.Exists(moParentForm.ARAddSourceReturn.BinaryDirectory + sBinaryFileName + ".dll") Then
                MessageBox.Show("A file already exists with the entered binary file name, please enter a different name.")
                Return False
            End If

            'Do config file checks now
            sProcessingStep = "Getting config file path"
            ' The config directory gets a trailing separator so the file name can be appended
            ' directly.
            Dim sProgramPath As String = Common.GetConfigFilePath(sConfigFilePath) + System.IO.Path.DirectorySeparatorChar

            sProcessingStep = "Loading XML from " + sProgramPath + "AuthorRoutines.config"
            Dim oConfigDoc As XmlDocument
            oConfigDoc = New XmlDocument()
            ' With no resolver, external DTDs and entities in the config are not fetched during
            ' Load.
            oConfigDoc.XmlResolver = Nothing
            oConfigDoc.PreserveWhitespace = False
            oConfigDoc.Load(sProgramPath + "AuthorRoutines.config")

            sProcessingStep = "Finding SourceEntries node in XML doc"
            Dim oNodes As XmlNodeList = oConfigDoc.GetElementsByTagName("SourceEntries")
            ' Only the first SourceEntries element is searched.
            If oNodes.Count = 0 Then Throw New Exception("XML doc not in the expected format")

            sProcessingStep = "Reading Source Entry nodes"
            Dim oSourceEntries As XmlNode = oNodes.Item(0)
            Dim oSourceEntryChildren As XmlNodeList = oSourceEntries.ChildNodes
            Dim oSourceEntry As XmlNode
            Dim oBinaryFile As XmlNode
            Dim iCnt As Integer
            Dim iLimit As Integer = oSourceEntryChildren.Count
            ' iCnt starts at 0; non-element children such as comments are skipped, and the loop
            ' stops at the first clash, so at most one flag is set, which is enough since either
            ' one fails validation.
            Do Until iCnt >= iLimit
                oSourceEntry = oSourceEntryChildren.Item(iCnt)
                If oSourceEntry.NodeType = XmlNodeType.Element Then
                    ' Each entry's element name is the source file name; e.g. entering "foo"
                    ' clashes with an element named "Foo.txt".
                    If oSourceEntry.Name.ToUpper = sSourceFileName.ToUpper() + ".TXT" Then
                        bSourceNameExists = True
                        Exit Do
                    Else
                        oBinaryFile = oSourceEntry.SelectSingleNode("BinaryFile")
                        If Not oBinaryFile Is Nothing Then
                            ' The binary name is read from the entry's BinaryFile child text,
                            ' trimmed and compared case-insensitively with the name plus ".DLL".
                            If oBinaryFile.InnerText.Trim.ToUpper() = sBinaryFileName.ToUpper + ".DLL" Then
                                bBinaryNameExists = True
                                Exit Do
                            End If
                        End If
                    End If
                End If
                iCnt = iCnt + 1
            Loop

            If bSourceNameExists Then
                MessageBox.Show("The source file name is already in use within the config file, please enter a different name.")
                Return False
            End If

            If bBinaryNameExists Then
                MessageBox.Show("The binary file name is already in use within the config file, please enter a different name.")
                Return False
            End If

            bReturn = True
        Catch oEx As Exception
            MessageBox.Show("Error in validation: " + sProcessingStep + "; " + oEx.Message)
        End Try

        Return bReturn
    End Function

    Private Sub txtSource_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSource.TextChanged
        ' The binary name mirrors the source name as it is typed; the user can edit it afterwards,
        ' but any later change to the source name overwrites that edit.
        txtBinary.Text = txtSource.Text
    End Sub


End Class

' Part of the main console form: it builds list-view rows that describe running server hosts and
' helper processes, and it drives the MngHW settings tab. Server rows come from token files under
' each instance's ServerState folder, and each file names a host that is queried over IPC remoting
' for its statistics. The settings tab is filled from the decrypted secure settings, and every
' edit handler marks it dirty by setting mbMngHWTabChanged and enabling Save and Revert.
' MngHWValidateForSave gates both saving to the encrypted config file and the verification post to
' the server. Save and Revert clear the dirty state only after their work, because loading values
' into the controls fires the edit handlers again.
#Region "Imports"

Imports LanviTra.NetUtils
Imports LanviTra.Audit
Imports LanviTra.SSLUtils
Imports System.IO
Imports System.IO.Ports
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Xml.Schema
Imports System.Web.HttpUtility
Imports LanviTra.Common
Imports CTCSUtils.GUICommon
Imports LanviTra.DBCommon
Imports LanviTra.DBBackend
Imports LanviTra.BundlesAndPacks
Imports LanviTra.eCMGASCommon
Imports LanviTra.CATCommon
Imports CTCSUtils.SchedModel
Imports CTCSUtils.CertificationCommon
Imports LanviTra.ComponentAuthorization
Imports System.Text.RegularExpressions
Imports System.Text
Imports LanviTra.SerialPorts
Imports LanviTra.ModemSupport
Imports LanviTra.NetworkParsing
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Math
Imports LanviTra.FTPSupport
Imports LanviTra.FileUtils
Imports LanviTra.SSHSupport
Imports LanviTra.Auth
Imports CTCCrypt.NonEUCrypt
Imports LanviTra.TwinDataFiles
Imports LanviTra.eCMGASCertUtils
Imports System.Net
Imports System.Text.RegularExpressions.Regex
Imports Org.BouncyCastle.Asn1
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Crypto
Imports System.Web.UI
#End Region

Partial Public Class CTGUI
    Inherits System.Windows.Forms.Form

#Region "Private Routines"
    ''' <summary>
    ''' Returns one ListViewItem per distinct name found in the ac, nac and dtr folders, each with
    ''' seven columns: executable, padded name, status, start time, session count, call count and
    ''' last call time. An error on a single file or host is swallowed so the rest still list. An
    ''' error outside that inner loop shows a message and returns the rows gathered so far.
    ''' </summary>
    Public Function ServerStatGetProcList(ByVal sInstanceName As String, ByVal sAppName As String) As ArrayList

        Dim alListItems As New ArrayList
        Dim sWork As String = String.Empty
        Dim sAssemblyAddr As String
        Dim sTempName As String
        Dim sTemp As String
        Dim sFiles() As String
        Dim sFile As String
        Dim alTaskTypes As ArrayList
        Dim sTaskType As String
        Dim alAppsProcessed As ArrayList
        Dim sAppNameToProcess As String

        Try

            sWork = "Instantiating HostWorker object for classtype information"
            ' The type is obtained once by constructing a local HostWorker and is cached in
            ' moHostWorkerType. Activator.GetObject needs only the type to build each remote
            ' proxy, so later calls skip the construction.
            If moHostWorkerType Is Nothing Then
                moHostWorkerType = (New CTSHost.HostWorker).GetType
            End If

            ' msRootDataDirectory is joined without a separator, so it must already end with one.
            ' Example: root "D:\data\", instance "01" and app "AppA" give
            ' "D:\data\01\ServerState\AppA\".
            sTemp = msRootDataDirectory & sInstanceName & Path.DirectorySeparatorChar & _
                "ServerState" & Path.DirectorySeparatorChar & _
                sAppName & Path.DirectorySeparatorChar
            Dim lvItem As ListViewItem
            Dim oHostWorker As CTSHost.HostWorker
            alTaskTypes = New ArrayList

            ' Column 0 is the same for every row; for instance "01" it reads "CTRServer01.exe".
            sAppNameToProcess = "CTRServer" & sInstanceName & ".exe"

            ' Shown in place of any time the host has not set; see the year checks below.
            Dim sDefUTCDateTime As String = "1970-01-01 00:00:00"

            Dim ssStats As ServerStatStruct

            ' Shared across all three folders, scanned in the order ac, nac, dtr. A name with
            ' token files in both ac and nac therefore yields a single row, from the first folder
            ' where it appears.
            alAppsProcessed = New ArrayList
            alTaskTypes.Add("ac")
            alTaskTypes.Add("nac")
            alTaskTypes.Add("dtr")

            For Each sTaskType In alTaskTypes

                If Directory.Exists(sTemp & sTaskType) Then
                    'get the list of files in the directory, break it up into server instance+app name combinations, and remove dupes
                    sFiles = Directory.GetFiles(sTemp & sTaskType)
                    For Each sFile In sFiles
                        Try
                            ' ParseTokenFileName reduces the full file path to the name that forms
                            ' the first part of the IPC address. Files that reduce to the same
                            ' name collapse into one row.
                            sTempName = ParseTokenFileName(sFile)
                            ' The name is recorded before the remote call. If that call throws,
                            ' the same name found later in another folder is not tried again.
                            If Not alAppsProcessed.Contains(sTempName) Then
                                alAppsProcessed.Add(sTempName)

                                sAssemblyAddr = sTempName & "+" & sInstanceName & "+" & sAppName

                                oHostWorker = CType(Activator.GetObject(moHostWorkerType, _
                                    "ipc://" & sAssemblyAddr & "/CTREMOTEOBJLOC"), CTSHost.HostWorker)

                                If Not oHostWorker Is Nothing Then
                                    ssStats = oHostWorker.GetServerStats()

                                    lvItem = New ListViewItem(New String() {"", "", "", "", "", "", ""})
                                    lvItem.SubItems(0).Text = sAppNameToProcess
                                    lvItem.SubItems(1).Text = PrefixWithZeroes(sTempName, 10)

                                    ' Status codes 1, 2 and 3 map to the labels ac, nac and dtr,
                                    ' and any other code, including 0, shows "unknown". The label
                                    ' comes from the host's reported status, not from the folder
                                    ' where the file was found, so the two can differ.
                                    If ssStats.Status = 1 Then
                                        lvItem.SubItems(2).Text = "ac"
                                    ElseIf ssStats.Status = 2 Then
                                        lvItem.SubItems(2).Text = "nac"
                                    ElseIf ssStats.Status = 3 Then
                                        lvItem.SubItems(2).Text = "dtr"
                                    Else
                                        lvItem.SubItems(2).Text = "unknown"
                                    End If

                                    ' Years of 2001 or earlier are treated as unset, so a default
                                    ' DateTime (year 1) shows the fixed 1970 string instead of a
                                    ' converted time. Real times are converted from UTC to the
                                    ' console's local zone before formatting.
                                    If ssStats.StartTimeUTC.Year > 2001 Then
                                        lvItem.SubItems(3).Text = DateTime2ToString(ssStats.StartTimeUTC.ToLocalTime)
                                    Else
                                        lvItem.SubItems(3).Text = sDefUTCDateTime
                                    End If

                                    ' The numeric counts reach Text through implicit conversion to
                                    ' string.
                                    lvItem.SubItems(4).Text = ssStats.SessionCount
                                    lvItem.SubItems(5).Text = ssStats.CallCount

                                    If ssStats.LastInvocationUTC.Year > 2001 Then
                                        lvItem.SubItems(6).Text = DateTime2ToString(ssStats.LastInvocationUTC.ToLocalTime)
                                    Else
                                        lvItem.SubItems(6).Text = sDefUTCDateTime
                                    End If

                                    alListItems.Add(lvItem)
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Next sFile
                End If

            Next sTaskType

        Catch ex As Exception
            ' Reached for failures outside the per-file Try, such as Directory.GetFiles throwing
            ' on an unreadable folder. It shows the last sWork step, and the function still
            ' returns whatever rows were added before the failure.
            MessageBox.Show("Error obtaining server statuses: " & sWork & "; " & ex.Message)
        End Try

        Return alListItems

    End Function

    ''' <summary>
    ''' Lists every running process named CTOutProcCOMInst1, then every one named CTOutProcCOMInst2,
    ''' as two-column rows holding the name and the process id. GetProcessesByName matches the name
    ''' without its extension, which is why ".exe" is appended for display. When no matching
    ''' processes are running, the list comes back empty.
    ''' </summary>
    Public Function ServerStatGetCOMProcList() As ArrayList

        Dim alListItems As New ArrayList
        Dim sWork As String = String.Empty
        Dim tempProcess As Process
        Dim lvItem As ListViewItem
        Dim prcCOM1s() As Process
        Dim prcCOM2s() As Process

        Try

            sWork = "Listing running instances of CTOutProcCOMInst1.exe"
            prcCOM1s = Process.GetProcessesByName("CTOutProcCOMInst1")

            For Each tempProcess In prcCOM1s
                lvItem = New ListViewItem(New String() {"", ""})
                lvItem.SubItems(0).Text = tempProcess.ProcessName & ".exe"
                lvItem.SubItems(1).Text = tempProcess.Id
                alListItems.Add(lvItem)
            Next

            sWork = "Listing running instances of CTOutProcCOMInst2.exe"
            prcCOM2s = Process.GetProcessesByName("CTOutProcCOMInst2")

            For Each tempProcess In prcCOM2s
                lvItem = New ListViewItem(New String() {"", ""})
                lvItem.SubItems(0).Text = tempProcess.ProcessName & ".exe"
                lvItem.SubItems(1).Text = tempProcess.Id
                alListItems.Add(lvItem)
            Next

        Catch ex As Exception
            ' A failure during the second lookup still returns the rows already added for the
            ' first.
            MessageBox.Show("Error obtaining server statuses: " & sWork & "; " & ex.Message)
        End Try

        Return alListItems

    End Function

    ''' <summary>
    ''' Confirms, then validates and writes through MngHWSaveChanges, and clears the dirty state
    ''' only on success. On failure the Save and Revert buttons stay enabled so the user can correct
    ''' the entries and retry.
    ''' </summary>
    Private Sub btnMngHWSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMngHWSave.Click

        Dim dr As DialogResult

        dr = MessageBox.Show("Save Changes?", "", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)

        If dr = Windows.Forms.DialogResult.OK Then
            If MngHWSaveChanges() Then
                mbMngHWTabChanged = False
                btnMngHWSave.Enabled = False
                btnMngHWRevert.Enabled = False

                ' The restart is offered only after a successful save; declining it skips only the
                ' restart.
                dr = MessageBox.Show("The HomeWeb service must be restarted for the changes to take effect.  Restart the service now?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)

                If dr = Windows.Forms.DialogResult.Yes Then

                    ' The wait cursor is restored in Finally so that an exception from
                    ' RestartHWService cannot leave it in place.
                    Me.Cursor = Cursors.WaitCursor

                    Try
                        Dim sError As String = String.Empty
                        ' RestartHWService reports failure both through its return value and
                        ' through the sError text shown to the user.
                        If RestartHWService(sError) Then
                            MessageBox.Show("Restart complete")
                        Else
                            MessageBox.Show("Unable to restart service; " & sError & "; a reboot may be required")
                        End If
                    Catch ex As Exception
                        MessageBox.Show(ex.Message)
                    Finally
                        Me.Cursor = Cursors.Default
                    End Try

                End If

            End If
        End If

    End Sub

    Private Sub btnMngHWVerify_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMngHWVerify.Click

        ' The Boolean result is ignored here; every outcome is reported to the user by message
        ' boxes inside MngHWVerifySettingsWithServer.
        MngHWVerifySettingsWithServer()

    End Sub

    Private Sub btnMngHWRevert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMngHWRevert.Click

        Dim dr As DialogResult

        dr = MessageBox.Show("Revert Changes?", "", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)

        If dr = Windows.Forms.DialogResult.OK Then
            ' MngHWLoadSecureSettingsFromXML reports its own errors and returns nothing, so the
            ' Done message below follows either way.
            MngHWLoadSecureSettingsFromXML()
            ' Loading assigns every control, which fires the change handlers again and re-enables
            ' Save and Revert. The flag and the buttons must therefore be reset after the load,
            ' not before it.
            mbMngHWTabChanged = False
            btnMngHWSave.Enabled = False
            btnMngHWRevert.Enabled = False

            MessageBox.Show("Done")
        End If

    End Sub

    Private Sub txtMngHWOrgCode_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMngHWOrgCode.TextChanged
        ' Assigning Text here re-raises TextChanged, and the second pass finds the text already
        ' trimmed and lower-cased. Leading and trailing spaces can never be kept.
        ' The caret stays where the user typed (assigning Text puts it at the start).
        Dim iCaret As Integer = txtMngHWOrgCode.SelectionStart
        txtMngHWOrgCode.Text = txtMngHWOrgCode.Text.Trim.ToLower
        txtMngHWOrgCode.SelectionStart = Math.Min(iCaret, txtMngHWOrgCode.TextLength)
        mbMngHWTabChanged = True
        btnMngHWSave.Enabled = True
        btnMngHWRevert.Enabled = True
    End Sub

    Private Sub txtMngHWMachineCode_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMngHWMachineCode.TextChanged
        ' Same normalization as the organization code: the text is trimmed and lower-cased, the
        ' handler re-enters once, and the caret is clamped to the new length.
        Dim iCaret As Integer = txtMngHWMachineCode.SelectionStart
        txtMngHWMachineCode.Text = txtMngHWMachineCode.Text.Trim.ToLower
        txtMngHWMachineCode.SelectionStart = Math.Min(iCaret, txtMngHWMachineCode.TextLength)
        mbMngHWTabChanged = True
        btnMngHWSave.Enabled = True
        btnMngHWRevert.Enabled = True
    End Sub

    Private Sub txtMngHWUName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMngHWUName.TextChanged
        ' This and the remaining edit handlers only mark the tab dirty. The flag and both buttons
        ' are set together, so any edit makes Save and Revert available.
        mbMngHWTabChanged = True
        btnMngHWSave.Enabled = True
        btnMngHWRevert.Enabled = True
    End Sub

    Private Sub txtMngHWPwd_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMngHWPwd.TextChanged
        mbMngHWTabChanged = True
        btnMngHWSave.Enabled = True
        btnMngHWRevert.Enabled = True
    End Sub

    Private Sub txtMngHWPIN_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMngHWPIN.TextChanged
        ' Any change to the PIN text, including one made while loading settings, reveals the
        ' confirmation box. MngHWValidateForSave compares the PIN with its confirmation only while
        ' that box is visible.
        lblMngHWPIN2.Visible = True
        txtMngHWPIN2.Visible = True
        mbMngHWTabChanged = True
        btnMngHWSave.Enabled = True
        btnMngHWRevert.Enabled = True
    End Sub

    Private Sub chkMngHWUseProxy_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkMngHWUseProxy.CheckedChanged
        ' While this box is checked, MngHWValidateForSave requires a proxy server and, if a port
        ' is typed, a non-zero port.
        mbMngHWTabChanged = True
        btnMngHWSave.Enabled = True
        btnMngHWRevert.Enabled = True
    End Sub

    Private Sub txtMngHWProxyServer_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMngHWProxyServer.TextChanged
        mbMngHWTabChanged = True
        btnMngHWSave.Enabled = True
        btnMngHWRevert.Enabled = True
    End Sub

    Private Sub txtMngHWProxyPort_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMngHWProxyPort.TextChanged
        ' The port stays as text here; it is parsed only during validation, save and verification.
        mbMngHWTabChanged = True
        btnMngHWSave.Enabled = True
        btnMngHWRevert.Enabled = True
    End Sub

    Private Sub chkMngHWProxySSL_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkMngHWProxySSL.CheckedChanged
        mbMngHWTabChanged = True
        btnMngHWSave.Enabled = True
        btnMngHWRevert.Enabled = True
    End Sub

    Private Sub chkMngHWProxyDefaultCreds_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkMngHWProxyDefaultCreds.CheckedChanged
        mbMngHWTabChanged = True
        btnMngHWSave.Enabled = True
        btnMngHWRevert.Enabled = True
    End Sub

    Private Sub txtMngHWProxyUser_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMngHWProxyUser.TextChanged
        mbMngHWTabChanged = True
        btnMngHWSave.Enabled = True
        btnMngHWRevert.Enabled = True
    End Sub

    Private Sub txtMngHWProxyPwd_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMngHWProxyPwd.TextChanged
        mbMngHWTabChanged = True
        btnMngHWSave.Enabled = True
        btnMngHWRevert.Enabled = True
    End Sub

    Private Sub chkMngHWProxyBypassLocal_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkMngHWProxyBypassLocal.CheckedChanged
        mbMngHWTabChanged = True
        btnMngHWSave.Enabled = True
        btnMngHWRevert.Enabled = True
    End Sub

    Private Sub txtMngHWProxyBypass1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMngHWProxyBypass1.TextChanged
        ' The two bypass entries are saved as ProxyRegex1 and ProxyRegex2 and passed to
        ' GetNetworkProxy during verification.
        mbMngHWTabChanged = True
        btnMngHWSave.Enabled = True
        btnMngHWRevert.Enabled = True
    End Sub

    Private Sub txtMngHWProxyBypass2_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMngHWProxyBypass2.TextChanged
        mbMngHWTabChanged = True
        btnMngHWSave.Enabled = True
        btnMngHWRevert.Enabled = True
    End Sub

    Private Sub txtMngHWFTPServer_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMngHWFTPServer.TextChanged
        ' A non-empty FTP server is what turns on the FTP port and FTP proxy checks in
        ' MngHWValidateForSave.
        mbMngHWTabChanged = True
        btnMngHWSave.Enabled = True
        btnMngHWRevert.Enabled = True
    End Sub

    Private Sub txtMngHWFTPPort_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMngHWFTPPort.TextChanged
        mbMngHWTabChanged = True
        btnMngHWSave.Enabled = True
        btnMngHWRevert.Enabled = True
    End Sub

    Private Sub chkMngHWFTPSSL_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkMngHWFTPSSL.CheckedChanged
        mbMngHWTabChanged = True
        btnMngHWSave.Enabled = True
        btnMngHWRevert.Enabled = True
    End Sub

    Private Sub txtMngHWFTPUser_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMngHWFTPUser.TextChanged
        mbMngHWTabChanged = True
        btnMngHWSave.Enabled = True
        btnMngHWRevert.Enabled = True
    End Sub

    Private Sub txtMngHWFTPPwd_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMngHWFTPPwd.TextChanged
        mbMngHWTabChanged = True
        btnMngHWSave.Enabled = True
        btnMngHWRevert.Enabled = True
    End Sub

    Private Sub chkMngHWFTPUseProxy_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkMngHWFTPUseProxy.CheckedChanged
        ' When checked, validation requires the main proxy server box to be filled, even if the
        ' main Use Proxy box is clear.
        mbMngHWTabChanged = True
        btnMngHWSave.Enabled = True
        btnMngHWRevert.Enabled = True
    End Sub

    Private Sub txtMngHWFTPUploadsDir_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMngHWFTPUploadsDir.TextChanged
        mbMngHWTabChanged = True
        btnMngHWSave.Enabled = True
        btnMngHWRevert.Enabled = True
    End Sub

    Private Sub txtMngHWFTPDownloadsDir_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMngHWFTPDownloadsDir.TextChanged
        mbMngHWTabChanged = True
        btnMngHWSave.Enabled = True
        btnMngHWRevert.Enabled = True
    End Sub

    ''' <summary>
    ''' Opens the machine's page in a new browser window, built from the configured BaseURL plus the
    ''' organization and machine codes. Both codes must be non-empty before the config file is read.
    ''' </summary>
    Private Sub lblMngHWURL_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblMngHWURL.LinkClicked

        Try
            Dim sErrDesc As String = String.Empty
            Dim udtMsgPeerSettings As MsgPeerSettingsStruct
            Dim psiToBrowse As ProcessStartInfo
            Dim prcBrowse As Process
            Dim sURLToBrowse As String

            If txtMngHWOrgCode.Text.Trim.Length = 0 Then
                MessageBox.Show("Please enter your organization code")
                Exit Sub
            End If

            If txtMngHWMachineCode.Text.Trim.Length = 0 Then
                MessageBox.Show("Please enter your machine code")
                Exit Sub
            End If

            udtMsgPeerSettings = New MsgPeerSettingsStruct

            If Not GetMsgPeerConfigSettings(udtMsgPeerSettings, sErrDesc) Then
                MessageBox.Show("Error reading config file " & sErrDesc)
                Exit Sub
            End If

            sURLToBrowse = udtMsgPeerSettings.BaseURL
            ' A single slash is ensured between the base and the codes. Example: BaseURL "base/hw"
            ' with codes "org1" and "m7" gives "base/hw/org1/m7/index.php", and a BaseURL already
            ' ending in "/" is not doubled.
            If Not sURLToBrowse.EndsWith("/") Then
                sURLToBrowse &= "/"
            End If
            sURLToBrowse &= txtMngHWOrgCode.Text.Trim & "/" & txtMngHWMachineCode.Text.Trim & "/index.php"

            'spawn a browser
            psiToBrowse = New ProcessStartInfo
            ' UseShellExecute lets the shell resolve "iexplore" by name without a full path.
            ' "-new" and the URL are passed as its command line.
            psiToBrowse.UseShellExecute = True
            psiToBrowse.FileName = "iexplore"
            psiToBrowse.Arguments = "-new " & sURLToBrowse

            ' Any exception, including the program failing to start, is caught below and discarded
            ' without a message.
            prcBrowse = Process.Start(psiToBrowse)

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Fills every control on the tab from the decrypted settings. A False return from
    ''' GetDecryptedMsgPeerSettings is turned into an exception carrying sErrDesc, so a single
    ''' message box reports it.
    ''' </summary>
    Private Sub MngHWLoadSecureSettingsFromXML()

        Dim sWork As String = String.Empty
        Dim sErrDesc As String = String.Empty

        Try
            Dim udtSettings As MsgPeerSecureSettingsStruct
            udtSettings = New MsgPeerSecureSettingsStruct

            sWork = "Loading settings from XML file"
            If Not LanviTra.FileCryptUtil.GetDecryptedMsgPeerSettings(udtSettings, sErrDesc) Then
                Throw New Exception(sErrDesc)
            End If

            ' Assigning Text fires each control's change handler. The organization and machine
            ' codes are therefore trimmed and lower-cased as they load, and the tab is marked
            ' dirty along the way.
            txtMngHWOrgCode.Text = udtSettings.OrgCode
            txtMngHWMachineCode.Text = udtSettings.MachineCode
            txtMngHWUName.Text = udtSettings.UserName
            txtMngHWPwd.Text = udtSettings.Password
            txtMngHWPIN.Text = udtSettings.PIN

            If udtSettings.UseProxy Then
                chkMngHWUseProxy.Checked = True
            Else
                chkMngHWUseProxy.Checked = False
            End If

            txtMngHWProxyServer.Text = udtSettings.ProxyServer

            ' Ports of zero or less are shown as an empty box, the state that validation and save
            ' treat as no port given. Any other value becomes text through implicit conversion.
            If udtSettings.ProxyPort > 0 Then
                txtMngHWProxyPort.Text = udtSettings.ProxyPort
            Else
                txtMngHWProxyPort.Text = String.Empty
            End If

            If udtSettings.ProxyUseSSL Then
                chkMngHWProxySSL.Checked = True
            Else
                chkMngHWProxySSL.Checked = False
            End If

            If udtSettings.ProxyUseDefaultCreds Then
                chkMngHWProxyDefaultCreds.Checked = True
            Else
                chkMngHWProxyDefaultCreds.Checked = False
            End If

            txtMngHWProxyUser.Text = udtSettings.ProxyUName
            txtMngHWProxyPwd.Text = udtSettings.ProxyPwd

            If udtSettings.ProxyBypassLocal Then
                chkMngHWProxyBypassLocal.Checked = True
            Else
                chkMngHWProxyBypassLocal.Checked = False
            End If

            txtMngHWProxyBypass1.Text = udtSettings.ProxyRegex1
            txtMngHWProxyBypass2.Text = udtSettings.ProxyRegex2
            txtMngHWFTPServer.Text = udtSettings.FTPServer

            If udtSettings.FTPPort > 0 Then
                txtMngHWFTPPort.Text = udtSettings.FTPPort
            Else
                txtMngHWFTPPort.Text = String.Empty
            End If

            If udtSettings.FTPUseSSL Then
                chkMngHWFTPSSL.Checked = True
            Else
                chkMngHWFTPSSL.Checked = False
            End If

            txtMngHWFTPUser.Text = udtSettings.FTPUser
            txtMngHWFTPPwd.Text = udtSettings.FTPPwd

            If udtSettings.FTPUseProxy Then
                chkMngHWFTPUseProxy.Checked = True
            Else
                chkMngHWFTPUseProxy.Checked = False
            End If

            txtMngHWFTPUploadsDir.Text = udtSettings.FTPUploadsDir
            txtMngHWFTPDownloadsDir.Text = udtSettings.FTPDownloadsDir

        Catch ex As Exception
            MessageBox.Show("Error loading config settings; " & sWork & "; " & ex.Message)
        End Try

        ' Runs after the Try even when loading failed, undoing the dirty flag set by the handlers
        ' fired during loading. The Save and Revert buttons are left for the caller to reset.
        mbMngHWTabChanged = False

    End Sub

    ''' <summary>
    ''' Checks every rule and gathers all failures into one message box, so the user sees each
    ''' problem at once. It returns True only when no rule failed, and required fields are judged on
    ''' trimmed text.
    ''' </summary>
    Private Function MngHWValidateForSave() As Boolean
        Dim bToReturn As Boolean = True
        Dim iPort As Integer
        Dim sbError As New StringBuilder

        If txtMngHWOrgCode.Text.Trim.Length = 0 Then
            sbError.Append("Please provide an organization code.")
            bToReturn = False
        End If

        If txtMngHWMachineCode.Text.Trim.Length = 0 Then
            sbError.Append("Please provide a machine code.")
            bToReturn = False
        End If

        If txtMngHWUName.Text.Trim.Length = 0 Then
            sbError.Append("Please provide a user name.")
            bToReturn = False
        End If

        If txtMngHWPwd.Text.Trim.Length = 0 Then
            sbError.Append("Please provide a password.")
            bToReturn = False
        End If

        If txtMngHWPIN.Text.Trim.Length = 0 Then
            sbError.Append("Please provide a PIN.")
            bToReturn = False
        End If

        ' This compares untrimmed text, so "1234 " and "1234" differ here even though both would
        ' be saved trimmed.
        If txtMngHWPIN2.Visible AndAlso txtMngHWPIN.Text <> txtMngHWPIN2.Text Then
            sbError.Append("Please ensure your PIN and PIN confirmation match.")
            bToReturn = False
        End If

        If Not StringIsAlphaNumeric(txtMngHWPIN.Text) Then
            sbError.Append("Please use only letters and numbers in your PIN.")
            bToReturn = False
        End If

        If chkMngHWUseProxy.Checked Then
            If txtMngHWProxyServer.Text.Trim.Length = 0 Then
                sbError.Append("The 'Use Proxy' checkbox is checked, but no proxy server is specified.")
                bToReturn = False
            End If

            ' An empty port is accepted; otherwise Convert.ToInt32 must produce a non-zero value.
            ' Text such as "abc", or a number too large for Int32, makes Convert throw, which is
            ' caught and leaves iPort at 0. So "abc", "0" and "99999999999" all report an invalid
            ' port.
            If txtMngHWProxyPort.Text.Trim.Length > 0 Then
                iPort = 0
                Try
                    iPort = Convert.ToInt32(txtMngHWProxyPort.Text.Trim)
                Catch ex2 As Exception
                End Try

                If iPort = 0 Then
                    sbError.Append("An invalid proxy port is specified.")
                    bToReturn = False
                End If
            End If
        End If

        ' FTP fields are checked only when an FTP server is given. The FTP proxy check reads the
        ' main proxy server box, since there is no separate FTP proxy server field.
        If txtMngHWFTPServer.Text.Trim.Length > 0 Then
            If chkMngHWFTPUseProxy.Checked And txtMngHWProxyServer.Text.Trim.Length = 0 Then
                sbError.Append("The 'Use Proxy' checkbox in the FTP section is checked, but no proxy server is specified.")
                bToReturn = False
            End If

            If txtMngHWFTPPort.Text.Trim.Length > 0 Then
                iPort = 0
                Try
                    iPort = Convert.ToInt32(txtMngHWFTPPort.Text.Trim)
                Catch ex2 As Exception
                End Try

                If iPort = 0 Then
                    sbError.Append("An invalid FTP port is specified.")
                    bToReturn = False
                End If
            End If
        End If

        If Not bToReturn Then
            MessageBox.Show(sbError.ToString)
        End If

        Return bToReturn
    End Function

    ''' <summary>
    ''' Returns True only when validation passes and SetEncryptedMsgPeerSettings writes the file; on
    ''' any failure bToReturn keeps its default of False. The file name is appended directly to
    ''' msConfigPath, so msConfigPath must end with a separator.
    ''' </summary>
    Private Function MngHWSaveChanges() As Boolean
        Dim bToReturn As Boolean
        Dim sWork As String = String.Empty
        Dim sErrDesc As String = String.Empty
        Dim sConfigFilePath As String
        Dim udtSecureSettings As MsgPeerSecureSettingsStruct

        If MngHWValidateForSave() Then
            Try
                sConfigFilePath = msConfigPath & "MsgPeerSecureSettings.config"
                udtSecureSettings = New MsgPeerSecureSettingsStruct

                udtSecureSettings.OrgCode = txtMngHWOrgCode.Text.Trim
                udtSecureSettings.MachineCode = txtMngHWMachineCode.Text.Trim
                udtSecureSettings.UserName = txtMngHWUName.Text.Trim
                udtSecureSettings.Password = txtMngHWPwd.Text.Trim
                udtSecureSettings.PIN = txtMngHWPIN.Text.Trim
                udtSecureSettings.UseProxy = chkMngHWUseProxy.Checked
                udtSecureSettings.ProxyServer = txtMngHWProxyServer.Text.Trim

                ' Parse errors are swallowed because validation has already rejected bad port
                ' text. An empty box leaves ProxyPort unassigned.
                If txtMngHWProxyPort.Text.Trim.Length > 0 Then
                    Try
                        udtSecureSettings.ProxyPort = Convert.ToInt32(txtMngHWProxyPort.Text.Trim)
                    Catch ex As Exception
                    End Try
                End If

                udtSecureSettings.ProxyUseSSL = chkMngHWProxySSL.Checked
                udtSecureSettings.ProxyUseDefaultCreds = chkMngHWProxyDefaultCreds.Checked
                udtSecureSettings.ProxyUName = txtMngHWProxyUser.Text.Trim
                udtSecureSettings.ProxyPwd = txtMngHWProxyPwd.Text.Trim
                udtSecureSettings.ProxyBypassLocal = chkMngHWProxyBypassLocal.Checked
                udtSecureSettings.ProxyRegex1 = txtMngHWProxyBypass1.Text.Trim
                udtSecureSettings.ProxyRegex2 = txtMngHWProxyBypass2.Text.Trim
                udtSecureSettings.FTPServer = txtMngHWFTPServer.Text.Trim

                If txtMngHWFTPPort.Text.Trim.Length > 0 Then
                    Try
                        udtSecureSettings.FTPPort = Convert.ToInt32(txtMngHWFTPPort.Text.Trim)
                    Catch ex As Exception
                    End Try
                End If

                udtSecureSettings.FTPUseSSL = chkMngHWFTPSSL.Checked
                udtSecureSettings.FTPUser = txtMngHWFTPUser.Text.Trim
                udtSecureSettings.FTPPwd = txtMngHWFTPPwd.Text.Trim
                udtSecureSettings.FTPUseProxy = chkMngHWFTPUseProxy.Checked
                udtSecureSettings.FTPUploadsDir = txtMngHWFTPUploadsDir.Text.Trim
                udtSecureSettings.FTPDownloadsDir = txtMngHWFTPDownloadsDir.Text.Trim

                ' Exit Try skips the success lines below, so the method returns False with the
                ' dirty flag still set.
                If Not LanviTra.FileCryptUtil.SetEncryptedMsgPeerSettings(sConfigFilePath, udtSecureSettings, sErrDesc) Then
                    MessageBox.Show("Error saving settings: " & sErrDesc)
                    Exit Try
                End If

                bToReturn = True
                mbMngHWTabChanged = False

            Catch ex As Exception
                MessageBox.Show("Error saving changes; " & sWork & "; " & ex.Message)
            End Try
        End If

        Return bToReturn
    End Function

    ''' <summary>
    ''' Posts the user name, password and exported public key to the server's verify page and
    ''' reports the outcome in message boxes. It runs only after MngHWValidateForSave passes.
    ''' </summary>
    Private Function MngHWVerifySettingsWithServer() As Boolean
        Dim bToReturn As Boolean
        Dim sWork As String = String.Empty

        If MngHWValidateForSave() Then
            Try
                Dim sErrDesc As String = String.Empty
                Dim udtMsgPeerSettings As MsgPeerSettingsStruct
                Dim bSendSuccess As Boolean
                Dim bNetworkFailure As Boolean

                udtMsgPeerSettings = New MsgPeerSettingsStruct

                sWork = "Reading config file"
                If Not GetMsgPeerConfigSettings(udtMsgPeerSettings, sErrDesc) Then
                    MessageBox.Show("Error reading config file " & sErrDesc)
                Else
                    Dim sResponseBody As String = String.Empty
                    Dim sURL As String = udtMsgPeerSettings.BaseURL
                    Dim sPublicEncryptionKeyStrForPHP As String = String.Empty
                    Dim wpProxy As New WebProxy
                    Dim iProxyPortNumber As Integer

                    If Not sURL.EndsWith("/") Then
                        sURL &= "/"
                    End If

                    ' Built like the browse link but ending in the configured VerifyPage. Example:
                    ' base "base/hw", codes "org1" and "m7" and page "v.php" give
                    ' "base/hw/org1/m7/v.php".
                    sURL &= txtMngHWOrgCode.Text.Trim & "/" & txtMngHWMachineCode.Text.Trim & "/" & _
                        udtMsgPeerSettings.VerifyPage

                    'export public encrypt key
                    sWork = "Exporting public encryption key"
                    ' The key string is produced before any proxy handling and sent in the post. A
                    ' failure is thrown to the outer Catch, which names this step through sWork.
                    If Not LanviTra.FileCryptUtil.ExportPublicKeyStrForPHP(sPublicEncryptionKeyStrForPHP, sErrDesc) Then
                        Throw New Exception(sErrDesc)
                    End If

                    If chkMngHWUseProxy.Checked Then
                        If txtMngHWProxyServer.Text.Trim.Length = 0 Then
                            MessageBox.Show("The 'Use Proxy' checkbox is checked, but no proxy server has been specified")
                            Return False
                        Else
                            ' An empty port leaves iProxyPortNumber at 0, which is passed on to
                            ' GetNetworkProxy as is. The Return False paths here leave before
                            ' anything is posted.
                            If txtMngHWProxyPort.Text.Trim.Length > 0 Then
                                Try
                                    iProxyPortNumber = Convert.ToInt32(txtMngHWProxyPort.Text.Trim)
                                Catch ex2 As Exception
                                End Try

                                If iProxyPortNumber = 0 Then
                                    MessageBox.Show("An invalid proxy server port has been specified")
                                    Return False
                                End If
                            End If

                            ' Builds the proxy used for the post from the tab's entries. When Use
                            ' Proxy is clear, wpProxy stays a default WebProxy and DoPost receives
                            ' False for the use-proxy flag.
                            If Not GetNetworkProxy(txtMngHWProxyServer.Text.Trim, iProxyPortNumber, _
                                chkMngHWProxySSL.Checked, chkMngHWProxyDefaultCreds.Checked, _
                                txtMngHWProxyUser.Text.Trim, txtMngHWProxyPwd.Text.Trim, _
                                chkMngHWProxyBypassLocal.Checked, txtMngHWProxyBypass1.Text.Trim, _
                                txtMngHWProxyBypass2.Text.Trim, wpProxy, sErrDesc) Then
                                MessageBox.Show("Unable to create proxy instance from the proxy entries provided: " & sErrDesc)
                                Return False
                            End If
                        End If
                    End If

                    'send the info as a post
                    bSendSuccess = DoPost(sURL, txtMngHWUName.Text.Trim, txtMngHWPwd.Text.Trim, 30000, _
                        sPublicEncryptionKeyStrForPHP, chkMngHWUseProxy.Checked, wpProxy, _
                        sResponseBody, bNetworkFailure, sErrDesc)

                    'if the return is 'true', the information was successfully verified at the server;
                    'otherwise it wasn't.
                    If bSendSuccess Then
                        ' The reply must be exactly "true" after trimming; the comparison is
                        ' case-sensitive, so "True" or any other body counts as not verified. When
                        ' the post itself fails, bNetworkFailure separates connectivity problems
                        ' from other errors described in sErrDesc.
                        If sResponseBody.Trim = "true" Then
                            MessageBox.Show("Your information has been successfully verified with the server.")
                        Else
                            MessageBox.Show("Your information could not be verified with the server.  Please check your entries and try again.")
                        End If
                    Else
                        If bNetworkFailure Then
                            MessageBox.Show("Network connectivity issue:  please check your internet connection.  If your connection is good, please try again later.")
                        Else
                            MessageBox.Show("Unable to verify your information with the server: " & sErrDesc)
                        End If
                    End If
                End If

                ' Reached after a config read error as well as after every outcome of the post.
                ' True therefore means only that no exception escaped, not that the details were
                ' verified.
                bToReturn = True

            Catch ex As Exception
                MessageBox.Show(sWork & "; " & ex.Message)
            End Try
        End If

        Return bToReturn
    End Function
#End Region

#Region "Internal Routines/Properties"
    ''' <summary>
    ''' Pass-through to msPubRtAddRoutineReturn with no validation; any value, including Nothing, is
    ''' stored as given.
    ''' </summary>
    Friend Property PubRtAddRoutineReturn() As String
        Get
            Return msPubRtAddRoutineReturn
        End Get
        Set(ByVal Value As String)
            msPubRtAddRoutineReturn = Value
        End Set
    End Property

    ''' <summary>
    ''' Pass-through to msPubRtAddArgReturn, with the same behaviour as PubRtAddRoutineReturn.
    ''' </summary>
    Friend Property PubRtAddArgReturn() As String
        Get
            Return msPubRtAddArgReturn
        End Get
        Set(ByVal Value As String)
            msPubRtAddArgReturn = Value
        End Set
    End Property
#End Region

End Class

' Runs the ticker window for vehicle parts requests. It reads page names from Vehicle.config and
' fetches the make, model, component and part catalog from the server the first time a new request
' is started. It posts the user's own parts requests, archives each one encrypted under
' outq/man_req and lists it in My Requests. Two background polling loops scan the request and chat
' directories, turn new files into list rows and hand them to the shared ticker context under
' SyncLock on moTickerContext. Grid changes from those threads go to the UI thread through the
' callback delegates and Invoke. Viewed and unviewed state is kept in step in three places: marker
' state on disk, the context's unviewed lists, and bold fonts and tab icons in the grids.
Imports System.ComponentModel
Imports System.IO
Imports System.Globalization
Imports System.Text
Imports System.Xml
Imports LanviTra
Imports LanviTra.FileCryptUtil
Public Class TickerGUIVehicle
    Inherits TickerBase

    ''' <summary>
    ''' Orders My Requests rows for List.Sort. When miColumn is the ReqTime column it sorts by
    ''' request time; otherwise it sorts by the text of column miColumn and uses request time to
    ''' break ties. Both times are parsed from the ReqTime subitem, so any code that fills that
    ''' column must keep the format written by SubmitDealerVehReq and LoadManRequestsFromFiles.
    ''' </summary>
    Private Class ManReqListViewItemComparer
        Implements IComparer(Of ListViewItem)


        ''' <summary>
        ''' Index into ManRequestColsEnum. If it is past the row's last subitem, the lookup throws
        ''' inside the swallowed Try, and the raw time text becomes that row's text key.
        ''' </summary>
        Private miColumn As Integer
        ''' <summary>
        ''' True reverses only the main comparison. The tie-break on equal text ignores it.
        ''' </summary>
        Private mbDescending As Boolean

        Sub New(ByVal iColumn As Integer, ByVal bDescending As Boolean)
            miColumn = iColumn
            mbDescending = bDescending
        End Sub

        Function Compare(ByVal x As System.Windows.Forms.ListViewItem, ByVal y As System.Windows.Forms.ListViewItem) As Integer Implements System.Collections.Generic.IComparer(Of System.Windows.Forms.ListViewItem).Compare
            Dim oDate1, oDate2 As DateTime
            ' This pattern, in the current culture, must match the "{0:M/d/yyyy h:mm:ss tt}"
            ' format used when rows are filled. Text that does not parse throws, and the
            ' exception is swallowed. The date then stays at DateTime.MinValue, and the text
            ' key keeps the raw time text.
            Dim oDateFormat As String = "M/d/yyyy h:mm:ss tt"
            ' Text keys start empty, so if a lookup throws before they are set, the two empty keys
            ' compare equal and the dates decide.
            Dim sSort1 As String = String.Empty
            Dim sSort2 As String = String.Empty

            Try
                sSort1 = x.SubItems(ManRequestColsEnum.ReqTime).Text
                If sSort1.Length = 0 Then
                    ' A row with no time text gets a fixed far-future date. It counts as later
                    ' than any parsed time, so it comes first under a descending sort and last
                    ' under an ascending one.
                    oDate1 = New DateTime(2099, 12, 31)
                Else
                    oDate1 = DateTime.ParseExact(sSort1, oDateFormat, CultureInfo.CurrentCulture)
                End If
                If miColumn = ManRequestColsEnum.ReqTime Then
                    ' When sorting by time, the text key is blanked so that both keys are equal
                    ' and only the dates below decide.
                    sSort1 = String.Empty
                Else
                    sSort1 = x.SubItems(miColumn).Text
                End If
            Catch ex As Exception

            End Try
            Try

                sSort2 = y.SubItems(ManRequestColsEnum.ReqTime).Text
                If sSort2.Length = 0 Then
                    oDate2 = New DateTime(2099, 12, 31)
                Else
                    oDate2 = DateTime.ParseExact(sSort2, oDateFormat, CultureInfo.CurrentCulture)
                End If
                If miColumn = ManRequestColsEnum.ReqTime Then
                    sSort2 = String.Empty
                Else
                    sSort2 = y.SubItems(miColumn).Text
                End If
            Catch ex As Exception

            End Try
            ' Example: x is earlier than y, so Date.Compare gives -1. With mbDescending True the
            ' result is 1, so y, the later row, sorts first.
            If miColumn = ManRequestColsEnum.ReqTime Then
                If mbDescending = True Then
                    Return -1 * Date.Compare(oDate1, oDate2)
                Else
                    Return Date.Compare(oDate1, oDate2)
                End If
            Else

                If sSort1.Equals(sSort2) = True Then
                    ' Equal text, such as two rows with the same Make, falls back to time with the
                    ' sign flipped. The later row comes first whatever the sort direction.
                    Return -1 * Date.Compare(oDate1, oDate2)
                End If
                If mbDescending = True Then
                    ' String.Compare with two arguments uses the current culture and is
                    ' case-sensitive.
                    Return -1 * String.Compare(sSort1, sSort2)
                Else
                    Return String.Compare(sSort1, sSort2)
                End If
            End If


        End Function

    End Class

    ''' <summary>
    ''' Delegate types used by the Set... and UpdateTabPageImage methods to run themselves again on
    ''' the UI thread when a polling thread calls them.
    ''' </summary>
    Public Delegate Sub SetManReqNotViewedCallback(ByVal sOrigReqID As String)
    Public Delegate Sub SetManReqViewedCallback(ByVal sOrigReqID As String)
    Public Delegate Sub SetManReqRespViewedCallback(ByVal sManReqRespID As String)
    Public Delegate Sub SetManReqRespNotViewedCallback(ByVal sManReqRespID As String)

    Public Delegate Sub UpdateTabPageImageCallback(ByVal iPageNum As TabPageEnum, ByVal iImageIndex As Integer)


    ''' <summary>
    ''' Path segment placed between the base URL and the dealer contact page when the constructor
    ''' builds msBaseContactInfoURL.
    ''' </summary>
    Const PARTCHATURLSUBDIR As String = "partchatter"
    ''' <summary>
    ''' Routine names read from request files. Each comparison upper-cases both sides, so letter
    ''' case in the files does not matter.
    ''' </summary>
    Const INTERNETSEARCHROUTINE As String = "RecordPartSearch"
    Const INITIATECHATROUTINE As String = "StartNetworkChat"

    ''' <summary>
    ''' Config file name and the element names LoadVehicleConfig reads from it. Only the first
    ''' element with each name is used.
    ''' </summary>
    Const VEHICLECONFIGFILE As String = "Vehicle.config"
    Const MANRESPPAGESETTING As String = "ManRespPage"
    Const DLRRESPPAGESETTING As String = "DlrRespPage"
    Const VEHDETAILSPAGESETTING As String = "VehDetailsPage"
    Const DLRREQPAGESETTING As String = "DlrReqPage"
    Const DLRCONTACTPAGESETTING As String = "DlrContactPage"
    ''' <summary>
    ''' XPaths into the &lt;resp&gt; envelope that the server returns through DoPost. retval is
    ''' compared to "true" ignoring case, reqid holds the new request's ID, errs holds the error
    ''' text, and resptxt holds the vehicle data as XML text.
    ''' </summary>
    Const VEHDETAILSRETVALXPATH As String = "//resp/retval"
    Const VEHDETAILSREQIDXPATH As String = "//resp/reqid"
    Const VEHDETAILSERRSVALXPATH As String = "//resp/errs"
    Const VEHDETAILSRESPTXTVALXPATH As String = "//resp/resptxt"
    ''' <summary>
    ''' Tag names inside the vehicle data. cmp and n elements are collected anywhere in the
    ''' document. m and p are read only as direct children of the per-make and per-component nodes
    ''' under the two prefixes below.
    ''' </summary>
    Const VEHCOMPXMLTAG As String = "cmp"
    Const VEHMAKEXMLTAG As String = "n"
    Const VEHMODELXMLTAG As String = "m"
    Const VEHPARTXMLTAG As String = "p"
    ''' <summary>
    ''' Each prefix is joined to a make or component name with its spaces removed; for example
    ''' "Alpha Beta" becomes //vd/makemodels/AlphaBeta.
    ''' </summary>
    Const VEHMAKEMODELXPATHPREFIX As String = "//vd/makemodels/"
    Const VEHCOMPPARTXPATHPREFIX As String = "//vd/cmpparts/"

    ''' <summary>
    ''' Page names read from Vehicle.config. Each is appended after the org and machine codes, or
    ''' after partchatter for the contact page, to form a request URL. A name stays Nothing if
    ''' config loading stops before it.
    ''' </summary>
    Private msManualRespPageURL As String
    Private msDealerRespPageURL As String
    Private msVehDetailsPageURL As String
    Private msDealerReqPageURL As String
    Private msDealerContactPageURL As String

    ''' <summary>
    ''' Vehicle catalog, filled once by PopulateVehicleDetails and given to each DealerReqDialog.
    ''' moModelsHT maps a make to its List(Of String) of models, and moPartsHT maps a component to
    ''' its parts.
    ''' </summary>
    Private moCompList As List(Of String)
    Private moMakesList As List(Of String)
    Private moModelsHT As Hashtable
    Private moPartsHT As Hashtable


    ''' <summary>
    ''' Sort used when LoadManRequestsFromFiles builds the My Requests rows. The constructor sets it
    ''' to request time, newest first, which matches AddDealerReqToGrid inserting new requests at
    ''' position 0.
    ''' </summary>
    Private miManReqSortColumn As Integer
    Private mbManReqSortDescending As Boolean

    ''' <summary>
    ''' Declared WithEvents so that their FormClosed handlers can dispose each dialog after it
    ''' closes.
    ''' </summary>
    Private WithEvents moDealerReqDialog As DealerReqDialog
    Private WithEvents moDealerContactDialog As DealerContactDialog

    ''' <summary>
    ''' Column layout of the StartNetworkChat rows built by PollForNewRequests and shown in the My
    ''' Requests responses grid. Inarg1 holds the user's own request ID and Inarg2 holds the
    ''' dealer's reply text.
    ''' </summary>
    Friend Enum ManRequestResponsesColsEnum
        ReqID
        ConversationID
        FileName
        ReqTime
        Privacy
        User
        Source
        Routine
        Inarg1
        Inarg2
    End Enum

    ''' <summary>
    ''' Column layout of the nine-column My Requests rows. Make through Comments follow the InArg
    ''' order written by SubmitDealerVehReq and read back by LoadManRequestsFromFiles, and
    ''' LaunchOrFocusChatDialog reads those six columns as one run.
    ''' </summary>
    Private Enum ManRequestColsEnum
        ReqID
        ConversationID
        ReqTime
        Make
        Model
        Year
        Comp
        Part
        Comments
    End Enum

    ''' <summary>
    ''' Tab indexes used with UpdateTabPageImage. Image index 1 marks a tab that has unviewed items,
    ''' and 0 clears the mark.
    ''' </summary>
    Public Enum TabPageEnum
        Requests = 0
        MyRequests = 1
        Chats = 2
    End Enum


    ''' <summary>
    ''' Sets up the grids, reads the config, builds the contact URL and fills My Requests from the
    ''' archive before the form is shown. LoadVehicleConfig must run before the URL step, because
    ''' that step appends msDealerContactPageURL.
    ''' </summary>
    Public Sub New()

        Dim sErrs As String = String.Empty

        InitializeComponent()  '<--standard to all VS-created Form classes

        ' All three tabs start on image 0, the icon for no new items.
        Me.tcTickerTabs.ImageList = moTabImageList
        Me.tcTickerTabs.TabPages(0).ImageIndex = 0
        Me.tcTickerTabs.TabPages(1).ImageIndex = 0
        Me.tcTickerTabs.TabPages(2).ImageIndex = 0

        ' The send button stays hidden until the user selects a request that has no stored manual
        ' response.
        Me.btnSendManualResp.Visible = False

        Me.lvRequests.View = View.Details
        Me.lvRequests.SmallImageList = moRequestImageList
        Me.lvMyRequests.View = View.Details
        Me.lvMyRequestResponses.View = View.Details

        Me.lvConversations.View = View.Details

        LoadVehicleConfig()

        moCompList = New List(Of String)
        moMakesList = New List(Of String)
        moModelsHT = New Hashtable
        moPartsHT = New Hashtable

        ' Example: a BaseURL of "base" becomes "base/partchatter/" followed by the DlrContactPage
        ' value. A trailing slash that is already present is not doubled.
        msBaseContactInfoURL = moMsgPeerSettings.BaseURL
        If msBaseContactInfoURL.EndsWith("/") = False Then
            msBaseContactInfoURL = msBaseContactInfoURL & "/"
        End If
        msBaseContactInfoURL = msBaseContactInfoURL & PARTCHATURLSUBDIR & "/"
        msBaseContactInfoURL = msBaseContactInfoURL & msDealerContactPageURL


        ' The sort fields must be set before loading, because LoadManRequestsFromFiles sorts with
        ' them.
        miManReqSortColumn = ManRequestColsEnum.ReqTime
        mbManReqSortDescending = True
        Dim oManReqList As New List(Of ListViewItem)
        ' On failure the list comes back empty (the method resets it first), so My Requests simply
        ' starts blank.
        LoadManRequestsFromFiles(oManReqList, sErrs)
        Me.lvMyRequests.BeginUpdate()
        Me.lvMyRequests.Items.AddRange(oManReqList.ToArray)
        Me.lvMyRequests.EndUpdate()
        ' Together with mbInitialChatPollDone, this flag lets PollForNewRequests set
        ' mbAllListsLoaded.
        mbManRequestsLoaded = True

    End Sub

    ''' <summary>
    ''' Reads the five page names from Config/Vehicle.config under msRootDataDirectory, which must
    ''' end with a directory separator. A missing element stops reading at that point, leaves the
    ''' later names Nothing and shows a message naming the step. The constructor still continues.
    ''' </summary>
    Private Sub LoadVehicleConfig()

        Dim sStep As String = String.Empty
        Dim sBaseURL As String
        Dim oXMLNodeList As XmlNodeList
        Dim oXMLDoc As XmlDocument

        Try

            sBaseURL = Me.msRootDataDirectory & "Config" & System.IO.Path.DirectorySeparatorChar & VEHICLECONFIGFILE


            oXMLDoc = New XmlDocument
            oXMLDoc.PreserveWhitespace = False


            sStep = "Loading XML from Vehicle.config"
            ' Load throws for a missing or malformed file, and the message then names this step.
            oXMLDoc.Load(sBaseURL)

            sStep = "Finding ManRespPage node in XML doc"
            oXMLNodeList = oXMLDoc.GetElementsByTagName(MANRESPPAGESETTING)
            If oXMLNodeList.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            ' Only the first element with this name counts. InnerText takes all text nested inside
            ' it.
            msManualRespPageURL = oXMLNodeList(0).InnerText

            sStep = "Finding DlrRespPage node in XML doc"
            oXMLNodeList = oXMLDoc.GetElementsByTagName(DLRRESPPAGESETTING)
            If oXMLNodeList.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            msDealerRespPageURL = oXMLNodeList(0).InnerText

            sStep = "Finding VehDetailsPage node in XML doc"
            oXMLNodeList = oXMLDoc.GetElementsByTagName(VEHDETAILSPAGESETTING)
            If oXMLNodeList.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            msVehDetailsPageURL = oXMLNodeList(0).InnerText

            sStep = "Finding DlrReqPage node in XML doc"
            oXMLNodeList = oXMLDoc.GetElementsByTagName(DLRREQPAGESETTING)
            If oXMLNodeList.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            msDealerReqPageURL = oXMLNodeList(0).InnerText

            sStep = "Finding DlrContactPage node in XML doc"
            oXMLNodeList = oXMLDoc.GetElementsByTagName(DLRCONTACTPAGESETTING)
            If oXMLNodeList.Count = 0 Then
                Throw New Exception("XML doc not in the expected format")
            End If
            msDealerContactPageURL = oXMLNodeList(0).InnerText


        Catch ex As Exception
            ' Shown during construction. The form still opens with whatever settings were read so
            ' far.
            MessageBox.Show("Unable to load configuration settings: " & sStep & "; " & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Fetches the vehicle catalog from the VehDetailsPage and appends it to the four catalog
    ''' fields. Returns True only when the server's retval is true and every list and table is
    ''' built; otherwise sErrors holds the reason. Lists are appended to and never cleared, and the
    ''' only caller runs it only while moCompList is empty.
    ''' </summary>
    Private Function PopulateVehicleDetails(ByRef sErrors As String) As Boolean

        Dim bRetVal As Boolean
        Dim bAPIRetVal As Boolean
        Dim bAPISuccess As Boolean
        Dim sDetailsURL, sAPIErrs, sResp As String
        Dim bSuccess As Boolean

        Dim sMakeXPath As String
        Dim sCompXPath As String
        Dim sVehicleDetails As String
        Dim oVehDetailsElemsList As System.Xml.XmlNodeList
        Dim oVehDetailsDoc, oVehAPIDoc As System.Xml.XmlDocument
        Dim sCurrMake As String
        Dim sCurrComp As String
        Dim oModelsList As List(Of String)
        Dim oPartsList As List(Of String)
        Dim oXMLNode2 As XmlNode
        Dim oXMLNode As XmlNode
        Dim iRespTimeout As Integer

        Try

            sAPIErrs = String.Empty
            sDetailsURL = String.Empty
            sResp = String.Empty

            ' A configured timeout of 0 falls back to 60000, which is passed to DoPost as the
            ' response timeout.
            iRespTimeout = Convert.ToInt32(Me.moMsgPeerSettings.RespPushTimeout)
            If iRespTimeout = 0 Then
                iRespTimeout = 60000
            End If

            sCurrMake = String.Empty
            sMakeXPath = String.Empty
            sCurrComp = String.Empty
            sCompXPath = String.Empty
            oModelsList = New List(Of String)
            oPartsList = New List(Of String)
            sVehicleDetails = String.Empty


            oVehDetailsDoc = New XmlDocument
            ' With XmlResolver set to Nothing, loading never fetches external DTDs or entities.
            oVehDetailsDoc.XmlResolver = Nothing

            sDetailsURL = moMsgPeerSettings.BaseURL
            If sDetailsURL.EndsWith("/") = False Then
                sDetailsURL = sDetailsURL & "/"
            End If
            ' URL shape: base, org code, machine code and page name, separated by slashes. The
            ' POST body for this call is empty.
            sDetailsURL = sDetailsURL & moMsgPeerSecureSettings.OrgCode & "/" & moMsgPeerSecureSettings.MachineCode & "/" & Me.msVehDetailsPageURL

            bSuccess = LanviTra.Common.DoPost(sDetailsURL, moMsgPeerSecureSettings.UserName, moMsgPeerSecureSettings.Password, _
                                              iRespTimeout, _
                                              String.Empty, moMsgPeerSecureSettings.UseProxy, moProxy, sResp, bAPISuccess, sAPIErrs)

            If bSuccess = True Then

                oVehAPIDoc = New XmlDocument
                oVehAPIDoc.XmlResolver = Nothing

                'Parse API return value and error message(s)
                Try
                    ' A parse failure or a missing node is swallowed here. bAPIRetVal then stays
                    ' False and the branch below reports sAPIErrs.
                    oVehAPIDoc.LoadXml(sResp.Trim)
                    If oVehAPIDoc.SelectSingleNode(VEHDETAILSRETVALXPATH).InnerText.ToLower = "true" Then
                        bAPIRetVal = True
                    Else
                        sAPIErrs = oVehAPIDoc.SelectSingleNode(VEHDETAILSERRSVALXPATH).InnerText
                    End If
                Catch ex As Exception

                End Try


                If bAPIRetVal = True Then

                    ' resptxt carries the catalog as escaped XML text, so it is parsed again as
                    ' its own document.
                    sVehicleDetails = oVehAPIDoc.SelectSingleNode(VEHDETAILSRESPTXTVALXPATH).InnerText

                    oVehDetailsDoc.LoadXml(sVehicleDetails)

                    'Add the complete list of components
                    oVehDetailsElemsList = oVehDetailsDoc.GetElementsByTagName(VEHCOMPXMLTAG)
                    ' GetElementsByTagName finds cmp elements at any depth, in document order, and
                    ' keeps duplicates.
                    For Each oXMLNode In oVehDetailsElemsList
                        Me.moCompList.Add(oXMLNode.InnerText)
                    Next

                    'Add the complete list of makes
                    oVehDetailsElemsList = oVehDetailsDoc.GetElementsByTagName(VEHMAKEXMLTAG)
                    For Each oXMLNode In oVehDetailsElemsList
                        Me.moMakesList.Add(oXMLNode.InnerText)
                    Next

                    'Add the lists of models
                    For Each sCurrMake In Me.moMakesList

                        ' A fresh list is made for each make. Only makes that have a node under
                        ' makemodels get an entry, so moModelsHT may lack keys that appear in
                        ' moMakesList.
                        oModelsList = New List(Of String)
                        'Need to replace any spaces in the make string, since they all get removed in the XML
                        '   doc
                        sMakeXPath = sCurrMake.Replace(" ", "")
                        If oVehDetailsDoc.SelectSingleNode(VEHMAKEMODELXPATHPREFIX & sMakeXPath) IsNot Nothing Then
                            oXMLNode = oVehDetailsDoc.SelectSingleNode(VEHMAKEMODELXPATHPREFIX & sMakeXPath)
                            If oXMLNode.ChildNodes IsNot Nothing Then
                                For Each oXMLNode2 In oXMLNode.ChildNodes

                                    If oXMLNode2.NodeType = XmlNodeType.Element Then
                                        ' Only element children named m, in any letter case, are
                                        ' counted. Text and comment nodes are skipped.
                                        If oXMLNode2.Name.ToLower.Equals(VEHMODELXMLTAG.ToLower) Then
                                            oModelsList.Add(oXMLNode2.InnerText)
                                        End If
                                    End If
                                Next
                                ' If a make appears twice, Hashtable.Add throws. The outer Catch
                                ' then returns False with sErrors set and keeps the lists built so
                                ' far. Because moCompList is no longer empty, btnNewRequest_Click
                                ' then skips fetching.
                                Me.moModelsHT.Add(sCurrMake, oModelsList)
                            End If
                        End If


                    Next

                    'Add the lists of parts
                    For Each sCurrComp In Me.moCompList

                        oPartsList = New List(Of String)
                        'Need to replace any spaces in the component string, since they all get removed in the XML
                        '   doc
                        sCompXPath = sCurrComp.Replace(" ", "")
                        If oVehDetailsDoc.SelectSingleNode(VEHCOMPPARTXPATHPREFIX & sCompXPath) IsNot Nothing Then
                            oXMLNode = oVehDetailsDoc.SelectSingleNode(VEHCOMPPARTXPATHPREFIX & sCompXPath)
                            If oXMLNode.ChildNodes IsNot Nothing Then
                                For Each oXMLNode2 In oXMLNode.ChildNodes
                                    If oXMLNode2.NodeType = XmlNodeType.Element Then
                                        If oXMLNode2.Name.ToLower.Equals(VEHPARTXMLTAG.ToLower) Then
                                            oPartsList.Add(oXMLNode2.InnerText)
                                        End If
                                    End If
                                Next
                                ' Same rule for components: a duplicate component name makes Add
                                ' throw.
                                Me.moPartsHT.Add(sCurrComp, oPartsList)
                            End If
                        End If


                    Next

                    bRetVal = True

                Else

                    sErrors = "Error retrieving vehicle data: " & sAPIErrs
                    ' Exit Try jumps to the Return with bRetVal still False.
                    Exit Try

                End If

            Else

                ' DoPost itself failed, and sAPIErrs holds whatever DoPost reported.
                sErrors = "Unable to retrieve vehicle data: " & sAPIErrs

            End If

        Catch ex As Exception

            sErrors = ex.Message

        End Try

        Return bRetVal

    End Function

    ''' <summary>
    ''' Posts a new parts request to the DlrReqPage. It then archives the request encrypted as
    ''' outq/man_req/&lt;reqid&gt;.xml, adds its row at the top of My Requests and registers the ID
    ''' with the ticker context. Returns True whenever the server accepted the request, even if the
    ''' archive file already existed and nothing more was done. On failure, sErrors holds the step
    ''' and the message.
    ''' </summary>
    Friend Function SubmitDealerVehReq( _
                            ByVal sMake As String, _
                            ByVal sModel As String, _
                            ByVal iYear As Integer, _
                            ByVal sComp As String, _
                            ByVal sPart As String, _
                            ByVal sComments As String, _
                            ByRef sErrors As String _
                            ) As Boolean

        Dim bRetVal As Boolean
        Dim bAPISuccess As Boolean
        Dim bAPIRetVal As Boolean
        Dim oAESIV() As Byte
        Dim oAESKey() As Byte
        Dim sStep As String = String.Empty
        Dim bSuccess As Boolean
        Dim iRespTimeout As Integer
        Dim sngRand As Single
        Dim oArchiveXMLDoc, oArchiveOuterXMLDoc As XmlDocument
        Dim oInArgList As List(Of String)
        Dim oFileInfo As IO.FileInfo
        Dim oXMLNode As XmlNode
        Dim oLVI As ListViewItem
        Dim oReqXMLDoc As XmlDocument
        Dim sCurrArg As String
        Dim sArchiveFile As String
        Dim sEncryptedIV As String
        Dim sEncryptedAESKey As String
        Dim sEncryptedMsg As String
        Dim sErrs As String
        Dim sConvID As String
        Dim sReqID As String
        Dim sResp As String
        Dim sRand As String
        Dim sSessionPwd As String
        Dim sURL As String
        Dim oRespXMLDoc As XmlDocument

        Try

            sStep = "Preparing encryption keys"
            sErrors = String.Empty
            sErrs = String.Empty
            sURL = String.Empty
            sResp = String.Empty

            ' Same 60000 fallback as in PopulateVehicleDetails.
            iRespTimeout = Convert.ToInt32(Me.moMsgPeerSettings.RespPushTimeout)
            If iRespTimeout = 0 Then
                iRespTimeout = 60000
            End If

            sRand = String.Empty
            sReqID = String.Empty
            sConvID = String.Empty
            oReqXMLDoc = New XmlDocument
            oArchiveXMLDoc = New XmlDocument
            oArchiveOuterXMLDoc = New XmlDocument
            sSessionPwd = String.Empty
            sEncryptedMsg = String.Empty
            sEncryptedAESKey = String.Empty
            sEncryptedIV = String.Empty
            oInArgList = New List(Of String)
            sCurrArg = String.Empty
            sArchiveFile = String.Empty

            ' Produces the session password sent to the server, a new AES key and IV, and the
            ' encrypted string forms of the key and IV that go into the archive envelope.
            If Utils.GenerateSessionPassword(sSessionPwd, oAESKey, oAESIV, sEncryptedAESKey, sEncryptedIV, sErrs) = False Then
                Throw New Exception(sErrs)
            End If

            ' Rnd with a positive argument returns the next value in [0,1), and its digits form a
            ' short suffix. Example: 0.7055475 becomes "07055475" and is cut to "0705", so the
            ' conversation ID is the millisecond string, then "_0705", then a trailing c.
            sngRand = Rnd(9999)
            sRand = Convert.ToString(sngRand)
            sRand = sRand.Replace(".", "")
            If sRand.Length > 4 Then
                sRand = sRand.Substring(0, 4)
            End If
            sConvID = Utils.GetMillsStr() & "_" & sRand & "c"

            sURL = moMsgPeerSettings.BaseURL
            If sURL.EndsWith("/") = False Then
                sURL = sURL & "/"
            End If
            sURL = sURL & moMsgPeerSecureSettings.OrgCode & "/" & moMsgPeerSecureSettings.MachineCode & "/" & Me.msDealerReqPageURL

            sStep = "Preparing message"
            ' The outgoing request carries the session password and the conversation ID. The
            ' archive copy built later leaves out the password.
            oReqXMLDoc.LoadXml("<req><spwd /><convid /><InArgs /></req>")
            oReqXMLDoc.SelectSingleNode("//req/spwd").InnerText = sSessionPwd
            oReqXMLDoc.SelectSingleNode("//req/convid").InnerText = sConvID

            ' This InArg order is the contract with LoadManRequestsFromFiles: make, model, year,
            ' component, part, comments, then a blank seventh argument.
            oInArgList.Add(sMake)
            oInArgList.Add(sModel)
            oInArgList.Add(Convert.ToString(iYear))
            oInArgList.Add(sComp)
            oInArgList.Add(sPart)
            oInArgList.Add(sComments)
            oInArgList.Add(String.Empty)

            For Each sCurrArg In oInArgList
                oXMLNode = oReqXMLDoc.CreateElement("InArg")
                oXMLNode.InnerText = sCurrArg
                oReqXMLDoc.SelectSingleNode("//req/InArgs").AppendChild(oXMLNode)
            Next

            sStep = "Submitting request to server"
            bSuccess = LanviTra.Common.DoPost(sURL, moMsgPeerSecureSettings.UserName, moMsgPeerSecureSettings.Password, _
                                              iRespTimeout, _
                                              oReqXMLDoc.OuterXml, moMsgPeerSecureSettings.UseProxy, moProxy, sResp, bAPISuccess, sErrs)

            If bSuccess = True Then

                oRespXMLDoc = New XmlDocument
                oRespXMLDoc.XmlResolver = Nothing

                'Parse API return value and error message(s)
                Try
                    oRespXMLDoc.LoadXml(sResp.Trim)
                    If oRespXMLDoc.SelectSingleNode(VEHDETAILSRETVALXPATH).InnerText.ToLower = "true" Then
                        ' reqid, the request ID assigned by the server, is read only when retval
                        ' is true. It becomes the archive file name and the ReqID column.
                        sReqID = oRespXMLDoc.SelectSingleNode(VEHDETAILSREQIDXPATH).InnerText
                        bAPIRetVal = True
                    Else
                        sErrs = oRespXMLDoc.SelectSingleNode(VEHDETAILSERRSVALXPATH).InnerText
                    End If
                Catch ex As Exception

                End Try

                If bAPIRetVal = True Then

                    sArchiveFile = Me.msRootDataDirectory & "outq" & System.IO.Path.DirectorySeparatorChar & "man_req" & System.IO.Path.DirectorySeparatorChar & sReqID & ".xml"

                    ' An existing archive for this ID means the request is already recorded, so no
                    ' file, row or context entry is added again.
                    If File.Exists(sArchiveFile) = False Then

                        sStep = "Preparing archive file for request"
                        oArchiveXMLDoc.LoadXml("<req><convid /><InArgs /></req>")
                        oArchiveXMLDoc.SelectSingleNode("//req/convid").InnerText = sConvID

                        For Each sCurrArg In oInArgList
                            oXMLNode = oArchiveXMLDoc.CreateElement("InArg")
                            oXMLNode.InnerText = sCurrArg
                            oArchiveXMLDoc.SelectSingleNode("//req/InArgs").AppendChild(oXMLNode)
                        Next

                        ' The inner request XML is AES-encrypted with the session key. The
                        ' envelope stores the key and IV in encrypted form, which
                        ' LoadManRequestsFromFiles recovers with RSA decryption.
                        If FileCryptUtil.AESEncryptString(oArchiveXMLDoc.OuterXml, oAESKey, oAESIV, sEncryptedMsg, sErrs) = False Then
                            Throw New Exception(sErrs)
                        End If

                        oArchiveOuterXMLDoc.LoadXml("<msg><aeskey /><aesiv /><encryptstr /></msg>")
                        oArchiveOuterXMLDoc.SelectSingleNode("//msg/aeskey").InnerText = sEncryptedAESKey
                        oArchiveOuterXMLDoc.SelectSingleNode("//msg/aesiv").InnerText = sEncryptedIV
                        oArchiveOuterXMLDoc.SelectSingleNode("//msg/encryptstr").InnerText = sEncryptedMsg
                        oArchiveOuterXMLDoc.Save(sArchiveFile)

                        sStep = "Updating display with new request"
                        oFileInfo = New IO.FileInfo(sArchiveFile)
                        ' Nine blank subitems, one per ManRequestColsEnum column, so the indexed
                        ' assignments below have slots to fill.
                        oLVI = New ListViewItem(New String() {"", "", "", "", "", "", "", "", ""})
                        oLVI.SubItems(ManRequestColsEnum.ReqID).Text = sReqID
                        oLVI.SubItems(ManRequestColsEnum.ConversationID).Text = sConvID
                        ' The time comes from the archive file's creation time, in the format
                        ' LoadManRequestsFromFiles also writes, so the comparer can parse rows
                        ' from both sources.
                        oLVI.SubItems(ManRequestColsEnum.ReqTime).Text = String.Format("{0:M/d/yyyy h:mm:ss tt}", oFileInfo.CreationTime)
                        oLVI.SubItems(ManRequestColsEnum.Make).Text = sMake
                        oLVI.SubItems(ManRequestColsEnum.Model).Text = sModel
                        oLVI.SubItems(ManRequestColsEnum.Year).Text = Convert.ToString(iYear)
                        oLVI.SubItems(ManRequestColsEnum.Comp).Text = sComp
                        oLVI.SubItems(ManRequestColsEnum.Part).Text = sPart
                        oLVI.SubItems(ManRequestColsEnum.Comments).Text = sComments

                        ' Position 0 puts the newest request first, matching the default
                        ' newest-first sort.
                        AddDealerReqToGrid(oLVI, 0)

                        SyncLock (Me.moTickerContext)
                            Try
                                ' Registers the request with an empty second value. A failure
                                ' inside the lock is swallowed and the grid row stays.
                                Me.moTickerContext.AddToManReqRespCollection(sReqID, String.Empty)
                            Catch ex As Exception

                            End Try
                        End SyncLock

                    End If

                    bRetVal = True

                Else

                    sErrors = "Server error encountered during submission of request.  Please contact technical support."

                End If

            Else

                sErrors = "Unable to submit request to server"

            End If

        Catch ex As Exception
            sErrors = sStep & "; " & ex.Message
        End Try

        Return bRetVal

    End Function

    ''' <summary>
    ''' Rebuilds the My Requests rows from every archive file in outq/man_req. The file name without
    ''' its extension is the request ID, the file creation time is the request time, and the
    ''' decrypted inner XML gives the conversation ID and the six request fields. A file that cannot
    ''' be read or decrypted is skipped silently. Returns False with sErrors set only when the
    ''' directory cannot be listed, and oLVIList is then empty.
    ''' </summary>
    Friend Function LoadManRequestsFromFiles(ByRef oLVIList As List(Of ListViewItem), ByRef sErrors As String) As Boolean

        Dim bRetVal As Boolean
        Dim sStep As String = String.Empty
        Dim iRetVal As Integer
        Dim iPos As Integer
        Dim sAESKey As Byte()
        Dim sIV As Byte()
        Dim oXMLDoc As XmlDocument
        Dim oXMLDoc2 As XmlDocument
        Dim oFileInfo As IO.FileInfo
        Dim oLVI As ListViewItem
        Dim oXMLNode As XmlNode
        Dim oXMLNodeList As XmlNodeList
        Dim sReqDir As String
        Dim sFileNames() As String
        Dim sCurrFile As String
        Dim sCryptErrs As String
        Dim sReqID As String
        Dim sAESKeyEncrypt As String
        Dim sAESIVEncrypt As String
        Dim sEncryptedStr As String
        Dim sDecryptedMsg As String
        Dim sConvID As String
        Dim sMake As String
        Dim sYear As String
        Dim sModel As String
        Dim sPart As String
        Dim sComp As String
        Dim sComments As String
        Try

            sReqID = String.Empty
            sCurrFile = String.Empty
            sCryptErrs = String.Empty
            sAESKeyEncrypt = String.Empty
            sAESIVEncrypt = String.Empty
            sEncryptedStr = String.Empty
            sDecryptedMsg = String.Empty
            sConvID = String.Empty
            sMake = String.Empty
            sYear = String.Empty
            sModel = String.Empty
            sPart = String.Empty
            sComp = String.Empty
            sComments = String.Empty

            oXMLDoc = New XmlDocument

            oXMLDoc2 = New XmlDocument

            ' The list is reset first, so the caller always gets a list, empty if an early step
            ' fails.
            oLVIList = New List(Of ListViewItem)

            sStep = "Getting set of files from archive directory"
            sReqDir = Me.msRootDataDirectory & "outq" & System.IO.Path.DirectorySeparatorChar & "man_req"
            sFileNames = IO.Directory.GetFiles(sReqDir)
            For Each sCurrFile In sFileNames
                sReqID = String.Empty
                sConvID = String.Empty
                sMake = String.Empty
                sYear = String.Empty
                sModel = String.Empty
                sPart = String.Empty
                sComp = String.Empty
                sComments = String.Empty
                Try
                    sStep = "Loading and decrypting outer document"
                    oLVI = New ListViewItem(New String() {"", "", "", "", "", "", "", "", ""})
                    oFileInfo = New IO.FileInfo(sCurrFile)
                    iPos = sCurrFile.LastIndexOf(System.IO.Path.DirectorySeparatorChar)
                    iPos = iPos + 1
                    ' Example: a path ending in man_req, a separator and 12345.xml gives request
                    ' ID 12345. A name without a dot keeps its full text.
                    sReqID = sCurrFile.Substring(iPos, sCurrFile.Length - iPos)
                    iPos = sReqID.LastIndexOf(".")
                    If iPos > -1 Then
                        sReqID = sReqID.Substring(0, iPos)
                    End If
                    oXMLDoc2 = New XmlDocument
                    oXMLDoc2.Load(sCurrFile)
                    sEncryptedStr = oXMLDoc2.SelectSingleNode("//msg/encryptstr").InnerText
                    sAESKeyEncrypt = oXMLDoc2.SelectSingleNode("//msg/aeskey").InnerText
                    sAESIVEncrypt = oXMLDoc2.SelectSingleNode("//msg/aesiv").InnerText

                    ' The key and IV are stored RSA-encrypted. Both must decrypt before the AES
                    ' payload can be decrypted.
                    If FileCryptUtil.RSADecryptStrToBytes(sAESKeyEncrypt, sAESKey, sCryptErrs) = False Then
                        Throw New Exception(sCryptErrs)
                    End If

                    If FileCryptUtil.RSADecryptStrToBytes(sAESIVEncrypt, sIV, sCryptErrs) = False Then
                        Throw New Exception(sCryptErrs)
                    End If

                    If FileCryptUtil.AESDecryptStr(sEncryptedStr, sAESKey, sIV, sDecryptedMsg, sCryptErrs) = False Then
                        Throw New Exception(sCryptErrs)
                    End If

                    sStep = "Loading and parsing inner document"

                    oXMLDoc = New XmlDocument
                    oXMLDoc.LoadXml(sDecryptedMsg)
                    sConvID = oXMLDoc.SelectSingleNode("//req/convid").InnerText
                    oXMLNodeList = oXMLDoc.GetElementsByTagName("InArg")

                    iRetVal = 0
                    ' InArgs are mapped by position: 0 make, 1 model, 2 year, 3 component, 4 part,
                    ' 5 comments. Extra arguments are ignored, and missing ones leave their fields
                    ' blank.
                    For Each oXMLNode In oXMLNodeList
                        If iRetVal = 0 Then
                            sMake = oXMLNode.InnerText
                        ElseIf iRetVal = 1 Then
                            sModel = oXMLNode.InnerText
                        ElseIf iRetVal = 2 Then
                            sYear = oXMLNode.InnerText
                        ElseIf iRetVal = 3 Then
                            sComp = oXMLNode.InnerText
                        ElseIf iRetVal = 4 Then
                            sPart = oXMLNode.InnerText
                        ElseIf iRetVal = 5 Then
                            sComments = oXMLNode.InnerText
                        End If
                        iRetVal = iRetVal + 1
                    Next

                    oLVI.SubItems(ManRequestColsEnum.ReqID).Text = sReqID
                    oLVI.SubItems(ManRequestColsEnum.ConversationID).Text = sConvID
                    oLVI.SubItems(ManRequestColsEnum.ReqTime).Text = String.Format("{0:M/d/yyyy h:mm:ss tt}", oFileInfo.CreationTime)
                    oLVI.SubItems(ManRequestColsEnum.Make).Text = sMake
                    oLVI.SubItems(ManRequestColsEnum.Model).Text = sModel
                    oLVI.SubItems(ManRequestColsEnum.Year).Text = sYear
                    oLVI.SubItems(ManRequestColsEnum.Comp).Text = sComp
                    oLVI.SubItems(ManRequestColsEnum.Part).Text = sPart
                    oLVI.SubItems(ManRequestColsEnum.Comments).Text = sComments

                    oLVIList.Add(oLVI)
                    ' Sorting after every add keeps the list ordered by miManReqSortColumn. The
                    ' final order is the order the grid shows.
                    oLVIList.Sort(New ManReqListViewItemComparer(Me.miManReqSortColumn, Me.mbManReqSortDescending))


                Catch ex As Exception

                End Try

            Next

            bRetVal = True

        Catch ex As Exception
            sErrors = sStep & "; " & ex.Message

        End Try


        Return bRetVal

    End Function

    ''' <summary>
    ''' Inserts a new My Requests row at iNewPosition, clears the selection of the first selected
    ''' row and scrolls the new row into view. There is no InvokeRequired check, so callers must be
    ''' on the UI thread. Errors are swallowed.
    ''' </summary>
    Private Sub AddDealerReqToGrid( _
                             ByVal oLVI As System.Windows.Forms.ListViewItem, ByVal iNewPosition As Integer)

        Try

            'Insert the item
            Me.lvMyRequests.Items.Insert(iNewPosition, oLVI)

            ' Deselecting raises lvMyRequests_SelectedIndexChanged, which clears the responses
            ' grid and reply text.
            If Me.lvMyRequests.SelectedIndices.Count > 0 Then
                Me.lvMyRequests.Items(Me.lvMyRequests.SelectedIndices(0)).Selected = False
            End If
            Me.lvMyRequests.Items(iNewPosition).Selected = False
            Me.lvMyRequests.EnsureVisible(iNewPosition)

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Sets a tab's icon, moving the call to the UI thread when a polling thread makes it. The
    ''' index is checked before and again after the move, so nothing is set when the icon already
    ''' matches.
    ''' </summary>
    Private Sub UpdateTabPageImage(ByVal iPageNum As TabPageEnum, ByVal iImageIndex As Integer)

        Dim oCallBack As UpdateTabPageImageCallback

        Try

            If Me.tcTickerTabs.TabPages(iPageNum).ImageIndex <> iImageIndex Then
                If Me.tcTickerTabs.InvokeRequired = True Then
                    oCallBack = _
                        New UpdateTabPageImageCallback(AddressOf Me.UpdateTabPageImage)
                    ' Invoke blocks the polling thread until the UI thread has run this same
                    ' method with the same arguments.
                    Me.Invoke(oCallBack, New Object() {iPageNum, iImageIndex})
                Else
                    If Me.tcTickerTabs.TabPages(iPageNum).ImageIndex <> iImageIndex Then
                        Me.tcTickerTabs.TabPages(iPageNum).ImageIndex = iImageIndex
                    End If
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The menu handlers pass straight through to the Do_ methods of the same names.
    ''' </summary>
    Private Sub ExitToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Do_ExitToolStripMenuItem_Click()
    End Sub
    Private Sub UserGuideToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles UserGuideToolStripMenuItem.Click
        Me.Do_UserGuideToolStripMenuItem_Click()
    End Sub

    Private Sub SubmitSupportRequestToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SubmitSupportRequestToolStripMenuItem.Click
        Me.Do_SubmitSupportRequestToolStripMenuItem_Click()
    End Sub

    ''' <summary>
    ''' Inserts a request row into Internet Requests, calling itself again on the UI thread when
    ''' needed. After the insert, the current selection is scrolled back into view.
    ''' </summary>
    Protected Friend Overrides Sub AddReqToGrid( _
                             ByVal oLVI As System.Windows.Forms.ListViewItem, ByVal iNewPosition As Integer)

        Dim oCallBack As AddReqToGridCallback

        Try

            If Me.lvRequests.InvokeRequired = True Then

                oCallBack = _
                    New AddReqToGridCallback(AddressOf Me.AddReqToGrid)
                Me.Invoke(oCallBack, New Object() {oLVI, iNewPosition})

            Else


                Me.lvRequests.Items.Insert(iNewPosition, oLVI)
                If Me.lvRequests.SelectedIndices.Count > 0 Then
                    Me.lvRequests.EnsureVisible(Me.lvRequests.SelectedIndices(0))
                End If

            End If

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Same pattern as AddReqToGrid, for the Chats grid.
    ''' </summary>
    Protected Friend Overrides Sub AddChatToGrid( _
                             ByVal oLVI As System.Windows.Forms.ListViewItem, ByVal iNewPosition As Integer)

        Dim oCallBack As AddChatToGridCallback

        Try

            If Me.lvConversations.InvokeRequired = True Then

                oCallBack = _
                    New AddChatToGridCallback(AddressOf Me.AddChatToGrid)
                Me.Invoke(oCallBack, New Object() {oLVI, iNewPosition})

            Else


                Me.lvConversations.Items.Insert(iNewPosition, oLVI)
                If Me.lvConversations.SelectedIndices.Count > 0 Then
                    Me.lvConversations.EnsureVisible(Me.lvConversations.SelectedIndices(0))
                End If

            End If

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Adds a dealer response row only when its conversation ID matches column 1 of the My Requests
    ''' row that is currently selected. With no selection or a different conversation, nothing is
    ''' added here.
    ''' </summary>
    Protected Friend Overrides Sub AddInitChatReqToGrid(ByVal oLVI As System.Windows.Forms.ListViewItem)


        Dim oCallBack As AddInitChatReqToGridCallback

        Try

            If Me.lvMyRequests.SelectedItems.Count > 0 Then
                If Me.lvMyRequests.Items(lvMyRequests.SelectedIndices(0)).SubItems(1).Text _
                = oLVI.SubItems(ManRequestResponsesColsEnum.ConversationID).Text Then
                    If Me.lvMyRequestResponses.InvokeRequired = True Then

                        oCallBack = _
                            New AddInitChatReqToGridCallback(AddressOf Me.AddInitChatReqToGrid)
                        Me.Invoke(oCallBack, New Object() {oLVI})

                    Else


                        ' The row is appended at the end, unlike the other grids, which insert at
                        ' a given position.
                        Me.lvMyRequestResponses.Items.Add(oLVI)
                        If Me.lvMyRequestResponses.SelectedIndices.Count > 0 Then
                            Me.lvMyRequestResponses.EnsureVisible(Me.lvMyRequestResponses.SelectedIndices(0))
                        End If

                    End If
                End If
            End If

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Replaces the whole Chats grid with oLVIArray. It selects and scrolls to iSelectedPosition
    ''' only when that index lies inside the new list.
    ''' </summary>
    Protected Friend Overrides Sub ReplaceChatGridContents(ByVal oLVIArray() As ListViewItem, ByVal iSelectedPosition As Integer)

        Dim oCallBack As ReplaceChatGridContentsCallback

        Try
            If Me.lvConversations.InvokeRequired = True Then
                oCallBack = _
                    New ReplaceChatGridContentsCallback(AddressOf Me.ReplaceChatGridContents)
                Me.Invoke(oCallBack, New Object() {oLVIArray, iSelectedPosition})
            Else
                Me.lvConversations.Items.Clear()
                Me.lvConversations.Items.AddRange(oLVIArray)
                ' Example: with 3 new rows, position 2 is selected and position 3 or -1 selects
                ' nothing.
                If iSelectedPosition >= 0 And iSelectedPosition < Me.lvConversations.Items.Count Then
                    Me.lvConversations.Items(iSelectedPosition).Selected = True
                    Me.lvConversations.EnsureVisible(iSelectedPosition)
                End If

            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The Load and conversation handlers pass the grid and the UI type to the shared Do_ routines.
    ''' </summary>
    Private Sub TickerGUI_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Call Me.Do_TickerGUI_Load()

    End Sub

    Private Sub lvConversations_SelectedIndexChanged( _
                ByVal sender As Object, _
                ByVal e As System.EventArgs) Handles lvConversations.SelectedIndexChanged

        Call Me.Do_lvConversations_SelectedIndexChanged(Me.lvConversations)

    End Sub

    Private Sub lvConversations_DoubleClick( _
              ByVal sender As Object, _
              ByVal e As System.EventArgs) Handles lvConversations.DoubleClick

        Call Me.Do_lvConversations_DoubleClick(Me.lvConversations, UITypeEnum.Vehicle)

    End Sub

    ''' <summary>
    ''' Shows the selected dealer reply's text (the Inarg2 column) and reveals its contact link.
    ''' With no selection, both are cleared.
    ''' </summary>
    Private Sub lvMyRequestResponses_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvMyRequestResponses.SelectedIndexChanged
        Dim sStep As String = String.Empty


        Try

            Me.txtMyRequestsRespTxt.Text = String.Empty
            Me.lblDealerRespContact.Visible = False
            If Me.lvMyRequestResponses.SelectedIndices.Count > 0 Then
                Me.txtMyRequestsRespTxt.Text = lvMyRequestResponses.Items(Me.lvMyRequestResponses.SelectedIndices(0)).SubItems(ManRequestResponsesColsEnum.Inarg2).Text
                Me.lblDealerRespContact.Visible = True
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Opens the chat for the selected dealer response and marks the response viewed. Column 8
    ''' (Inarg1) is the user's own request ID, column 1 is the conversation ID, and column 0 is the
    ''' response's request ID, whose file is loaded.
    ''' </summary>
    Private Sub lvMyRequestResponses_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvMyRequestResponses.DoubleClick

        Dim sStep As String = String.Empty
        Dim sReqFile As String
        Dim sManReqRespID As String
        Dim sConvID As String

        Try
            sReqFile = String.Empty
            sManReqRespID = String.Empty
            sConvID = String.Empty

            Dim oRequestStruct As New TickerContext.RequestStruct
            Dim oResponseStruct As New TickerContext.ResponseStruct

            If Me.lvMyRequestResponses.SelectedIndices.Count > 0 Then
                sReqFile = lvMyRequestResponses.Items(Me.lvMyRequestResponses.SelectedIndices(0)).SubItems(8).Text

                sConvID = lvMyRequestResponses.Items(Me.lvMyRequestResponses.SelectedIndices(0)).SubItems(1).Text
                sManReqRespID = lvMyRequestResponses.Items(Me.lvMyRequestResponses.SelectedIndices(0)).SubItems(0).Text

                ' A load or launch failure throws with the step text, so a response is marked
                ' viewed only after its chat has opened.
                If Utils.LoadRequestStructFromFile(sManReqRespID, oRequestStruct, False, oResponseStruct, msRootDataDirectory, sStep) = False Then
                    Throw New Exception(sStep)
                Else
                    If Me.LaunchOrFocusChatDialog(sConvID, oRequestStruct, UITypeEnum.Vehicle, sStep) = False Then
                        Throw New Exception(sStep)
                    End If
                    Me.MarkManReqRespViewed(sReqFile, sManReqRespID)
                End If

            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' A dealer's answer (StartNetworkChat) opens its chat, from the Chats tab or from My Requests,
    ''' with the user's own request: its My Requests row, read from outq/man_req. The answer's key
    ''' is kept for the chat's files.
    ''' </summary>
    Friend Overrides Function LaunchOrFocusChatDialog(ByVal sConvID As String, ByVal oRequestStruct As TickerContext.RequestStruct, _
                                                      ByVal eUIType As UITypeEnum, ByRef sErrors As String) As Boolean
        ' Only dealer responses are rewritten. InputArgList(0) of such a response holds the user's
        ' own request ID.
        If oRequestStruct.Routine.ToUpper = INITIATECHATROUTINE.ToUpper Then
            Dim sOwnReqID As String = oRequestStruct.InputArgList(0)
            Dim oMine As ListViewItem = lvMyRequests.Items.Cast(Of ListViewItem).FirstOrDefault(Function(r) r.SubItems(ManRequestColsEnum.ReqID).Text = sOwnReqID)
            ' When no My Requests row has that ID, the response struct goes to the base method
            ' unchanged.
            If oMine IsNot Nothing Then
                oRequestStruct.ReqID = sOwnReqID
                ' The request time comes from the archive file's creation time, the same source as
                ' the My Requests time column.
                oRequestStruct.ReqTime = New IO.FileInfo(msRootDataDirectory & "outq" & IO.Path.DirectorySeparatorChar & "man_req" & IO.Path.DirectorySeparatorChar & sOwnReqID & ".xml").CreationTime
                ' Range(Make, 6) yields columns 3 to 8: make, model, year, component, part and
                ' comments, in the order the request was sent.
                oRequestStruct.InputArgList = Enumerable.Range(ManRequestColsEnum.Make, 6).Select(Function(i) oMine.SubItems(i).Text).ToList
            End If
        End If
        Return MyBase.LaunchOrFocusChatDialog(sConvID, oRequestStruct, eUIType, sErrors)
    End Function

    ''' <summary>
    ''' Back to the request from its chat: selects its row, in Internet Requests or, for the user's
    ''' own request, in My Requests.
    ''' </summary>
    Friend Overrides Sub ReSelectReqFromChatDlg(ByVal sReqID As String)
        ' The base method runs first. Then the first grid that has a row with this ID, checking
        ' Internet Requests before My Requests, gets its tab shown and that row selected.
        MyBase.ReSelectReqFromChatDlg(sReqID)
        For Each oGrid In {(lvRequests, CInt(TickerContext.RequestColsEnum.ReqID), TabPageEnum.Requests), (lvMyRequests, CInt(ManRequestColsEnum.ReqID), TabPageEnum.MyRequests)}
            Dim oRow As ListViewItem = oGrid.Item1.Items.Cast(Of ListViewItem).FirstOrDefault(Function(r) r.SubItems(oGrid.Item2).Text = sReqID)
            If oRow Is Nothing Then Continue For
            tcTickerTabs.SelectedIndex = oGrid.Item3
            ' A row already selected keeps its details: selecting it again reloads nothing.
            If Not oRow.Selected Then
                oGrid.Item1.SelectedItems.Clear()
                oRow.Selected = True
            End If
            oRow.EnsureVisible()
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Polling loop for the request directory, which runs until mbDoPolling becomes False. Each
    ''' pass copies the known ID lists, loads every file whose ID is new and routes it by routine:
    ''' part searches become Internet Requests rows, dealer chat starts become My Requests
    ''' responses, and other routines are only recorded so later passes skip them. An error in one
    ''' file skips that file. An error elsewhere ends the pass, and the loop sleeps
    ''' miPollPauseIntervalMS before the next pass.
    ''' </summary>
    Protected Overrides Sub PollForNewRequests()

        Dim bFileIsRecent As Boolean
        Dim oReqStruct As New TickerContext.RequestStruct
        Dim iPos As Integer
        Dim iPrty As Integer
        Dim oFileInfo As IO.FileInfo
        Dim oLVI As ListViewItem
        Dim oIDList As List(Of String)
        Dim oRespStruct As TickerContext.ResponseStruct
        Dim sStep As String = String.Empty
        Dim sCurrFile As String = String.Empty
        Dim sFileNames() As String
        Dim sErrs As String = String.Empty
        Dim sReqID As String = String.Empty

        While Me.mbDoPolling = True

            Try

                sStep = "Cloning current request ID list"
                ' GetRange copies each list, so the Contains checks below work on a fixed snapshot
                ' while other code adds IDs.
                oIDList = Me.moReqIDList.GetRange(0, Me.moReqIDList.Count)
                oIDList.AddRange(Me.moInitChatReqIDList.GetRange(0, Me.moInitChatReqIDList.Count))
                oIDList.AddRange(Me.moAlternateReqIDList.GetRange(0, Me.moAlternateReqIDList.Count))

                sStep = "Getting list of file names in the request directory"
                sFileNames = IO.Directory.GetFiles(Me.msReqDir)

                For Each sCurrFile In sFileNames

                    Try

                        oFileInfo = New FileInfo(sCurrFile)
                        oReqStruct.ReqTime = oFileInfo.CreationTime
                        iPos = sCurrFile.LastIndexOf(System.IO.Path.DirectorySeparatorChar)
                        iPos = iPos + 1
                        ' Example: a file named 98765.xml gives request ID 98765.
                        sReqID = sCurrFile.Substring(iPos, sCurrFile.Length - iPos)
                        iPos = sReqID.LastIndexOf(".")
                        If iPos > -1 Then
                            sReqID = sReqID.Substring(0, iPos)
                        End If

                        ' IDs in any of the three snapshot lists were handled before and are
                        ' skipped.
                        If oIDList.Contains(sReqID) = False Then
                            oReqStruct = New TickerContext.RequestStruct
                            oRespStruct = New TickerContext.ResponseStruct
                            ' Files created less than 120 seconds ago are flagged as recent, and
                            ' the flag is passed to LoadRequestStructFromFile.
                            If DateDiff(DateInterval.Second, oFileInfo.CreationTime, Now) < 120 Then
                                bFileIsRecent = True
                            Else
                                bFileIsRecent = False
                            End If

                            ' A file that fails to load is not added to any list here, so the next
                            ' pass tries it again.
                            If Utils.LoadRequestStructFromFile(sReqID, oReqStruct, bFileIsRecent, oRespStruct, msRootDataDirectory, sErrs) = True Then

                                ' A request under two minutes old runs the new-request script, if any.
                                If Me.moNewReqScript IsNot Nothing Then
                                    Utils.InvokeOnNewReq(Me.moMsgPeerSettings, Me.moMsgPeerSecureSettings, Me.moNewReqScript, oReqStruct, oRespStruct, sErrs)
                                End If

                                If oReqStruct.Routine.ToUpper = INTERNETSEARCHROUTINE.ToUpper Then

                                    ' Sixteen columns: 0 blank, 1 request ID, 2 conversation ID, 3
                                    ' file path, 4 time, 5 privacy, 6 user, 7 source, 8 routine,
                                    ' and 9 to 15 the first seven input arguments, blank when
                                    ' absent.
                                    oLVI = New ListViewItem(New String() {"", "", "", "", "", "", "", "", "", "", "", "", "", "", "", ""})
                                    oLVI.SubItems(1).Text = sReqID
                                    oLVI.SubItems(2).Text = oReqStruct.ConversationID
                                    oLVI.SubItems(3).Text = sCurrFile
                                    oLVI.SubItems(4).Text = String.Format("{0:M/d/yyyy h:mm:ss tt}", oReqStruct.ReqTime)
                                    oLVI.SubItems(5).Text = oReqStruct.Privacy
                                    oLVI.SubItems(6).Text = oReqStruct.User
                                    oLVI.SubItems(7).Text = oReqStruct.Source
                                    oLVI.SubItems(8).Text = oReqStruct.Routine
                                    If oReqStruct.InputArgList.Count >= 1 Then
                                        oLVI.SubItems(9).Text = oReqStruct.InputArgList(0)
                                    Else
                                        oLVI.SubItems(9).Text = String.Empty
                                    End If
                                    If oReqStruct.InputArgList.Count >= 2 Then
                                        oLVI.SubItems(10).Text = oReqStruct.InputArgList(1)
                                    Else
                                        oLVI.SubItems(10).Text = String.Empty
                                    End If
                                    If oReqStruct.InputArgList.Count >= 3 Then
                                        oLVI.SubItems(11).Text = oReqStruct.InputArgList(2)
                                    Else
                                        oLVI.SubItems(11).Text = String.Empty
                                    End If
                                    If oReqStruct.InputArgList.Count >= 4 Then
                                        oLVI.SubItems(12).Text = oReqStruct.InputArgList(3)
                                    Else
                                        oLVI.SubItems(12).Text = String.Empty
                                    End If
                                    If oReqStruct.InputArgList.Count >= 5 Then
                                        oLVI.SubItems(13).Text = oReqStruct.InputArgList(4)
                                    Else
                                        oLVI.SubItems(13).Text = String.Empty
                                    End If
                                    If oReqStruct.InputArgList.Count >= 6 Then
                                        oLVI.SubItems(14).Text = oReqStruct.InputArgList(5)
                                    Else
                                        oLVI.SubItems(14).Text = String.Empty
                                    End If
                                    If oReqStruct.InputArgList.Count >= 7 Then
                                        oLVI.SubItems(15).Text = oReqStruct.InputArgList(6)
                                    Else
                                        oLVI.SubItems(15).Text = String.Empty
                                    End If

                                    ' Priority 1 shows red, 2 orange and 3 green. Any other value
                                    ' keeps the default color.
                                    iPrty = Utils.GetRequestPriority(oReqStruct.ReqID, msRootDataDirectory)
                                    If iPrty = 1 Then
                                        oLVI.ForeColor = Color.Red
                                    ElseIf iPrty = 2 Then
                                        oLVI.ForeColor = Color.Orange
                                    ElseIf iPrty = 3 Then
                                        oLVI.ForeColor = Color.Green
                                    End If

                                    ' Image 1 marks requests addressed to a dealer and image 0
                                    ' marks all others, both from moRequestImageList.
                                    If Utils.RequestDestIsDealer(oReqStruct.Destination) = True Then
                                        oLVI.ImageIndex = 1
                                    Else
                                        oLVI.ImageIndex = 0
                                    End If

                                    ' Unviewed requests are shown bold and added to
                                    ' moUnviewedReqList, which sets the Requests tab icon after
                                    ' the pass.
                                    If Utils.ReqAlreadyViewed(oReqStruct.ReqID, msRootDataDirectory) = False Then

                                        oLVI.Font = New System.Drawing.Font(Me.LISTVIEWFONTNAME, Me.LISTVIEWFONTSIZE, FontStyle.Bold)

                                        SyncLock (Me.moTickerContext)
                                            Try
                                                Me.moUnviewedReqList.Add(oReqStruct.ReqID)
                                            Catch ex As Exception

                                            End Try
                                        End SyncLock
                                    End If
                                    SyncLock (Me.moTickerContext)
                                        Try
                                            Me.moTickerContext.AddRequestToCollection(oLVI)
                                        Catch ex As Exception

                                        End Try
                                    End SyncLock
                                ElseIf oReqStruct.Routine.ToUpper = INITIATECHATROUTINE.ToUpper Then


                                    ' Ten columns in ManRequestResponsesColsEnum order. Column 8
                                    ' takes InputArgList(0), the user's own request ID, and column
                                    ' 9 takes the reply text.
                                    oLVI = New ListViewItem(New String() {"", "", "", "", "", "", "", "", "", ""})
                                    oLVI.SubItems(0).Text = sReqID
                                    oLVI.SubItems(1).Text = oReqStruct.ConversationID
                                    oLVI.SubItems(2).Text = sCurrFile
                                    oLVI.SubItems(3).Text = String.Format("{0:M/d/yyyy h:mm:ss tt}", oReqStruct.ReqTime)
                                    oLVI.SubItems(4).Text = oReqStruct.Privacy
                                    oLVI.SubItems(5).Text = oReqStruct.User
                                    oLVI.SubItems(6).Text = oReqStruct.Source
                                    oLVI.SubItems(7).Text = oReqStruct.Routine
                                    If oReqStruct.InputArgList.Count >= 1 Then
                                        oLVI.SubItems(8).Text = oReqStruct.InputArgList(0)
                                    Else
                                        oLVI.SubItems(8).Text = String.Empty
                                    End If
                                    If oReqStruct.InputArgList.Count >= 2 Then
                                        oLVI.SubItems(9).Text = oReqStruct.InputArgList(1)
                                    Else
                                        oLVI.SubItems(9).Text = String.Empty
                                    End If
                                    ' Response rows start bold whatever their stored viewed state.
                                    ' The unviewed lists below follow the disk state.
                                    oLVI.Font = New System.Drawing.Font(Me.LISTVIEWFONTNAME, Me.LISTVIEWFONTSIZE, FontStyle.Bold)
                                    ' Writes the reply as the conversation's first chat
                                    ' transmission before the row is registered.
                                    Me.PrepareChatFileFromChatReq(oReqStruct)

                                    SyncLock (Me.moTickerContext)
                                        Try
                                            Me.moTickerContext.AddRequestToInitChatCollection(oLVI)
                                            ' Registers the response with the request ID from
                                            ' column 8. If the response is not yet marked viewed
                                            ' on disk, both that request and the response go into
                                            ' the unviewed lists.
                                            Me.moTickerContext.AddToManReqRespCollection(sReqID, oLVI.SubItems(8).Text)
                                            If Utils.ManReqRespAlreadyViewed(sReqID, msRootDataDirectory) = False Then
                                                Me.moTickerContext.AddToUnviewedManReqCollection(oLVI.SubItems(8).Text)
                                                Me.moTickerContext.AddToUnviewedManRespCollection(sReqID)
                                            End If
                                        Catch ex As Exception

                                        End Try
                                    End SyncLock
                                Else
                                    SyncLock (Me.moTickerContext)
                                        Try
                                            ' Other routines are recorded by ID only, so later
                                            ' passes skip their files.
                                            Me.moTickerContext.AddRequestToAlternateCollection(sReqID)
                                        Catch ex As Exception

                                        End Try
                                    End SyncLock
                                End If
                            End If
                        End If

                    Catch ex As Exception

                    End Try


                Next


                ' The icon is only set here. It is cleared in lvRequests_SelectedIndexChanged when
                ' the last unviewed request is viewed.
                If Me.moUnviewedReqList.Count > 0 Then
                    Me.UpdateTabPageImage(TabPageEnum.Requests, 1)
                End If

                ' Set once, after the first chat pass has finished and the constructor has loaded
                ' My Requests.
                If Me.mbInitialChatPollDone And Me.mbManRequestsLoaded And Not Me.mbAllListsLoaded Then
                    Me.mbAllListsLoaded = True
                End If

            Catch ex As Exception

            End Try

            ' Set after every pass, including a first pass that failed.
            Me.mbInitialRequestPollDone = True
            System.Threading.Thread.Sleep(Me.miPollPauseIntervalMS)

        End While

    End Sub


    ''' <summary>
    ''' Polling loop for the chat directory. Each file name without its extension is a transmission
    ''' ID, and its first two underscore-separated parts form the conversation ID; a trailing o
    ''' marks a message sent from this side. New transmissions of conversations listed in
    ''' moConvReqHT rebuild that conversation's Chats row from its request and transcript files.
    ''' Conversations that received unviewed inbound messages during the pass are made bold
    ''' afterwards.
    ''' </summary>
    Protected Overrides Sub PollForNewChats()

        Dim iColonPos As Integer
        Dim oLVI As ListViewItem
        Dim oConvReqHT As Hashtable
        Dim oConvTxmnListHT As Hashtable
        Dim bFileIsOutbound As Boolean = False
        Dim bFileIsInbound As Boolean = False
        Dim oConvTxmnIDList As List(Of String)
        Dim sConvID As String = String.Empty
        Dim sFileNameParts() As String
        Dim oRequestStruct As TickerContext.RequestStruct = Nothing
        Dim oCurrConvStruct As TickerContext.ConversationStruct
        Dim sReqID As String = String.Empty
        Dim sCurrFile As String = String.Empty
        Dim sFileNames() As String
        Dim sErrs As String = String.Empty
        Dim sStep As String = String.Empty
        Dim oRespStruct As TickerContext.ResponseStruct = Nothing
        Dim oNewConvTxmnList As List(Of String)
        Dim oConvIDList As New List(Of String)
        Dim sRouteReqID As String = String.Empty

        oConvReqHT = New Hashtable
        oConvTxmnListHT = New Hashtable
        oConvTxmnIDList = New List(Of String)
        sRouteReqID = String.Empty
        oNewConvTxmnList = New List(Of String)

        While Me.mbDoPolling = True

            Dim oSetnotviewedlist As List(Of String)
            Try

                sStep = "Cloning current conversation ID and transmission ID list"
                ' Clone and GetRange give this pass fixed copies of the shared tables and lists.
                oConvReqHT = CType(Me.moConvReqHT.Clone, Hashtable)
                oConvTxmnListHT = CType(Me.moConvTxmnListHT.Clone, Hashtable)
                oConvTxmnIDList = Me.moChatTxmnIDList.GetRange(0, Me.moChatTxmnIDList.Count)
                ' Collects only the conversations that receive new inbound messages during this
                ' pass.
                oConvIDList.Clear()


                sStep = "Getting list of file names in the request directory"
                sFileNames = IO.Directory.GetFiles(Me.msChatDir)

                For Each sCurrFile In sFileNames

                    Try

                        bFileIsInbound = False
                        bFileIsOutbound = False
                        sConvID = String.Empty

                        iColonPos = sCurrFile.LastIndexOf(System.IO.Path.DirectorySeparatorChar)
                        iColonPos = iColonPos + 1

                        sReqID = sCurrFile.Substring(iColonPos, sCurrFile.Length - iColonPos)


                        'Chop off any extension
                        iColonPos = sReqID.LastIndexOf(".")
                        If iColonPos > -1 Then
                            sReqID = sReqID.Substring(0, iColonPos)
                        End If

                        ' Example: transmission 1700_0705c_42 gives conversation 1700_0705c. A
                        ' name that does not split into exactly three parts leaves the
                        ' conversation ID empty.
                        sFileNameParts = sReqID.Split("_"c)
                        If sFileNameParts.Length = 3 Then
                            sConvID = sFileNameParts(0) & "_" & sFileNameParts(1)
                        End If


                        'If the name of the first file that we started reading while it was still being written
                        '   ends with "o", it is an outbound message we created as part of a conversation initialization,
                        '   and should not trigger the creation of a new conversation (a new conversation will be
                        '   created when the dealer responds)
                        If sReqID.EndsWith("o") = True Then
                            bFileIsOutbound = True
                            ' With the o removed, the remaining ID is the one used in the checks
                            ' below.
                            sReqID = sReqID.Substring(0, sReqID.Length - 1)
                        End If

                        ' A file counts as inbound when all of these hold: it is the first pass or
                        ' the transmission is not yet known, it was not sent from this side, no
                        ' chat dialog is open for its conversation, and it is not marked viewed on
                        ' disk. An open dialog therefore keeps its conversation from being flagged
                        ' as new.
                        If (mbInitialChatPollDone = False Or oConvTxmnIDList.Contains(sReqID) = False) AndAlso (Me.moChatDlgBaseHT.ContainsKey(sConvID) = False And bFileIsOutbound = False) Then
                            If Utils.ChatTxmnAlreadyViewed(sReqID, Me.msRootDataDirectory) = False Then
                                bFileIsInbound = True
                                If oConvIDList.Contains(sConvID) = False Then
                                    oConvIDList.Add(sConvID)
                                End If
                            End If
                        End If

                        ' Only unknown transmissions of conversations mapped to a request rebuild
                        ' the row. On the first pass, known transmissions are still checked for
                        ' inbound state above but are not reloaded.
                        If oConvTxmnIDList.Contains(sReqID) = False Then
                            If oConvReqHT.ContainsKey(sConvID) = True Then

                                sRouteReqID = oConvReqHT.Item(sConvID)

                                sStep = "Loading parent request details from file system"
                                oRequestStruct = New TickerContext.RequestStruct
                                oCurrConvStruct = New TickerContext.ConversationStruct
                                ' The parent request is loaded with the recent flag set to False.
                                If Utils.LoadRequestStructFromFile(sRouteReqID, oRequestStruct, False, oRespStruct, Me.msRootDataDirectory, sErrs) = True Then

                                    sStep = "Loading chat transcript details from file system"
                                    oNewConvTxmnList = New List(Of String)
                                    ' Passes the transmission IDs already known for this
                                    ' conversation, or an empty list when there are none.
                                    If oConvTxmnListHT.Item(oRequestStruct.ConversationID) Is Nothing = False Then
                                        oNewConvTxmnList = CType(oConvTxmnListHT.Item(oRequestStruct.ConversationID), List(Of String))
                                    End If
                                    If Utils.LoadConversationStructFromFiles(Me.msRootDataDirectory, oRequestStruct, oNewConvTxmnList, oCurrConvStruct, sErrs) = True Then

                                        oLVI = New ListViewItem(New String() {"", "", "", "", "", "", "", "", "", "", "", "", ""})
                                        oLVI.SubItems(0).Text = oRequestStruct.ReqID
                                        oLVI.SubItems(1).Text = oCurrConvStruct.ConversationID
                                        oLVI.SubItems(2).Text = oRequestStruct.ReqTime
                                        If oCurrConvStruct.ChatTxmnList.Count > 0 Then
                                            ' Last-activity column: the time of the last
                                            ' transmission, or the request time when the
                                            ' transcript is empty.
                                            oLVI.SubItems(3).Text = oCurrConvStruct.ChatTxmnList.Item(oCurrConvStruct.ChatTxmnList.Count - 1).TxmnTime
                                        Else
                                            oLVI.SubItems(3).Text = oLVI.SubItems(2).Text
                                        End If
                                        oLVI.SubItems(5).Text = oRequestStruct.User
                                        oLVI.SubItems(6).Text = oRequestStruct.Source
                                        oLVI.SubItems(4).Text = oRequestStruct.Privacy
                                        oLVI.SubItems(7).Text = oRequestStruct.Routine
                                        If oRequestStruct.InputArgList.Count >= 1 Then
                                            ' Arguments are cut to 50 characters for display; a
                                            ' 70-character argument keeps its first 50.
                                            If oRequestStruct.InputArgList(0).Length > 50 Then
                                                oLVI.SubItems(8).Text = oRequestStruct.InputArgList(0).Substring(0, 50)
                                            Else
                                                oLVI.SubItems(8).Text = oRequestStruct.InputArgList(0)
                                            End If
                                        Else
                                            oLVI.SubItems(8).Text = String.Empty
                                        End If
                                        If oRequestStruct.InputArgList.Count >= 2 Then
                                            If oRequestStruct.InputArgList(1).Length > 50 Then
                                                oLVI.SubItems(9).Text = oRequestStruct.InputArgList(1).Substring(0, 50)
                                            Else
                                                oLVI.SubItems(9).Text = oRequestStruct.InputArgList(1)
                                            End If
                                        Else
                                            oLVI.SubItems(9).Text = String.Empty
                                        End If
                                        If oRequestStruct.InputArgList.Count >= 3 Then
                                            If oRequestStruct.InputArgList(2).Length > 50 Then
                                                oLVI.SubItems(10).Text = oRequestStruct.InputArgList(2).Substring(0, 50)
                                            Else
                                                oLVI.SubItems(10).Text = oRequestStruct.InputArgList(2)
                                            End If
                                        Else
                                            oLVI.SubItems(10).Text = String.Empty
                                        End If
                                        If oRequestStruct.InputArgList.Count >= 4 Then
                                            If oRequestStruct.InputArgList(3).Length > 50 Then
                                                oLVI.SubItems(11).Text = oRequestStruct.InputArgList(3).Substring(0, 50)
                                            Else
                                                oLVI.SubItems(11).Text = oRequestStruct.InputArgList(3)
                                            End If
                                        Else
                                            oLVI.SubItems(11).Text = String.Empty
                                        End If
                                        If oRequestStruct.InputArgList.Count >= 5 Then
                                            If oRequestStruct.InputArgList(4).Length > 50 Then
                                                oLVI.SubItems(12).Text = oRequestStruct.InputArgList(4).Substring(0, 50)
                                            Else
                                                oLVI.SubItems(12).Text = oRequestStruct.InputArgList(4)
                                            End If
                                        Else
                                            oLVI.SubItems(12).Text = String.Empty
                                        End If
                                        SyncLock (Me.moTickerContext)
                                            Try
                                                ' UpdateChatCollection receives both the row and the
                                                ' conversation struct.
                                                Me.moTickerContext.UpdateChatCollection(oLVI, oCurrConvStruct)
                                                If bFileIsInbound = True Then
                                                    Me.moTickerContext.AddToUnviewedConvCollection(sConvID)
                                                End If
                                            Catch ex As Exception

                                            End Try
                                        End SyncLock
                                        ' For dlrnet requests, compared ignoring case, a new
                                        ' inbound message also marks the linked My Requests
                                        ' response and request as unviewed. Column 8 of the chat
                                        ' row, the first input argument cut to 50 characters, is
                                        ' used as the request ID.
                                        If oRequestStruct.Destination.ToLower.Equals("dlrnet") And bFileIsInbound = True And bFileIsOutbound = False Then
                                            Me.MarkManReqRespNotViewed(oLVI.SubItems(ManRequestResponsesColsEnum.Inarg1).Text, oRequestStruct.ReqID)
                                        End If

                                    End If

                                End If
                            End If

                            If bFileIsInbound = False And bFileIsOutbound = False Then
                                'This file has already been handled, or should be ignored for some other reason
                                oSetnotviewedlist = New List(Of String)
                                Utils.SetChatTxmnsViewed(Me.msRootDataDirectory, oSetnotviewedlist)
                            End If
                        End If

                    Catch ex As Exception

                    End Try

                Next
                'Set all conversations that had new inbound messages
                '   in this polling pass to a "New" state 
                For Each sConvID In oConvIDList
                    ' Bolding happens once per conversation after the scan, on the UI thread
                    ' through SetConversationNotViewed.
                    Me.SetConversationNotViewed(sConvID)
                Next

                If Me.moUnviewedConvList.Count > 0 Then
                    Me.UpdateTabPageImage(TabPageEnum.Chats, 1)
                End If
            Catch ex As Exception

            End Try

            ' After this first pass, transmissions already in the known list are no longer treated
            ' as inbound.
            Me.mbInitialChatPollDone = True
            System.Threading.Thread.Sleep(Me.miPollPauseIntervalMS)

        End While

    End Sub

    ''' <summary>
    ''' Bolds the first Chats row whose column 1 equals sConvID. A row that is already bold is left
    ''' alone, and an ID with no row changes nothing.
    ''' </summary>
    Private Sub SetConversationNotViewed(ByVal sConvID As String)

        Dim oCallBack As SetConversationNotViewedCallback

        Try

            If Me.lvConversations.InvokeRequired = True Then
                oCallBack = _
                    New SetConversationNotViewedCallback(AddressOf Me.SetConversationNotViewed)
                Me.Invoke(oCallBack, New Object() {sConvID})
            Else
                Dim iCount As Integer = 0
                Do Until iCount >= Me.lvConversations.Items.Count
                    If Me.lvConversations.Items(iCount).SubItems(1).Text.Equals(sConvID) = True Then
                        If Me.lvConversations.Items(iCount).Font.Bold = False Then
                            Me.lvConversations.Items(iCount).Font = New System.Drawing.Font(Me.LISTVIEWFONTNAME, Me.LISTVIEWFONTSIZE, FontStyle.Bold)
                        End If
                        Exit Do
                    End If
                    iCount = iCount + 1
                Loop
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Reverse of SetConversationNotViewed: the matching row goes back to a regular font. Errors
    ''' are shown to the user rather than swallowed.
    ''' </summary>
    Friend Overrides Sub SetConversationViewed(ByVal sConvID As String)

        Dim oCallBack As SetConversationViewedCallback

        Try

            If Me.lvConversations.InvokeRequired = True Then
                oCallBack = _
                    New SetConversationViewedCallback(AddressOf Me.SetConversationViewed)
                Me.Invoke(oCallBack, New Object() {sConvID})
            Else
                Dim iCount As Integer = 0
                Do Until iCount >= Me.lvConversations.Items.Count
                    If Me.lvConversations.Items(iCount).SubItems(1).Text.Equals(sConvID) = True Then
                        If Me.lvConversations.Items(iCount).Font.Bold = True Then
                            Me.lvConversations.Items(iCount).Font = New System.Drawing.Font(Me.LISTVIEWFONTNAME, Me.LISTVIEWFONTSIZE, FontStyle.Regular)
                        End If
                        Exit Do
                    End If
                    iCount = iCount + 1
                Loop
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Marks the given transmissions viewed on disk and removes the conversation from the unviewed
    ''' list. It clears the Chats icon once no unviewed conversation is left, then unbolds the row.
    ''' </summary>
    Friend Overrides Sub MarkConversationViewed(ByVal sConvID As String, ByVal oChatTxmnIDList As List(Of String))

        Try

            Utils.SetChatTxmnsViewed(msRootDataDirectory, oChatTxmnIDList)

            If Me.moUnviewedConvList.Contains(sConvID) = True Then
                SyncLock (Me.moTickerContext)
                    Try
                        Me.moTickerContext.RemoveFromUnviewedConvCollection(sConvID)
                    Catch ex As Exception

                    End Try
                End SyncLock
            End If
            If Me.moUnviewedConvList.Count = 0 Then
                Me.UpdateTabPageImage(TabPageEnum.Chats, 0)
            End If
            Me.SetConversationViewed(sConvID)


        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Marks one dealer response viewed and decides whether its parent request is still unviewed.
    ''' The request stays bold while any other response listed for it in moManReqRespHT is still in
    ''' moUnviewedManRespList. Example: request R has unviewed responses A and B; viewing A leaves R
    ''' bold because B is still pending, and viewing B then clears R.
    ''' </summary>
    Friend Sub MarkManReqRespViewed(ByVal sOrigReqID As String, ByVal sManReqRespID As String)

        Dim bOtherRespPending As Boolean = False

        Try

            Dim oOriginalRespList As List(Of String)
            Dim sCurrOrigResp As String = String.Empty


            ' Disk state is written first, then the in-memory lists, then the grid fonts.
            Utils.SetManReqRespViewed(msRootDataDirectory, sManReqRespID)
            If Me.moUnviewedManRespList.Contains(sManReqRespID) = True Then
                SyncLock (Me.moTickerContext)
                    Try
                        Me.moTickerContext.RemoveFromUnviewedManRespCollection(sManReqRespID)
                    Catch ex As Exception

                    End Try
                End SyncLock
            End If
            If Me.moManReqRespHT.ContainsKey(sOrigReqID) Then
                If Me.moManReqRespHT.Item(sOrigReqID) IsNot Nothing Then
                    oOriginalRespList = CType(Me.moManReqRespHT.Item(sOrigReqID), List(Of String))
                    For Each sCurrOrigResp In oOriginalRespList
                        If Me.moUnviewedManRespList.Contains(sCurrOrigResp) = True Then
                            bOtherRespPending = True
                            Exit For
                        End If
                    Next
                End If
            End If
            If bOtherRespPending = False Then
                If Me.moUnviewedManReqList.Contains(sOrigReqID) Then
                    SyncLock (Me.moTickerContext)
                        Try
                            Me.moTickerContext.RemoveFromUnviewedManReqCollection(sOrigReqID)
                        Catch ex As Exception

                        End Try
                    End SyncLock
                End If
            End If

            ' The My Requests icon is cleared only when no request at all remains unviewed.
            If Me.moUnviewedManReqList.Count = 0 Then
                Me.UpdateTabPageImage(TabPageEnum.MyRequests, 0)
            End If

            Me.SetManReqRespViewed(sManReqRespID)

            If bOtherRespPending = False Then
                Me.SetManReqViewed(sOrigReqID)
            End If

        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Flags a dealer response and its request as unviewed on disk, in the unviewed lists and in
    ''' bold. Unlike the viewed path, it always sets the My Requests tab icon.
    ''' </summary>
    Friend Sub MarkManReqRespNotViewed(ByVal sOrigReqID As String, ByVal sManReqRespID As String)

        Try


            Utils.SetManReqRespNotViewed(msRootDataDirectory, sManReqRespID)
            SyncLock (Me.moTickerContext)
                Try
                    Me.moTickerContext.AddToUnviewedManRespCollection(sManReqRespID)
                    Me.moTickerContext.AddToUnviewedManReqCollection(sOrigReqID)
                Catch ex As Exception

                End Try
            End SyncLock

            Me.UpdateTabPageImage(TabPageEnum.MyRequests, 1)
            Me.SetManReqRespNotViewed(sManReqRespID)
            Me.SetManReqNotViewed(sOrigReqID)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Unbolds the first My Requests row whose request ID in column 0 equals sOrigReqID.
    ''' </summary>
    Private Sub SetManReqViewed(ByVal sOrigReqID As String)

        Dim oCallBack As SetManReqViewedCallback

        Try

            If Me.lvMyRequests.InvokeRequired = True Then
                oCallBack = _
                    New SetManReqViewedCallback(AddressOf Me.SetManReqViewed)
                Me.Invoke(oCallBack, New Object() {sOrigReqID})
            Else
                Dim iCount As Integer = 0
                Do Until iCount >= Me.lvMyRequests.Items.Count
                    If Me.lvMyRequests.Items(iCount).SubItems(0).Text.Equals(sOrigReqID) = True Then
                        If Me.lvMyRequests.Items(iCount).Font.Bold = True Then
                            Me.lvMyRequests.Items(iCount).Font = New System.Drawing.Font(Me.LISTVIEWFONTNAME, Me.LISTVIEWFONTSIZE, FontStyle.Regular)
                        End If
                        Exit Do
                    End If
                    iCount = iCount + 1
                Loop
            End If


        Catch ex As Exception

            MessageBox.Show(ex.Message)

        End Try

    End Sub
    ''' <summary>
    ''' Bolds that row. A row that is already bold keeps its font object.
    ''' </summary>
    Private Sub SetManReqNotViewed(ByVal sOrigReqID As String)

        Dim oCallBack As SetManReqNotViewedCallback

        Try

            If Me.lvMyRequests.InvokeRequired = True Then
                oCallBack = _
                    New SetManReqNotViewedCallback(AddressOf Me.SetManReqNotViewed)
                Me.Invoke(oCallBack, New Object() {sOrigReqID})
            Else
                Dim iCount As Integer = 0
                Do Until iCount >= Me.lvMyRequests.Items.Count
                    If Me.lvMyRequests.Items(iCount).SubItems(0).Text.Equals(sOrigReqID) = True Then
                        If Me.lvMyRequests.Items(iCount).Font.Bold = False Then
                            Me.lvMyRequests.Items(iCount).Font = New System.Drawing.Font(Me.LISTVIEWFONTNAME, Me.LISTVIEWFONTSIZE, FontStyle.Bold)
                        End If
                        Exit Do
                    End If
                    iCount = iCount + 1
                Loop
            End If

        Catch ex As Exception

            MessageBox.Show(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Same as SetManReqViewed for the responses grid, matched on the response ID in column 0. Only
    ''' rows currently listed, which belong to the selected request, can change.
    ''' </summary>
    Private Sub SetManReqRespViewed(ByVal sManReqRespID As String)

        Dim oCallBack As SetManReqRespViewedCallback

        Try

            If Me.lvMyRequestResponses.InvokeRequired = True Then
                oCallBack = _
                    New SetManReqRespViewedCallback(AddressOf Me.SetManReqRespViewed)
                Me.Invoke(oCallBack, New Object() {sManReqRespID})
            Else
                Dim iCount As Integer = 0
                Do Until iCount >= Me.lvMyRequestResponses.Items.Count
                    If Me.lvMyRequestResponses.Items(iCount).SubItems(0).Text.Equals(sManReqRespID) = True Then
                        If Me.lvMyRequestResponses.Items(iCount).Font.Bold = True Then
                            Me.lvMyRequestResponses.Items(iCount).Font = New System.Drawing.Font(Me.LISTVIEWFONTNAME, Me.LISTVIEWFONTSIZE, FontStyle.Regular)
                        End If
                        Exit Do
                    End If
                    iCount = iCount + 1
                Loop
            End If


        Catch ex As Exception

            MessageBox.Show(ex.Message)

        End Try

    End Sub
    ''' <summary>
    ''' Bolds the matching response row. Responses not currently listed are unaffected.
    ''' </summary>
    Private Sub SetManReqRespNotViewed(ByVal sManReqRespID As String)

        Dim oCallBack As SetManReqRespNotViewedCallback

        Try

            If Me.lvMyRequestResponses.InvokeRequired = True Then
                oCallBack = _
                    New SetManReqRespNotViewedCallback(AddressOf Me.SetManReqRespNotViewed)
                Me.Invoke(oCallBack, New Object() {sManReqRespID})
            Else
                Dim iCount As Integer = 0
                Do Until iCount >= Me.lvMyRequestResponses.Items.Count
                    If Me.lvMyRequestResponses.Items(iCount).SubItems(0).Text.Equals(sManReqRespID) = True Then
                        If Me.lvMyRequestResponses.Items(iCount).Font.Bold = False Then
                            Me.lvMyRequestResponses.Items(iCount).Font = New System.Drawing.Font(Me.LISTVIEWFONTNAME, Me.LISTVIEWFONTSIZE, FontStyle.Bold)
                        End If
                        Exit Do
                    End If
                    iCount = iCount + 1
                Loop
            End If


        Catch ex As Exception

            MessageBox.Show(ex.Message)

        End Try


    End Sub

    ''' <summary>
    ''' Writes a dealer reply as its conversation's first chat transmission, so that the chat poll
    ''' can read it. The file name is the conversation ID, an underscore and a fixed suffix. The
    ''' file is written only once; an existing file is left as it is. The text is "Responding to
    ''' your request:" plus InputArgList(1), and the responder is the request's Source.
    ''' </summary>
    Private Sub PrepareChatFileFromChatReq(ByVal oRequestStruct As TickerContext.RequestStruct)


        Try

            Dim oXMLDoc, oXMLDocOuter As XmlDocument
            Dim sErrs As String = String.Empty
            Dim sSenderID As String = oRequestStruct.ConversationID & "_" & "11111111"
            Dim sEncryptedMsg, sEncryptedAESKey, sEncryptedIV As String
            Dim sb As StringBuilder

            oXMLDoc = New XmlDocument
            oXMLDocOuter = New XmlDocument
            sb = New StringBuilder

            sEncryptedMsg = String.Empty
            sEncryptedAESKey = String.Empty
            sEncryptedIV = String.Empty

            'Save just the chat content
            If File.Exists(Me.msChatDir & sSenderID & ".xml") = False Then

                sb.Append("Responding to your request:" & ControlChars.NewLine)

                ' With fewer than two arguments, the message holds only the heading line.
                If oRequestStruct.InputArgList.Count > 1 Then
                    sb.Append(oRequestStruct.InputArgList(1))
                End If

                oXMLDoc.LoadXml("<Chat><ConvID /><Txt /><FileName /><Responder /></Chat>")
                oXMLDoc.SelectSingleNode("//Chat/ConvID").InnerText = oRequestStruct.ConversationID
                oXMLDoc.SelectSingleNode("//Chat/Txt").InnerText = sb.ToString
                oXMLDoc.SelectSingleNode("//Chat/Responder").InnerText = oRequestStruct.Source

                ' The chat XML is AES-encrypted with the key and IV carried by the request struct.
                FileCryptUtil.AESEncryptString(oXMLDoc.OuterXml, _
                                    oRequestStruct.AESKeyBytes, _
                                    oRequestStruct.AESIVBytes, _
                                    sEncryptedMsg, _
                                    sErrs)

                ' The key and IV are Base64-encoded and then RSA-encrypted into the envelope.
                FileCryptUtil.RSAEncryptString(Convert.ToBase64String(oRequestStruct.AESKeyBytes), sEncryptedAESKey, sErrs)

                FileCryptUtil.RSAEncryptString(Convert.ToBase64String(oRequestStruct.AESIVBytes), sEncryptedIV, sErrs)

                oXMLDocOuter.LoadXml("<msg><PLvl /><aeskey /><aesiv /><encryptstr /></msg>")
                oXMLDocOuter.SelectSingleNode("//msg/PLvl").InnerText = "pub"
                oXMLDocOuter.SelectSingleNode("//msg/aeskey").InnerText = sEncryptedAESKey
                oXMLDocOuter.SelectSingleNode("//msg/aesiv").InnerText = sEncryptedIV
                oXMLDocOuter.SelectSingleNode("//msg/encryptstr").InnerText = sEncryptedMsg
                oXMLDocOuter.Save(Me.msChatDir & sSenderID & ".xml")


            End If

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Loads the selected request into the detail fields. Nothing happens when the selected request
    ''' ID in column 1 equals the one already in moSelectedRequestStruct, so selecting the same row
    ''' again keeps a typed manual response. A different selection clears every field first.
    ''' </summary>
    Private Sub lvRequests_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lvRequests.SelectedIndexChanged

        Dim sStep As String = String.Empty
        Dim sFileName As String
        Dim sCurrReqID As String

        sFileName = String.Empty
        sCurrReqID = String.Empty

        Me.lblDealerContact.Visible = False
        Try
            ' Any failure while reading the current ID leaves it empty.
            sCurrReqID = Me.moSelectedRequestStruct.ReqID
        Catch ex As Exception
        End Try
        If sCurrReqID Is Nothing Then
            sCurrReqID = String.Empty
        End If
        Try
            If Me.lvRequests.SelectedIndices.Count > 0 Then
                sFileName = lvRequests.Items(Me.lvRequests.SelectedIndices(0)).SubItems(1).Text
            End If
        Catch ex As Exception
        End Try

        If sFileName.Equals(sCurrReqID) = False Then
            Me.txtReqInputMake.Text = String.Empty
            Me.txtReqInputModel.Text = String.Empty
            Me.txtReqInputYear.Text = String.Empty
            Me.txtReqInputComp.Text = String.Empty
            Me.txtReqInputZip.Text = String.Empty
            Me.txtReqInputPart.Text = String.Empty
            Me.txtReqInputComments.Text = String.Empty
            Me.txtRespMatch.Text = String.Empty
            Me.txtRespExtraInfo.Text = String.Empty
            Me.txtManualResp.Text = String.Empty
            Me.btnSendManualResp.Visible = False
            Me.txtManualResp.ReadOnly = True
            If Me.lvRequests.SelectedIndices.Count > 0 Then
                Cursor = Cursors.WaitCursor

                Try

                    Dim i As Integer
                    Dim sInitErr As String = String.Empty
                    Dim sManRespFile As String
                    Dim sb As StringBuilder
                    Dim sManRespText As String = String.Empty

                    Me.moSelectedRequestStruct = New TickerContext.RequestStruct
                    Me.moSelectedResponseStruct = New TickerContext.ResponseStruct

                    sb = New StringBuilder

                    '<LOAD REQUEST INPUTS FROM LVREQUESTS>
                    sStep = "Loading request inputs from request file"
                    ' The request struct loads with the recent flag set to True. Its response
                    ' struct supplies the output fields below.
                    If Utils.LoadRequestStructFromFile(sFileName, _
                                            Me.moSelectedRequestStruct, _
                                            True, _
                                            Me.moSelectedResponseStruct, _
                                            Me.msRootDataDirectory, _
                                            sInitErr) = False Then

                        Throw New Exception(sInitErr)

                    End If

                    ' Columns 9 to 15 hold input arguments 0 to 6: make, model, year, component,
                    ' part, comments and zip code.
                    Me.txtReqInputMake.Text = Me.lvRequests.Items(Me.lvRequests.SelectedIndices(0)).SubItems(9).Text
                    Me.txtReqInputModel.Text = Me.lvRequests.Items(Me.lvRequests.SelectedIndices(0)).SubItems(10).Text
                    Me.txtReqInputYear.Text = Me.lvRequests.Items(Me.lvRequests.SelectedIndices(0)).SubItems(11).Text
                    Me.txtReqInputComp.Text = Me.lvRequests.Items(Me.lvRequests.SelectedIndices(0)).SubItems(12).Text
                    Me.txtReqInputPart.Text = Me.lvRequests.Items(Me.lvRequests.SelectedIndices(0)).SubItems(13).Text
                    Me.txtReqInputComments.Text = Me.lvRequests.Items(Me.lvRequests.SelectedIndices(0)).SubItems(14).Text
                    Me.txtReqInputZip.Text = Me.lvRequests.Items(Me.lvRequests.SelectedIndices(0)).SubItems(15).Text

                    If Me.moSelectedResponseStruct.OutputArgList.Count > 0 Then
                        'Fill the fields in the response output group box, if applicable
                        Me.txtRespMatch.Text = Me.moSelectedResponseStruct.OutputArgList(0)
                        ' Output argument 0 fills the match field, and the remaining arguments are
                        ' joined one per line.
                        For i = 1 To Me.moSelectedResponseStruct.OutputArgList.Count - 1
                            sb.Append(Me.moSelectedResponseStruct.OutputArgList(i) & ControlChars.NewLine)
                        Next i
                        Me.txtRespExtraInfo.Text = sb.ToString
                    End If

                    sManRespFile = Me.msRootDataDirectory & "outq" & System.IO.Path.DirectorySeparatorChar & "man_resp" & System.IO.Path.DirectorySeparatorChar & sFileName & ".xml"
                    ' An existing man_resp file means a reply was already sent, so its text is
                    ' shown read-only. Otherwise the reply box opens for editing and the send
                    ' button appears.
                    If IO.File.Exists(sManRespFile) = True Then
                        If Utils.LoadManRespFromFile(sFileName, Me.moSelectedRequestStruct.AESKeyBytes, Me.moSelectedRequestStruct.AESIVBytes, sManRespText, Me.msRootDataDirectory, sInitErr) = True Then
                            Me.txtManualResp.Text = sManRespText
                        End If
                    Else
                        Me.btnSendManualResp.Visible = True
                        Me.txtManualResp.ReadOnly = False
                    End If

                    ' Viewed state changes in three places: the file on disk, the row font and
                    ' moUnviewedReqList. The Requests icon clears when the list becomes empty.
                    Utils.SetReqViewed(Me.msRootDataDirectory, sFileName)
                    lvRequests.Items(Me.lvRequests.SelectedIndices(0)).Font = New System.Drawing.Font(Me.LISTVIEWFONTNAME, Me.LISTVIEWFONTSIZE, FontStyle.Regular)
                    If Me.moUnviewedReqList.Contains(sFileName) = True Then
                        SyncLock (Me.moTickerContext)
                            Try
                                Me.moUnviewedReqList.Remove(sFileName)
                            Catch ex As Exception

                            End Try
                        End SyncLock
                    End If
                    If Me.moUnviewedReqList.Count = 0 Then
                        Me.UpdateTabPageImage(TabPageEnum.Requests, 0)
                    End If
                    ' The dealer contact link appears only for requests whose destination is a
                    ' dealer.
                    If Utils.RequestDestIsDealer(Me.moSelectedRequestStruct.Destination) = True Then
                        Me.lblDealerContact.Visible = True
                    End If
                Catch ex As Exception

                    MessageBox.Show(sStep & "; " & ex.Message)

                Finally

                    Cursor = Cursors.Default

                End Try

            End If
        End If

    End Sub

    ''' <summary>
    ''' Sends the typed reply for the selected request through Utils.PostManualResponse, passing
    ''' both response page names and the chat routine name. On success the box locks and the button
    ''' hides, the same state as for a request whose man_resp file already exists.
    ''' </summary>
    Private Sub btnSendManualResp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSendManualResp.Click

        Try

            Dim sErrs As String = String.Empty
            Dim bRetVal As Boolean = False
            Dim sMsg As String = Me.txtManualResp.Text.Trim

            ' The text is trimmed first, so whitespace alone counts as empty.
            If sMsg.Length = 0 Then

                MessageBox.Show("Please enter some response text")
                Exit Try

            End If

            bRetVal = Utils.PostManualResponse(sMsg, Me.moSelectedRequestStruct, Me.msRootDataDirectory, Me.msManualRespPageURL, Me.msDealerRespPageURL, _
                                      INITIATECHATROUTINE, Me.moMsgPeerSettings, Me.moMsgPeerSecureSettings, Me.moTickerContext, Me.moProxy, sErrs)

            If bRetVal = True Then
                Me.txtManualResp.ReadOnly = True
                Me.btnSendManualResp.Visible = False
            Else
                MessageBox.Show("Unable to send response: " & sErrs)
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the modal new-request dialog, fetching the catalog only while moCompList is empty. The
    ''' dialog is given the catalog fields directly and is disposed by moDealerReqDialog_FormClosed.
    ''' </summary>
    Private Sub btnNewRequest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNewRequest.Click
        Dim bPopVehDetsRetVal As Boolean
        Dim sPopVehDetsErrs As String = String.Empty


        If Me.moCompList.Count = 0 Then
            bPopVehDetsRetVal = Me.PopulateVehicleDetails(sPopVehDetsErrs)
        Else
            bPopVehDetsRetVal = True
        End If
        If bPopVehDetsRetVal = True Then
            Me.moDealerReqDialog = New DealerReqDialog()
            Me.moDealerReqDialog.ParentGUI = Me
            Me.moDealerReqDialog.ComponentList = Me.moCompList
            Me.moDealerReqDialog.MakeList = Me.moMakesList
            Me.moDealerReqDialog.ModelHT = Me.moModelsHT
            Me.moDealerReqDialog.PartHT = Me.moPartsHT
            Me.moDealerReqDialog.ShowDialog()
        Else
            MessageBox.Show("Error preparing request form: " & sPopVehDetsErrs)
        End If

    End Sub

    ''' <summary>
    ''' Splits the request's Source on '|' and passes the second field to the contact dialog
    ''' together with msBaseContactInfoURL. Example: "abc|123" passes "123". A Source with no '|'
    ''' shows the unavailable message.
    ''' </summary>
    Private Sub lblDealerContact_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblDealerContact.LinkClicked

        Dim saSourceArray() As String
        Dim sSource As String

        Try
            sSource = Me.moSelectedRequestStruct.Source
            saSourceArray = Me.moSelectedRequestStruct.Source.Split("|"c)

            If saSourceArray.Length < 2 Then
                MessageBox.Show("Dealer contact information unavailable")
            Else

                Me.moDealerContactDialog = New DealerContactDialog(Me.msBaseContactInfoURL, saSourceArray(1))
                Me.moDealerContactDialog.ShowDialog()

            End If

        Catch ex As Exception

            MessageBox.Show(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Same lookup for the selected dealer response, whose Source is in column 6.
    ''' </summary>
    Private Sub lblDealerRespContact_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblDealerRespContact.LinkClicked

        Dim saSourceArray() As String
        Dim sSource As String

        Try
            If Me.lvMyRequestResponses.SelectedIndices.Count > 0 Then
                sSource = Me.lvMyRequestResponses.Items(Me.lvMyRequestResponses.SelectedIndices(0)).SubItems(6).Text
                saSourceArray = sSource.Split("|"c)

                If saSourceArray.Length < 2 Then
                    MessageBox.Show("Dealer contact information unavailable")
                Else

                    Me.moDealerContactDialog = New DealerContactDialog(Me.msBaseContactInfoURL, saSourceArray(1))
                    Me.moDealerContactDialog.ShowDialog()

                End If
            End If

        Catch ex As Exception

            MessageBox.Show(ex.Message)

        End Try

    End Sub
    ''' <summary>
    ''' Disposing on close frees the dialog, and a new one is created on each click.
    ''' </summary>
    Private Sub moDealerContactDialog_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles moDealerContactDialog.FormClosed
        Me.moDealerContactDialog.Dispose()
    End Sub
    Private Sub moDealerReqDialog_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles moDealerReqDialog.FormClosed
        Me.moDealerReqDialog.Dispose()
    End Sub
    ''' <summary>
    ''' Shows the responses stored in moInitChatLVIHT for the selected request's ID in column 0.
    ''' Clearing first removes the previous rows from this grid; those same items are kept in the
    ''' table, so they can be added again on a later selection.
    ''' </summary>
    Private Sub lvMyRequests_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lvMyRequests.SelectedIndexChanged
        Dim oLVIList As List(Of ListViewItem)
        Dim sManReqID As String
        Me.lvMyRequestResponses.Items.Clear()
        Me.txtMyRequestsRespTxt.Text = String.Empty
        If Me.lvMyRequests.SelectedIndices.Count > 0 Then
            Try
                sManReqID = Me.lvMyRequests.Items(Me.lvMyRequests.SelectedIndices(0)).SubItems(0).Text
                If Me.moInitChatLVIHT.ContainsKey(sManReqID) = True Then
                    oLVIList = CType(Me.moInitChatLVIHT.Item(sManReqID), List(Of ListViewItem))
                    Me.lvMyRequestResponses.Items.AddRange(oLVIList.ToArray)
                End If
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        End If
    End Sub
End Class

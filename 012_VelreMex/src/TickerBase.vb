Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Threading
Imports LanviTra
Imports LanviTra.Common
''' <summary>
''' Base of the ticker's main window. It loads the message-peer settings, holds the lists and
''' tables shared with TickerContext (changed only under SyncLock moTickerContext), runs the two
''' polling loops on background threads and opens one chat dialog per conversation. The derived
''' form owns the grids and overrides the grid and polling methods.
''' </summary>
Public Class TickerBase
    Inherits System.Windows.Forms.Form

    Protected Const LISTVIEWFONTNAME As String = "Microsoft Sans Serif"
    Protected Const LISTVIEWFONTSIZE As Single = 8.25!

    Public Delegate Sub AddReqToGridCallback(ByVal oLVI As ListViewItem, ByVal iNewPosition As Integer)
    Public Delegate Sub AddChatToGridCallback(ByVal oLVI As ListViewItem, ByVal iNewPosition As Integer)
    Public Delegate Sub AddInitChatReqToGridCallback(ByVal oLVI As ListViewItem)
    Public Delegate Sub ReplaceChatGridContentsCallback(ByVal oLVIArray() As ListViewItem, ByVal iSelectedPosition As Integer)
    Public Delegate Sub SetConversationViewedCallback(ByVal sConvID As String)
    Public Delegate Sub SetConversationNotViewedCallback(ByVal sConvID As String)

    ''' <summary>
    ''' Picks the chat dialog class opened by LaunchOrFocusChatDialog.
    ''' </summary>
    Public Enum UITypeEnum
        Vehicle
    End Enum

    ''' <summary>
    ''' Tabs: image 0 normal, 1 unviewed items. Requests: image 0 internet, 1 dealer.
    ''' </summary>
    Friend WithEvents moTabImageList As ImageList
    Friend WithEvents moRequestImageList As ImageList

    Friend moTickerContext As TickerContext
    Friend msRootDataDirectory As String
    Friend msReqDir As String
    Friend msChatDir As String
    Friend msBaseContactInfoURL As String
    Friend moMsgPeerSettings As MsgPeerSettingsStruct
    Friend moMsgPeerSecureSettings As MsgPeerSecureSettingsStruct
    Friend moProxy As WebProxy
    ''' <summary>
    ''' The new-request script (Bin\TickerOnNewReq.dll), or Nothing when there is none.
    ''' </summary>
    Friend moNewReqScript As ITickerNewRequest

    Friend moSelectedRequestStruct As TickerContext.RequestStruct
    Friend moSelectedResponseStruct As TickerContext.ResponseStruct

    Friend moReqIDList As List(Of String)
    Friend moInitChatReqIDList As List(Of String)
    Friend moAlternateReqIDList As List(Of String)
    Friend moUnviewedReqList As List(Of String)
    Friend moUnviewedConvList As List(Of String)
    Friend moUnviewedManReqList As List(Of String)
    Friend moUnviewedManRespList As List(Of String)
    Friend moChatTxmnIDList As List(Of String)
    Friend moConvIDList As List(Of String)
    Friend moReqLVIList As List(Of ListViewItem)
    Friend moChatLVIList As List(Of ListViewItem)
    ''' <summary>
    ''' ConvID to ReqID; ConvID to List(Of String) of transmission IDs; original ReqID to List(Of
    ''' String) of response IDs; original ReqID to List(Of ListViewItem); ConvID to open ChatDlgBase.
    ''' </summary>
    Friend moConvReqHT As Hashtable
    Friend moConvTxmnListHT As Hashtable
    Friend moManReqRespHT As Hashtable
    Friend moInitChatLVIHT As Hashtable
    Friend moChatDlgBaseHT As Hashtable

    Friend miReqSortColumn As Integer
    Friend mbReqSortDescending As Boolean
    Friend miChatSortColumn As Integer
    Friend mbChatSortDescending As Boolean
    Friend msSelectedConvID As String

    Friend mbDoPolling As Boolean
    Friend mbInitialRequestPollDone As Boolean
    Friend mbInitialChatPollDone As Boolean
    Friend mbManRequestsLoaded As Boolean
    Friend mbAllListsLoaded As Boolean
    Friend miPollPauseIntervalMS As Integer

    Public Sub New()

        Dim sStep As String = String.Empty
        Dim sErrs As String = String.Empty

        moTabImageList = New ImageList
        moRequestImageList = New ImageList
        moTabImageList.Images.AddRange({BlankImage(Color.Transparent), BlankImage(Color.OrangeRed)})
        moRequestImageList.Images.AddRange({BlankImage(Color.Transparent), BlankImage(Color.SteelBlue)})

        moReqIDList = New List(Of String)
        moInitChatReqIDList = New List(Of String)
        moAlternateReqIDList = New List(Of String)
        moUnviewedReqList = New List(Of String)
        moUnviewedConvList = New List(Of String)
        moUnviewedManReqList = New List(Of String)
        moUnviewedManRespList = New List(Of String)
        moChatTxmnIDList = New List(Of String)
        moConvIDList = New List(Of String)
        moReqLVIList = New List(Of ListViewItem)
        moChatLVIList = New List(Of ListViewItem)
        moConvReqHT = New Hashtable
        moConvTxmnListHT = New Hashtable
        moManReqRespHT = New Hashtable
        moInitChatLVIHT = New Hashtable
        moChatDlgBaseHT = New Hashtable

        ' Newest first in both grids.
        miReqSortColumn = TickerContext.RequestColsEnum.ReqTime
        mbReqSortDescending = True
        miChatSortColumn = TickerContext.ChatColsEnum.LastTxmnTime
        mbChatSortDescending = True
        msSelectedConvID = String.Empty
        miPollPauseIntervalMS = 2000

        moTickerContext = TickerContext.Instance
        moTickerContext.ParentTickerGUI = Me

        Try
            sStep = "Finding the data directory"
            msRootDataDirectory = GetRootDataDirectory(sErrs)
            If msRootDataDirectory.Length = 0 Then
                Throw New Exception(sErrs)
            End If
            msRootDataDirectory = msRootDataDirectory & Path.DirectorySeparatorChar
            ' CTMsgWorker archives every request it has handled in inq/reqarch, with its response
            ' in outq/resparch, and writes chat files to inq/chat.
            msReqDir = msRootDataDirectory & "inq" & Path.DirectorySeparatorChar & "reqarch"
            msChatDir = msRootDataDirectory & "inq" & Path.DirectorySeparatorChar & "chat" & Path.DirectorySeparatorChar
            For Each sDir As String In {msReqDir, msChatDir, msRootDataDirectory & "outq" & Path.DirectorySeparatorChar & "man_req", _
                                        msRootDataDirectory & "outq" & Path.DirectorySeparatorChar & "man_resp"}
                Directory.CreateDirectory(sDir)
            Next

            sStep = "Reading message peer settings"
            If GetMsgPeerConfigSettings(moMsgPeerSettings, sErrs) = False Then
                Throw New Exception(sErrs)
            End If
            If FileCryptUtil.GetDecryptedMsgPeerSettings(moMsgPeerSecureSettings, sErrs) = False Then
                Throw New Exception(sErrs)
            End If
            moProxy = New WebProxy()
            If moMsgPeerSecureSettings.UseProxy = True Then
                GetNetworkProxyFromStruct(moMsgPeerSecureSettings, moProxy, sErrs)
            End If

            sStep = "Loading the new-request script"
            moNewReqScript = LoadNewReqScript()

        Catch ex As Exception
            MessageBox.Show(sStep & "; " & ex.Message)
        End Try

    End Sub

    Private Shared Function BlankImage(ByVal oColor As Color) As Image
        Dim oImage As New Bitmap(16, 16)
        Using oGraphics As Graphics = Graphics.FromImage(oImage)
            oGraphics.Clear(oColor)
        End Using
        Return oImage
    End Function

    ''' <summary>
    ''' Creates the class of &lt;CTSIPC_HOME&gt;Bin\TickerOnNewReq.dll that implements
    ''' ITickerNewRequest. No file, or no such class, means no script.
    ''' </summary>
    Private Shared Function LoadNewReqScript() As ITickerNewRequest
        Dim sErrs As String = String.Empty
        Dim sFile As String = Path.Combine(GetCTSIPCHome(sErrs), Constants.BINSUBDIR, Constants.TICKERONNEWREQBINARYFILE)
        If File.Exists(sFile) = False Then
            Return Nothing
        End If
        For Each oType As Type In Assembly.LoadFrom(sFile).GetTypes()
            If oType.IsClass AndAlso Not oType.IsAbstract AndAlso GetType(ITickerNewRequest).IsAssignableFrom(oType) Then
                Return CType(Activator.CreateInstance(oType), ITickerNewRequest)
            End If
        Next
        Return Nothing
    End Function

    Protected Friend Overridable Sub AddReqToGrid(ByVal oLVI As ListViewItem, ByVal iNewPosition As Integer)
    End Sub

    Protected Friend Overridable Sub AddChatToGrid(ByVal oLVI As ListViewItem, ByVal iNewPosition As Integer)
    End Sub

    Protected Friend Overridable Sub AddInitChatReqToGrid(ByVal oLVI As ListViewItem)
    End Sub

    Protected Friend Overridable Sub ReplaceChatGridContents(ByVal oLVIArray() As ListViewItem, ByVal iSelectedPosition As Integer)
    End Sub

    Protected Overridable Sub PollForNewRequests()
    End Sub

    Protected Overridable Sub PollForNewChats()
    End Sub

    Friend Overridable Sub SetConversationViewed(ByVal sConvID As String)
    End Sub

    Friend Overridable Sub MarkConversationViewed(ByVal sConvID As String, ByVal oChatTxmnIDList As List(Of String))
    End Sub

    ''' <summary>
    ''' Starts both polling loops. They are background threads, so they end with the window.
    ''' </summary>
    Protected Sub Do_TickerGUI_Load()
        mbDoPolling = True
        For Each oLoop As ThreadStart In {New ThreadStart(AddressOf PollForNewRequests), New ThreadStart(AddressOf PollForNewChats)}
            Dim oThread As New Thread(oLoop)
            oThread.IsBackground = True
            oThread.Start()
        Next
    End Sub

    Protected Sub Do_ExitToolStripMenuItem_Click()
        mbDoPolling = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' The user guide and the support request open in the browser at their addresses in
    ''' CTGlobal.config, as in the console.
    ''' </summary>
    Protected Sub Do_UserGuideToolStripMenuItem_Click()
        Dim sErrors As String = String.Empty
        If Not Common.OpenGlobalConfigPage(Constants.XMLUSERGUIDEURLTAG, sErrors) Then MessageBox.Show(sErrors)
    End Sub

    Protected Sub Do_SubmitSupportRequestToolStripMenuItem_Click()
        Dim sErrors As String = String.Empty
        If Not Common.OpenGlobalConfigPage(Constants.XMLSUPPORTREQUESTURLTAG, sErrors) Then MessageBox.Show(sErrors)
    End Sub

    Protected Sub Do_lvConversations_SelectedIndexChanged(ByVal lvConversations As ListView)
        If lvConversations.SelectedIndices.Count > 0 Then
            msSelectedConvID = lvConversations.Items(lvConversations.SelectedIndices(0)).SubItems(TickerContext.ChatColsEnum.ConversationID).Text
        Else
            msSelectedConvID = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Opens the chat of the double-clicked conversation with the key of its request.
    ''' </summary>
    Protected Sub Do_lvConversations_DoubleClick(ByVal lvConversations As ListView, ByVal eUIType As UITypeEnum)

        Dim sStep As String = String.Empty
        Dim oRequestStruct As New TickerContext.RequestStruct
        Dim oResponseStruct As New TickerContext.ResponseStruct

        Try
            If lvConversations.SelectedIndices.Count > 0 Then
                Dim oLVI As ListViewItem = lvConversations.Items(lvConversations.SelectedIndices(0))
                If Utils.LoadRequestStructFromFile(oLVI.SubItems(TickerContext.ChatColsEnum.ReqID).Text, oRequestStruct, False, oResponseStruct, msRootDataDirectory, sStep) = False Then
                    Throw New Exception(sStep)
                End If
                If LaunchOrFocusChatDialog(oLVI.SubItems(TickerContext.ChatColsEnum.ConversationID).Text, oRequestStruct, eUIType, sStep) = False Then
                    Throw New Exception(sStep)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Brings the conversation's open dialog forward, or opens a new one.
    ''' </summary>
    Friend Overridable Function LaunchOrFocusChatDialog(ByVal sConvID As String, ByVal oRequestStruct As TickerContext.RequestStruct, _
                                            ByVal eUIType As UITypeEnum, ByRef sErrors As String) As Boolean

        Dim oDialog As ChatDlgBase

        Try
            If moChatDlgBaseHT.ContainsKey(sConvID) Then
                oDialog = CType(moChatDlgBaseHT(sConvID), ChatDlgBase)
                If oDialog.WindowState = FormWindowState.Minimized Then
                    oDialog.WindowState = FormWindowState.Normal
                End If
                oDialog.Activate()
            Else
                ' Vehicle is the only UI type.
                oDialog = New ChatDialogVehicle()
                oDialog.ParentRequestStruct = oRequestStruct
                oDialog.ParentTickerGUI = Me
                oDialog.MsgPeerSettings = moMsgPeerSettings
                oDialog.MsgPeerSecureSettings = moMsgPeerSecureSettings
                oDialog.WebRequestProxy = moProxy
                SyncLock (moTickerContext)
                    moChatDlgBaseHT.Add(sConvID, oDialog)
                End SyncLock
                oDialog.Show()
                oDialog.InitForm()
            End If
            Return True
        Catch ex As Exception
            sErrors = ex.Message
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Back to the request from its chat: brings the ticker forward; the form holding the grids
    ''' selects the request's row.
    ''' </summary>
    Friend Overridable Sub ReSelectReqFromChatDlg(ByVal sReqID As String)
        Me.Activate()
    End Sub

    Friend Sub RemoveChatDialogFromHT(ByVal sConvID As String)
        SyncLock (moTickerContext)
            moChatDlgBaseHT.Remove(sConvID)
        End SyncLock
    End Sub

End Class

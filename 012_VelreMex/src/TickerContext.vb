''' <summary>
''' Acts as a single shared coordinator that keeps the ticker window's request and chat collections
''' in step with its list grids. The window object assigned to ParentTickerGUI owns every list and
''' table these methods touch, and TickerContext keeps no collection of its own, so that property
''' must be set before any Add, Update or Remove method runs. New rows are deduplicated by ID and
''' appended to the window's row list. They are then sorted with one of the nested comparers, using
''' the window's current sort column and direction, and handed back to the window with the row index
''' to insert at or keep selected. AddOnce and Remove pairs track unviewed items, and the enums give
''' the SubItems positions that every lookup and comparer reads.
''' </summary>
Friend Class TickerContext


#Region "Private Variables"

    Private Shared moInstance As TickerContext
    Private moTickerGUI As TickerBase
    Private miSortCol As RequestColsEnum

#End Region

#Region "Properties"

    ''' <summary>
    ''' Created lazily on the first read; every later read returns that same object, so all callers
    ''' share one ParentTickerGUI.
    ''' </summary>
    Public Shared ReadOnly Property Instance As TickerContext
        Get

            If moInstance Is Nothing Then
                moInstance = New TickerContext
            End If

            Return moInstance
        End Get
    End Property

    ''' <summary>
    ''' The window whose lists, tables and grid methods every collection method works on; those
    ''' methods dereference it without a check.
    ''' </summary>
    Friend Property ParentTickerGUI As TickerBase
        Get
            Return moTickerGUI
        End Get
        Set(value As TickerBase)
            moTickerGUI = value
        End Set
    End Property


#End Region

#Region "Constructors"

    ''' <summary>
    ''' Private so that the only instance is the one Instance creates.
    ''' </summary>
    Private Sub New()

        Dim sSource As String = String.Empty

        Try



        Catch oEx As Exception

        End Try

    End Sub

#End Region

#Region "Structures"

    ''' <summary>
    ''' SubItems positions of a chat grid row, read by UpdateChatCollection and
    ''' ChatListViewItemComparer; reordering these values changes which cell each lookup reads.
    ''' </summary>
    Friend Enum ChatColsEnum
        ReqID = 0
        ConversationID = 1
        ReqTime = 2
        LastTxmnTime = 3
        Privacy = 4
        User = 5
        Source = 6
        Routine = 7
        Inarg1 = 8
        Inarg2 = 9
        Inarg3 = 10
        Inarg4 = 11
        Inarg5 = 12
    End Enum

    ''' <summary>
    ''' SubItems positions of a request grid row, where Image takes position 0 so ReqID sits at 1;
    ''' ReqListViewItemComparer relies on ReqTime being 4.
    ''' </summary>
    Friend Enum RequestColsEnum
        Image = 0
        ReqID = 1
        ConversationID = 2
        FileName = 3
        ReqTime = 4
        Privacy = 5
        User = 6
        Source = 7
        Routine = 8
        Inarg1 = 9
        Inarg2 = 10
        Inarg3 = 11
        Inarg4 = 12
        Inarg5 = 13
    End Enum

    ''' <summary>
    ''' One conversation as handed to UpdateChatCollection; its ChatTxmnList supplies the
    ''' transmission IDs that get recorded.
    ''' </summary>
    Friend Structure ConversationStruct
        Dim ConversationID As String
        Dim ReqID As String
        Dim LastTxmnTime As DateTime
        Dim ChatTxmnList As List(Of ChatTxmnStruct)
    End Structure

    ''' <summary>
    ''' One chat transmission; ChatTxmnComparer orders these by TxmnTime.
    ''' </summary>
    Friend Structure ChatTxmnStruct
        Dim TxmnID As String
        Dim ConversationID As String
        Dim ReqID As String
        Dim TxmnTime As DateTime
        Dim MessageText As String
        Dim FileName As String
        Dim Outbound As Boolean
        Dim Responder As String
    End Structure

    Friend Structure RequestStruct
        Dim ReqID As String
        Dim ReqTime As DateTime
        Dim Privacy As String
        Dim User As String
        Dim Source As String
        Dim Destination As String
        Dim Routine As String
        Dim ConversationID As String
        Dim CallbackDir As String
        Dim InputArgList As List(Of String)
        Dim AESKeyBytes As Byte()
        Dim AESIVBytes As Byte()
    End Structure

    Friend Structure ResponseStruct
        Dim OutputArgList As List(Of String)
        Dim ErrorsString As String
        Dim WarningsString As String
    End Structure

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Registers a conversation's transmission IDs and grid row, re-sorts the chat rows and updates
    ''' the grid. If the conversation is new, the row is inserted at its sorted position; otherwise
    ''' the whole grid is replaced and the selected conversation is kept selected. Any exception is
    ''' swallowed and earlier steps stay applied.
    ''' </summary>
    Friend Sub UpdateChatCollection(ByVal oLVI As ListViewItem, ByVal oConversationStruct As ConversationStruct)

        Dim bAdded As Boolean
        Try
            Dim sMessageText As String = String.Empty
            Dim sConversationID As String = oLVI.SubItems(ChatColsEnum.ConversationID).Text
            Dim iStartIdx As Integer = -1
            Dim iConvoIdx As Integer = -1
            Dim iSelectedRow As Integer = -1
            Dim sSelectedConversationID As String = String.Empty
            Dim oChatTxmnIDList As List(Of String) = New List(Of String)

            ' An existing ID list for this conversation is reused, so new transmission IDs are
            ' appended to what was already recorded.
            If moTickerGUI.moConvTxmnListHT(oConversationStruct.ConversationID) IsNot Nothing Then
                oChatTxmnIDList = CType(moTickerGUI.moConvTxmnListHT(oConversationStruct.ConversationID), List(Of String))
            End If

            ' Each ID goes both into the window-wide list and into the per-conversation list,
            ' skipping IDs already present, so resending the same transmissions adds nothing.
            For Each oTxmnStruct As ChatTxmnStruct In oConversationStruct.ChatTxmnList
                If Not moTickerGUI.moChatTxmnIDList.Contains(oTxmnStruct.TxmnID) Then
                    moTickerGUI.moChatTxmnIDList.Add(oTxmnStruct.TxmnID)
                End If

                If Not oChatTxmnIDList.Contains(oTxmnStruct.TxmnID) Then
                    oChatTxmnIDList.Add(oTxmnStruct.TxmnID)
                End If
            Next

            ' Stores the list under the conversation key, adding an entry the first time and
            ' overwriting it afterwards.
            If moTickerGUI.moConvTxmnListHT(oConversationStruct.ConversationID) Is Nothing Then
                moTickerGUI.moConvTxmnListHT.Add(oConversationStruct.ConversationID, oChatTxmnIDList)
            Else
                moTickerGUI.moConvTxmnListHT(oConversationStruct.ConversationID) = oChatTxmnIDList
            End If

            ' A known conversation keeps one row: only the first row whose ConversationID cell
            ' matches is swapped for the new item, so the row count does not grow.
            If Not moTickerGUI.moConvIDList.Contains(oConversationStruct.ConversationID) Then
                bAdded = True
                moTickerGUI.moConvIDList.Add(oConversationStruct.ConversationID)
                moTickerGUI.moChatLVIList.Add(oLVI)
            Else
                For iTempIndex As Integer = 0 To moTickerGUI.moChatLVIList.Count - 1
                    If moTickerGUI.moChatLVIList(iTempIndex).SubItems(ChatColsEnum.ConversationID).Text = oConversationStruct.ConversationID Then
                        moTickerGUI.moChatLVIList(iTempIndex) = oLVI
                        Exit For
                    End If
                Next
            End If

            ' Sorted by the window's current chat sort column and direction before any index is
            ' looked up, because the grid indexes below must match the sorted order.
            If moTickerGUI.moChatLVIList.Count > 1 Then
                moTickerGUI.moChatLVIList.Sort(New ChatListViewItemComparer(moTickerGUI.miChatSortColumn, moTickerGUI.mbChatSortDescending))
            End If

            ' The new row's index is found by scanning the sorted list for its conversation ID.
            ' For example, if it sorts third, AddChatToGrid receives 2. The index stays -1 only if
            ' no row cell equals the structure's ConversationID.
            If bAdded Then

                Dim iIndex As Integer = 0
                For Each oLVITemp As ListViewItem In moTickerGUI.moChatLVIList
                    If oLVITemp.SubItems(ChatColsEnum.ConversationID).Text = oConversationStruct.ConversationID Then
                        iConvoIdx = iIndex
                        Exit For
                    End If
                    iIndex += 1
                Next

                moTickerGUI.AddChatToGrid(oLVI, iConvoIdx)

            Else

                ' Sorting can move rows, so the selected conversation is located again by ID.
                ' iSelectedRow stays -1 when nothing is selected or the ID is not found.
                sSelectedConversationID = moTickerGUI.msSelectedConvID

                If sSelectedConversationID.Length > 0 Then

                    Dim iIndex As Integer = 0
                    For Each oLVITemp As ListViewItem In moTickerGUI.moChatLVIList
                        If oLVITemp.SubItems(ChatColsEnum.ConversationID).Text = sSelectedConversationID Then
                            iSelectedRow = iIndex
                            Exit For
                        End If
                        iIndex += 1
                    Next

                End If

                ' The grid receives a fixed array copy of the sorted rows in place of the window's
                ' list itself.
                Dim oArray(0 To moTickerGUI.moChatLVIList.Count - 1) As ListViewItem
                moTickerGUI.moChatLVIList.CopyTo(oArray)
                moTickerGUI.ReplaceChatGridContents(oArray, iSelectedRow)

            End If

            ' An already open and initialized chat dialog for this conversation reloads its
            ' transcript so it shows the new transmissions.
            If moTickerGUI.moChatDlgBaseHT.ContainsKey(oConversationStruct.ConversationID) Then
                Dim oChatDialog As ChatDlgBase = CType(moTickerGUI.moChatDlgBaseHT(oConversationStruct.ConversationID), ChatDlgBase)
                If oChatDialog.mbInitialized Then
                    oChatDialog.LoadTranscriptFromFiles(sMessageText)
                End If
            End If


        Catch oEx As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Adds a request row once per ReqID, records the conversation's first request and inserts the
    ''' row into the grid at its sorted position. The cell reads sit outside the Try, so a row
    ''' without those SubItems throws to the caller.
    ''' </summary>
    Friend Sub AddRequestToCollection(ByVal oLVI As ListViewItem)

        Dim sReqID As String = String.Empty
        Dim sConversationID As String = String.Empty
        sReqID = oLVI.SubItems(RequestColsEnum.ReqID).Text
        sConversationID = oLVI.SubItems(RequestColsEnum.ConversationID).Text

        Try
            If Not moTickerGUI.moReqIDList.Contains(sReqID) Then
                Dim iIndex As Integer
                Dim sMessageText As String = String.Empty
                Dim iSelectedRow As Integer = -1
                Try
                    ' The first request seen for a conversation keeps the mapping, and later
                    ' requests for it do not replace it. Any failure here is ignored so the row is
                    ' still added.
                    If Not moTickerGUI.moConvReqHT.ContainsKey(sConversationID) Then
                        moTickerGUI.moConvReqHT.Add(sConversationID, sReqID)
                    End If
                Catch
                End Try
                moTickerGUI.moReqIDList.Add(sReqID)
                moTickerGUI.moReqLVIList.Add(oLVI)
                ' Sorting happens before the scan, so iSelectedRow is the new row's position in
                ' sorted order. For example, a row that sorts first gives 0.
                moTickerGUI.moReqLVIList.Sort(New ReqListViewItemComparer(moTickerGUI.miReqSortColumn, moTickerGUI.mbReqSortDescending))
                For Each oLVITemp As ListViewItem In moTickerGUI.moReqLVIList
                    If oLVITemp.SubItems(RequestColsEnum.ReqID).Text = sReqID Then
                        iSelectedRow = iIndex
                        Exit For
                    End If
                    iIndex += 1
                Next
                moTickerGUI.AddReqToGrid(oLVI, iSelectedRow)
            End If
        Catch oEx As Exception

        End Try

    End Sub

    ''' <summary>
    ''' A StartNetworkChat row: a dealer's answer to one of the user's own requests (cell 8). Its
    ''' conversation is routed to it, so PollForNewChats decrypts the chat with its key.
    ''' </summary>
    Friend Sub AddRequestToInitChatCollection(ByVal oLVI As ListViewItem)

        ' Cells are read with the response grid's column positions, not RequestColsEnum.
        Dim sReqID As String = oLVI.SubItems(TickerGUIVehicle.ManRequestResponsesColsEnum.ReqID).Text
        Dim sConversationID As String = oLVI.SubItems(TickerGUIVehicle.ManRequestResponsesColsEnum.ConversationID).Text
        Dim sOrigReqID As String = oLVI.SubItems(TickerGUIVehicle.ManRequestResponsesColsEnum.Inarg1).Text

        ' A repeated ReqID is ignored. Rows are grouped under the original request ID, and a list
        ' is created the first time that ID appears. Nothing here is wrapped in Try, so failures
        ' reach the caller.
        If Not moTickerGUI.moInitChatReqIDList.Contains(sReqID) Then
            moTickerGUI.moInitChatReqIDList.Add(sReqID)
            If Not moTickerGUI.moConvReqHT.ContainsKey(sConversationID) Then
                moTickerGUI.moConvReqHT.Add(sConversationID, sReqID)
            End If
            If moTickerGUI.moInitChatLVIHT(sOrigReqID) Is Nothing Then
                moTickerGUI.moInitChatLVIHT(sOrigReqID) = New List(Of ListViewItem)
            End If
            CType(moTickerGUI.moInitChatLVIHT(sOrigReqID), List(Of ListViewItem)).Add(oLVI)
            moTickerGUI.AddInitChatReqToGrid(oLVI)
        End If

    End Sub

    ''' <summary>
    ''' Keeps at most one copy of each request ID.
    ''' </summary>
    Friend Sub AddRequestToAlternateCollection(ByVal sReqID As String)
        AddOnce(moTickerGUI.moAlternateReqIDList, sReqID)
    End Sub

    ''' <summary>
    ''' Records a response to one of the user's own requests; an empty response ID only
    ''' registers the request.
    ''' </summary>
    Friend Sub AddToManReqRespCollection(ByVal sOrigReqID As String, ByVal sRespID As String)
        If moTickerGUI.moManReqRespHT(sOrigReqID) Is Nothing Then
            moTickerGUI.moManReqRespHT(sOrigReqID) = New List(Of String)
        End If
        ' Calling Length on a Nothing sRespID throws, and there is no Try here, so the exception
        ' reaches the caller.
        If sRespID.Length > 0 Then
            AddOnce(CType(moTickerGUI.moManReqRespHT(sOrigReqID), List(Of String)), sRespID)
        End If
    End Sub

    ''' <summary>
    ''' AddOnce keeps a single copy, so one Remove call fully clears the unviewed mark.
    ''' </summary>
    Friend Sub AddToUnviewedManReqCollection(ByVal sOrigReqID As String)
        AddOnce(moTickerGUI.moUnviewedManReqList, sOrigReqID)
    End Sub

    ''' <summary>
    ''' Removing an ID that is not in the list leaves the list unchanged.
    ''' </summary>
    Friend Sub RemoveFromUnviewedManReqCollection(ByVal sOrigReqID As String)
        moTickerGUI.moUnviewedManReqList.Remove(sOrigReqID)
    End Sub

    Friend Sub AddToUnviewedManRespCollection(ByVal sRespID As String)
        AddOnce(moTickerGUI.moUnviewedManRespList, sRespID)
    End Sub

    Friend Sub RemoveFromUnviewedManRespCollection(ByVal sRespID As String)
        moTickerGUI.moUnviewedManRespList.Remove(sRespID)
    End Sub

    Friend Sub AddToUnviewedConvCollection(ByVal sConversationID As String)
        AddOnce(moTickerGUI.moUnviewedConvList, sConversationID)
    End Sub

    Friend Sub RemoveFromUnviewedConvCollection(ByVal sConversationID As String)
        moTickerGUI.moUnviewedConvList.Remove(sConversationID)
    End Sub

    ''' <summary>
    ''' Uses a linear Contains with the default string equality, so IDs that differ only in case are
    ''' kept as separate entries.
    ''' </summary>
    Private Shared Sub AddOnce(ByVal oList As List(Of String), ByVal sID As String)
        If Not oList.Contains(sID) Then
            oList.Add(sID)
        End If
    End Sub

    ''' <summary>
    ''' Orders request rows by the chosen column, and ties fall back to request time with the newest
    ''' first.
    ''' </summary>
    Friend Class ReqListViewItemComparer
        Implements IComparer(Of ListViewItem)
        Private miColumn As Integer
        Private mbDescending As Boolean

        Public Sub New(iColumn As Integer, bDescending As Boolean)
            miColumn = iColumn
            mbDescending = bDescending
        End Sub

        Public Function Compare(x As ListViewItem, y As ListViewItem) As Integer Implements IComparer(Of ListViewItem).Compare

            Dim sItem1 As String = String.Empty
            Dim dTime1 As DateTime
            Dim sItem2 As String = String.Empty
            Dim dTime2 As DateTime

            Try

                'always get the time for secondary sort
                sItem1 = x.SubItems(TickerContext.RequestColsEnum.ReqTime).Text
                ' Times must match this exact pattern in the current culture, as the rows
                ' format them. If parsing fails, dTime1 keeps its default minimum value and
                ' sItem1 keeps the raw time text, because the column read below is skipped.
                dTime1 = DateTime.ParseExact(sItem1, "M/d/yyyy h:mm:ss tt", System.Globalization.CultureInfo.CurrentCulture)

                ' When time is the sort column, the text is cleared because only dTime1 is
                ' compared below.
                If miColumn <> TickerContext.RequestColsEnum.ReqTime Then
                    sItem1 = x.SubItems(miColumn).Text
                Else
                    sItem1 = String.Empty
                End If

            Catch

            End Try

            Try

                'always get the time for secondary sort
                sItem2 = y.SubItems(TickerContext.RequestColsEnum.ReqTime).Text
                dTime2 = DateTime.ParseExact(sItem2, "M/d/yyyy h:mm:ss tt", System.Globalization.CultureInfo.CurrentCulture)

                If miColumn <> TickerContext.RequestColsEnum.ReqTime Then
                    sItem2 = y.SubItems(miColumn).Text
                Else
                    sItem2 = String.Empty
                End If

            Catch

            End Try

            ' With time as the sort column, the direction flag decides the order of the parsed
            ' times.
            If miColumn = TickerContext.RequestColsEnum.ReqTime Then
                If mbDescending Then
                    Return (-1) * DateTime.Compare(dTime1, dTime2)
                Else
                    Return DateTime.Compare(dTime1, dTime2)
                End If
            Else
                'sort by time if first column is equal
                If sItem1.Equals(sItem2) Then
                    ' On a column tie the later time always comes first, whatever mbDescending
                    ' says. For example, two rows with equal User text put the one at 3:00 PM
                    ' above the one at 1:00 PM.
                    Return (-1) * DateTime.Compare(dTime1, dTime2)
                Else
                    If mbDescending Then
                        ' String.Compare here is culture-sensitive, and negating it reverses the
                        ' order for a descending sort.
                        Return (-1) * String.Compare(sItem1, sItem2)
                    Else
                        Return String.Compare(sItem1, sItem2)
                    End If
                End If
            End If

        End Function
    End Class

    ''' <summary>
    ''' Same ordering rules as ReqListViewItemComparer, but applied to the last transmission time of
    ''' chat rows.
    ''' </summary>
    Friend Class ChatListViewItemComparer
        Implements IComparer(Of ListViewItem)
        Private miColumn As Integer
        Private mbDescending As Boolean

        Public Sub New(iColumn As Integer, bDescending As Boolean)
            miColumn = iColumn
            mbDescending = bDescending
        End Sub

        Public Function Compare(x As ListViewItem, y As ListViewItem) As Integer Implements IComparer(Of ListViewItem).Compare

            Dim sItem1 As String = String.Empty
            Dim dTime1 As DateTime
            Dim sItem2 As String = String.Empty
            Dim dTime2 As DateTime

            Try

                'always get the time for secondary sort
                sItem1 = x.SubItems(ChatColsEnum.LastTxmnTime).Text
                If sItem1.Length = 0 Then
                    ' A conversation with no transmission yet is treated as the latest one. It
                    ' therefore sorts first on a descending time sort and first among column ties.
                    dTime1 = New DateTime(2099, 12, 31)
                Else
                    ' Unlike the request comparer, times here are parsed with the invariant
                    ' culture. A parse failure leaves dTime1 at its default minimum and sItem1
                    ' holding the time text.
                    dTime1 = DateTime.ParseExact(sItem1, "M/d/yyyy h:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
                End If

                'make sure time column not chosen in case we're looking at the listview that shows last txmn time for chats
                If miColumn <> ChatColsEnum.LastTxmnTime Then
                    sItem1 = x.SubItems(miColumn).Text
                Else
                    sItem1 = String.Empty
                End If

            Catch

            End Try

            Try

                'always get the time for secondary sort
                sItem2 = y.SubItems(ChatColsEnum.LastTxmnTime).Text
                If sItem2.Length = 0 Then
                    dTime2 = New DateTime(2099, 12, 31)
                Else
                    dTime2 = DateTime.ParseExact(sItem2, "M/d/yyyy h:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
                End If

                'make sure time column not chosen in case we're looking at the listview that shows last txmn time for chats
                If miColumn <> ChatColsEnum.LastTxmnTime Then
                    sItem2 = y.SubItems(miColumn).Text
                Else
                    sItem2 = String.Empty
                End If

            Catch

            End Try


            If miColumn = ChatColsEnum.LastTxmnTime Then
                If mbDescending Then
                    Return (-1) * DateTime.Compare(dTime1, dTime2)
                Else
                    Return DateTime.Compare(dTime1, dTime2)
                End If
            Else
                'sort by time if first column is equal
                If sItem1.Equals(sItem2) Then
                    ' Ties on the chosen column always put the most recent transmission first,
                    ' regardless of mbDescending.
                    Return (-1) * DateTime.Compare(dTime1, dTime2)
                Else
                    If mbDescending Then
                        Return (-1) * String.Compare(sItem1, sItem2)
                    Else
                        Return String.Compare(sItem1, sItem2)
                    End If
                End If
            End If

        End Function
    End Class


    ''' <summary>
    ''' Orders transmissions oldest first. Equal times compare as 0, and List.Sort does not keep
    ''' their original order.
    ''' </summary>
    Friend Class ChatTxmnComparer
        Implements IComparer(Of ChatTxmnStruct)

        'sort ascending
        Public Function Compare(x As ChatTxmnStruct, y As ChatTxmnStruct) As Integer Implements IComparer(Of ChatTxmnStruct).Compare

            Return DateTime.Compare(x.TxmnTime, y.TxmnTime)

        End Function
    End Class


#End Region

#Region "Events"

    Friend Event ReplaceReqGridContents(ByVal iSelectedRow As Integer)

#End Region


End Class

''' <summary>
''' Holds six process-wide string lists, one per nested class, each reached through its own lazily
''' created Instance. The directory, to-do directory and three file lists act as stacks: AddEntry
''' pushes, GetNextEntry pops the most recently added entry and returns an empty string once nothing
''' is left, and ClearAll empties the list. The result list is only appended to and read back
''' sorted. The classes share no state, and objects built with New are separate from the one
''' Instance returns.
''' </summary>
Public Class SearchFileList

    Public Class SearchFileListDir
        Private Shared moInstance As SearchFileListDir
        ''' <summary>
        ''' Used as a stack whose top is the end of the list, so popping never shifts the other
        ''' items.
        ''' </summary>
        Private moDirList As List(Of String) = New List(Of String)
        Public Sub New()

        End Sub

        Shared ReadOnly Property Instance() As SearchFileListDir
            Get
                ' Created on first use without a lock; later calls return the same object, while
                ' objects made with New get their own lists.
                If moInstance Is Nothing Then
                    moInstance = New SearchFileListDir
                End If
                Return moInstance
            End Get
        End Property

        Sub AddEntry(ByVal sDir As String)
            moDirList.Add(sDir)
        End Sub

        Function GetNextEntry() As String
            ' Returns entries newest first: after adding A, B and C, the calls give C, B, A and
            ' then an empty string, which looks the same as a popped empty entry.
            If moDirList.Count > 0 Then
                GetNextEntry = moDirList(moDirList.Count - 1)
                moDirList.RemoveAt(moDirList.Count - 1)
            Else
                GetNextEntry = String.Empty
            End If
        End Function

        ''' <summary>
        ''' Returns the stored list itself rather than a copy, so any change the caller makes alters
        ''' the stack and later pops.
        ''' </summary>
        Function GetAllEntries() As List(Of String)
            Return moDirList
        End Function

        Sub ClearAll()
            moDirList.Clear()
        End Sub
    End Class
    ''' <summary>
    ''' Same stack behaviour as SearchFileListDir on its own list, without a way to read all entries
    ''' at once.
    ''' </summary>
    Public Class SearchFileListToDoDir
        Private Shared moInstance As SearchFileListToDoDir
        Private moDirList As List(Of String) = New List(Of String)
        Public Sub New()

        End Sub

        Shared ReadOnly Property Instance() As SearchFileListToDoDir
            Get
                If moInstance Is Nothing Then
                    moInstance = New SearchFileListToDoDir
                End If
                Return moInstance
            End Get
        End Property

        Sub AddEntry(ByVal sDir As String)
            moDirList.Add(sDir)
        End Sub

        Function GetNextEntry() As String
            If moDirList.Count > 0 Then
                GetNextEntry = moDirList(moDirList.Count - 1)
                moDirList.RemoveAt(moDirList.Count - 1)
            Else
                GetNextEntry = String.Empty
            End If
        End Function

        Sub ClearAll()
            moDirList.Clear()
        End Sub
    End Class
    ''' <summary>
    ''' This and the next two classes each keep a separate stack of file paths; none of them checks
    ''' what kind of file an entry names.
    ''' </summary>
    Public Class SearchFileListText
        Private Shared moInstance As SearchFileListText
        Private moFileList As List(Of String) = New List(Of String)
        Public Sub New()

        End Sub

        Shared ReadOnly Property Instance() As SearchFileListText
            Get
                If moInstance Is Nothing Then
                    moInstance = New SearchFileListText
                End If
                Return moInstance
            End Get
        End Property

        Sub AddEntry(ByVal sFile As String)
            moFileList.Add(sFile)
        End Sub

        Function GetNextEntry() As String
            If moFileList.Count > 0 Then
                GetNextEntry = moFileList(moFileList.Count - 1)
                moFileList.RemoveAt(moFileList.Count - 1)
            Else
                GetNextEntry = String.Empty
            End If
        End Function

        Sub ClearAll()
            moFileList.Clear()
        End Sub
    End Class
    Public Class SearchFileListOffice
        Private Shared moInstance As SearchFileListOffice
        Private moFileList As List(Of String) = New List(Of String)
        Public Sub New()

        End Sub

        Shared ReadOnly Property Instance() As SearchFileListOffice
            Get
                If moInstance Is Nothing Then
                    moInstance = New SearchFileListOffice
                End If
                Return moInstance
            End Get
        End Property

        Sub AddEntry(ByVal sFile As String)
            moFileList.Add(sFile)
        End Sub

        Function GetNextEntry() As String
            If moFileList.Count > 0 Then
                GetNextEntry = moFileList(moFileList.Count - 1)
                moFileList.RemoveAt(moFileList.Count - 1)
            Else
                GetNextEntry = String.Empty
            End If
        End Function

        Sub ClearAll()
            moFileList.Clear()
        End Sub
    End Class
    Public Class SearchFileListPDF
        Private Shared moInstance As SearchFileListPDF
        Private moFileList As List(Of String) = New List(Of String)
        Public Sub New()

        End Sub

        Shared ReadOnly Property Instance() As SearchFileListPDF
            Get
                If moInstance Is Nothing Then
                    moInstance = New SearchFileListPDF
                End If
                Return moInstance
            End Get
        End Property

        Sub AddEntry(ByVal sFile As String)
            moFileList.Add(sFile)
        End Sub

        Function GetNextEntry() As String
            If moFileList.Count > 0 Then
                GetNextEntry = moFileList(moFileList.Count - 1)
                moFileList.RemoveAt(moFileList.Count - 1)
            Else
                GetNextEntry = String.Empty
            End If
        End Function

        Sub ClearAll()
            moFileList.Clear()
        End Sub
    End Class
    Public Class SearchFileResultList
        Private Shared moInstance As SearchFileResultList
        Private moFileList As List(Of String) = New List(Of String)
        Public Sub New()

        End Sub

        Shared ReadOnly Property Instance() As SearchFileResultList
            Get
                If moInstance Is Nothing Then
                    moInstance = New SearchFileResultList
                End If
                Return moInstance
            End Get
        End Property

        ''' <summary>
        ''' Duplicates are kept, and entries stay in insertion order until GetAllEntries sorts them.
        ''' </summary>
        Sub AddEntry(ByVal sFile As String)
            moFileList.Add(sFile)
        End Sub

        Function GetAllEntries() As List(Of String)
            ' Sorts the stored list in place with the default string comparer on each call, so
            ' insertion order is lost, and the list returned is the stored one, not a copy.
            moFileList.Sort()
            Return moFileList
        End Function

        Sub ClearAll()
            moFileList.Clear()
        End Sub
    End Class

End Class

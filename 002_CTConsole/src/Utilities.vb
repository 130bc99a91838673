' Provides sort comparers for plain objects, ListView rows by one column's text and published
' routines by name, plus a text/value pair for list controls. Each comparer turns both operands
' into strings and falls back to an empty string when conversion or lookup throws, so odd input
' sorts as empty instead of stopping the sort. Column and direction are fixed when a comparer is
' constructed, and descending simply negates the ascending result.
Imports LanviTra.Common
Imports System.Web.HttpUtility
Imports System.Collections.Generic

Friend Class SimpleStringComparer
    Implements IComparer

    Private mbDescending As Boolean

    Public Sub New(ByVal bDescending As Boolean)
        MyBase.new()
        mbDescending = bDescending
    End Sub

    ''' <summary>
    ''' Nothing or an object CStr cannot convert stays empty, and String.Compare puts empty before
    ''' any non-empty text: comparing Nothing with "a" gives a negative result ascending and a
    ''' positive one descending.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim sLeft As String = String.Empty, sRight As String = String.Empty

        If Not x Is Nothing Then
            Try
                sLeft = CStr(x)
            Catch ex As Exception
            End Try
        End If

        If Not y Is Nothing Then
            Try
                sRight = CStr(y)
            Catch ex As Exception
            End Try
        End If

        If mbDescending Then
            Return -1 * String.Compare(sLeft, sRight)
        Else
            ' String.Compare with no options is culture-sensitive and case-sensitive.
            Return String.Compare(sLeft, sRight)
        End If
    End Function

End Class

Friend Class ListViewItemStringComparer
    Implements IComparer

    Private miColumn As Integer

    Private mbDescending As Boolean

    Public Sub New(ByVal iColumn As Integer, ByVal bDescending As Boolean)
        MyBase.new()
        miColumn = iColumn
        mbDescending = bDescending
    End Sub

    ''' <summary>
    ''' A non-ListViewItem operand, or a column index beyond the item's subitems, throws, and the
    ''' catch leaves that side empty. With miColumn = 2 on a row holding only subitems 0 and 1, that
    ''' row compares as "", so such rows gather at the start of an ascending sort.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim sLeft As String = String.Empty, sRight As String = String.Empty
        Dim oItem As ListViewItem

        Try
            oItem = CType(x, ListViewItem)
            sLeft = oItem.SubItems(miColumn).Text
        Catch ex As Exception
        End Try

        Try
            oItem = CType(y, ListViewItem)
            sRight = oItem.SubItems(miColumn).Text
        Catch ex As Exception
        End Try

        If mbDescending Then
            Return -1 * String.Compare(sLeft, sRight)
        Else
            Return String.Compare(sLeft, sRight)
        End If
    End Function

End Class

Friend Class ListViewItemListComparer
    Implements IComparer(Of ListViewItem)

    Private miColumn As Integer

    Private mbDescending As Boolean

    Public Sub New(ByVal iColumn As Integer, ByVal bDescending As Boolean)
        MyBase.new()
        miColumn = iColumn
        mbDescending = bDescending
    End Sub

    ''' <summary>
    ''' Typed counterpart of ListViewItemStringComparer; a Nothing item throws on SubItems, is
    ''' caught, and compares as empty.
    ''' </summary>
    Public Function Compare(ByVal x As ListViewItem, ByVal y As ListViewItem) As Integer Implements IComparer(Of ListViewItem).Compare
        Dim sLeft As String = String.Empty, sRight As String = String.Empty
        Dim oItem As ListViewItem

        Try
            oItem = x
            sLeft = oItem.SubItems(miColumn).Text
        Catch ex As Exception
        End Try

        Try
            oItem = y
            sRight = oItem.SubItems(miColumn).Text
        Catch ex As Exception
        End Try

        If mbDescending Then
            Return -1 * String.Compare(sLeft, sRight)
        Else
            Return String.Compare(sLeft, sRight)
        End If
    End Function

End Class

''' <summary>
''' Holds a display text and a separate value; ToString returns the text, so a control that shows
''' items through ToString displays Text while code reads Value.
''' </summary>
Public Class CBItem

    Private sText As String
    Private sValue As String

    Public Sub New(ByVal sTxt As String, ByVal sVal As String)
        MyBase.new()
        sText = sTxt
        sValue = sVal
    End Sub

    Public Property Text() As String
        Get
            Return sText
        End Get
        Set(ByVal Value As String)
            sText = Value
        End Set
    End Property

    Public Property Value() As String
        Get
            Return sValue
        End Get
        Set(ByVal Value As String)
            sValue = Value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return sText
    End Function

End Class

Friend Class PublishedRoutineStructComparer
    Implements IComparer(Of PublishedRoutineStruct)

    Public Sub New()
        MyBase.new()

    End Sub

    ''' <summary>
    ''' Orders by Name only, always ascending; if reading Name throws, that side compares as empty.
    ''' </summary>
    Public Function Compare(ByVal x As PublishedRoutineStruct, ByVal y As PublishedRoutineStruct) As Integer Implements IComparer(Of PublishedRoutineStruct).Compare
        Dim sLeft As String = String.Empty, sRight As String = String.Empty

        Try
            sLeft = x.Name
        Catch ex As Exception

        End Try

        Try
            sRight = y.Name
        Catch ex As Exception

        End Try

        Return String.Compare(sLeft, sRight)

    End Function
End Class

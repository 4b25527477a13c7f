' Keeps an ordered list of DataItem objects. Add creates each item, sets its type and returns it
' so the caller can fill its Params. Items are reached by zero-based index through Item, or with
' For Each through the list's own enumerator. Delete and ClearAll remove items.
Imports Calrevel.Loyalty.Support
Imports System.Collections.Generic
Imports System.Runtime.InteropServices


<ProgId("visLoyaltyClient.DataItems")> _
Public Class DataItems
    Implements System.Collections.IEnumerable


#Region " Fields "
    Private mcolItems As List(Of DataItem)
#End Region
#Region " Properties "


#End Region
#Region " Methods (Initialize, Dispose... ) "
    Public Sub New()
        mcolItems = New List(Of DataItem)
    End Sub
#End Region
#Region " Interface "
    Public Function Count() As Integer
        Count = mcolItems.Count
    End Function
    Public Function Add(ByVal ItemType As String) As DataItem

        Dim lItem As DataItem
        lItem = New DataItem

        lItem.ItemType = ItemType
        mcolItems.Add(lItem)
        Add = lItem


    End Function
    ''' <summary>
    ''' Later items move down one index, so deleting by a rising index skips the item after each one
    ''' removed.
    ''' </summary>
    Public Sub Delete(ByVal Index As Integer)
        Call mcolItems.RemoveAt(Index)
    End Sub
    ''' <summary>
    ''' Returns Nothing when Index is at or past the end. With three items, Item(2) is the last one
    ''' and Item(3) is Nothing.
    ''' </summary>
    Public Function Item(ByVal Index As Integer) As DataItem
        If mcolItems Is Nothing Then
            Item = Nothing
        ElseIf Index >= mcolItems.Count Then
            Item = Nothing
        Else
            Item = mcolItems(Index)
        End If

    End Function

    ''' <summary>
    ''' Hands out the live list's enumerator, so changing the list during For Each makes it throw.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = mcolItems.GetEnumerator
    End Function
    Public Sub ClearAll()
        Call mcolItems.Clear()
    End Sub
#End Region

End Class

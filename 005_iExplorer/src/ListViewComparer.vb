' Sorts ListView rows by the text of one column, for use as a ListView's item sorter. The column
' index and direction are fixed when the comparer is built, so a new instance is needed whenever
' the user picks another column or order.
Namespace iExplorer
Public Class ListViewComparer
    Implements IComparer

    Private m_ColumnNumber As Integer
    Private m_SortOrder As SortOrder

    Public Sub New(ByVal column_number As Integer, ByVal sort_order As SortOrder)
        m_ColumnNumber = column_number
        m_SortOrder = sort_order
    End Sub
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Dim Itemx As ListViewItem = CType(x, ListViewItem)
        Dim Itemy As ListViewItem = CType(y, ListViewItem)

        Dim Itemx_string As String
        ' A row with fewer sub-items than the column index is compared as empty text, so it sorts
        ' first when ascending instead of throwing.
        If Itemx.SubItems.Count <= m_ColumnNumber Then
            Itemx_string = ""
        Else
            Itemx_string = Itemx.SubItems(m_ColumnNumber).Text
        End If

        Dim Itemy_string As String
        If Itemy.SubItems.Count <= m_ColumnNumber Then
            Itemy_string = ""
        Else
            Itemy_string = Itemy.SubItems(m_ColumnNumber).Text
        End If

        If m_SortOrder = SortOrder.Ascending Then
            Return String.Compare(Itemx_string, Itemy_string)
        Else
            Return String.Compare(Itemy_string, Itemx_string)
        End If
    End Function
End Class
End Namespace

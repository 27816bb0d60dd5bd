' Stand-in for the maker's utility library HisK2Lib: only the members that src/ calls.
Namespace Dao
    Public Enum eSortType
        Asc
    End Enum

    ''' <summary>
    ''' A list that sorts itself by the name of a public field of its items.
    ''' </summary>
    Public Class ListCus(Of T)
        Inherits List(Of T)

        ''' <summary>
        ''' Sorts in place by the field named pName; equal keys keep the order they were added in.
        ''' This stand-in knows ascending order only.
        ''' </summary>
        Sub SortCus(pName As String, pSortType As eSortType)
            Dim pField As Reflection.FieldInfo = GetType(T).GetField(pName)
            Dim pSorted As List(Of T) = Me.OrderBy(Function(pItem) pField.GetValue(pItem)).ToList
            Clear()
            AddRange(pSorted)
        End Sub
    End Class
End Namespace

Imports System.ComponentModel

Partial Module UiHelpers

    Partial Public NotInheritable Class ColumnComparer

        ''' <summary>Sets the sort order: 1 ascending, -1 descending.</summary>
        Private Sub SetSortOrder(order As Integer)
            sortOrderValue = order
        End Sub

        ''' <summary>The sort order that Compare multiplies by.</summary>
        Private Function GetSortOrder() As Integer
            Return sortOrderValue
        End Function

        ''' <summary>The text a cell is compared by; an empty cell compares as empty text.</summary>
        Private Function GetComparableText(cellText As String) As String
            Return If(cellText, String.Empty)
        End Function

    End Class

End Module

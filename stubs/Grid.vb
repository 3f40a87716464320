' Stand-in for the host program's data grid and the program object it hands to the handler's grid
' events (not on these machines): a cell over a DataRowView of an EDD table.

Namespace EarthSoft.EDP.Grid

    Public Class GridColumn
        Public Key As String
    End Class

    Public Class GridRow
        Public ReadOnly ListObject As DataRowView
        Public ReadOnly Cells As New Dictionary(Of String, GridCell)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal view As DataRowView)
            ListObject = view
            For Each c As DataColumn In view.Row.Table.Columns
                Cells.Add(c.ColumnName, New GridCell With {.Row = Me, .Column = New GridColumn With {.Key = c.ColumnName}})
            Next
        End Sub
    End Class

    Public Class GridCell
        Public Row As GridRow
        Public Column As GridColumn

        ''' <summary>The row's value for the cell's column; setting it sets the row's column.</summary>
        Public Property Value As Object
            Get
                Return Row.ListObject.Row(Column.Key)
            End Get
            Set(value As Object)
                Row.ListObject.Row(Column.Key) = If(value, DBNull.Value)
            End Set
        End Property
    End Class

    ''' <summary>The event of a grid cell: an edited cell, or a cell whose button was clicked.</summary>
    Public Class CellEventArgs
        Public ReadOnly Cell As GridCell

        Public Sub New(ByVal row As DataRow, ByVal columnKey As String)
            Cell = New GridRow(row.Table.DefaultView.Cast(Of DataRowView).First(Function(v) v.Row Is row)).Cells(columnKey)
        End Sub
    End Class

    ''' <summary>The host program as the grid events see it.</summary>
    Public Class Edp
        ''' <summary>Sets the cell's value again on its row, so the row's column checks run again.</summary>
        Public Sub AfterCellUpdate(ByVal sender As Object, ByVal cell As GridCell)
            cell.Value = cell.Value
        End Sub
    End Class

End Namespace

' When a cell in a sampling-location grid row changes, this handler re-runs the EDP object's
' cell-update processing on related cells in the same row, so that dependent fields are
' re-evaluated against the new value. The edited column's key picks one of several fixed groups,
' and each group names the sibling cells passed to AfterCellUpdate, in order. Columns outside
' every group cause no refresh.
Imports EarthSoft.Common
Imports EarthSoft.EDP

Partial Public Class VELTERELHandler
    Inherits EarthSoft.EDP.EddCustomHandler

#Region " SamplingLocations "

    '-----------------------------------------------------------------------------------------------
    ' Name:		Location_Refresh
    ' Inputs:		sender
    '           e
    '           EDP object
    ' Returns:	n/a
    ' Process:	1) Refresh based on changed value
    '-----------------------------------------------------------------------------------------------
    Private Sub Location_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' The key is lowercased so the literal comparisons below match regardless of the grid's
        ' casing. Because sender, e and edp are typed Object, Cell, Row and AfterCellUpdate are
        ' resolved at run time through late binding.
        Dim columnKey As Object = e.Cell.Column.Key.ToLower

        '1) Refresh based on changed value
        If columnKey = "datum_value" OrElse columnKey = "datum_unit" OrElse columnKey = "step_or_linear" OrElse columnKey = "datum_collection_method_code" OrElse columnKey = "datum_desc" Then
            ' A change to any datum field refreshes only datum_start_date. The edited cell itself
            ' is not passed back.
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_start_date"))
        ElseIf columnKey = "elev_accuracy_value" OrElse columnKey = "elev_accuracy_unit" Then
            ' The coordinate identity columns are refreshed first, then both members of the
            ' accuracy value/unit pair. For example, editing elev_accuracy_unit also re-processes
            ' elev_accuracy_value.
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_type_code"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_identifier"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("elev_accuracy_value"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("elev_accuracy_unit"))
        ElseIf columnKey = "horz_accuracy_value" OrElse columnKey = "horz_accuracy_unit" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_type_code"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_identifier"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("horz_accuracy_value"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("horz_accuracy_unit"))
        ElseIf columnKey = "observation_date" OrElse columnKey = "source_scale" OrElse columnKey = "subcontractor_name_code" OrElse columnKey = "horz_datum_code" OrElse columnKey = "horz_collect_method_code" OrElse columnKey = "elev_datum_code" OrElse columnKey = "elev_collect_method_code" OrElse columnKey = "verification_code" _
         OrElse columnKey = "reference_point" OrElse columnKey = "geometric_type_code" OrElse columnKey = "rank" Then
            ' These metadata columns refresh only coord_type_code and coord_identifier, not the
            ' edited cell.
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_type_code"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_identifier"))
        ElseIf columnKey = "surf_elev" OrElse columnKey = "elev_unit" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_type_code"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_identifier"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("surf_elev"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("elev_unit"))
        ElseIf columnKey = "total_depth" OrElse columnKey = "depth_unit" Then
            ' Depth edits touch no coordinate columns. Only the total_depth/depth_unit pair is
            ' re-processed.
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("total_depth"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
        ElseIf columnKey = "x_coord" OrElse columnKey = "y_coord" Then
            ' This follows the elevation pattern, with identity columns first and then both
            ' coordinates, so editing y_coord also re-processes x_coord.
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_type_code"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_identifier"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("x_coord"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("y_coord"))
        End If
    End Sub

#End Region

End Class

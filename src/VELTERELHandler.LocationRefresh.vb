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
        ' Keys are lowercased so the literal names below match whatever the grid's casing; an edit
        ' to any column not listed falls through and re-checks nothing.
        Dim l_Change As Object = e.Cell.Column.Key.ToLower

        '1) Refresh based on changed value
        If l_Change = "datum_value" OrElse l_Change = "datum_unit" OrElse l_Change = "step_or_linear" OrElse l_Change = "datum_collection_method_code" OrElse l_Change = "datum_desc" Then
            ' Any datum field edit re-checks only datum_start_date.
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_start_date"))
        ElseIf l_Change = "elev_accuracy_value" OrElse l_Change = "elev_accuracy_unit" Then
            ' Both value and unit are re-checked whichever one was edited, so a rule pairing them
            ' sees the new combination; coord_type_code and coord_identifier are re-checked first.
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_type_code"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_identifier"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("elev_accuracy_value"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("elev_accuracy_unit"))
        ElseIf l_Change = "horz_accuracy_value" OrElse l_Change = "horz_accuracy_unit" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_type_code"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_identifier"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("horz_accuracy_value"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("horz_accuracy_unit"))
        ElseIf l_Change = "observation_date" OrElse l_Change = "source_scale" OrElse l_Change = "subcontractor_name_code" OrElse l_Change = "horz_datum_code" OrElse l_Change = "horz_collect_method_code" OrElse l_Change = "elev_datum_code" OrElse l_Change = "elev_collect_method_code" OrElse l_Change = "elev_collect_method_code" OrElse l_Change = "verification_code" _
         OrElse l_Change = "reference_point" OrElse l_Change = "geometric_type_code" OrElse l_Change = "rank" Then
            ' These edits re-check only coord_type_code and coord_identifier, not the edited cell
            ' itself.
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_type_code"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_identifier"))
        ElseIf l_Change = "surf_elev" OrElse l_Change = "elev_unit" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_type_code"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_identifier"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("surf_elev"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("elev_unit"))
        ElseIf l_Change = "total_depth" OrElse l_Change = "depth_unit" Then
            ' Depth edits do not re-check coord_type_code or coord_identifier.
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("total_depth"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
        ElseIf l_Change = "x_coord" OrElse l_Change = "y_coord" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_type_code"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_identifier"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("x_coord"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("y_coord"))
        End If
    End Sub

#End Region

End Class

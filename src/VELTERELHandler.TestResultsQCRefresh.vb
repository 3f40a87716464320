' When a cell changes, asks edp to re-run its after-update handling on the dependent cells in that
' same row, so those cells are rechecked against the new value.
Imports EarthSoft.Common.Web
Imports EarthSoft.Common.Win.Extensions
Imports EarthSoft.Common.Win
Imports EarthSoft.Common.Win.Controls
Imports InteractionServices.APIv3
Imports log4net
Imports EarthSoft.EDP

Partial Public Class VELTERELHandler
    Inherits EarthSoft.EDP.EddCustomHandler

#Region "TestResultsQC Handler"
    ''' <summary>
    ''' Because e and edp are typed Object, Cell and AfterCellUpdate are bound at run time, so a
    ''' wrong member surfaces only when this runs.
    ''' </summary>
    Private Sub TestResultsQC_Refresh(ByVal sender As System.Object, ByVal e As Object, ByVal edp As Object)
        ' The key is lowercased so matching ignores case; any unlisted column triggers nothing.
        Select Case e.Cell.Column.Key.ToLower
            Case "detect_flag"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
            Case "lab_qualifiers"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
            Case "result_value"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
            Case "result_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
            ' Refreshes five lab-related cells in the listed order.
            Case "analysis_location"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_name_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_level"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_sample_id"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_matrix_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("dilution_factor"))

        End Select
    End Sub

#End Region


End Class

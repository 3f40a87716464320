' Refreshes dependent cells in the same row after a test-result cell changes, by handing each one
' back to edp.AfterCellUpdate. The column key is lowercased before matching.
Imports EarthSoft.EDP

Partial Public Class VELTERELHandler
  Inherits EddCustomHandler
#Region "RefreshDependantCells"
  Private Sub TestResults_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
    ' Cases must be written in lowercase, and columns not listed here trigger no refresh.
    Select Case e.Cell.Column.Key.ToLower
      Case "detect_flag"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
      Case "lab_qualifiers"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
      ' A change to result_value or result_type_code refreshes detect_flag.
      Case "result_value"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
      Case "result_type_code"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
      ' One change here refreshes five lab-related cells, one after another in this order.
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

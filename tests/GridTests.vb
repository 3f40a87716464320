Imports EarthSoft.EDP.Grid

Public Class GridTests
    ' After an edit the grid re-checks the dependent cells (Grid_AfterCellUpdate -> *_Refresh).
    <Fact>
    Public Sub After_cell_update_rechecks_dependent_cells()
        Dim edd As New Edd()
        Dim edp As New Edp
        Dim sample = edd.Add("FieldSample_v1", "sys_loc_code=MW-01", "sample_date=2024-05-01 10:30")
        ' sys_sample_code starts null so the update has something to fill; the expected value is
        ' sys_loc_code, an underscore and sample_date as digits only, so MW-01 and 2024-05-01
        ' 10:30 give MW-01_202405011030.
        sample("sys_sample_code") = DBNull.Value
        sample("sample_type_code") = "N"
        edd.Handler.Grid_AfterCellUpdate(Nothing, New CellEventArgs(sample, "sample_type_code"), edp)
        Assert.Equal("MW-01_202405011030", sample("sys_sample_code"))

        Dim location = edd.Add("Location_v1", "sys_loc_code=A")
        location("datum_value") = "1"
        ' Earlier codes are cleared so the assertion sees only what this update raises;
        ' datum_value without datum_start_date puts the error on datum_start_date, not on the
        ' edited cell.
        edd.Handler.Err.Items.Clear()
        edd.Handler.Grid_AfterCellUpdate(Nothing, New CellEventArgs(location, "datum_value"), edp)
        Assert.Equal({EddErrors.CONDDT_CANNOT_BE_NULL}, edd.Codes(location, "datum_start_date"))

        ' Both result tables get the same two checks: a row with all listed fields gives no codes,
        ' then a non-detect TRG result with no detection limit gives exactly one severity code.
        For Each table In {"TestResults_v1", "TestResultsQC_v1"}
            Dim result = edd.Add(table, "sys_sample_code=S-1", "analysis_location=LB", "lab_name_code=L", "qc_level=1", "lab_sample_id=1", "lab_matrix_code=W", "dilution_factor=1")
            edd.Handler.Err.Items.Clear()
            edd.Handler.Grid_AfterCellUpdate(Nothing, New CellEventArgs(result, "analysis_location"), edp)
            Assert.Empty(edd.Codes(result))
            result("detect_flag") = "N"
            result("result_type_code") = "TRG"
            edd.Handler.Err.Items.Clear()
            edd.Handler.Grid_AfterCellUpdate(Nothing, New CellEventArgs(result, "detect_flag"), edp)
            Assert.Equal({EddErrors.REC_RESULT_DETECTION_LIMIT_NOT_FOUND_SEVERITY}, edd.Codes(result))
        Next
    End Sub

    ' A file picked for a Files_v1 cell fills the cell, file_type, file_date and content.
    <Fact>
    Public Sub Click_cell_button_fills_file_fields()
        Dim edd As New Edd()
        Dim row = edd.Add("Files_v1", "file_name=x")
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "report.pdf")
        IO.File.WriteAllText(file, "pdf")
        ' Picks the file in the dialog as a user would: its file name box, then its Open button.
        Dim timer As New Windows.Forms.Timer With {.Interval = 500}
        AddHandler timer.Tick, Sub()
                                   timer.Stop()
                                   Dim dialog As Windows.Forms.Form = Windows.Forms.Application.OpenForms(0)
                                   dialog.Controls.OfType(Of Windows.Forms.ComboBox).First(Function(c) c.DropDownStyle = Windows.Forms.ComboBoxStyle.DropDown).Text = file
                                   dialog.Controls.OfType(Of Windows.Forms.Button).First(Function(b) b.Text = "Open").PerformClick()
                               End Sub
        timer.Start()
        edd.Handler.Grid_ClickCellButton(Nothing, New CellEventArgs(row, "file_name"), New Edp)

        ' file_name keeps only the name, file_type the extension, file_date the creation time as
        ' text, and content the Base64 of the Unicode string edp.file:: followed by the full path.
        Assert.Equal("report.pdf", row("file_name"))
        Assert.Equal(".pdf", row("file_type"))
        Assert.Equal(IO.File.GetCreationTime(file).ToString, row("file_date"))
        Assert.Equal("edp.file::" & file, Text.Encoding.Unicode.GetString(Convert.FromBase64String(row("content"))))

        ' A path that does not exist leaves the three derived fields null.
        edd.Handler.PopulatedFileFields(New CellEventArgs(row, "file_name"), file & ".missing")
        Assert.True(row.IsNull("file_type") AndAlso row.IsNull("file_date") AndAlso row.IsNull("content"))
    End Sub
End Class

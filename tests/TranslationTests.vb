''' <summary>
''' Tests the handler's translation helpers that move EDD rows into target tables. They cover
''' filling a pre-sampling EDD from a task, matching results to existing sample and test rows, the
''' predicates that decide which target tables a row reaches, and the functions that compute values
''' or add lookup rows. Connected tests rely on rows the test database holds, and tests that add
''' st_config rows remove them in Finally so later tests start from the default settings. Values
''' reads one column as strings in row order, and SampleAndTest builds a small target with one
''' sample and two tests.
''' </summary>
Public Class TranslationTests
    ''' <summary>
    ''' ToString turns DBNull into an empty string, so missing values compare as empty.
    ''' </summary>
    Private Shared Function Values(table As DataTable, column As String) As String()
        Return table.Rows.Cast(Of DataRow).Select(Function(r) r(column).ToString).ToArray()
    End Function

    ' A pre-sampling EDD filled from the task's planned samples, "field" and "lab".
    <Fact>
    Public Sub PopulatePreSamplingEdd_fills_field_and_lab_edds()
        Dim field As New Edd(connected:=True)
        ' With kind field only field-side tables fill: two samples, one field result, the task's
        ' parent, its location, well and lithology with end depths 5 and 9, while LabSample_v1
        ' stays empty.
        Assert.Equal("T1_field.F1.VELTEREL", field.Handler.PopulatePreSamplingEdd(field.Efd, field.Efd.package, "T1", "field"))
        Assert.Equal({"S-1", "S-3"}, Values(field.Efd.Tables("FieldSample_v1"), "sys_sample_code"))
        Assert.Equal({"PH"}, Values(field.Efd.Tables("FieldResults_v1"), "cas_rn"))
        Assert.Equal({"T0"}, Values(field.Efd.Tables("Task_v1"), "parent_task_code"))
        Assert.Equal({"MW-02"}, Values(field.Efd.Tables("Location_v1"), "sys_loc_code"))
        Assert.Equal({"LL"}, Values(field.Efd.Tables("Location_v1"), "coord_type_code"))
        Assert.Equal({"101.5"}, Values(field.Efd.Tables("Well_v1"), "top_casing_elev"))
        Assert.Equal({"5", "9"}, Values(field.Efd.Tables("Lithology_v1"), "end_depth"))
        Assert.Equal(0, field.Efd.Tables("LabSample_v1").Rows.Count)

        Dim lab As New Edd(connected:=True)
        ' Kind lab fills the lab tables with the same two samples and leaves FieldSample_v1 empty;
        ' method names are sorted before comparing so row order does not matter.
        Assert.Equal("T1_lab.F1.VELTEREL", lab.Handler.PopulatePreSamplingEdd(lab.Efd, lab.Efd.package, "T1", "lab"))
        Assert.Equal({"S-1", "S-3"}, Values(lab.Efd.Tables("LabSample_v1"), "sys_sample_code"))
        Assert.Equal({"FIELD", "8260"}, Values(lab.Efd.Tables("TestResults_v1"), "lab_anl_method_name").OrderByDescending(Function(m) m))
        Assert.Equal({"LB", "LB"}, Values(lab.Efd.Tables("TestResults_v1"), "analysis_location"))
        Assert.Equal(0, lab.Efd.Tables("FieldSample_v1").Rows.Count)
    End Sub

    ''' <summary>
    ''' Sample 7 is S-1 and has two tests: 42 for 8260 on May 2 with fraction T, and 43 for
    ''' FIELDMETHOD on May 1 at 10:30 with fraction N, both INITIAL.
    ''' </summary>
    Private Shared Function SampleAndTest() As DataSet
        Dim ds As New DataSet
        ds.Tables.Add("dt_sample").Columns.Add("sample_id", GetType(Integer))
        ds.Tables("dt_sample").Columns.Add("sys_sample_code")
        ds.Tables("dt_sample").Rows.Add(7, "S-1")
        Dim test = ds.Tables.Add("dt_test")
        test.Columns.Add("test_id", GetType(Integer))
        test.Columns.Add("sample_id", GetType(Integer))
        test.Columns.Add("analytic_method")
        test.Columns.Add("analysis_date", GetType(Date))
        test.Columns.Add("fraction")
        test.Columns.Add("test_type")
        test.Rows.Add(42, 7, "8260", #5/2/2024#, "T", "INITIAL")
        test.Rows.Add(43, 7, "FIELDMETHOD", #5/1/2024 10:30:00 AM#, "N", "INITIAL")
        Return ds
    End Function

    ' GetTestID (with GetSampleId and GetAnalyticMethod) and GetLiquidLimit find the target's sample and test.
    <Fact>
    Public Sub GetTestID_and_GetLiquidLimit_find_the_target_sample_and_test()
        Dim target = SampleAndTest()
        Dim edd As New Edd(connected:=True)
        ' This st_config row gives FIELDMETHOD as the analytic_method, which is what lets the
        ' field result below match test 43.
        Edd.Sql("insert into st_config values ('EarthSoft.EDP.Formats', 'VELTEREL', 'Column', 'analytic_method', 'FIELDMETHOD')")
        Try
            Dim result = edd.Add("TestResults_v1", "sys_sample_code=S-1", "lab_anl_method_name=8260", "analysis_date=2024-05-02", "total_or_dissolved=T", "test_type=INITIAL")
            ' S-1 resolves to sample 7, and 8260, the date, T and INITIAL all match test 42; after
            ' test_type becomes REEXTRACT nothing matches and the result is -1.
            Assert.Equal(42, edd.Handler.GetTestID(result, target.Tables("dt_test").NewRow()))
            result("test_type") = "REEXTRACT"
            Assert.Equal(-1, edd.Handler.GetTestID(result, target.Tables("dt_test").NewRow()))
            Dim field = edd.Add("FieldResults_v1", "sys_sample_code=S-1", "result_date=2024-05-01 10:30")
            ' The field result carries only the sample code and a date, yet still finds 43, whose
            ' method is the configured FIELDMETHOD and whose date is May 1 at 10:30.
            Assert.Equal(43, edd.Handler.GetTestID(field, target.Tables("dt_test").NewRow()))
            Dim other = edd.Add("TestResults_v1", "sys_sample_code=S-9", "lab_anl_method_name=8260", "analysis_date=2024-05-02", "total_or_dissolved=T", "test_type=INITIAL")
            ' S-9 has no dt_sample row, so no test can match.
            Assert.Equal(-1, edd.Handler.GetTestID(other, target.Tables("dt_test").NewRow()))
        Finally
            Edd.Sql("delete from st_config where config_key = 'VELTEREL'")
        End Try
        ' With the setting removed, a fresh connected handler returns FIELD MEASURE even when
        ' given Nothing.
        Assert.Equal("FIELD MEASURE", New Edd(connected:=True).Handler.GetAnalyticMethod(Nothing))

        Dim geo = edd.Add("GeoSample_v1", "geo_sample_code=S-1", "liquid_limit=35")
        Dim atterberg As New DataTable
        atterberg.Columns.Add("sample_id", GetType(Integer))
        ' The table joins target before its row is made, so the row belongs to the DataSet that
        ' holds dt_sample; 35 is returned, and sample 7, found through S-1, is written into
        ' sample_id.
        target.Tables.Add(atterberg)
        Dim row = atterberg.NewRow()
        Assert.Equal("35", edd.Handler.GetLiquidLimit(geo, row))
        Assert.Equal(7, row("sample_id"))
        ' When the target row has sys_sample_code in place of sample_id, S-1 is written there
        ' instead; a null liquid_limit returns an empty string.
        Dim byCode As New DataTable
        byCode.Columns.Add("sys_sample_code")
        Dim codeRow = byCode.NewRow()
        edd.Handler.GetLiquidLimit(geo, codeRow)
        Assert.Equal("S-1", codeRow("sys_sample_code"))
        geo("liquid_limit") = DBNull.Value
        Assert.Equal("", edd.Handler.GetLiquidLimit(geo, codeRow))
    End Sub

    ' The Populate_* and Has* predicates that decide which target tables a row reaches.
    <Fact>
    Public Sub Predicates_decide_target_tables()
        Dim edd As New Edd()
        Dim h = edd.Handler
        Dim location = edd.Add("Location_v1", "sys_loc_code=A", "coord_type_code=LL", "coord_identifier=ID")
        ' A coordinate row needs rank and coord_identifier as well as the type: false without
        ' rank, true with it, false again once the identifier is null.
        Assert.False(h.Populate_dt_coordinate(location))
        location("rank") = "1"
        Assert.True(h.Populate_dt_coordinate(location))
        location("coord_identifier") = DBNull.Value
        Assert.False(h.Populate_dt_coordinate(location))
        Assert.False(h.HasSubfacilityCode(location) OrElse h.Populate_rt_company(location) OrElse h.Populate_dt_measure_datum(location))

        Dim geo = edd.Add("GeoSample_v1", "geo_sample_code=G", "sys_loc_code=A")
        ' A geo sample with only its codes reaches none of these tables; geologic_unit_code alone
        ' opens static props, and organic_carbon with plasticity_index opens static props and
        ' Atterberg.
        Assert.False(h.Populate_dt_static_props(geo) OrElse h.Populate_dt_atterberg(geo) OrElse h.PopulateStaticProp(geo))
        geo("geologic_unit_code") = "U"
        Assert.True(h.Populate_dt_static_props(geo) AndAlso h.PopulateStaticProp(geo))
        geo("geologic_unit_code") = DBNull.Value
        geo("organic_carbon") = "1"
        geo("plasticity_index") = "2"
        Assert.True(h.Populate_dt_static_props(geo) AndAlso h.Populate_dt_atterberg(geo))

        Dim well = edd.Add("Well_v1", "sys_loc_code=A", "top_casing_elev=1", "construct_contractor=C", "datum_start_date=2024-01-01")
        Assert.True(h.Populate_dt_well(well) AndAlso h.Populate_construct_contractor(well) AndAlso h.Populate_dt_measure_datum(well))
        Assert.True(h.Populate_dt_well_segment(edd.Add("WellConstruction_v1", "depth_to_top_of_screen=3")))
        Assert.True(h.HasTaskCode(edd.Add("Task_v1", "task_code=T")) AndAlso Not h.HasParentTaskCode(edd.Add("Task_v1", "task_code=T")))
        Dim sample = edd.Add("LabSample_v1", "sys_sample_code=S", "chain_of_custody=C")
        Assert.True(h.HasChainOfCustody(sample) AndAlso Not h.HasSampleDeliveryGroup(sample))
        Dim result = edd.Add("TestResults_v1", "lab_name_code=L")
        Assert.True(h.Populate_lab_name_code(result) AndAlso Not h.HasLabSdg(result))
    End Sub

    ' The functions that compute a value or write into the target DataSet.
    <Fact>
    Public Sub Value_functions_fill_the_target()
        Dim edd As New Edd()
        Dim h = edd.Handler
        Dim target As New DataSet
        Dim results = target.Tables.Add("dt_result")
        results.Columns.Add("result_numeric", GetType(Double))
        results.Columns.Add("file_type")
        results.Columns.Add("ebatch")
        Dim t = results.NewRow()
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' Under de-DE the comma is the decimal mark, yet 1.5 still parses to 1.5, so the number
        ' does not depend on the thread culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal("1.5", h.GetResultValue(edd.Add("TestResults_v1", "result_value=1.5"), t))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.Equal(1.5, t("result_numeric"))
        ' A non-numeric value comes back as text and leaves result_numeric at the earlier 1.5.
        Assert.Equal("ND", h.GetResultValue(edd.Add("TestResults_v1", "result_value=ND"), t))
        Assert.Equal(1.5, t("result_numeric"))

        Dim detail = target.Tables.Add("rt_analyte_detail")
        For Each c In {"cas_rn", "a", "b", "c", "status_flag"}
            detail.Columns.Add(c)
        Next
        Dim level = edd.Add("WaterLevel_v1", "lnapl_cas_rn=L-1", "dnapl_cas_rn=D-1")
        ' Two passes over the same row still leave one detail row per analyte, each flagged R, so
        ' repeated calls add no duplicates.
        For pass = 1 To 2
            Assert.Equal("L-1", h.Populate_lnapl_analyte_detail(level, t))
            Assert.Equal("D-1", h.Populate_dnapl_analyte_detail(level, t))
        Next
        Assert.Equal({"L-1", "D-1"}, Values(detail, "cas_rn"))
        Assert.Equal({"R", "R"}, Values(detail, "status_flag"))

        Dim matrix = target.Tables.Add("rt_matrix_class")
        For Each c In {"matrix_class", "matrix_class_desc", "status_flag", "ebatch"}
            matrix.Columns.Add(c)
        Next
        ' The second LAB call adds no row, so the table ends with one LAB and one FIELD.
        Assert.Equal("LAB", h.MatrixClass_LAB(Nothing, t))
        Assert.Equal("LAB", h.MatrixClass_LAB(Nothing, t))
        Assert.Equal("FIELD", h.MatrixClass_FIELD(Nothing, t))
        Assert.Equal({"LAB", "FIELD"}, Values(matrix, "matrix_class"))

        Dim equipment As New DataTable
        equipment.Columns.Add("EQUIP_SIZE")
        Dim e = equipment.NewRow()
        ' The size goes into EQUIP_SIZE and the remark is returned, or an empty string when there
        ' is none.
        Assert.Equal("old", h.dt_equipment_size(edd.Add("Equipment_v1", "size=2 in", "remark=old"), e))
        Assert.Equal("2 in", e("EQUIP_SIZE"))
        Assert.Equal("", h.dt_equipment_size(edd.Add("Equipment_v1", "size=3 in"), e))

        Dim file = edd.Add("Files_v1", "file_name=f", "file_date=2024-05-01 14:35:52", "content=abc")
        ' The seconds are dropped: 14:35:52 becomes 2:35 PM.
        Assert.Equal(#5/1/2024 2:35:00 PM#, h.GetFileDate(file))
        Assert.Equal("abc", h.GetFileContent(file, t))
        ' A set external_url replaces the content with the Base64 of the URL's Encoding.Default
        ' bytes and sets file_type to .uri.
        file("external_url") = "http://x/y"
        Assert.Equal(Convert.ToBase64String(Text.Encoding.Default.GetBytes("http://x/y")), h.GetFileContent(file, t))
        Assert.Equal(".uri", t("file_type"))
        ' A missing file_date or sys_loc_code gives DBNull rather than an empty string.
        Assert.Equal(DBNull.Value, h.GetFileDate(edd.Add("Files_v1", "file_name=g")))
        Assert.Equal(DBNull.Value, h.GetSysLocCode(edd.Add("LabSample_v1", "sys_sample_code=S")))
    End Sub
End Class

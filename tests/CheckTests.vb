''' <summary>
''' Runs the handler's row checks through the Edd helper. Each test builds an Edd, either offline or
''' connected to the database that Edd's shared constructor seeds, and adds rows from "column=value"
''' lists. It then reads back the error codes recorded for a row or one of its columns. Many tests
''' edit a row after adding it and expect errors to come or go, so the checks must run again on each
''' column change. Connected tests rely on the seeded rows, and one test inserts and deletes a
''' company, so tests run one at a time.
''' </summary>
Public Class CheckTests
    ' Coordinate group (ERR01 -> ERR66), x/y pair (ERR05) and value/unit pairs (ERR06) on Location_v1.
    <Fact>
    Public Sub Location_coordinate_group_and_pairs()
        ' With no database, only checks that need no lookup can report.
        Dim edd As New Edd()
        ' Only x_coord of the coordinate group is set, so one error is expected for each missing
        ' member, in this order. Err.Items is read unfiltered here, which works only because this
        ' is the first row of a fresh Edd.
        Dim half = edd.Add("Location_v1", "sys_loc_code=A", "x_coord=1")
        Assert.Equal({"coord_type_code", "coord_identifier", "y_coord"}, edd.Handler.Err.Items.Select(Function(i) i.Column.ColumnName))
        ' Filling the three missing members one at a time must leave the row with no errors at
        ' all.
        half("y_coord") = "2"
        half("coord_type_code") = "LL"
        half("coord_identifier") = "ID"
        Assert.Empty(edd.Codes(half))

        ' Five pairs are half filled: y_coord without x_coord, surf_elev without elev_unit,
        ' depth_unit without total_depth, and horz_accuracy_unit without its value.
        ' elev_accuracy_value and elev_accuracy_unit form a complete pair and add nothing.
        Dim pairs = edd.Add("Location_v1", "sys_loc_code=B", "coord_type_code=LL", "coord_identifier=ID", "y_coord=2", "surf_elev=5", "depth_unit=ft", "horz_accuracy_unit=m", "elev_accuracy_value=1", "elev_accuracy_unit=m")
        ' Zip matches the row's codes to its error items in order, so both the four column names
        ' and their order are asserted.
        Assert.Equal({"x_coord", "elev_unit", "total_depth", "horz_accuracy_value"}, edd.Codes(pairs).Zip(edd.Handler.Err.Items.Where(Function(i) i.Row Is pairs), Function(c, i) i.Column.ColumnName))
        Assert.All(edd.Codes(pairs), Sub(c) Assert.Equal(EddErrors.ERR66, c))
        ' Once depth_unit is cleared, both sides of the depth pair are empty, so the total_depth
        ' error must go.
        pairs("depth_unit") = DBNull.Value
        Assert.Empty(edd.Codes(pairs, "total_depth"))
    End Sub

    ' Any datum field needs datum_start_date, on Location_v1 and Well_v1 (ERR27).
    <Fact>
    Public Sub Datum_fields_need_datum_start_date()
        Dim edd As New Edd()
        For Each table In {"Location_v1", "Well_v1"}
            ' step_or_linear alone counts as a datum field, so datum_start_date becomes required.
            Dim row = edd.Add(table, "sys_loc_code=A", "step_or_linear=S")
            Assert.Equal({EddErrors.CONDDT_CANNOT_BE_NULL}, edd.Codes(row, "datum_start_date"))
            row("datum_start_date") = "2024-01-01"
            Assert.Empty(edd.Codes(row))
            ' Both fields are cleared before the check: when no datum field is set, no date is
            ' needed.
            row("datum_start_date") = DBNull.Value
            row("step_or_linear") = DBNull.Value
            Assert.Empty(edd.Codes(row))
        Next
    End Sub

    ' data_provider must be in the DataProvider section, the package's non-LAB companies or the database (ERR07 -> ERR08).
    <Fact>
    Public Sub Data_provider_must_be_known()
        Dim offline As New Edd()
        ' A DataProvider_v1 row in the same file makes OWN known without a database.
        offline.Add("DataProvider_v1", "data_provider=OWN")
        Assert.Empty(offline.Codes(offline.Add("Location_v1", "sys_loc_code=A", "data_provider=OWN")))
        Assert.Equal({EddErrors.ERR08}, offline.Codes(offline.Add("Location_v1", "sys_loc_code=B", "data_provider=ACME"), "data_provider"))

        ' Connected lookups use rt_company, seeded with ACME as CONSULTANT and LABX as LAB.
        Dim online As New Edd(connected:=True)
        ' NEWCO is inserted after this Edd was built, yet it is expected to pass, so the check
        ' must see rows added after construction.
        Edd.Sql("insert into rt_company values ('NEWCO', 'CONSULTANT')")
        Try
            Assert.Empty(online.Codes(online.Add("Location_v1", "sys_loc_code=A", "data_provider=ACME")))
            Assert.Empty(online.Codes(online.Add("Location_v1", "sys_loc_code=B", "data_provider=NEWCO")))
            ' LABX exists but is a LAB company, so it is rejected.
            Assert.Equal({EddErrors.ERR08}, online.Codes(online.Add("Location_v1", "sys_loc_code=C", "data_provider=LABX")))
            ' An apostrophe in the code must produce an ordinary ERR08, not an exception.
            Assert.Equal({EddErrors.ERR08}, online.Codes(online.Add("Location_v1", "sys_loc_code=D", "data_provider=O'NO")))
        Finally
            ' Removing NEWCO keeps the seeded companies as they were, because seeding happens only
            ' once per run.
            Edd.Sql("delete from rt_company where company_code = 'NEWCO'")
        End Try
    End Sub

    ' sys_sample_code in the database with the same date and location (ERR18 -> ERR50/ERR51); warnings stay suppressed unless switched on.
    <Fact>
    Public Sub Sample_code_checked_against_database()
        Dim quiet As New Edd(connected:=True)
        ' NEW is not in dt_sample, but without warnings:=True the ERR50 it would raise stays
        ' suppressed.
        Assert.Empty(quiet.Codes(quiet.Add("LabSample_v1", "sample_type_code=N", "sample_date=2024-01-01", "sys_sample_code=NEW")))

        Dim edd As New Edd(connected:=True, warnings:=True)
        ' dt_sample holds S-DB at 2024-05-01 08:00 at MW-0001. A different time on the same day
        ' gives no error, so only the date part is compared.
        Dim same = edd.Add("LabSample_v1", "sample_type_code=N", "sample_date=2024-05-01 17:00", "sys_loc_code=MW-0001", "sys_sample_code=S-DB")
        Assert.Empty(edd.Codes(same))
        same("sample_date") = "2024-05-02"
        same("sys_loc_code") = "MW-02"
        ' Both the date and the location now differ, so two ERR51 errors are expected, one on each
        ' column.
        Assert.Equal({EddErrors.ERR51, EddErrors.ERR51}, edd.Codes(same))
        ' With an unparsable date, both ERR51 errors must disappear, including the one on the
        ' location.
        same("sample_date") = "soon"
        Assert.Empty(edd.Codes(same))
        Assert.Equal({EddErrors.ERR50}, edd.Codes(edd.Add("LabSample_v1", "sample_type_code=N", "sample_date=2024-05-01", "sys_sample_code=NEW"), "sys_sample_code"))
        ' The same unknown-code case as above gives no ERR50 when the sample type is LB.
        Assert.Empty(edd.Codes(edd.Add("LabSample_v1", "sample_type_code=LB", "sample_date=2024-05-01", "sys_sample_code=BLANK")))

        ' A fresh Edd shows that the mismatch is reported when the row is first added, not only
        ' after an edit.
        Dim fresh As New Edd(connected:=True, warnings:=True)
        Dim moved = fresh.Add("LabSample_v1", "sample_type_code=N", "sample_date=2024-05-02", "sys_loc_code=MW-02", "sys_sample_code=S-DB")
        Assert.Equal({EddErrors.ERR51}, fresh.Codes(moved, "sample_date"))
        Assert.Equal({EddErrors.ERR51}, fresh.Codes(moved, "sys_loc_code"))
    End Sub

    ' Sample types that need a parent require parent_sample_code (ERR21 -> ERR10).
    <Fact>
    Public Sub Parent_sample_required_by_sample_type()
        ' FD is the seeded sample type expected to need a parent, and N is not. That difference
        ' comes from rt_sample_type, so a connection is needed.
        Dim edd As New Edd(connected:=True)
        For Each table In {"LabSample_v1", "FieldSample_v1"}
            Dim row = edd.Add(table, "sys_sample_code=D-1", "sample_type_code=FD")
            Assert.Equal({EddErrors.REC_PARENT_KEY_NOT_FOUND_SEVERITY}, edd.Codes(row, "parent_sample_code"))
            row("parent_sample_code") = "S-1"
            Assert.Empty(edd.Codes(row))
        Next
        Assert.Empty(edd.Codes(edd.Add("LabSample_v1", "sys_sample_code=N-1", "sample_type_code=N")))
        Dim offline As New Edd()
        Assert.Empty(offline.Codes(offline.Add("LabSample_v1", "sys_sample_code=D-1", "sample_type_code=FD")))
    End Sub

    ' A FieldSample without sys_sample_code gets location_yyyyMMddHHmm, and an existing one is kept (ERR04).
    <Fact>
    Public Sub FieldSample_code_generated_from_location_and_date()
        Dim edd As New Edd()
        ' The time 10:30:59 yields 202405011030: seconds are dropped and the result is joined to
        ' the location with an underscore.
        Assert.Equal("MW-01_202405011030", edd.Add("FieldSample_v1", "sys_loc_code=MW-01", "sample_date=2024-05-01 10:30:59")("sys_sample_code"))
        Assert.Equal("KEEP", edd.Add("FieldSample_v1", "sys_sample_code=KEEP", "sys_loc_code=MW-01", "sample_date=2024-05-01")("sys_sample_code"))
        ' An unparsable date leaves sys_sample_code null instead of producing a partial code.
        Assert.True(edd.Add("FieldSample_v1", "sys_loc_code=MW-01", "sample_date=someday").IsNull("sys_sample_code"))
    End Sub

    ' sys_loc_code must be in Location_v1, the remap or dt_location, in every table that has one (ERR19 -> ERR16).
    <Fact>
    Public Sub Sys_loc_code_must_be_known_in_every_table()
        Dim edd As New Edd(connected:=True)
        ' EDD-1 is known only from this file's Location_v1 rows.
        edd.Add("Location_v1", "sys_loc_code=EDD-1")
        For Each table In {"Well_v1", "LocationParameter_v1", "WaterTable_v1", "DownholePoint_v1", "DrillActivity_v1", "Lithology_v1", "WellConstruction_v1",
                           "ExtractionInjectionWells_v1", "Purge_v1", "Equipment_v1", "GeoSample_v1", "WaterLevel_v1", "FieldSample_v1", "FieldResults_v1",
                           "BasicResults_v1", "LabSample_v1"}
            ' Add skips any field the table lacks, so one field list serves all sixteen tables.
            ' Only the sys_loc_code column is asserted.
            Assert.Equal({EddErrors.ERR16}, edd.Codes(edd.Add(table, "sys_sample_code=X", "geo_sample_code=X", "sys_loc_code=NOPE"), "sys_loc_code"))
            ' EDD-1 comes from the file, MW-02 from dt_location, and mw1 only through the seeded
            ' rt_remap_detail row.
            For Each known In {"EDD-1", "MW-02", "mw1"}
                Assert.Empty(edd.Codes(edd.Add(table, "sys_sample_code=" & known, "sys_loc_code=" & known), "sys_loc_code"))
            Next
        Next
        Dim offline As New Edd()
        Assert.Empty(offline.Codes(offline.Add("LabSample_v1", "sys_sample_code=X", "sys_loc_code=NOPE")))
    End Sub

    ' reportable_result, qualifiers, dates, result_value, detection limit and lab logistics on both result tables.
    <Fact>
    Public Sub Result_checks_on_both_result_tables()
        Dim edd As New Edd(connected:=True)
        ' This sample's date, 2024-05-01, is the date the result dates are compared against.
        edd.Add("LabSample_v1", "sys_sample_code=S-1", "sample_date=2024-05-01")
        For Each table In {"TestResults_v1", "TestResultsQC_v1"}
            ' analysis_date is one day before the sample date and gives ERR09, while prep_date is
            ' after it and is accepted. detect_flag Y with no result_value gives the mismatch
            ' error. X is not among the seeded qualifiers J and U, which gives ERR17.
            Dim row = edd.Add(table, "sys_sample_code=S-1", "lab_qualifiers=e", "reportable_result=yes", "interpreted_qualifiers=J, X", "analysis_date=2024-04-30",
                              "prep_date=2024-05-02", "detect_flag=Y", "result_type_code=TRG", "analysis_location=LB", "lab_name_code=LABX", "qc_level=1")
            Assert.Equal({EddErrors.ERR02}, edd.Codes(row, "reportable_result"))
            Assert.Equal({EddErrors.ERR17}, edd.Codes(row, "interpreted_qualifiers"))
            Assert.Equal({EddErrors.ERR09}, edd.Codes(row, "analysis_date"))
            Assert.Empty(edd.Codes(row, "prep_date"))
            Assert.Equal({EddErrors.DETECT_FLAG_RESULT_TYPE_MISMATCH}, edd.Codes(row, "detect_flag"))
            ' With analysis_location LB, these three logistics fields are required, in this order.
            Assert.Equal({"lab_sample_id", "lab_matrix_code", "dilution_factor"},
                         edd.Handler.Err.Items.Where(Function(i) i.Row Is row AndAlso i.Code = EddErrors.REC_MIN_LAB_LOGISTICS_NOT_FOUND_SEVERITY).Select(Function(i) i.Column.ColumnName))

            ' These five changes together are expected to clear every error, including ERR02, even
            ' though reportable_result is still "yes". An analysis_date equal to the sample date
            ' is accepted, and FD drops the logistics requirement.
            row("lab_qualifiers") = "EG"
            row("interpreted_qualifiers") = "J,U"
            row("analysis_date") = "2024-05-01"
            row("result_value") = "1.5"
            row("analysis_location") = "FD"
            Assert.Empty(edd.Codes(row))

            ' A non-detect needs reporting_detection_limit.
            row("detect_flag") = "N"
            Assert.Equal({EddErrors.REC_RESULT_DETECTION_LIMIT_NOT_FOUND_SEVERITY}, edd.Codes(row, "reporting_detection_limit"))
            row("reporting_detection_limit") = "0.5"
            Assert.Empty(edd.Codes(row))
            row("reporting_detection_limit") = DBNull.Value
            ' With result type SUR, neither a detection limit nor qualifiers are needed.
            row("result_type_code") = "SUR"
            row("interpreted_qualifiers") = DBNull.Value
            Assert.Empty(edd.Codes(row))
        Next
        Dim offline As New Edd()
        ' Offline, the qualifier list cannot be read, so X passes.
        Assert.Empty(offline.Codes(offline.Add("TestResults_v1", "interpreted_qualifiers=X")))
    End Sub

    ' water_level_elev = reference elevation - depth, rounded to the column's defined length (ERR03).
    <Fact>
    Public Sub Water_level_elevation_computed()
        Dim edd As New Edd()
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "WaterLevel_v1.txt")
        ' Fields are read by position: location, depth 1, reference elevation 100.1234567, then
        ' three empty fields. Empty fields stay DBNull, so they don't overwrite the computed
        ' value.
        IO.File.WriteAllText(file, "LOC-A" & vbTab & "1" & vbTab & "100.1234567" & vbTab & vbTab & vbTab & vbLf)
        Assert.True(edd.Handler.Open(file, edd.Efd, "WaterLevel_v1"))
        Dim row = edd.Efd.Tables("WaterLevel_v1").Rows(0)
        ' 100.1234567 - 1 = 99.1234567, which rounds to 99.123457, six decimals.
        Assert.Equal("99.123457", row("water_level_elev"))
        row("water_level_depth") = "deep"
        ' A depth that is not a number gives an empty string, not DBNull.
        Assert.Equal("", row("water_level_elev"))
        ' A location beginning with "#" marks a comment row, and no elevation is computed for it.
        Dim comment = edd.Add("WaterLevel_v1", "sys_loc_code=#note", "historical_reference_elev=100", "water_level_depth=1")
        Assert.True(comment.IsNull("water_level_elev"))
    End Sub

    ' A Lithology layer with material_type needs an end depth (ERR24).
    <Fact>
    Public Sub Lithology_material_type_needs_end_depth()
        Dim edd As New Edd()
        Dim row = edd.Add("Lithology_v1", "sys_loc_code=B-1", "start_depth=0", "material_type=CL")
        Assert.Equal({EddErrors.REC_MATERIAL_TYPE_WITHOUT_INTERVAL_SEVERITY}, edd.Codes(row, "end_depth"))
        row("end_depth") = "5"
        Assert.Empty(edd.Codes(row))
        ' An empty string set directly, not turned into DBNull as Add would do, still counts as a
        ' missing end depth.
        row("end_depth") = ""
        Assert.NotEmpty(edd.Codes(row))
        row("material_type") = DBNull.Value
        Assert.Empty(edd.Codes(row))
    End Sub

    ' An external URL must answer 200 to HEAD (ERR_InvalidExternalUrl).
    <Fact>
    Public Sub External_url_must_answer_200()
        Dim listener As New Net.HttpListener
        listener.Prefixes.Add("http://127.0.0.1:18931/")
        listener.Start()
        ' The local server answers 200 only to HEAD on /ok and 404 to anything else. The Catch
        ' swallows the exception GetContext throws when Stop is called, after which the loop ends.
        Dim server = Threading.Tasks.Task.Run(
            Sub()
                While listener.IsListening
                    Try
                        Dim context = listener.GetContext()
                        context.Response.StatusCode = If(context.Request.HttpMethod = "HEAD" AndAlso context.Request.Url.AbsolutePath = "/ok", 200, 404)
                        context.Response.Close()
                    Catch
                    End Try
                End While
            End Sub)
        Try
            Dim edd As New Edd()
            Assert.Empty(edd.Codes(edd.Add("Files_v1", "file_name=a", "external_url=http://127.0.0.1:18931/ok")))
            ' A URL with a "proxy." prefix is expected to pass just like the plain URL.
            Assert.Empty(edd.Codes(edd.Add("Files_v1", "file_name=b", "external_url=proxy.http://127.0.0.1:18931/ok")))
            ' A 404 path, a non-HTTP scheme and an unparsable value must each give the same error.
            For Each bad In {"http://127.0.0.1:18931/missing", "ftp://127.0.0.1:18931/ok", "not a url"}
                Assert.Equal({EddErrors.REC_NO_LINK_FIELDS_SEVERITY}, edd.Codes(edd.Add("Files_v1", "file_name=c", "external_url=" & bad), "external_url"))
            Next
        Finally
            listener.Stop()
        End Try
    End Sub

    ' A test batch needs a matching result in TestResults_v1 or TestResultsQC_v1 (ERR65).
    <Fact>
    Public Sub Test_batch_needs_matching_result()
        Dim edd As New Edd()
        ' These five fields form the key that a batch must share with a result.
        Dim key = {"sys_sample_code=S-1", "lab_anl_method_name=8260", "analysis_date=2024-05-02", "total_or_dissolved=T", "test_type=INITIAL"}
        edd.Add("TestResults_v1", key)
        edd.Add("TestResultsQC_v1", key.Select(Function(k) k.Replace("S-1", "S-QC")).ToArray())
        ' An extra field such as test_batch_id doesn't affect the match.
        Assert.Empty(edd.Codes(edd.Add("TestBatch_v1", key.Concat({"test_batch_id=B1"}).ToArray())))
        ' A match in TestResultsQC_v1 is enough.
        Assert.Empty(edd.Codes(edd.Add("TestBatch_v1", key.Select(Function(k) k.Replace("S-1", "S-QC")).ToArray())))
        Dim reextract = edd.Add("TestBatch_v1", key.Select(Function(k) k.Replace("INITIAL", "REEXTRACT")).ToArray())
        Assert.Equal({EddErrors.ERR65}, edd.Codes(reextract))
        ' A method name starting with "#" gives no error even though no result matches it.
        Dim dated = edd.Add("TestBatch_v1", key.Select(Function(k) k.Replace("8260", "#8260")).ToArray())
        Assert.Empty(edd.Codes(dated))
        Dim quoted = key.Select(Function(k) k.Replace("S-1", "S'1")).ToArray()
        ' The apostrophe key finds no result yet, but it must not cause a failure.
        Assert.Equal({EddErrors.ERR65}, edd.Codes(edd.Add("TestBatch_v1", quoted)))
        edd.Add("TestResults_v1", quoted)
        ' Once a result with the same quoted key exists, the batch matches.
        Assert.Empty(edd.Codes(edd.Add("TestBatch_v1", quoted)))
    End Sub

    ' The handler's texts, the named codes' texts, and the warnings suppressed on every new error list.
    <Fact>
    Public Sub Error_texts_and_suppressed_warnings()
        Dim edd As New Edd()
        Assert.Equal("Sys_loc_code must exist in the location section or database.", edd.Handler.ErrorMessage(EddErrors.ERR16))
        Assert.Equal("Parent sample code is required for the associated sample type.", edd.Handler.ErrorMessage(EddErrors.REC_PARENT_KEY_NOT_FOUND_SEVERITY))
        Assert.Equal("End depth must be populated if material_type is.", edd.Handler.ErrorMessage(EddErrors.REC_MATERIAL_TYPE_WITHOUT_INTERVAL_SEVERITY))
        ' Two separate handlers must give ERR66 the same text.
        Assert.Equal(New Edd().Handler.ErrorMessage(EddErrors.ERR66), edd.Handler.ErrorMessage(EddErrors.ERR66))

        Dim row = edd.Add("Location_v1", "sys_loc_code=A")
        ' This status is set on the list that is replaced on the next line, so it has no effect on
        ' the new list.
        edd.Handler.Err.SetStatus(EddErrors.ERR13, EddError.ErrorStatus.active)
        edd.Handler.Err = New EddError
        For Each code In {EddErrors.ERR13, EddErrors.ERR14, EddErrors.ERR50, EddErrors.ERR51, EddErrors.ERR12}
            edd.Handler.AddError(row, code)
        Next
        ' A new EddError suppresses ERR13, ERR14, ERR50 and ERR51, so only ERR12 is recorded.
        Assert.Equal({EddErrors.ERR12}, edd.Codes(row))
    End Sub
End Class

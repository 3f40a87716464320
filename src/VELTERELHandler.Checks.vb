' Validates rows of the handler's tables as they are edited, and fills in some derived values. The
' *_v1 methods have the shape of DataTable column-change and row-change handlers. Each switches on
' the lower-cased column name and routes the edit to one or more ERRnn routines. Those routines
' read the whole row and then add or remove a keyed error with AddError and RemoveError, so a
' later edit can withdraw an earlier error. Several routines compare values with in-memory tables,
' cached reference tables or the database through Connection, and keep database answers in
' _dbLocations, _dbSamples and sampleRow for reuse. ERR03 and ERR04 write computed values back
' into the row instead of flagging it.
#Region "Imports statements"

Imports EO = EarthSoft.EDP.EO
Imports EarthSoft.Common.Data
Imports EarthSoft.EDP
Imports System.Windows.Forms
Imports System.IO
Imports EarthSoft.Common.IO
Imports EarthSoft.EDP.EO.Mapping

#End Region

Partial Public Class VELTERELHandler
    Inherits EddCustomHandler

    ''' <summary>
    ''' CheckTestBatch_v1 fills this filter with String.Format over the batch row's ItemArray, so
    ''' {0} to {3} and {5} take the values in those column positions. The row therefore needs at
    ''' least six columns, and the value at position 4 does not appear in the filter.
    ''' </summary>
    Private Const TEST_CRITERIA As String = "sys_sample_code = '{0}' AND lab_anl_method_name = '{1}' AND analysis_date = '{2}' AND total_or_dissolved = '{3}' AND test_type = '{5}'"

#Region "V1"
    ''' <summary>
    ''' Routes Location edits: datum fields go to ERR27, coordinate and reference fields to ERR01,
    ''' and value/unit pairs to ERR06. Changing either half of a pair therefore rechecks both the
    ''' required coordinate fields and the pair rule. total_depth and depth_unit get only the pair
    ''' check, because ERR01 does not look at them.
    ''' </summary>
    Private Sub CheckLocation_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        ' ColumnName is lower-cased so the Case labels match however the columns are cased in the
        ' format.
        Select Case e.Column.ColumnName.ToLower

            Case "datum_start_date", "datum_value", "datum_unit", "step_or_linear", _
                "datum_collection_method_code", "datum_desc"
                ERR27(e)

            Case "coord_type_code", "coord_identifier", "observation_date", "source_scale", _
                "subcontractor_name_code", "horz_datum_code", "horz_collect_method_code", _
                "elev_datum_code", "elev_collect_method_code", "verification_code", _
                "reference_point", "geometric_type_code", "rank"
                ERR01(e)

            Case "data_provider"
                ERR07(e)

            Case "elev_accuracy_value", "elev_accuracy_unit"
                ERR01(e)
                ERR06(e, "elev_accuracy_value", "elev_accuracy_unit")

            Case "horz_accuracy_value", "horz_accuracy_unit"
                ERR01(e)
                ERR06(e, "horz_accuracy_value", "horz_accuracy_unit")

            Case "surf_elev", "elev_unit"
                ERR01(e)
                ERR06(e, "surf_elev", "elev_unit")

            Case "total_depth", "depth_unit"
                ERR06(e, "total_depth", "depth_unit")

            ' Both coordinates also feed ERR01, and ERR05 flags whichever one is missing when only
            ' one is given.
            Case "x_coord", "y_coord"
                ERR01(e)
                ERR05(e)

        End Select
    End Sub

    ''' <summary>
    ''' Checks that sys_loc_code names a known location through ERR19. Several of the handlers below
    ''' route sys_loc_code to ERR19 in the same way.
    ''' </summary>
    Private Sub CheckLocationParameter_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR19(e)
        End Select
    End Sub

    Private Sub CheckWaterTable_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR19(e)
        End Select
    End Sub

    Private Sub CheckDownholePoint_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR19(e)
        End Select
    End Sub

    Private Sub CheckDrillActivity_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR19(e)
        End Select
    End Sub

    ''' <summary>
    ''' Lithology rows also send end_depth and material_type to ERR24, which runs whenever either of
    ''' the two changes.
    ''' </summary>
    Private Sub CheckLithology_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR19(e)
            Case "end_depth", "material_type"
                ERR24(e)
        End Select
    End Sub

    Private Sub CheckWellConstruction_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR19(e)
        End Select
    End Sub

    Private Sub CheckExtractionInjectionWells_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR19(e)
        End Select
    End Sub

    Private Sub CheckPurge_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR19(e)
        End Select
    End Sub

    Private Sub CheckBasicResults_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR19(e)
        End Select
    End Sub

    Private Sub CheckGeoSample_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR19(e)
        End Select
    End Sub

    Private Sub CheckEquipment_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR19(e)
        End Select
    End Sub

    ''' <summary>
    ''' Well rows repeat the Location datum routing to ERR27 next to the sys_loc_code check.
    ''' </summary>
    Private Sub CheckWell_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Select Case e.Column.ColumnName.ToLower

            Case "datum_start_date", "datum_value", "datum_unit", "step_or_linear", "datum_collection_method_code", "datum_desc"
                ERR27(e)

            Case "sys_loc_code"
                ERR19(e)
        End Select
    End Sub

    ''' <summary>
    ''' Row-level check that a test batch row matches at least one row in TestResults or
    ''' TestResultsQC. ERR65 is set on the whole row, not on a column.
    ''' </summary>
    Private Sub CheckTestBatch_v1(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Row.RowState = DataRowState.Detached Then
            Exit Sub
        End If

        ' Detached rows are skipped above because they are not yet part of the table being
        ' validated. Quotes inside the values are doubled so that they stay inside their literals.
        Dim criteria As String = String.Format(TEST_CRITERIA, e.Row.ItemArray.Select(Function(v) v.ToString.Replace("'", "''")).ToArray())
        ' When the built filter contains '#', the check is skipped and the row keeps whatever
        ' ERR65 state it already has; '#' delimits date literals in DataTable filter expressions.
        If criteria.IndexOf("#") < 0 Then
            ' A match in either table is enough, so a batch whose only results are QC rows still
            ' clears ERR65.
            If TestResults.Select(criteria).Length > 0 OrElse TestResultsQC.Select(criteria).Length > 0 Then
                RemoveError(e.Row, EarthSoft.EDP.EddErrors.ERR65)
            Else
                AddError(e.Row, EarthSoft.EDP.EddErrors.ERR65)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only external_url is checked for file rows; other columns pass through with no check here.
    ''' </summary>
    Private Sub CheckFiles_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Select Case e.Column.ColumnName.ToLower
            Case "external_url"
                ERR_InvalidExternalUrl(e)

        End Select
    End Sub

    ''' <summary>
    ''' *Location Datum Table
    ''' Function to validate the coord_type_code and coord_identifier fields.
    ''' Both fields are required in the Location table if any
    ''' of the following fields have been entered:
    ''' - observation_date
    ''' --datum y/x_coord
    ''' - source_scale
    ''' - subcontractor_name_code
    ''' - horz_datum_code
    ''' - horz_collect_method_code
    ''' - surf_elev
    ''' - elev_datum_code
    ''' - elevation accuracy (three attributes of WL_ELEV_ACCURACY_VALUE -  WL_ELEV_ACCURACY_UNIT and WL_ELEV_COLLECT_METHOD)
    ''' - ALL Remaining node, including the rank field
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ERR01(ByVal e As DataColumnChangeEventArgs)
        ' The OR chain decides whether any coordinate-related field is filled. coord_type_code and
        ' coord_identifier are then flagged or cleared each on its own, so filling just one of
        ' them clears only its own ERR66.
        Dim row As DataRow = e.Row
        If (Not row.IsNull("observation_date") OrElse Not row.IsNull("x_coord") OrElse _
           Not row.IsNull("y_coord") OrElse Not row.IsNull("surf_elev") OrElse _
           Not row.IsNull("elev_unit") OrElse Not row.IsNull("source_scale") OrElse _
           Not row.IsNull("subcontractor_name_code") OrElse _
           Not row.IsNull("horz_accuracy_value") OrElse _
           Not row.IsNull("horz_accuracy_unit") OrElse _
           Not row.IsNull("horz_datum_code") OrElse _
           Not row.IsNull("horz_collect_method_code") OrElse _
           Not row.IsNull("elev_accuracy_value") OrElse _
           Not row.IsNull("elev_accuracy_unit") OrElse _
           Not row.IsNull("elev_datum_code") OrElse _
           Not row.IsNull("elev_collect_method_code") OrElse _
           Not row.IsNull("verification_code") OrElse _
           Not row.IsNull("reference_point") OrElse _
           Not row.IsNull("geometric_type_code")) OrElse _
           Not row.IsNull("rank") Then
            If row.IsNull("coord_type_code") Then
                AddError(e.Row, e.Row.Table.Columns("coord_type_code"), EarthSoft.EDP.EddErrors.ERR66)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("coord_type_code"), EarthSoft.EDP.EddErrors.ERR66)
            End If

            If row.IsNull("coord_identifier") Then
                AddError(e.Row, e.Row.Table.Columns("coord_identifier"), EarthSoft.EDP.EddErrors.ERR66)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("coord_identifier"), EarthSoft.EDP.EddErrors.ERR66)
            End If
        Else
            ' With none of the trigger fields filled, both errors are cleared, so emptying the
            ' last filled field withdraws errors raised earlier.
            RemoveError(e.Row, e.Row.Table.Columns("coord_type_code"), EarthSoft.EDP.EddErrors.ERR66)
            RemoveError(e.Row, e.Row.Table.Columns("coord_identifier"), EarthSoft.EDP.EddErrors.ERR66)
        End If
    End Sub

    ''' <summary>
    ''' Flags reportable_result with ERR02 when lab_qualifiers is one of E, G, P or R and
    ''' reportable_result is 'YES'. Both comparisons are case-insensitive.
    ''' </summary>
    Private Sub ERR02(ByVal e As DataColumnChangeEventArgs)
        ' Codes are wrapped in pipes and the qualifier is searched as '|X|', so only a whole code
        ' matches: 'E' finds '|E|', while 'EG' finds nothing.
        Dim strCodes As String = "|E|G|P|R|"
        With e.Row
            ' The DBNull tests come first so that AndAlso stops before ToUpper is reached on a
            ' null value.
            If Not .Item("lab_qualifiers") Is DBNull.Value AndAlso _
               strCodes.IndexOf("|" & .Item("lab_qualifiers").ToUpper & "|") >= 0 AndAlso _
               Not .Item("reportable_result") Is DBNull.Value AndAlso _
               .Item("reportable_result").ToUpper = "YES" Then

                AddError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.ERR02)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.ERR02)
            End If
        End With
    End Sub

    'Function to calculate the water_level_elev column value from hist_elev and water_level_depth
    Private Sub ERR03(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row

        ' Comment rows are left untouched.
        If Not _formatDefinition.IsCommentRow(e.Row) Then
            Dim theElev As Double
            Dim thedepth As Double

            ' Both inputs must be non-empty and numeric. Otherwise water_level_elev is emptied, so
            ' no stale result remains after either input is cleared or becomes invalid.
            If row("water_level_depth").ToString.Length > 0 AndAlso row("historical_reference_elev").ToString.Length > 0 AndAlso _
               Double.TryParse(row("historical_reference_elev").ToString(), theElev) AndAlso _
               Double.TryParse(row("water_level_depth").ToString(), thedepth) Then

                Dim Column As EddColumn = e.Row.Table.Columns("water_level_elev")
                Dim DefinedLength As Integer = Column.DefinedLength
                Dim value As Double = theElev - thedepth

                ' Decimals are chosen to fit DefinedLength by subtracting the character count of
                ' the integer part. Example: elevation 100.5 and depth 12.25 give 88.25; Truncate
                ' gives 88, two characters, so with DefinedLength 8 the value is rounded to 6
                ' decimals and stays 88.25. A minus sign counts as one character.
                row("water_level_elev") = Math.Round(value, DefinedLength - Math.Truncate(value).ToString.Length)
            Else
                row("water_level_elev") = String.Empty
            End If
        End If
    End Sub


    'Function to calculate the sys_sample_code when it is not provided and the remainder of information is complete
    Private Sub ERR04(ByVal e As DataColumnChangeEventArgs)

        Dim row As DataRow = e.Row
        Dim theDate As DateTime

        ' Runs only while sys_sample_code is empty, so a code the user entered, or one built
        ' earlier, is never overwritten.
        If row("sys_sample_code").ToString.Length = 0 AndAlso row("sys_loc_code").ToString.Length > 0 AndAlso _
            row("sample_date").ToString.Length > 0 AndAlso DateTime.TryParse(row("sample_date").ToString, theDate) Then

            ' The generated code is the location code, an underscore, then the sample date as
            ' twelve digits in year, month, day, hour, minute order. For location MW1 the code
            ' begins 'MW1_'; seconds are not included.
            row("sys_sample_code") = String.Format("{0}_{1}", row("sys_loc_code"), theDate.ToString("yyyyMMddHHmm"))
        End If
    End Sub


    ''' <summary>
    ''' Coordinates must come as a pair. When exactly one of x_coord and y_coord is filled, ERR66
    ''' goes on the empty one; when both or neither are filled, ERR66 is cleared from both.
    ''' </summary>
    Private Sub ERR05(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row

        If Not row.IsNull("x_coord") AndAlso row.IsNull("y_coord") Then
            AddError(e.Row, e.Row.Table.Columns("y_coord"), EddErrors.ERR66)

        ElseIf row.IsNull("x_coord") AndAlso Not row.IsNull("y_coord") Then
            AddError(e.Row, e.Row.Table.Columns("x_coord"), EddErrors.ERR66)

        Else
            RemoveError(e.Row, e.Row.Table.Columns("x_coord"), EddErrors.ERR66)
            RemoveError(e.Row, e.Row.Table.Columns("y_coord"), EddErrors.ERR66)
        End If
    End Sub


    ''' <summary>
    ''' Applies the ERR05 pair rule to any value column and unit column the caller names. For
    ''' example, surf_elev filled without elev_unit puts ERR66 on elev_unit.
    ''' </summary>
    Private Sub ERR06(ByVal e As DataColumnChangeEventArgs, ByVal valueColumn As String, ByVal unitColumn As String)
        Dim row As DataRow = e.Row

        If Not row.IsNull(valueColumn) AndAlso row.IsNull(unitColumn) Then
            AddError(e.Row, e.Row.Table.Columns(unitColumn), EddErrors.ERR66)

        ElseIf row.IsNull(valueColumn) AndAlso Not row.IsNull(unitColumn) Then
            AddError(e.Row, e.Row.Table.Columns(valueColumn), EddErrors.ERR66)

        Else
            RemoveError(e.Row, e.Row.Table.Columns(unitColumn), EddErrors.ERR66)
            RemoveError(e.Row, e.Row.Table.Columns(valueColumn), EddErrors.ERR66)

        End If
    End Sub

    ''' <summary>
    ''' Checks data_provider against widening sources and stops at the first hit: first the
    ''' DataProvider table in memory, then the cached rt_company table, then a database query.
    ''' Companies of type LAB never count. The error kept on the edited column is ERR08.
    ''' </summary>
    Private Sub ERR07(ByVal e As DataColumnChangeEventArgs)
        If Not e.Row.IsNull("data_provider") Then
            Dim data_provider As String = e.Row("data_provider").ToString
            Dim rProvider As DataRow() = DataProvider.Select(String.Format("data_provider='{0}'", data_provider.Replace("'", "''")))

            If rProvider.Length > 0 Then
                RemoveError(e.Row, e.Column, EddErrors.ERR08) 'we found the data_provider value in the cache
            Else
                If (_formatDefinition.package.Connection Is Nothing) Then
                    'Without a connection the value cannot be verified
                    AddError(e.Row, e.Column, EddErrors.ERR08)
                Else
                    'We must check the value in rt_company table
                    Dim r As DataRow() = _formatDefinition.package.Tables("rt_company").Select(String.Format("company_code='{0}' and company_type <> 'LAB'", data_provider.Replace("'", "''")))
                    If (r.Length > 0) Then
                        'Found on cached table
                        RemoveError(e.Row, e.Column, EddErrors.ERR08)
                    Else
                        'We must check the value in rt_company table
                        Dim o_data_provider As Object = _formatDefinition.package.Connection.ExecuteScalar(String.Format("select company_code from rt_company where company_code='{0}' and company_type<>'LAB'", data_provider.Replace("'", "''")))
                        ' A Nothing result from the query is treated as an unknown provider.
                        If (o_data_provider Is Nothing) Then
                            AddError(e.Row, e.Column, EddErrors.ERR08)
                        Else
                            'Everything is ok
                            RemoveError(e.Row, e.Column, EddErrors.ERR08)
                        End If
                    End If
                End If
            End If
        Else
            ' An empty data_provider clears ERR08, so the field is optional here.
            RemoveError(e.Row, e.Column, EddErrors.ERR08)
        End If
    End Sub

    ''' <summary>
    ''' Flags date_field with ERR09 when it is earlier than sample_date on the parent sample found
    ''' through relation. An equal or later date, or either date missing, clears it.
    ''' </summary>
    Private Sub ERR08_09_10(ByVal e As DataColumnChangeEventArgs, ByVal date_field As String, ByVal relation As EddRelation)
        ' With no LabSample rows there is no parent to compare against, and the existing error
        ' state is kept.
        If LabSample.Rows.Count <= 0 Then
            Exit Sub
        End If
        Dim row As DataRow = e.Row

        ' Any exception, such as a value CDate cannot convert, ends the check and leaves errors as
        ' they were.
        Try
            ' sampleRow is a field shared across calls. It is reused while it still belongs to the
            ' same sys_sample_code, so consecutive rows of one sample share one parent lookup. It
            ' is looked up again when it is unset, detached, deleted or belongs to another sample.
            If sampleRow Is Nothing OrElse sampleRow.RowState = DataRowState.Detached OrElse sampleRow.RowState = DataRowState.Deleted OrElse Not sampleRow("sys_sample_code").ToString.Equals(row("sys_sample_code")) Then
                sampleRow = relation.GetParentRow(e.Row)
                ' A row with no parent sample leaves its errors unchanged.
                If sampleRow Is Nothing Then
                    Exit Sub
                End If
            End If

            ' CDate keeps the time of day, so a time earlier on the sample's own day also counts
            ' as earlier.
            If Not row(date_field) Is DBNull.Value AndAlso Not sampleRow("sample_date") Is DBNull.Value AndAlso CDate(row(date_field)) < CDate(sampleRow("sample_date")) Then
                AddError(e.Row, row.Table.Columns(date_field), EddErrors.ERR09)
            Else
                RemoveError(e.Row, row.Table.Columns(date_field), EddErrors.ERR09)
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Function to validate the existence of the sys_sample_code on the Database
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR18(ByVal e As DataColumnChangeEventArgs)
        ' The check needs disableERR18 off, a connection, and sample_type_code, sys_sample_code
        ' and sample_date all filled. Otherwise ERR50 and ERR51 are cleared from the three
        ' columns.
        Dim row As DataRow = e.Row
        If disableERR18 = False AndAlso Not Connection Is Nothing AndAlso Not row.IsNull("sample_type_code") AndAlso _
               Not row.IsNull("sys_sample_code") AndAlso Not row.IsNull("sample_date") Then
            Dim theSampleDate As DateTime
            ' An unparseable sample_date clears the three errors rather than flagging them.
            If DateTime.TryParse(row("sample_date").ToString(), theSampleDate) Then
                'If we are not excluding the error for this specific sample type let's verify it
                Dim rSampleType As DataRow() = _formatDefinition.package.Tables("rt_sample_type").Select(String.Format("sample_type_code='{0}'", row("sample_type_code").ToString.Replace("'", "''")))
                ' Sample types missing from the cached rt_sample_type table, or whose class is LQ,
                ' are exempt and have all three errors cleared.
                If rSampleType.Length = 0 OrElse rSampleType(0)("sample_type_class").ToString.ToUpper = "LQ" Then
                    RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR50)
                    RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR51)
                    RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR51)
                    Exit Sub
                End If


                Dim sys_sample_code = row("sys_sample_code").ToString
                ' _dbSamples is searched by its primary key, sys_sample_code. Only samples found
                ' in the database are added to it, so a code that is not found is queried again on
                ' each edit.
                Dim dtRow = _dbSamples.Rows.Find(sys_sample_code)

                If dtRow Is Nothing Then
                    Dim sql = String.Format("select sys_sample_code, sample_date, sys_loc_code from dt_sample where facility_id={0} and sys_sample_code='{1}'", Connection.FacilityId, sys_sample_code.Replace("'", "''"))

                    Dim ds As New DataSet
                    Connection.Fill(ds, "dt_sample", New SafeSqlString(sql))

                    If ds.Tables("dt_sample").Rows.Count > 0 Then

                        RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR50)

                        ' Only the first returned row is used.
                        Dim dbSampleDate = ds.Tables("dt_sample").Rows(0)("sample_date")
                        Dim dbSysLocCode = ds.Tables("dt_sample").Rows(0)("sys_loc_code").ToString.ToUpper

                        ' The location code is stored upper-cased, so the cached branch below can
                        ' compare it with the row's upper-cased value without converting again.
                        _dbSamples.Rows.Add(New Object() {sys_sample_code, dbSampleDate, dbSysLocCode})

                        ' Dates are compared by calendar day only, so a different time of day does
                        ' not raise ERR51.
                        If Not dbSampleDate Is DBNull.Value AndAlso theSampleDate.Date.CompareTo(CDate(dbSampleDate).Date) = 0 Then
                            RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR51)
                        Else
                            AddError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR51)
                        End If

                        ' An empty sys_loc_code is accepted. A filled one must match the database
                        ' location, ignoring case, or ERR51 goes on sys_loc_code.
                        If row.IsNull("sys_loc_code") OrElse row("sys_loc_code").ToString.ToUpper = dbSysLocCode Then
                            RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR51)
                        Else
                            AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR51)
                        End If

                    Else
                        'Not exist on the database
                        AddError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR50)
                        RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR51)
                        RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR51)
                    End If

                Else
                    RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR50)

                    ' Same day and location rules as the database branch, applied to the cached
                    ' values.
                    If Not dtRow("sample_date") Is DBNull.Value AndAlso theSampleDate.Date.CompareTo(CDate(dtRow("sample_date").ToString).Date) = 0 Then
                        RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR51)
                    Else
                        AddError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR51)
                    End If

                    If row.IsNull("sys_loc_code") OrElse row("sys_loc_code").ToString.ToUpper = dtRow("sys_loc_code").ToString Then
                        RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR51)
                    Else
                        AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR51)
                    End If
                End If

            Else
                RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR50)
                RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR51)
                RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR51)
            End If

        Else
            RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.ERR50)
            RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR51)
            RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR51)
        End If
    End Sub

    ''' <summary>
    ''' Function to validate the existence of the sys_loc_code on the Database
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ERR19(ByVal e As DataColumnChangeEventArgs)
        ' Checks sys_loc_code against four sources in order: the remap table, the Location table,
        ' the _dbLocations cache, and finally dt_location for the connection's facility. The first
        ' source that knows the code decides, and ERR16 is set or cleared on the edited column.
        Dim row As DataRow = e.Row

        If Not Connection Is Nothing AndAlso Not row.IsNull("sys_loc_code") AndAlso row("sys_loc_code").ToString.Length > 0 Then
            Dim sys_loc_code As String = row("sys_loc_code").ToString
            ' _locationRemap is looked up by the upper-case code. The Location table and _dbLocations
            ' below use the code exactly as entered.
            If _locationRemap.ContainsKey(sys_loc_code.ToUpper) Then
                RemoveError(e.Row, e.Column, EarthSoft.EDP.EddErrors.ERR16)
                Exit Sub
            End If

            If Location.Rows.Count > 0 Then
                ' Rows.Find searches by the Location table's primary key, so a code present in
                ' that table is accepted without a database query.
                If Location.Rows.Find(sys_loc_code) IsNot Nothing Then
                    RemoveError(e.Row, e.Column, EarthSoft.EDP.EddErrors.ERR16)
                    Exit Sub
                End If
            End If


            ' _dbLocations keeps both found and not-found answers, so each distinct code reaches
            ' the database at most once.
            If _dbLocations.ContainsKey(sys_loc_code) Then
                If _dbLocations(sys_loc_code) Then
                    RemoveError(e.Row, e.Column, EarthSoft.EDP.EddErrors.ERR16)
                Else
                    AddError(e.Row, e.Column, EarthSoft.EDP.EddErrors.ERR16)
                End If
                Exit Sub
            End If

            Dim strSQL As String = String.Format("select count(*) from dt_location where facility_id={0} and sys_loc_code='{1}'", Connection.FacilityId, sys_loc_code.Replace("'", "''"))
            Dim o As Object = Connection.ExecuteScalar(strSQL)

            ' A count above zero means the location exists, and the answer is cached either way.
            If Not o Is Nothing AndAlso CInt(o) > 0 Then
                RemoveError(e.Row, e.Column, EarthSoft.EDP.EddErrors.ERR16)
                _dbLocations.Add(sys_loc_code, True)
            Else
                AddError(e.Row, e.Column, EarthSoft.EDP.EddErrors.ERR16)
                _dbLocations.Add(sys_loc_code, False)
            End If
        Else
            ' No connection, or an empty code, clears ERR16, so nothing is flagged when the
            ' database cannot be checked.
            RemoveError(e.Row, e.Column, EarthSoft.EDP.EddErrors.ERR16)
        End If
    End Sub


    ''' <summary>
    ''' Row-level check that a sample row has at least one child in TestResults or TestResultsQC
    ''' through the Smp_Trs and Smp_TrsQc relations. ERR04 is set on the whole row.
    ''' </summary>
    Private Sub ERR20(ByVal row As DataRow)
        ' Skipped while IsLoading is set, and for detached rows, which are not in a table and have
        ' no related rows.
        If IsLoading OrElse row.RowState = DataRowState.Detached Then Exit Sub

        ' Comment rows are never flagged, and neither is any row while both result tables are
        ' empty. For example, a file holding only samples raises no ERR04.
        If _formatDefinition.IsCommentRow(row) OrElse TestResults.Rows.Count + TestResultsQC.Rows.Count = 0 Then
            RemoveError(row, EddErrors.ERR04)
        ElseIf Smp_Trs.GetChildRows(row).Length > 0 OrElse Smp_TrsQc.GetChildRows(row).Length > 0 Then
            RemoveError(row, EddErrors.ERR04)
        Else
            AddError(row, EddErrors.ERR04)
        End If

    End Sub
#End Region

End Class

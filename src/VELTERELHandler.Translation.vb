' Partial handler logic for an EDD format. Grid cell events re-run AfterCellUpdate on dependent
' columns, and a cell button attaches a file reference to a Files row. Boolean Populate_*
' predicates report whether an EDD row has values in a given group of columns, and getters such as
' GetTestID and GetLiquidLimit supply keys during translation. GetTestID resolves test_id from
' dt_test in the target data set and caches the last key and result between calls.
' PopulatePreSamplingEdd fills the format's field or lab tables from planned-sample queries for
' one task and returns a package name. BuildLocationRemap builds the upper-cased
' external-to-internal map that RemapSysLocCode looks keys up in.
Imports IO = System.IO
Imports EarthSoft.EDP
Imports System.Text
Imports System.Windows.Forms

Imports EarthSoft.Common.Data
Imports log4net

Partial Public Class VELTERELHandler
    Inherits EarthSoft.EDP.EddCustomHandler
    
#Region "Field Result Lookups"

    ''' <summary>
    ''' Column keys are compared in lower case. A change to either water level input re-runs
    ''' AfterCellUpdate on the same row's water_level_elev cell so that dependent value is
    ''' rechecked. Edits to other columns do nothing here.
    ''' </summary>
    Private Sub WaterLevel_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            Case "water_level_depth", "historical_reference_elev"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("water_level_elev"))
        End Select
    End Sub

    ''' <summary>
    ''' A change to any of the five datum descriptors re-runs AfterCellUpdate on datum_start_date in
    ''' the same row, so that cell is re-evaluated whenever its datum changes.
    ''' </summary>
    Private Sub Well_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            Case "datum_value", _
                 "datum_unit", _
                 "step_or_linear", _
                 "datum_collection_method_code", _
                 "datum_desc"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_start_date"))
        End Select
    End Sub

    ''' <summary>
    ''' Changing material_type re-runs AfterCellUpdate on the row's end_depth cell; other columns
    ''' are ignored.
    ''' </summary>
    Private Sub Lithology_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            Case "material_type"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_depth"))
        End Select
    End Sub

#End Region

#Region "File Handling Area"

    ''' <summary>
    ''' Cancelling the dialog leaves the row untouched. Otherwise the clicked cell receives only the
    ''' file name (for C:\docs\a.pdf, a.pdf), while the full path goes on to PopulatedFileFields.
    ''' </summary>
    Public Overrides Sub Grid_ClickCellButton(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        Using od As New OpenFileDialog
            With od
                .Title = "Select File"
                .Filter = "All Files (*.*)|*.*|PDF Files (*.pdf)|*.pdf|Image Files (*.jpg; *jpeg; *.bmp; *.png; *.gif)|*.jpg; *.jpeg; *.bmp; *.png; *.gif"
                If .ShowDialog = DialogResult.Cancel Then Exit Sub
            End With

            e.Cell.Value = System.IO.Path.GetFileName(od.FileName)

            PopulatedFileFields(e, od.FileName)
        End Using
    End Sub

    ''' <summary>
    ''' Fills file_type, file_date and content from the full path. If the path does not exist, all
    ''' three are set to DBNull, so a stale or typed-in name clears earlier values.
    ''' </summary>
    Public Sub PopulatedFileFields(ByVal e As Object, ByVal filename As String)
        With e.cell.row.cells
            If IO.File.Exists(filename) Then
                ' When the Files table's file_type column has a lookup, the extension with its
                ' leading dot (for a.pdf, .pdf) is searched in it and the first match's file_type
                ' is used. With no lookup or no match, the raw extension is stored.
                Dim col As EddColumn = Files.Columns("file_type")
                If col.Lookup Is Nothing Then
                    .Item("file_type").value = IO.Path.GetExtension(filename)
                Else
                    Dim filteredDv As DataRowView() = col.Lookup.FindRows(IO.Path.GetExtension(filename))
                    If filteredDv.Length > 0 Then
                        .Item("file_type").value = filteredDv(0).Item("file_type")
                    Else
                        .Item("file_type").value = IO.Path.GetExtension(filename)
                    End If
                End If
                ' The file system's creation time is stored, not the last write time.
                .Item("file_date").value = IO.File.GetCreationTime(filename)
                Try
                    ' content holds the text edp.file:: followed by the full path, encoded as
                    ' UTF-16 bytes and then Base64, not the file's own bytes. Any failure here is
                    ' swallowed and leaves content as it was.
                    Dim uni As New System.Text.UnicodeEncoding
                    .item("content").value = Convert.ToBase64String(uni.GetBytes("edp.file::" & filename))
                Catch ex As Exception
                End Try
            Else
                .Item("file_type").value = DBNull.Value
                .Item("file_date").value = DBNull.Value
                .Item("content").value = DBNull.Value
            End If
        End With
    End Sub

#End Region

    ''' <summary>
    ''' Looks up test_id in the target data set's dt_test table for the test an EDD row describes.
    ''' The Static locals keep the last key and result, so consecutive rows with an equal key (per
    ''' TestAlternateKey.Equals) return the cached id without filtering, including a cached -1. If
    ''' the first key equals a freshly constructed TestAlternateKey, the initial 0 is returned.
    ''' </summary>
    Public Function GetTestID(ByVal eddRow As System.Data.DataRow, ByVal targetRow As System.Data.DataRow) As Integer
        Static _testId As Integer
        Static _alternateKey As New TestAlternateKey

        Dim testKey As New TestAlternateKey
        testKey.sample_id = GetSampleId(eddRow, targetRow)
        ' Field results carry no fraction or test type columns, so the fixed values N and INITIAL
        ' are used and the method comes from GetAnalyticMethod. Lab rows read all four parts from
        ' their own columns.
        If eddRow.Table.TableName = "FieldResults_v1" Then
            testKey.analytic_method = GetAnalyticMethod(eddRow)
            testKey.analysis_date = eddRow("result_date").ToString()
            testKey.fraction = "N"
            testKey.test_type = "INITIAL"
        Else
            testKey.analytic_method = eddRow("lab_anl_method_name").ToString()
            testKey.analysis_date = eddRow("analysis_date").ToString()
            testKey.fraction = eddRow("total_or_dissolved").ToString()
            testKey.test_type = eddRow("test_type").ToString()
        End If

        If Not _alternateKey.Equals(testKey) Then
            _alternateKey = testKey
            Dim buf As New StringBuilder(255)
            ' Text values have single quotes doubled so they stay inside the filter's quoted
            ' literals; for example it's becomes it''s.
            buf.Append("sample_id = '" & testKey.sample_id & "' AND " & _
                       "analytic_method = '" & testKey.analytic_method.Replace("'", "''") & "' ")

            ' isnull maps a null analysis_date to the minimum date and a null fraction or
            ' test_type to empty text. A key with an empty fraction therefore matches rows where
            ' fraction is null.
            buf.Append(String.Format(" and isnull(analysis_date, #0001-01-01 00:00:00#) = #{0}#", _
                                     testKey.analysis_date.ToString("yyyy-MM-dd HH:mm:ss")))
            buf.Append(String.Format(" and isnull(fraction, '') = '{0}'", _
                                     testKey.fraction.Replace("'", "''")))
            buf.Append(String.Format(" and isnull(test_type, '') = '{0}'", _
                                     testKey.test_type.Replace("'", "''")))
            ' DefaultView is shared by anything using dt_test's default view, so its current
            ' RowFilter is saved here and restored after the lookup.
            Dim dv As DataView = targetRow.Table.DataSet.Tables("dt_test").DefaultView
            Dim rowFilter As String = dv.RowFilter
            dv.RowFilter = buf.ToString()


            ' When several tests match, only the first row is used; no match gives -1.
            If dv.Count > 0 Then
                _testId = dv.Item(0)("test_id")
            Else
                _testId = -1
            End If

            dv.RowFilter = rowFilter
        End If

        Return _testId
    End Function

    ''' <summary>
    ''' True only when datum_start_date has a value.
    ''' </summary>
    Public Function Populate_dt_measure_datum(ByVal eddRow As DataRow) As Boolean
        If Not eddRow.IsNull("datum_start_date") Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' True when at least one listed property column is non-null, or when geologic_unit_code is.
    ''' For example, a row with only k_unit filled gives True, while a row with every listed column
    ''' and geologic_unit_code null gives False.
    ''' </summary>
    Public Function Populate_dt_static_props(ByVal eddRow As DataRow) As Boolean
        If Not (eddRow("e") Is DBNull.Value _
           AndAlso eddRow("e_max") Is DBNull.Value _
           AndAlso eddRow("e_min") Is DBNull.Value _
           AndAlso eddRow("n") Is DBNull.Value _
           AndAlso eddRow("specific_gravity") Is DBNull.Value _
           AndAlso eddRow("w") Is DBNull.Value _
           AndAlso eddRow("opt_w") Is DBNull.Value _
           AndAlso eddRow("s") Is DBNull.Value _
           AndAlso eddRow("k") Is DBNull.Value _
           AndAlso eddRow("k_unit") Is DBNull.Value _
           AndAlso eddRow("unit_wt") Is DBNull.Value _
           AndAlso eddRow("sat_unit_wt") Is DBNull.Value _
           AndAlso eddRow("dry_unit_wt") Is DBNull.Value _
           AndAlso eddRow("dry_unit_wt_max") Is DBNull.Value _
           AndAlso eddRow("dry_unit_wt_min") Is DBNull.Value _
           AndAlso eddRow("density_unit") Is DBNull.Value _
           AndAlso eddRow("rel_density") Is DBNull.Value _
           AndAlso eddRow("rel_compaction") Is DBNull.Value _
           AndAlso eddRow("consistency") Is DBNull.Value _
           AndAlso eddRow("organic_carbon") Is DBNull.Value _
           AndAlso eddRow("organic_carbon_unit") Is DBNull.Value _
           AndAlso eddRow("material_type") Is DBNull.Value) _
           OrElse Not eddRow("geologic_unit_code") Is DBNull.Value Then
            Return True
        End If


        Return False

    End Function

    ''' <summary>
    ''' Same pattern as above: True if any of the five limit or index columns is set, or if activity
    ''' is.
    ''' </summary>
    Public Function Populate_dt_atterberg(ByVal eddRow As DataRow) As Boolean
        If Not (eddRow("liquid_limit") Is DBNull.Value _
           AndAlso eddRow("plastic_limit") Is DBNull.Value _
           AndAlso eddRow("shrinkage_limit") Is DBNull.Value _
           AndAlso eddRow("flow_index") Is DBNull.Value _
           AndAlso eddRow("plasticity_index") Is DBNull.Value) _
           OrElse Not eddRow("activity") Is DBNull.Value Then

            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Besides returning liquid_limit as text (an empty string when null), this writes a sample key
    ''' into the target row. It takes sample_id from GetSampleId if the target has that column, else
    ''' copies sys_sample_code from geo_sample_code, else writes nothing.
    ''' </summary>
    Public Function GetLiquidLimit(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String

        If targetRow.Table.Columns.Contains("sample_id") Then
            targetRow("sample_id") = GetSampleId(eddRow, targetRow)
        ElseIf targetRow.Table.Columns.Contains("sys_sample_code") Then
            targetRow("sys_sample_code") = eddRow("geo_sample_code")
        End If
        Return eddRow("liquid_limit").ToString

    End Function

    Public Function Populate_dt_coordinate(ByVal eddRow As DataRow) As Boolean
        'Use this logic because I can't run maths in my EDD
        With eddRow
            ' Both coord_identifier and coord_type_code are required, and at least one further
            ' coordinate attribute must also be set; an identifier and type alone give False.
            If Not .IsNull("coord_identifier") AndAlso Not .IsNull("coord_type_code") _
               AndAlso (Not .IsNull("observation_date") _
               OrElse Not .IsNull("x_coord") _
               OrElse Not .IsNull("y_coord") _
               OrElse Not .IsNull("surf_elev") _
               OrElse Not .IsNull("elev_unit") _
               OrElse Not .IsNull("source_scale") _
               OrElse Not .IsNull("subcontractor_name_code") _
               OrElse Not .IsNull("horz_accuracy_value") _
               OrElse Not .IsNull("horz_accuracy_unit") _
               OrElse Not .IsNull("horz_datum_code") _
               OrElse Not .IsNull("horz_collect_method_code") _
               OrElse Not .IsNull("elev_accuracy_value") _
               OrElse Not .IsNull("elev_accuracy_unit") _
               OrElse Not .IsNull("elev_datum_code") _
               OrElse Not .IsNull("elev_collect_method_code") _
               OrElse Not .IsNull("verification_code") _
               OrElse Not .IsNull("reference_point") _
               OrElse Not .IsNull("geometric_type_code") _
               OrElse Not .IsNull("rank")) Then

                Return True
            End If
        End With

        Return False

    End Function

    Public Function Populate_dt_well(ByVal eddRow As DataRow) As Boolean
        ' True if either depth_to_bedrock or top_casing_elev has a value.
        If Not eddRow.IsNull("depth_to_bedrock") _
           OrElse Not eddRow.IsNull("top_casing_elev") Then

            Return True
        End If

        Return False
    End Function

    Public Function HasSubfacilityCode(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("subfacility_code")
    End Function

    Public Function Populate_rt_company(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("subcontractor_name_code")
    End Function

    ''' <summary>
    ''' Populates construct_contractor table correctly based on whether there is data in the construct_contractor field or not.
    ''' </summary>
    ''' <param name="eddRow"></param>
    ''' <returns>True if there is a value for 'construct_contractor', false if DBNull.Value.</returns>
    Public Function Populate_construct_contractor(ByVal eddRow As DataRow) As Boolean
        Return Not (eddRow.IsNull("construct_contractor"))
    End Function

    Public Function Populate_lab_name_code(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("lab_name_code")
    End Function

    Public Function Populate_dt_well_segment(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("depth_to_top_of_screen")
    End Function

    ''' <summary>
    ''' Pre-fills the format's tables with planned data for one task of the connection's facility.
    ''' FieldOrLab is matched case-insensitively; any other value loads nothing but still returns a
    ''' name. The result is TaskCode_FieldOrLab.FacilityCode.FormatName: T1, Field, FAC and MyFormat
    ''' give T1_Field.FAC.MyFormat.
    ''' </summary>
    Public Overrides Function PopulatePreSamplingEdd(ByVal Efd As EarthSoft.EDP.EddFormatDefinition, ByVal Pkg As EarthSoft.EDP.EddPackage, ByVal TaskCode As String, ByVal FieldOrLab As String) As String
        ' This sample query is shared by both branches and returns comment as a null column.
        ' TaskCode has its single quotes doubled because it is placed inside a SQL literal.
        Dim q As String = String.Format("select s.sys_sample_code, s.parent_sample_code, s.sample_name, s.matrix_code as sample_matrix_code, s.sample_type_code, " & _
                     "s.sample_source, s.sample_date, s.sys_loc_code, s.sampler, s.sampling_company_code, s.task_code, null as ""comment"" " & _
                     "from dt_planned_sample s where s.facility_id = {0} and s.task_code = '{1}' ", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))

        Dim dt As EarthSoft.EDP.EddTable
        Select Case FieldOrLab.ToLower
            Case "field"
                dt = Efd.Tables("FieldSample_v1")
                ' Each table fill is wrapped in InitializeLoad and FinalizeLoad on that same
                ' table.
                dt.InitializeLoad()
                Pkg.Connection.Fill(Efd, dt.TableName, New EarthSoft.Common.Data.SafeSqlString(q))
                dt.FinalizeLoad()


                ' One row per analyte of each planned method group whose group_type contains FIELD
                ' in any case; the planned sample date serves as result_date.
                q = "select s.facility_id, s.task_code, s.sys_loc_code, s.parent_sample_code, s.sys_sample_code, s.sample_date as result_date, s.matrix_code as sample_matrix_code, mag.cas_rn, " & _
                    "a.chemical_name, s.sampling_company_code " & _
                    "from dt_planned_sample s inner join dt_planned_test pt on s.facility_id = pt.facility_id and s.sample_id = pt.sample_id " & _
                    "left outer join dt_sample_plan_contract_method spcm on pt.contract_method_id = spcm.contract_method_id " &
                    "inner join rt_mth_anl_group_member mag on pt.mth_anl_group_code = mag.method_analyte_group_code inner join rt_mth_anl_group gr on pt.mth_anl_group_code = gr.method_analyte_group_code " & _
                    "inner join rt_analyte a on mag.cas_rn = a.cas_rn " & _
                    "where s.facility_id = {0} and s.task_code = '{1}' and upper(gr.group_type) like '%FIELD%'" & _
                    "order by s.sys_loc_code, s.sys_sample_code"
                q = String.Format(q, Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))

                dt = Efd.Tables("FieldResults_v1")

                dt.InitializeLoad()
                Pkg.Connection.Fill(Efd, dt.TableName, New EarthSoft.Common.Data.SafeSqlString(q))
                dt.FinalizeLoad()


                dt = Efd.Tables("Task_v1")
                dt.InitializeLoad()
                Pkg.Connection.Fill(Efd, dt.TableName, New EarthSoft.Common.Data.SafeSqlString( _
                    String.Format("select * from dt_task where facility_id = {0} and task_code = '{1}'", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))))
                dt.FinalizeLoad()

                ' The inner joins to dt_well and dt_facility limit rows to planned-sample
                ' locations that have a well record; coord_type_code comes from the facility.
                dt = Efd.Tables("Location_v1")
                dt.InitializeLoad()
                Pkg.Connection.Fill(Efd, dt.TableName, New EarthSoft.Common.Data.SafeSqlString( _
                    String.Format("select distinct(l.sys_loc_code), l.*, f.coord_type_code, w.top_casing_elev from vw_location l inner join dt_well w on l.sys_loc_code = w.sys_loc_code inner join dt_facility f on l.facility_id = f.facility_id where l.sys_loc_code in " & _
                    "(select ps.sys_loc_code from dt_planned_sample ps where ps.facility_id = {0} and ps.task_code = '{1}') " & _
                    "order by l.sys_loc_code", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))))
                dt.FinalizeLoad()

                dt = Efd.Tables("Well_v1")
                dt.InitializeLoad()
                Pkg.Connection.Fill(Efd, dt.TableName, New EarthSoft.Common.Data.SafeSqlString( _
                    String.Format("select distinct(l.sys_loc_code), w.top_casing_elev from dt_location l inner join dt_well w on w.sys_loc_code = l.sys_loc_code " & _
                    "where l.sys_loc_code in " & _
                    "(select ps.sys_loc_code from dt_planned_sample ps where ps.facility_id = {0} and ps.task_code = '{1}') " & _
                    "order by l.sys_loc_code", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))))
                dt.FinalizeLoad()

                ' Lithology rows are loaded for every location that has a planned sample in the
                ' task.
                dt = Efd.Tables("Lithology_v1")
                dt.InitializeLoad()
                Pkg.Connection.Fill(Efd, dt.TableName, New EarthSoft.Common.Data.SafeSqlString( _
                String.Format("select * from dt_lithology where sys_loc_code in " _
                            & "(select sys_loc_code from dt_planned_sample where facility_id = {0} and task_code = '{1}')", _
                                Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))))
                dt.FinalizeLoad()

            Case "lab"
                dt = Efd.Tables("LabSample_v1")

                dt.InitializeLoad()
                Pkg.Connection.Fill(Efd, dt.TableName, New EarthSoft.Common.Data.SafeSqlString(q))
                dt.FinalizeLoad()

                ' Lab results list each analyte of every planned method group, not only field
                ' groups. Method and lab code come from the contract method through a left join,
                ' so they are null when a test has none, and analysis_location is fixed to LB.
                q = "select s.sys_sample_code, spcm.analytic_method as lab_anl_method_name, s.sample_date as analysis_date, " & _
                    "s.matrix_code as sample_matrix_code, 'LB' as analysis_location, spcm.preservative, mag.cas_rn, " & _
                    "a.chemical_name, spcm.contractor_code as lab_name_code " & _
                    "from dt_planned_sample s inner join dt_planned_test pt on s.facility_id = pt.facility_id and s.sample_id = pt.sample_id " & _
                    "left outer join dt_sample_plan_contract_method spcm on pt.contract_method_id = spcm.contract_method_id " & _
                    "inner join rt_mth_anl_group_member mag on pt.mth_anl_group_code = mag.method_analyte_group_code " & _
                    "inner join rt_analyte a on mag.cas_rn = a.cas_rn " & _
                    "where s.facility_id = {0} and s.task_code = '{1}' " & _
                    "order by s.sys_sample_code"

                q = String.Format(q, Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))
                dt = Efd.Tables("TestResults_v1")

                dt.InitializeLoad()
                Pkg.Connection.Fill(Efd, dt.TableName, New EarthSoft.Common.Data.SafeSqlString(q))
                dt.FinalizeLoad()
        End Select

        Return String.Format("{0}_{1}.{2}.{3}", _
                             TaskCode, FieldOrLab, Pkg.Connection.SelectedFacility.Code, Efd.Name)
    End Function

    ''' <summary>
    ''' BuildLocationRemap stores keys in upper case, so only an upper-case key can match. Unmapped
    ''' keys come back unchanged.
    ''' </summary>
    Private Function RemapSysLocCode(ByVal key As String) As String
        If _locationRemap.ContainsKey(key) Then
            Return _locationRemap.Item(key)
        End If
        Return key
    End Function

    ''' <summary>
    ''' Builds a map from upper-cased external_value to internal_value out of rt_remap_detail.
    ''' Hashtable.Add throws on a repeated key, so two external values differing only in case, or a
    ''' missing table, end in the catch. There the error is logged and the map is cleared, leaving
    ''' no remapping at all rather than a partial one.
    ''' </summary>
    Private Function BuildLocationRemap(ByRef ds As DataSet) As Hashtable
        Dim ht As New Hashtable
        Try
            Dim dr As DataRow
            For Each dr In ds.Tables("rt_remap_detail").Rows
                ht.Add(dr.Item("external_value").ToString.ToUpper, dr.Item("internal_value"))
            Next
        Catch ex As Exception
            _Log.Error(ex.Message, ex)
            ht.Clear()
        End Try
        Return ht
    End Function


End Class

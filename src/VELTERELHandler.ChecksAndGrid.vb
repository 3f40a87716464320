Option Strict Off

Partial Public Class VELTERELHandler
    Inherits EarthSoft.EDP.EddCustomHandler

    ''' <summary>
    ''' Makes parent_sample_code required only when it is empty and the row's sample type has
    ''' needs_parent_sample equal to "Y" (case-insensitive). A filled parent, an empty sample type,
    ''' a package without rt_sample_type or a type not found there all clear the error.
    ''' </summary>
    Friend Sub ERR21(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If row.IsNull("parent_sample_code") AndAlso row.IsNull("sample_type_code") = False AndAlso _formatDefinition.package.Tables.Contains("rt_sample_type") Then
            ' Rows.Find needs rt_sample_type to have sample_type_code as its primary key.
            Dim rowSampleType As DataRow = _formatDefinition.package.Tables("rt_sample_type").Rows.Find(row("sample_type_code"))
            If rowSampleType IsNot Nothing AndAlso rowSampleType("needs_parent_sample").ToString.ToUpper = "Y" Then
                AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EarthSoft.EDP.EddErrors.REC_PARENT_KEY_NOT_FOUND_SEVERITY)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EarthSoft.EDP.EddErrors.REC_PARENT_KEY_NOT_FOUND_SEVERITY)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EarthSoft.EDP.EddErrors.REC_PARENT_KEY_NOT_FOUND_SEVERITY)
        End If
    End Sub

    ''' <summary>
    ''' A detect_flag of "Y" with no result_value is flagged only when result_type_code is TRG or
    ''' TIC. Every other combination, including a null detect_flag, clears the error on detect_flag.
    ''' </summary>
    Friend Sub ERR22(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If row.IsNull("detect_flag") = False AndAlso EarthSoft.Common.Utilities.String.ToUpper(row("detect_flag")) = "Y" Then
            If row.IsNull("result_value") Then
                If row.IsNull("result_type_code") = False AndAlso (EarthSoft.Common.Utilities.String.ToUpper(row("result_type_code")) = "TRG" Or EarthSoft.Common.Utilities.String.ToUpper(row("result_type_code")) = "TIC") Then
                    AddError(e.Row, e.Row.Table.Columns("detect_flag"), EarthSoft.EDP.EddErrors.DETECT_FLAG_RESULT_TYPE_MISMATCH)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EarthSoft.EDP.EddErrors.DETECT_FLAG_RESULT_TYPE_MISMATCH)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EarthSoft.EDP.EddErrors.DETECT_FLAG_RESULT_TYPE_MISMATCH)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EarthSoft.EDP.EddErrors.DETECT_FLAG_RESULT_TYPE_MISMATCH)
        End If
    End Sub

    ''' <summary>
    ''' When result_type_code is null, sResultTypeCode stays empty, so it matches none of the codes
    ''' below and the error is cleared.
    ''' </summary>
    Friend Sub ERR23(ByVal e As DataColumnChangeEventArgs)
        Dim sResultTypeCode As String = String.Empty
        Dim row As DataRow = e.Row
        If row.IsNull("result_type_code") = False Then sResultTypeCode = EarthSoft.Common.Utilities.String.ToUpper(row("result_type_code").ToString)

        ' A non-detect ("N") of result type TRG, TIC or SC must carry a reporting_detection_limit.
        ' For example, detect_flag "n" with result_type_code "sc" and no limit adds the error,
        ' because both values are upper-cased before the comparison.
        If row.IsNull("detect_flag") = False AndAlso EarthSoft.Common.Utilities.String.ToUpper(row("detect_flag")) = "N" Then
            If sResultTypeCode = "TRG" OrElse sResultTypeCode = "TIC" OrElse sResultTypeCode = "SC" Then
                If row.IsNull("reporting_detection_limit") Then
                    AddError(e.Row, e.Row.Table.Columns("reporting_detection_limit"), EarthSoft.EDP.EddErrors.REC_RESULT_DETECTION_LIMIT_NOT_FOUND_SEVERITY)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("reporting_detection_limit"), EarthSoft.EDP.EddErrors.REC_RESULT_DETECTION_LIMIT_NOT_FOUND_SEVERITY)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("reporting_detection_limit"), EarthSoft.EDP.EddErrors.REC_RESULT_DETECTION_LIMIT_NOT_FOUND_SEVERITY)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("reporting_detection_limit"), EarthSoft.EDP.EddErrors.REC_RESULT_DETECTION_LIMIT_NOT_FOUND_SEVERITY)
        End If
    End Sub

    Friend Sub ERR24(ByVal e As DataColumnChangeEventArgs)
        ' An end_depth that is empty text counts the same as null. Editing either column reruns
        ' the check, so adding or removing material_type updates the end_depth error.
        If (e.Row.IsNull("end_depth") OrElse e.Row.Item("end_depth").ToString.Equals("")) And Not e.Row.IsNull("material_type") Then
            AddError(e.Row, e.Row.Table.Columns("end_depth"), EarthSoft.EDP.EddErrors.REC_MATERIAL_TYPE_WITHOUT_INTERVAL_SEVERITY)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("end_depth"), EarthSoft.EDP.EddErrors.REC_MATERIAL_TYPE_WITHOUT_INTERVAL_SEVERITY)
        End If
    End Sub

    ''' <summary>
    ''' The comparison is exact and case-sensitive, so "lb" does not count as a lab location. A null
    ''' analysis_location gives an empty string here and takes the branch that clears all five
    ''' errors.
    ''' </summary>
    Friend Sub ERR25(ByVal e As DataColumnChangeEventArgs)
        ' FD-2262
        If (e.Row.Item("analysis_location").ToString.Equals("LB") OrElse e.Row.Item("analysis_location").ToString.Equals("FL")) Then
            ' Each of the five lab logistics columns is checked on its own, so filling one clears
            ' only that column's error.
            If e.Row.IsNull("lab_name_code") Then
                AddError(e.Row, e.Row.Table.Columns("lab_name_code"), EarthSoft.EDP.EddErrors.REC_MIN_LAB_LOGISTICS_NOT_FOUND_SEVERITY)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EarthSoft.EDP.EddErrors.REC_MIN_LAB_LOGISTICS_NOT_FOUND_SEVERITY)
            End If

            If e.Row.IsNull("qc_level") Then
                AddError(e.Row, e.Row.Table.Columns("qc_level"), EarthSoft.EDP.EddErrors.REC_MIN_LAB_LOGISTICS_NOT_FOUND_SEVERITY)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EarthSoft.EDP.EddErrors.REC_MIN_LAB_LOGISTICS_NOT_FOUND_SEVERITY)
            End If

            If e.Row.IsNull("lab_sample_id") Then
                AddError(e.Row, e.Row.Table.Columns("lab_sample_id"), EarthSoft.EDP.EddErrors.REC_MIN_LAB_LOGISTICS_NOT_FOUND_SEVERITY)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EarthSoft.EDP.EddErrors.REC_MIN_LAB_LOGISTICS_NOT_FOUND_SEVERITY)
            End If

            If e.Row.IsNull("lab_matrix_code") Then
                AddError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EarthSoft.EDP.EddErrors.REC_MIN_LAB_LOGISTICS_NOT_FOUND_SEVERITY)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EarthSoft.EDP.EddErrors.REC_MIN_LAB_LOGISTICS_NOT_FOUND_SEVERITY)
            End If

            If e.Row.IsNull("dilution_factor") Then
                AddError(e.Row, e.Row.Table.Columns("dilution_factor"), EarthSoft.EDP.EddErrors.REC_MIN_LAB_LOGISTICS_NOT_FOUND_SEVERITY)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"), EarthSoft.EDP.EddErrors.REC_MIN_LAB_LOGISTICS_NOT_FOUND_SEVERITY)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EarthSoft.EDP.EddErrors.REC_MIN_LAB_LOGISTICS_NOT_FOUND_SEVERITY)
            RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EarthSoft.EDP.EddErrors.REC_MIN_LAB_LOGISTICS_NOT_FOUND_SEVERITY)
            RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EarthSoft.EDP.EddErrors.REC_MIN_LAB_LOGISTICS_NOT_FOUND_SEVERITY)
            RemoveError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EarthSoft.EDP.EddErrors.REC_MIN_LAB_LOGISTICS_NOT_FOUND_SEVERITY)
            RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"), EarthSoft.EDP.EddErrors.REC_MIN_LAB_LOGISTICS_NOT_FOUND_SEVERITY)
        End If

    End Sub

    ''' <summary>
    ''' datum_start_date becomes required as soon as any of the other five datum fields has a value.
    ''' Callers also run this check when datum_start_date itself changes, so filling the date clears
    ''' the error.
    ''' </summary>
    Friend Sub ERR27(ByVal e As DataColumnChangeEventArgs)
        Dim dr As DataRow = e.Row
        If (dr.Item("datum_value") IsNot System.DBNull.Value OrElse dr.Item("datum_unit") IsNot System.DBNull.Value OrElse dr.Item("step_or_linear") IsNot System.DBNull.Value OrElse dr.Item("datum_collection_method_code") IsNot System.DBNull.Value OrElse dr.Item("datum_desc") IsNot System.DBNull.Value) Then
            If dr.Item("datum_start_date") Is System.DBNull.Value Then
                AddError(e.Row, dr.Table.Columns("datum_start_date"), EarthSoft.EDP.EddErrors.CONDDT_CANNOT_BE_NULL)
            Else
                RemoveError(e.Row, dr.Table.Columns("datum_start_date"), EarthSoft.EDP.EddErrors.CONDDT_CANNOT_BE_NULL)
            End If
        Else
            RemoveError(e.Row, dr.Table.Columns("datum_start_date"), EarthSoft.EDP.EddErrors.CONDDT_CANNOT_BE_NULL)
        End If
    End Sub

    ''' <summary>
    ''' Validates external_url by a live HTTP request, which runs synchronously inside the
    ''' column-change event. A null URL clears the error without any network access.
    ''' </summary>
    Friend Sub ERR_InvalidExternalUrl(ByVal e As DataColumnChangeEventArgs)
        If e.Row.IsNull("external_url") Then
            RemoveError(e.Row, e.Column, EarthSoft.EDP.EddErrors.REC_NO_LINK_FIELDS_SEVERITY)
            Return
        End If

        Dim url As String = e.Row.Item("external_url").ToString
        If url.ToLower.StartsWith("proxy.") Then url = url.Substring(6)
        Dim result = False
        Try
            Dim uri As Uri = Nothing
            ' Only absolute http or https URIs are requested. Any other scheme, or text that does
            ' not parse, leaves result False and adds the error.
            result = Uri.TryCreate(url, UriKind.Absolute, uri) AndAlso (uri.Scheme = Uri.UriSchemeHttp OrElse uri.Scheme = Uri.UriSchemeHttps)
            If result Then
                Dim req = Net.WebRequest.Create(uri)
                req.Method = "HEAD"
                ' Only a 200 OK status passes. HttpWebRequest throws a WebException for error
                ' statuses, and that exception, like any failure to connect, is caught below and
                ' treated as invalid.
                Dim response = DirectCast(req.GetResponse(), Net.HttpWebResponse)
                result = (response.StatusCode = Net.HttpStatusCode.OK)
                response.Close()
            End If
        Catch ex As Exception
            result = False
        End Try

        If result Then
            RemoveError(e.Row, e.Column, EarthSoft.EDP.EddErrors.REC_NO_LINK_FIELDS_SEVERITY)
        Else
            AddError(e.Row, e.Column, EarthSoft.EDP.EddErrors.REC_NO_LINK_FIELDS_SEVERITY)
        End If
    End Sub

    ''' <summary>
    ''' Routes a grid cell edit to the refresh routine for the edited row's table. The table is
    ''' found by comparing its name against each handler table in turn. Tables that are not listed,
    ''' and any exception raised on the way, are silently ignored.
    ''' </summary>
    Public Overrides Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Try
            Dim oTable As String
            ' The event object is late bound, which relies on Option Strict Off. If e lacks these
            ' members, the resulting exception is swallowed by the Catch below.
            oTable = DirectCast(e.cell.row.listObject, System.Data.DataRowView).DataView.Table.TableName

            If oTable = FieldResults.TableName Then
                FieldResults_Refresh(sender, e, edp)
            ElseIf oTable = FieldSample.TableName Then
                FieldSample_Refresh(sender, e, edp)
            ElseIf oTable = LabSample.TableName Then
                LabSample_Refresh(sender, e, edp)
            ElseIf oTable = Location.TableName Then
                Location_Refresh(sender, e, edp)
            ElseIf oTable = TestResults.TableName Then
                TestResults_Refresh(sender, e, edp)
            ElseIf oTable = TestResultsQC.TableName Then
                TestResultsQC_Refresh(sender, e, edp)
            ElseIf oTable = WaterLevel.TableName Then
                WaterLevel_Refresh(sender, e, edp)
            ElseIf oTable = Well.TableName Then
                Well_Refresh(sender, e, edp)
            ElseIf oTable = Lithology.TableName Then
                Lithology_Refresh(sender, e, edp)
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Takes no action, so edits in the field results grid re-notify no other cells.
    ''' </summary>
    Private Sub FieldResults_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

    End Sub

    Private Sub FieldSample_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' FieldSample: Since sample_date, sys_loc_code, parent_sample_code, & sample_type_code are in the Composite Unique and we don't want more than 1 record with Blanks, values in these 
        ' fields are their default values. Therefore, the 1st time these cells are updated a duplicate record exists. These record are given the same sys_sample_code and are then merged in the backend.
        ' NOTE: This fix the duplicate rule issue only for the 1st entry in the ObjectListView, so after updating these values, the user must save the data and then refresh the SampledLocations tab
        Dim columnKey As Object = e.Cell.Column.Key.ToLower

        ' Changing the sample type re-fires the update for sys_loc_code and parent_sample_code. A
        ' date or location edit instead re-fires sys_sample_code.
        If columnKey = "sample_type_code" Then ' Update Unique with the same Key so that on save a matching record is created
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
        ElseIf columnKey = "sample_date" OrElse columnKey = "sys_loc_code" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_sample_code"))
        End If

    End Sub

    Private Sub LabSample_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' Since sample_date, sys_loc_code, parent_sample_code, & sample_type_code are in the Composite Unique and we don't want more than 1 record with Blanks, values in these 
        ' fields are their default values. Therefore, the 1st time these cells are updated a duplicate record exists. These record are given the same sys_sample_code and are then merged in the backend.
        ' NOTE: This fix the duplicate rule issue only for the 1st entry in the ObjectListView, so after updating these values, the user must save the data and then refresh the SampledLocations tab
        Dim columnKey As Object = e.Cell.Column.Key.ToLower

        ' A sample type edit re-fires four cells in this order: parent_sample_code,
        ' sys_sample_code, sample_date, sys_loc_code.
        If columnKey = "sample_type_code" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code")) ' Update Unique with the same Key so that on save a matching record is created
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_sample_code"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_date"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
        ElseIf columnKey = "sys_sample_code" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_date"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
        End If

    End Sub

End Class

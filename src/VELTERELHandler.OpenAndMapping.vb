' Loads an EDD file and supplies the per-column mapping functions used to fill target tables. Open
' picks a reader by file extension and sets IsLoading while it runs, then passes every LabSample
' row to ERR20. Each mapping function reads an EDD row and returns the value for its target
' column. Some also write other columns of the target row or add lookup rows to rt_analyte_detail
' or rt_matrix_class in the target row's DataSet. GetAnalyticMethod queries the database once per
' handler instance and then reuses the result.
Imports System.IO
Imports EarthSoft.Common.Data
Imports EarthSoft.EDP

Partial Public Class VELTERELHandler
    Inherits EarthSoft.EDP.EddCustomHandler

    ''' <summary>
    ''' Acts only on LabSample_v1. Each non-null sys_loc_code is replaced by its entry in
    ''' _locationRemap.
    ''' </summary>
    Private Sub remapShortSysLocCodeOnLoad(ByVal table As EddTable)
        If table.TableName = "LabSample_v1" Then
            ' rename SYS_LOC_CODE to new longer format
            For Each row As DataRow In table.Rows
                Dim key_column As Object = "sys_loc_code"
                If Not row.IsNull(key_column) Then
                    Dim key_value As String = row(key_column)
                    Dim new_key As String = _locationRemap.Item(key_value)

                    ' A code with no entry in _locationRemap comes back as Nothing and leaves the
                    ' row unchanged.
                    If key_value IsNot Nothing And new_key IsNot Nothing Then
                        row(key_column) = new_key
                    End If

                End If
            Next
        End If
    End Sub

    ' Map non-size, non-remark equipment format to standard
    Public Overloads Function dt_equipment_size(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        ' prevent standard formatting with translation by overwritting it
        ' when the column is in the EDD.
        If targetRow.Table.Columns.Contains("SIZE") Then
            ' The raw SIZE is copied into SIZE if the target has that column, otherwise into
            ' EQUIP_SIZE. If the target has neither, the row is left untouched.
            targetRow("SIZE") = eddRow("SIZE")
        ElseIf targetRow.Table.Columns.Contains("EQUIP_SIZE") Then
            targetRow("EQUIP_SIZE") = eddRow("SIZE")
        End If
        ' The returned value is the remark, not the size. A null remark returns an empty string.
        If Not eddRow.IsNull("remark") Then
            Return eddRow("remark")
        End If
        Return String.Empty
    End Function

    ' If result_value is numeric then copy it into result_numeric.
    Public Overloads Function GetResultValue(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        ' A null result_value becomes an empty string and skips parsing. TryParse reads the point
        ' as the decimal separator, whatever the current culture.
        Dim result_value As String = eddRow("result_value").ToString
        If result_value <> String.Empty Then
            Dim result_numeric As Double
            ' AllowThousands lets "1,234.5" parse to 1234.5. Text such as "<0.5" fails to parse
            ' and leaves result_numeric as it was.
            If Double.TryParse(result_value, Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.InvariantCulture, result_numeric) Then
                ' set the result_numeric since that did not automatically work
                targetRow("result_numeric") = result_numeric
            End If
        End If
        ' The original text is returned whether or not parsing succeeded.
        Return result_value 'Return the default value
    End Function

    ' Populate the lnapl_analyte_detail table
    Public Overloads Function Populate_lnapl_analyte_detail(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        ' Values fill columns by position, so this order must match rt_analyte_detail. A row is
        ' added only when no row holds the same cas_rn.
        If targetRow.Table.DataSet.Tables("rt_analyte_detail").Select(String.Format("cas_rn = '{0}'", eddRow("lnapl_cas_rn").ToString.Replace("'", "''"))).Length > 0 Then Return eddRow("lnapl_cas_rn")
        ' The new row holds the cas_rn, then three nulls, then "R".
        targetRow.Table.DataSet.Tables("rt_analyte_detail").Rows.Add(
            New Object() {
                eddRow("lnapl_cas_rn"),
                DBNull.Value,
                DBNull.Value,
                DBNull.Value,
                "R"
            }
        )
        ' The cas_rn is returned unchanged, whether or not a row was added.
        Return eddRow("lnapl_cas_rn")
    End Function

    ' Populate the dnapl_analyte_detail table
    Public Overloads Function Populate_dnapl_analyte_detail(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        ' Works like the lnapl version. Both write to rt_analyte_detail, so a cas_rn already added
        ' by one is not added again by the other.
        If targetRow.Table.DataSet.Tables("rt_analyte_detail").Select(String.Format("cas_rn = '{0}'", eddRow("dnapl_cas_rn").ToString.Replace("'", "''"))).Length > 0 Then Return eddRow("dnapl_cas_rn")
        targetRow.Table.DataSet.Tables("rt_analyte_detail").Rows.Add(
            New Object() {
                eddRow("dnapl_cas_rn"),
                DBNull.Value,
                DBNull.Value,
                DBNull.Value,
                "R"
            }
        )
        Return eddRow("dnapl_cas_rn")
    End Function

    ' perform special non-lookup, non standard translation:  Just give a T when a value is present
    Public Overloads Function PopulateStaticProp(ByVal eddRow As DataRow) As Boolean
        ' Returns True whenever geologic_unit_code holds any non-null value.
        Return Not eddRow.IsNull("geologic_unit_code")
    End Function

    '// perform special non-lookup, non standard translation.
    Public Overloads Function HasTaskCode(ByVal eddRow As DataRow) As Boolean
        ' Each of these Has functions returns only whether its column is non-null. The column's
        ' value is never read.
        Return Not eddRow.IsNull("task_code")
    End Function

    Public Overloads Function HasParentTaskCode(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("parent_task_code")
    End Function

    Public Overloads Function HasChainOfCustody(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("chain_of_custody")
    End Function

    Public Overloads Function HasSampleDeliveryGroup(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("sample_delivery_group")
    End Function

    Public Overloads Function HasLabSdg(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("lab_sdg")
    End Function

    ''' <summary>
    ''' No return type is declared, so the function returns Object: either the remapped code string
    ''' or DBNull for a null code.
    ''' </summary>
    Public Overloads Function GetSysLocCode(ByVal eddRow As DataRow)
        If Not eddRow.IsNull("sys_loc_code") Then
            ' rename SYS_LOC_CODE to new longer format
            Return RemapSysLocCode(eddRow("sys_loc_code").ToString)
        End If
        Return DBNull.Value
    End Function

    Public Overloads Function GetAnalyticMethod(ByVal eddrow As DataRow) As String
        ' A Static local in an instance method keeps its value between calls on the same handler
        ' instance. An empty string means the lookup has not run yet.
        Static _cachedAnalyticMethod As String = String.Empty
        If _cachedAnalyticMethod.Length = 0 Then
            ' The SqlConnection type name selects the INFORMATION_SCHEMA check. Any other
            ' connection type is checked through the user_tables catalog view.
            Dim ConnType As String = Connection.GetType().Name
            Dim QryStr As String = ""
            If ConnType = "SqlConnection" Then
                QryStr = "select table_name from INFORMATION_SCHEMA.TABLES where TABLE_NAME = 'st_config'"
            Else
                QryStr = "select table_name from user_tables where table_name='ST_CONFIG'"
            End If
            Dim item As Object = Connection.ExecuteScalar(QryStr)
            ' Without an st_config table the default "FIELD MEASURE" is cached, so the check is
            ' not repeated.
            If item Is Nothing Then
                _cachedAnalyticMethod = "FIELD MEASURE"
                Return _cachedAnalyticMethod
            End If

            ' The key is the format's schema id, lowercased with single quotes doubled. The column
            ' values are compared lowercased, so the match ignores case.
            Dim configQuery As String = String.Format("select string_value from st_config where lower(config_section)='earthsoft.edp.formats' and lower(config_key)='{0}' and lower(object_type)='column' and lower(object_value)='analytic_method'", _formatDefinition.Schema.Id.Replace("'", "''").ToLower)
            Dim config As Object = Connection.ExecuteScalar(configQuery)
            ' A null or empty string_value also falls back to "FIELD MEASURE". Because the
            ' fallback is non-empty, the queries run at most once per instance.
            If config IsNot Nothing AndAlso config.ToString.Length > 0 Then
                _cachedAnalyticMethod = config.ToString
            Else
                _cachedAnalyticMethod = "FIELD MEASURE"
            End If
            Return _cachedAnalyticMethod
        Else
            Return _cachedAnalyticMethod
        End If

    End Function

    Public Function GetFileDate(ByVal eddRow As DataRow)
        If eddRow.IsNull("file_date") Then
            Return DBNull.Value
        End If

        ' The direct conversion expects a value that can become a DateTime.
        Dim dt As DateTime = eddRow("file_date")
        ' Seconds and fractions are dropped, so 14:37:52.8 becomes 14:37:00.
        Return New DateTime(dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, 0)
    End Function

    Public Function MatrixClass_LAB(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        ' If the DataSet has no rt_matrix_class table, nothing is added but "LAB" is still
        ' returned.
        Dim matrix_class_table As DataTable = targetRow.Table.DataSet.Tables("rt_matrix_class")
        ' add new row into rt_matrix_class table if necessary
        If matrix_class_table IsNot Nothing AndAlso matrix_class_table.Select(" matrix_class = 'LAB' ").Length = 0 Then
            ' The values fill columns by position: the code twice, "A", then the target row's
            ' ebatch.
            matrix_class_table.Rows.Add(
                    New Object() {
                        "LAB",
                        "LAB",
                        "A",
                        targetRow("ebatch")
                    }
                )
        End If

        Return "LAB"
    End Function

    ''' <summary>
    ''' Same as MatrixClass_LAB but for the "FIELD" class.
    ''' </summary>
    Public Function MatrixClass_FIELD(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim matrix_class_table As DataTable = targetRow.Table.DataSet.Tables("rt_matrix_class")
        ' add new row into rt_matrix_class table if necessary
        If matrix_class_table IsNot Nothing AndAlso matrix_class_table.Select(" matrix_class = 'FIELD' ").Length = 0 Then
            matrix_class_table.Rows.Add(
                    New Object() {
                        "FIELD",
                        "FIELD",
                        "A",
                        targetRow("ebatch")
                    }
                )
        End If

        Return "FIELD"
    End Function

    ''' <summary>
    ''' Return the content column on condition external_url is empty
    ''' Otherwise, set ".uri" as file_type in targetRow; 
    ''' Convert external url to a base64 string
    ''' </summary>
    Public Overloads Function GetFileContent(ByVal eddRow As DataRow, ByVal targetRow As DataRow)
        ' With no external URL, the content column passes through unchanged.
        If eddRow.IsNull("external_url") OrElse String.IsNullOrEmpty(eddRow("external_url").ToString) Then
            Return eddRow("content")
        End If
        ' This writes the target's file_type as a side effect of mapping the content column.
        targetRow("file_type") = ".uri"
        ' The URL text is encoded with Encoding.Default, whose code page depends on the runtime
        ' and machine, then converted to Base64.
        Return Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(eddRow("external_url").ToString))
    End Function

    Public Overrides Function Open(ByVal filename As String, ByRef Efd As EddFormatDefinition, Optional ByVal tablename As String = "") As Boolean
        Dim loaded As Boolean = False

        ' IsLoading stays True for the whole load. Finally resets it even if a reader throws.
        IsLoading = True
        Try
            ' The extension is lowercased, so ".XLSX" and ".xlsx" take the same branch.
            Select Case Path.GetExtension(filename).ToLower
                Case ".xls", ".xlsx"
                    loaded = EarthSoft.EDP.IO.ExcelFile.LoadWorkbook(filename, Efd)
                Case ".xml"
                    loaded = EarthSoft.EDP.IO.XmlFile.LoadFile(filename, Efd)
                Case ".csv"
                    ' For CSV only the table named by tablename is loaded, with comma delimiters
                    ' and double-quote qualifiers. Unknown extensions use TextFile's own defaults.
                    loaded = EarthSoft.EDP.IO.TextFile.LoadFile(filename, Efd.GetTable(tablename), ","c, ControlChars.Quote)
                Case ".zip", ".edd"
                    loaded = EarthSoft.EDP.IO.ZipFile.LoadFile(filename, Efd)
                Case ".mdb"
                    loaded = EarthSoft.EDP.IO.MdbFile.LoadDatabase(filename, Efd)
                Case Else
                    loaded = EarthSoft.EDP.IO.TextFile.LoadFile(filename, Efd.GetTable(tablename))
            End Select
        Finally
            IsLoading = False
            ' ERR20 runs on every LabSample row inside Finally, so it runs even when loading
            ' failed or threw.
            For Each row As DataRow In LabSample.Rows
                ERR20(row)
            Next
        End Try

        ' Returns the reader's result, which is False if the reader reported failure.
        Return loaded
    End Function

End Class

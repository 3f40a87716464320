' Stand-in for the host's EarthSoft.Common.Data library (not on these machines). The host's database is
' SQL Server; here SqlConnection hands on to PostgreSQL through Npgsql.
Imports Npgsql

Namespace EarthSoft.Common.Data

    ''' <summary>SQL text that the caller vouches for.</summary>
    Public Class SafeSqlString
        Private ReadOnly _sql As String

        Public Sub New(ByVal sql As String)
            _sql = sql
        End Sub

        Public Overrides Function ToString() As String
            Return _sql
        End Function
    End Class

    Public Class Facility
        Public Code As String
    End Class

    ''' <summary>A connection to the host's database, for one facility.</summary>
    Public MustInherit Class Connection
        Public MustOverride ReadOnly Property FacilityId As Integer
        Public MustOverride ReadOnly Property SelectedFacility As Facility
        Public MustOverride Function Clone() As Connection
        ''' <summary>Adds the query's rows to the table of that name (made from the query's columns when
        ''' the DataSet lacks it), each made with NewRow and every field that holds a value set, as the
        ''' host loads rows.</summary>
        Public MustOverride Sub Fill(ByVal ds As DataSet, ByVal tableName As String, ByVal sql As SafeSqlString)
        ''' <summary>The first field of the first row, or Nothing when there is no row. Parameters are
        ''' named @p0, @p1, ...</summary>
        Public MustOverride Function ExecuteScalar(ByVal sql As String, ParamArray parameters As Object()) As Object
    End Class

    ''' <summary>Stands in for the host's SQL Server connection on PostgreSQL.</summary>
    Public Class SqlConnection
        Inherits Connection

        Private ReadOnly _connectionString As String
        Private ReadOnly _facilityId As Integer

        Public Sub New(ByVal connectionString As String, ByVal facilityId As Integer)
            _connectionString = connectionString
            _facilityId = facilityId
        End Sub

        Public Overrides ReadOnly Property FacilityId As Integer
            Get
                Return _facilityId
            End Get
        End Property

        Public Overrides ReadOnly Property SelectedFacility As Facility
            Get
                Return New Facility With {.Code = ExecuteScalar("select facility_code from dt_facility where facility_id = @p0", _facilityId)?.ToString}
            End Get
        End Property

        Public Overrides Function Clone() As Connection
            Return New SqlConnection(_connectionString, _facilityId)
        End Function

        Public Overrides Sub Fill(ByVal ds As DataSet, ByVal tableName As String, ByVal sql As SafeSqlString)
            Using conn As New NpgsqlConnection(_connectionString), cmd As New NpgsqlCommand(ToPostgres(sql.ToString), conn)
                conn.Open()
                Using reader = cmd.ExecuteReader()
                    Dim names = Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader.GetName(i)).ToList()
                    If Not ds.Tables.Contains(tableName) Then
                        Dim table = ds.Tables.Add(tableName)
                        For i = 0 To reader.FieldCount - 1
                            table.Columns.Add(names(i), reader.GetFieldType(i))
                        Next
                    End If
                    While reader.Read()
                        Dim values(reader.FieldCount - 1) As Object
                        reader.GetValues(values)
                        EarthSoft.EDP.IO.Rows.Add(ds.Tables(tableName), names, values)
                    End While
                End Using
            End Using
        End Sub

        Public Overrides Function ExecuteScalar(ByVal sql As String, ParamArray parameters As Object()) As Object
            Using conn As New NpgsqlConnection(_connectionString), cmd As New NpgsqlCommand(ToPostgres(sql), conn)
                For i = 0 To parameters.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, parameters(i))
                Next
                conn.Open()
                Return cmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>The one piece of T-SQL the handler's SQL uses: CROSS APPLY STRING_SPLIT(x, 'c') alias.</summary>
        Private Shared Function ToPostgres(ByVal sql As String) As String
            Return Text.RegularExpressions.Regex.Replace(sql, "CROSS\s+APPLY\s+STRING_SPLIT\s*\(([^,]+),\s*('[^']*')\s*\)\s+(\w+)",
                                                         "CROSS JOIN LATERAL unnest(string_to_array($1, $2)) AS $3(value)",
                                                         Text.RegularExpressions.RegexOptions.IgnoreCase)
        End Function
    End Class

    Public Class Config
        ''' <summary>string_value of st_config for the section and key; the default (which may be
        ''' Nothing) when unset. The fourth argument is the host's, which the handler leaves Nothing.</summary>
        Public Shared Function getString(ByVal section As String, ByVal key As String, ByVal defaultValue As String, ByVal options As Object, ByVal connection As Connection) As String
            Dim value As Object = connection.ExecuteScalar("select string_value from st_config where config_section = @p0 and config_key = @p1", section, key)
            If value Is Nothing OrElse IsDBNull(value) Then Return defaultValue
            Return value.ToString
        End Function
    End Class

End Namespace

' Test helper: the handler joined to the format as the host joins it, and the test database's rows.
Imports EarthSoft.Common.Data
Imports Npgsql

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each instance owns its own format, tables and handler, so tests share no rows or errors. The
''' database, however, is shared by all of them.
''' </summary>
Public Class Edd
    ''' <summary>
    ''' When this environment variable is unset, seeding is skipped, and connected tests then have
    ''' no database to use.
    ''' </summary>
    Public Shared ReadOnly Db As String = Environment.GetEnvironmentVariable("VELTEREL_DB")
    Public Shared ReadOnly Dir As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly Handler As New VELTERELHandler
    Public ReadOnly Efd As EddFormatDefinition

    ''' <summary>Format from VELTEREL.xsd, package (connected to the test database when asked), handler, AddDataHandlers.</summary>
    Public Sub New(Optional connected As Boolean = False, Optional warnings As Boolean = False)
        Efd = New EddFormatDefinition(IO.Path.Combine(Dir, "VELTEREL.xsd"), New EddPackage(If(connected, New SqlConnection(Db, 1), Nothing)))
        ' Warnings are switched on before AddDataHandlers, so they apply from the first row.
        If warnings Then
            Handler.Err.SetStatus(EddErrors.ERR50, EddError.ErrorStatus.active)
            Handler.Err.SetStatus(EddErrors.ERR51, EddError.ErrorStatus.active)
        End If
        ' This is called last, after the format exists, so every row added through Add is checked.
        Handler.AddDataHandlers(Efd)
    End Sub

    ''' <summary>Adds a row to the table, its fields set in the order given ("column=value", those the table has) before it is added, as a load does.</summary>
    Public Function Add(table As String, ParamArray fields As String()) As DataRow
        Dim row As DataRow = Efd.Tables(table).NewRow()
        For Each f In fields
            ' Splitting at the first "=" only lets values contain "=", as URLs may.
            Dim kv = f.Split({"="c}, 2)
            ' An empty value becomes DBNull. Names the table lacks are skipped without error.
            If row.Table.Columns.Contains(kv(0)) Then row(kv(0)) = If(kv(1) = "", DBNull.Value, CObj(kv(1)))
        Next
        ' All fields are set before Rows.Add, so the checks see the complete row when it is added.
        Efd.Tables(table).Rows.Add(row)
        Return row
    End Function

    ''' <summary>The codes of the errors on the row (and column, when one is named).</summary>
    Public Function Codes(row As DataRow, Optional column As String = Nothing) As EddErrors()
        ' When a column is named, errors with no column are left out. Codes keep the order in
        ' which they were recorded.
        Return Handler.Err.Items.Where(Function(i) i.Row Is row AndAlso (column Is Nothing OrElse i.Column IsNot Nothing AndAlso i.Column.ColumnName = column)).Select(Function(i) i.Code).ToArray()
    End Function

    ''' <summary>
    ''' Statements run in order on one connection with no transaction, so if one fails, the earlier
    ''' ones stay applied.
    ''' </summary>
    Public Shared Sub Sql(ParamArray statements As String())
        Using conn As New NpgsqlConnection(Db)
            conn.Open()
            For Each s In statements
                Using cmd As New NpgsqlCommand(s, conn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The shared constructor runs once, before the first use of Edd. It truncates every seeded
    ''' table and then inserts the fixed rows that the connected tests expect.
    ''' </summary>
    Shared Sub New()
        If Db Is Nothing Then Return
        Sql("truncate dt_facility, dt_location, dt_well, dt_sample, dt_lithology, dt_task, dt_planned_sample, dt_planned_test, dt_sample_plan_contract_method, " &
            "rt_mth_anl_group, rt_mth_anl_group_member, rt_analyte, rt_remap_detail, st_config, rt_company, rt_sample_type, rt_qualifier",
            "insert into dt_facility values (1, 'F1', 'LL')",
            "insert into rt_remap_detail values ('COG_LOCATIONS', 'sys_loc_code', 'mw1|MW-01', 'MW-0001', 'A'), ('OTHER', 'sys_loc_code', 'MW-09', 'MW-0009', 'A')",
            "insert into dt_location values (1, 'MW-0001'), (1, 'MW-02'), (1, 'MW-03')",
            "insert into dt_well values (1, 'MW-02', 101.5)",
            "insert into dt_lithology values (1, 'MW-02', 0, null, 'CL'), (1, 'MW-02', 5, 9, 'SP')",
            "insert into dt_sample values (1, 100, 'S-DB', '2024-05-01 08:00', 'MW-0001')",
            "insert into dt_task values (1, 'T1', 'T0')",
            "insert into dt_planned_sample values (1, 10, 'T1', 'S-1', null, 's1', 'WG', 'N', null, '2024-05-01 10:30', 'MW-02', 'me', 'ACME')," &
            " (1, 11, 'T1', 'S-3', null, 's3', 'WG', 'N', null, '2024-05-01 11:00', 'MW-03', 'me', 'ACME'), (1, 12, 'T2', 'S-4', null, 's4', 'WG', 'N', null, '2024-05-01', 'MW-0001', 'me', 'ACME')",
            "insert into dt_planned_test values (1, 10, 7, 'FLD'), (1, 10, 8, 'VOC')",
            "insert into dt_sample_plan_contract_method values (7, 'FIELD', null, 'LABX'), (8, '8260', 'HCl', 'LABX')",
            "insert into rt_mth_anl_group values ('FLD', 'Field Parameters'), ('VOC', 'Lab')",
            "insert into rt_mth_anl_group_member values ('FLD', 'PH'), ('VOC', '71-43-2')",
            "insert into rt_analyte values ('PH', 'pH'), ('71-43-2', 'Benzene')",
            "insert into rt_company values ('ACME', 'CONSULTANT'), ('LABX', 'LAB')",
            "insert into rt_sample_type values ('N', 'NF', 'N'), ('FD', 'FQ', 'Y'), ('LB', 'LQ', 'N')",
            "insert into rt_qualifier values ('J'), ('U')")
    End Sub
End Class

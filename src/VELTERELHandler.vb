' Validates the rows of a multi-table data deliverable as they are edited or bulk-loaded, building
' on the base custom handler. AddDataHandlers must run first: it caches the format definition and
' its tables, wires ColumnChanged and RowChanged events to per-table Check methods, looks up the
' LabSample parent relations, reads a suppression setting and loads a location remap from the
' database. Each Check method switches on the lowercased column name and calls the ERR routines
' that apply to that column. After a bulk load, AfterDataLoad fills in Lithology end depths and
' then remaps sys_loc_code values. The Err setter silences the warning codes, and ErrorMessage
' supplies the text for this format's codes.
Imports EarthSoft.Common.Data
Imports EarthSoft.EDP
Imports EarthSoft.EDP.Checks
Imports VELTEREL.EDD_functions

Partial Public Class VELTERELHandler
    Inherits EddCustomHandler

    ''' <summary>
    ''' One shared logger for every instance of the handler.
    ''' </summary>
    Public Shared _Log As log4net.ILog = EarthSoft.Common.log4net.GetLogger(GetType(VELTERELHandler))

    ''' <summary>
    ''' Holds a clone of the package connection taken in AddDataHandlers, and stays Nothing when the
    ''' package has no connection.
    ''' </summary>
    Dim Connection As Connection = Nothing
    ''' <summary>
    ''' Set by AddDataHandlers. GetEndDepth reads Lithology_v1 and Location_v1 through it, so
    ''' GetEndDepth cannot run before AddDataHandlers.
    ''' </summary>
    Dim _formatDefinition As EddFormatDefinition = Nothing
    Dim DataProvider As DataTable
    Dim LabSample As DataTable
    Dim FieldResults As DataTable
    Dim TestResults As DataTable
    Dim TestResultsQC As DataTable
    Dim Location As DataTable
    Dim Well As DataTable
    Dim FieldSample As EddTable
    Dim WaterLevel As DataTable
    'ADD NEW TABLES HERE........................
    Dim WellConstruction As DataTable
    Dim Files As DataTable
    Dim Lithology As DataTable

    ''' <summary>
    ''' Relation from TestResults_v1 rows to their parent LabSample_v1 row, handed to ERR08_09_10 so
    ''' the date checks can reach the sample.
    ''' </summary>
    Dim Smp_Trs As EddRelation
    Dim Smp_TrsQc As EddRelation
    Dim sampleRow As DataRow
    ' Variable that will tell us if the EDD file is loading
    Dim IsLoading As Boolean = False
    ''' <summary>
    ''' The constructor gives this table three columns and makes sys_sample_code its primary key, so
    ''' the DataTable rejects a second row with the same code.
    ''' </summary>
    Dim _dbSamples As New DataTable
    Dim _dbLocations As New Dictionary(Of String, Boolean)
    ''' <summary>
    ''' Becomes True in AddDataHandlers only when the configuration value
    ''' suppress.sys_loc_code.check reads true, t, yes or y in any letter case; otherwise it stays
    ''' False.
    ''' </summary>
    Dim disableERR18 As Boolean = False


    ''' <summary>
    ''' AddDataHandlers replaces this with the rt_remap_detail query result when a connection
    ''' exists; otherwise it stays empty.
    ''' </summary>
    Dim _locationRemap As New Hashtable

    ''' <summary>
    ''' Built in the constructor around this handler and used for interpreted_qualifiers edits on
    ''' both result tables.
    ''' </summary>
    Dim resultChecker As Result

    ''' <summary>
    ''' Each time a new error collection is assigned, the setter suppresses ERR13, ERR14, ERR50 and
    ''' ERR51 on it and leaves every other code's status untouched.
    ''' </summary>
    Public Overrides Property Err As EddError
        Get
            Return MyBase.Err
        End Get
        Set(value As EddError)
            _Err = value

            ' First, switch off all the warning errors.  Then, they
            ' can be switched back on individually in the parameter handler.
            _Err.SetStatus(EddErrors.ERR13, EddError.ErrorStatus.suppress)
            _Err.SetStatus(EddErrors.ERR14, EddError.ErrorStatus.suppress)
            _Err.SetStatus(EddErrors.ERR50, EddError.ErrorStatus.suppress)
            _Err.SetStatus(EddErrors.ERR51, EddError.ErrorStatus.suppress)
        End Set
    End Property

    ''' <summary>
    ''' Codes with no Case here fall out of the Select and get the base class message.
    ''' </summary>
    Public Overrides Function ErrorMessage(err As EddErrors) As String
        Select Case err
            Case EddErrors.ERR01
                Return "Reportable_result cannot be 'Yes' where organic_yn=Y and lab_qualifiers=B."
            Case EddErrors.ERR02
                Return "Reportable_result cannot be 'Yes' where lab_qualifiers=E, G, P, or R."
            Case EddErrors.ERR03
                Return "Measurement_date cannot precede calibration_date."
            Case EddErrors.ERR04
                Return "Sample must have related test/result."
            Case EddErrors.ERR05
                Return "Reporting_detection_limit cannot be null when detect_flag=N and result_type_code=TRG, TIC, or SC."
            Case EddErrors.ERR06
                Return "Result_value is required where detect_flag='Y' and result_type_code='TRG' or 'TIC'"
            Case EddErrors.ERR07
                Return "Cannot be less than the original concentration."
            Case EddErrors.ERR08
                Return "Data_provider must exist in the DataProvider section, package, or database where company_type is not 'LAB'."
            Case EddErrors.ERR09
                Return "Date cannot precede sample_date."
            Case EddErrors.ERR10
                Return "Parent sample code is required for the associated sample type."
            Case EddErrors.ERR11
                Return "If analysis_location = FL or LB, then lab_name_code, qc_level, lab_sample_id, lab_matrix_code and dilution_factor are required."
            Case EddErrors.ERR12
                Return "Total decimal digits cannot exceed 10 decimal places."
            Case EddErrors.ERR13
                Return "Warning: The result is outside the baseline range for this parameter."
            Case EddErrors.ERR14
                Return "Warning: field should be populated."
            Case EddErrors.ERR15
                Return "Result_value is required unless detect_flag='N', qualifier='<', and quantitation_limit is populated."
            Case EddErrors.ERR16
                Return "Sys_loc_code must exist in the location section or database."
            Case EddErrors.ERR18
                Return "External URL is invalid/inaccessible."
            Case EddErrors.ERR24
                Return "End depth must be populated if material_type is."
            Case EddErrors.ERR50
                Return "Warning: Sys_sample_code should exist in the database if rt_sample_type.sample_class is not 'LQ' based on sample_type_code."
            Case EddErrors.ERR51
                Return "Warning: Sample_date and sys_loc_code must be the same in the database if rt_sample_type.sample_class is not 'LQ'."
        End Select
        Return MyBase.ErrorMessage(err)
    End Function

    ''' <summary>
    ''' The sample-code primary key lets lookups find a row by code, and resultChecker is created
    ''' only once this handler exists.
    ''' </summary>
    Sub New()
        _dbSamples.Columns.Add("sys_sample_code", GetType(String))
        _dbSamples.Columns.Add("sample_date", GetType(Date))
        _dbSamples.Columns.Add("sys_loc_code", GetType(String))

        _dbSamples.PrimaryKey = {_dbSamples.Columns("sys_sample_code")}

        resultChecker = New Result(Me)
    End Sub

    ''' <summary>
    ''' Binds the handler to one format definition. Every later check depends on the fields set
    ''' here, so this must run before rows are loaded or edited.
    ''' </summary>
    Public Overrides Sub AddDataHandlers(ByRef Efd As EddFormatDefinition)

        If Efd.package.Connection IsNot Nothing Then
            ' Keeps its own connection object. Without a package connection the field stays
            ' Nothing.
            Me.Connection = Efd.package.Connection.Clone()
        End If

        Me._formatDefinition = Efd

        DataProvider = Efd.Tables("DataProvider_v1")
        LabSample = Efd.Tables("LabSample_v1")
        FieldResults = Efd.Tables("FieldResults_v1")
        TestResults = Efd.Tables("TestResults_v1")
        TestResultsQC = Efd.Tables("TestResultsQC_v1")
        Location = Efd.Tables("Location_v1")
        FieldSample = Efd.Tables("FieldSample_v1")
        Well = Efd.Tables("Well_v1")
        WaterLevel = Efd.Tables("WaterLevel_v1")
        Files = Efd.Tables("Files_v1")
        Lithology = Efd.Tables("Lithology_v1")

        Dim _dtLabSample As EddTable = TryCast(Efd.Tables("LabSample_v1"), EddTable)
        ' LabSample_v1 and Lithology_v1 are the two tables wired to AfterDataLoad.
        AddHandler _dtLabSample.AfterDataLoad, AddressOf AfterDataLoad

        ' Column-level checks for LabSample_v1. The row-level ERR20 check is wired separately
        ' through RowChanged.
        AddHandler LabSample.ColumnChanged, AddressOf Me.CheckLabSample_v1

        ' A. Assign a procedure to be called after a column within a table is changed.
        AddHandler FieldResults.ColumnChanged, AddressOf Me.CheckFieldResults_v1
        AddHandler TestResults.ColumnChanged, AddressOf Me.CheckTestResults_v1
        AddHandler TestResultsQC.ColumnChanged, AddressOf Me.CheckTestResultsQC_v1
        AddHandler WaterLevel.ColumnChanged, AddressOf Me.CheckWaterLevel_v1
        AddHandler Files.ColumnChanged, AddressOf Me.CheckFiles_v1
        AddHandler Location.ColumnChanged, AddressOf Me.CheckLocation_v1
        AddHandler Well.ColumnChanged, AddressOf Me.CheckWell_v1
        AddHandler FieldSample.ColumnChanged, AddressOf Me.CheckFieldSample_v1
        AddHandler Lithology.ColumnChanged, AddressOf Me.CheckLithology_v1
        AddHandler Efd.Tables("LocationParameter_v1").ColumnChanged, AddressOf Me.CheckLocationParameter_v1
        AddHandler Efd.Tables("WaterTable_v1").ColumnChanged, AddressOf Me.CheckWaterTable_v1
        AddHandler Efd.Tables("DownholePoint_v1").ColumnChanged, AddressOf Me.CheckDownholePoint_v1
        AddHandler Efd.Tables("DrillActivity_v1").ColumnChanged, AddressOf Me.CheckDrillActivity_v1
        'ADD NEW TABLES HERE........................
        AddHandler Efd.Tables("WellConstruction_v1").ColumnChanged, AddressOf Me.CheckWellConstruction_v1
        AddHandler Efd.Tables("ExtractionInjectionWells_v1").ColumnChanged, AddressOf Me.CheckExtractionInjectionWells_v1
        AddHandler Efd.Tables("Purge_v1").ColumnChanged, AddressOf Me.CheckPurge_v1
        AddHandler Efd.Tables("BasicResults_v1").ColumnChanged, AddressOf Me.CheckBasicResults_v1
        AddHandler Efd.Tables("GeoSample_v1").ColumnChanged, AddressOf Me.CheckGeoSample_v1
        AddHandler Efd.Tables("Equipment_v1").ColumnChanged, AddressOf Me.CheckEquipment_v1

        ' A1. Test Batch - We get these errors this when a new row is added.  So checking the rows is OK.
        AddHandler Efd.Tables("TestBatch_v1").RowChanged, AddressOf Me.CheckTestBatch_v1

        AddHandler LabSample.RowChanged, AddressOf Me.LabSample_RowChanged


        ' B. Find the parent-child relations with which to check data completeness.
        Smp_Trs = TestResults.ParentRelations("FK_TestResults_v1_LabSample_v1.required")
        ' The QC table has its own relation to LabSample_v1, so QC date checks pass Smp_TrsQc
        ' rather than Smp_Trs.
        Smp_TrsQc = TestResultsQC.ParentRelations("FK_TestResultsQC_v1_LabSample_v1.required")
        If Efd.package.Connection IsNot Nothing Then
            ' A missing value comes back as Nothing, the null-conditional ToLower keeps it
            ' Nothing, no Case matches and disableERR18 stays False. A stored "Y" becomes "y" and
            ' sets it True.
            Dim v As String = EarthSoft.Common.Data.Config.getString("VELTEREL.VELTERELHandler", "suppress.sys_loc_code.check", Nothing, Nothing, Efd.package.Connection)
            Select Case v?.ToLower()
                Case "true", "t", "yes", "y"
                    disableERR18 = True
            End Select
        End If

        Dim _dtLithology As EddTable = TryCast(Efd.Tables("Lithology_v1"), EddTable)
        AddHandler _dtLithology.AfterDataLoad, AddressOf AfterDataLoad

        ' STRING_SPLIT produces one row per pipe-separated piece of external_value. An entry with
        ' external_value "A | B" and internal_value X yields the trimmed pairs A to X and B to X.
        ' Only active rows of remap COG_LOCATIONS whose external_field mentions sys_loc_code are
        ' read.
        Dim fieldSql As String = "SELECT RTRIM(LTRIM(cs.Value)) as external_value, internal_value FROM rt_remap_detail CROSS APPLY STRING_SPLIT(external_value, '|') cs WHERE external_field LIKE '%sys_loc_code%'AND status_flag = 'A' AND remap_code = 'COG_LOCATIONS'"
        If Efd.package.Connection IsNot Nothing Then
            Dim ds_result As New DataSet
            ' The result lands in a table named rt_remap_detail inside ds_result, which is what
            ' BuildLocationRemap receives.
            Efd.package.Connection.Fill(ds_result, "rt_remap_detail", New EarthSoft.Common.Data.SafeSqlString(fieldSql))
            ' The previous table in _locationRemap is replaced, not merged.
            _locationRemap = BuildLocationRemap(ds_result)
        End If
    End Sub

    ''' <summary>
    ''' Runs after a bulk load of LabSample_v1 or Lithology_v1. It clears IsLoading for either
    ''' table, and for Lithology it fills blank end depths before the remap.
    ''' </summary>
    Public Sub AfterDataLoad(table As EddTable)
        IsLoading = False
        If table.TableName = "Lithology_v1" Then
            For Each dr As DataRow In table.Rows
                ' Default end depth per ED-334
                If dr.IsNull("end_depth") Then
                    ' This assignment raises ColumnChanged, so CheckLithology_v1 checks each
                    ' defaulted value just as it checks a typed one.
                    dr("end_depth") = GetEndDepth(dr)
                End If
            Next
        End If
        ' Runs for both tables after the end depths are set, so GetEndDepth has matched rows by
        ' the sys_loc_code values as loaded, before this remap.
        remapShortSysLocCodeOnLoad(table)

    End Sub

    ''' <summary>
    ''' A row's bottom is the smallest start_depth among the same location's borelog rows that lies
    ''' deeper than its own start. For start depths 0, 5 and 12, the row at 5 gets 12, and the row
    ''' at 12 falls back to that location's total_depth. When there is no Location row, or its
    ''' total_depth is null, the result is "". The numeric results come back as text.
    ''' </summary>
    Public Function GetEndDepth(eddRow As DataRow) As String
        ' If not borelog
        If eddRow.IsNull("material_type") Then
            Return ""
        ElseIf eddRow.IsNull("sys_loc_code") OrElse eddRow.IsNull("start_depth") Then
            Return ""
        Else
            ' Borelog requires end depth
            Dim scode As String = eddRow.Item("sys_loc_code")
            Dim dstart As Decimal = eddRow.Item("start_depth")
            ' Doubling the apostrophes keeps the filter expression valid when a code contains one.
            Dim filterstring As String = String.Format("sys_loc_code = '{0}' and material_type is not null", scode.Replace("'", "''"))
            Dim rows = _formatDefinition.Tables("Lithology_v1").Select(filterstring)
            If rows.Length > 0 Then
                Dim bottoms As New List(Of Decimal)
                For Each r In rows
                    Dim t As Decimal
                    ' Rows whose start_depth does not parse are skipped. The strict greater-than
                    ' excludes this row itself and any row at the same depth.
                    If Decimal.TryParse(r.Item("start_depth"), t) Then
                        If t > dstart Then
                            bottoms.Add(t)
                        End If
                    End If
                Next
                If bottoms.Count > 0 Then
                    Return bottoms.Min()
                End If
            End If
            Dim rowsLoc = _formatDefinition.Tables("Location_v1").Select(String.Format("sys_loc_code = '{0}'", scode.Replace("'", "''")))
            If rowsLoc.Length > 0 Then
                If Not rowsLoc(0).IsNull("total_depth") Then
                    ' Only the first Location row matching the code is used.
                    Return rowsLoc(0).Item("total_depth")
                Else
                    Return ""
                End If
            End If
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Column names are lowercased before matching, so letter case in the format definition does
    ''' not matter, and one column can trigger several checks.
    ''' </summary>
    Private Sub CheckLabSample_v1(sender As Object, e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sample_type_code"
                ERR18(e)
                ERR21(e)
            Case "parent_sample_code"
                ERR21(e)
            Case "sample_date"
                ERR18(e)
            Case "sys_loc_code"
                ERR18(e)
                ERR19(e)
            Case "sys_sample_code"
                ERR18(e)
        End Select
    End Sub

    ''' <summary>
    ''' RowChanged fires for whole-row actions such as adding or committing, not once per column,
    ''' and ERR20 receives the entire row each time.
    ''' </summary>
    Private Sub LabSample_RowChanged(sender As Object, e As DataRowChangeEventArgs)
        ERR20(e.Row)
    End Sub

    ''' <summary>
    ''' For FieldSample, sample_date and sys_loc_code both re-run ERR04, so editing either one
    ''' checks the pair again.
    ''' </summary>
    Private Sub CheckFieldSample_v1(sender As Object, e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "parent_sample_code"
                ERR21(e)
            Case "sample_date"
                ERR04(e)
            Case "sample_type_code"
                ERR21(e)
            Case "sys_loc_code"
                ERR04(e)
                ERR19(e)
        End Select
    End Sub

    ''' <summary>
    ''' Only sys_loc_code is checked for field results.
    ''' </summary>
    Private Sub CheckFieldResults_v1(sender As Object, e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR19(e)
        End Select
    End Sub

    ''' <summary>
    ''' Editing water_level_depth or historical_reference_elev re-runs the same ERR03 check, so the
    ''' pair is validated whichever is changed last.
    ''' </summary>
    Private Sub CheckWaterLevel_v1(sender As Object, e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "water_level_depth"
                ERR03(e)
            Case "historical_reference_elev"
                ERR03(e)
            Case "sys_loc_code"
                ERR19(e)
        End Select
    End Sub

    ''' <summary>
    ''' The three date columns go to ERR08_09_10 along with the column name and the
    ''' TestResults-to-LabSample relation. Detect and result-type edits re-run the checks they share
    ''' with result_value and reporting_detection_limit.
    ''' </summary>
    Private Sub CheckTestResults_v1(sender As Object, e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "reportable_result"
                ERR02(e)
            Case "lab_qualifiers"
                ERR02(e)
            Case "interpreted_qualifiers"
                resultChecker.VerifyQualifiers(e)

            Case "organic_yn"
            Case "analysis_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_Trs)
            Case "prep_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_Trs)
            Case "leachate_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_Trs)
            Case "result_value"
                ERR22(e)

            Case "detect_flag"
                ERR22(e)
                ERR23(e)
            Case "reporting_detection_limit"
                ERR23(e)
            Case "result_type_code"
                ERR22(e)
                ERR23(e)

            ' A change to any of these six columns re-runs ERR25 on the row.
            Case "analysis_location", "lab_name_code", "lab_sample_id", "qc_level", "lab_matrix_code", "dilution_factor"
                ERR25(e)
        End Select
    End Sub

    ''' <summary>
    ''' Same dispatch as CheckTestResults_v1, except that the date checks use the QC table's
    ''' relation to LabSample_v1.
    ''' </summary>
    Private Sub CheckTestResultsQC_v1(sender As Object, e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "reportable_result"
                ERR02(e)
            Case "lab_qualifiers"
                ERR02(e)
            Case "interpreted_qualifiers"
                resultChecker.VerifyQualifiers(e)
            Case "organic_yn"
            Case "analysis_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)
            Case "prep_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)
            Case "leachate_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)
            Case "result_value"
                ERR22(e)
            Case "detect_flag"
                ERR22(e)
                ERR23(e)
            Case "reporting_detection_limit"
                ERR23(e)
            Case "result_type_code"
                ERR22(e)
                ERR23(e)
            Case "analysis_location", "lab_name_code", "lab_sample_id", "qc_level", "lab_matrix_code", "dilution_factor"
                ERR25(e)
        End Select
    End Sub

End Class

Imports System.IO

Public Class LoadTests
    ' AddDataHandlers reads the setting and the COG_LOCATIONS remap with a connection, and runs without one.
    <Fact>
    Public Sub AddDataHandlers_reads_remap_and_setting_with_a_connection_and_runs_without()
        ' Without a connection the row's own sys_loc_code comes back unchanged.
        Dim offline As New Edd()
        Assert.Equal("MW-01", offline.Handler.GetSysLocCode(offline.Add("LabSample_v1", "sys_sample_code=A", "sys_loc_code=MW-01")))

        ' Connected, MW-01 is remapped to MW-0001 while MW-09 stays as it is; with warnings on, a
        ' new sample code is reported as ERR50.
        Dim online As New Edd(connected:=True, warnings:=True)
        Assert.Equal("MW-0001", online.Handler.GetSysLocCode(online.Add("LabSample_v1", "sys_sample_code=A", "sys_loc_code=MW-01")))
        Assert.Equal("MW-09", online.Handler.GetSysLocCode(online.Add("LabSample_v1", "sys_sample_code=B", "sys_loc_code=MW-09")))
        Assert.Contains(EddErrors.ERR50, online.Codes(online.Add("LabSample_v1", "sample_type_code=N", "sample_date=2024-01-01", "sys_sample_code=NEW")))

        ' With the suppress setting stored as Yes the same row gives no codes; Finally removes the
        ' setting so later tests read the default.
        Edd.Sql("insert into st_config values ('VELTEREL.VELTERELHandler', 'suppress.sys_loc_code.check', null, null, 'Yes')")
        Try
            Dim suppressed As New Edd(connected:=True, warnings:=True)
            Assert.Empty(suppressed.Codes(suppressed.Add("LabSample_v1", "sample_type_code=N", "sample_date=2024-01-01", "sys_sample_code=NEW")))
        Finally
            Edd.Sql("delete from st_config where config_key = 'suppress.sys_loc_code.check'")
        End Try
    End Sub

    ' Open loads each kind of file into the same rows; every LabSample without results gets ERR04.
    <Theory>
    <InlineData(".txt")>
    <InlineData(".csv")>
    <InlineData(".xml")>
    <InlineData(".xlsx")>
    <InlineData(".zip")>
    Public Sub Open_loads_every_file_kind_into_the_same_rows(kind As String)
        ' .txt and .csv are opened one table at a time with the table name given, while .xml,
        ' .xlsx and .zip are opened whole, and all five must fill the same four tables.
        Dim edd As New Edd()
        Dim tables = {"Location_v1", "Lithology_v1", "LabSample_v1", "TestResults_v1"}
        Select Case kind
            Case ".txt"
                For Each t In tables
                    Assert.True(edd.Handler.Open(Path.Combine(Edd.Dir, "data", "edd", t & ".txt"), edd.Efd, t))
                Next
            Case ".csv"
                For Each t In tables
                    Dim csv = Path.Combine(Path.GetTempPath(), t & ".csv")
                    ' The CSV copy swaps every tab for a comma, so it matches the text file only
                    ' while no value holds a comma.
                    File.WriteAllText(csv, File.ReadAllText(Path.Combine(Edd.Dir, "data", "edd", t & ".txt")).Replace(vbTab, ","))
                    Assert.True(edd.Handler.Open(csv, edd.Efd, t))
                Next
            Case ".zip"
                Dim zip = Path.Combine(Path.GetTempPath(), "edd.zip")
                ' ZipFile.CreateFromDirectory throws if the archive already exists, so a file left
                ' by an earlier run is removed first.
                File.Delete(zip)
                Compression.ZipFile.CreateFromDirectory(Path.Combine(Edd.Dir, "data", "edd"), zip)
                Assert.True(edd.Handler.Open(zip, edd.Efd))
            Case Else
                Assert.True(edd.Handler.Open(Path.Combine(Edd.Dir, "data", "edd" & kind), edd.Efd))
        End Select

        ' Counts follow the order of tables: one location, three lithology layers, two samples and
        ' one result.
        Assert.Equal({1, 3, 2, 1}, tables.Select(Function(t) edd.Efd.Tables(t).Rows.Count))
        Assert.Equal({"5", "12", "20"}, edd.Efd.Tables("Lithology_v1").Rows.Cast(Of DataRow).Select(Function(r) r("end_depth").ToString))
        Dim samples = edd.Efd.Tables("LabSample_v1").Rows
        Assert.Empty(edd.Codes(samples(0)))
        ' Only the second sample has no results, so it alone carries ERR04.
        Assert.Equal({EddErrors.ERR04}, edd.Codes(samples(1)))
        Assert.Equal("INITIAL", edd.Efd.Tables("TestResults_v1").Rows(0)("test_type"))
    End Sub

    ' After a LabSample load its sys_loc_code is remapped; without a connection nothing is.
    <Fact>
    Public Sub LabSample_load_remaps_sys_loc_code()
        Dim file = Path.Combine(Path.GetTempPath(), "LabSample_v1.txt")
        ' Each line puts the sample code first and, after seven tabs, the location in the eighth
        ' field, which the load reads as sys_loc_code; lines end with a bare line feed.
        IO.File.WriteAllText(file, "S-1" & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "MW-01" & vbLf & "S-2" & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "NOPE" & vbLf)
        Dim online As New Edd(connected:=True)
        online.Handler.Open(file, online.Efd, "LabSample_v1")
        Dim rows = online.Efd.Tables("LabSample_v1").Rows
        Assert.Equal("MW-0001", rows(0)("sys_loc_code"))
        Assert.Empty(online.Codes(rows(0)))
        ' NOPE is not remapped and yields ERR16 on sys_loc_code.
        Assert.Equal({EddErrors.ERR16}, online.Codes(rows(1), "sys_loc_code"))

        Dim offline As New Edd()
        offline.Handler.Open(file, offline.Efd, "LabSample_v1")
        Assert.Equal("MW-01", offline.Efd.Tables("LabSample_v1").Rows(0)("sys_loc_code"))
    End Sub

    ' The rules of GetEndDepth.
    <Fact>
    Public Sub GetEndDepth_takes_next_deeper_layer_else_location_total_depth()
        ' B-1 has layers at 0, 0, x and 7.5. plain has no material_type and gets empty. top, at 0
        ' with CL, skips the other layer at 0 and the non-numeric x and takes 7.5; B-2's layer at
        ' 3 does not count because it belongs to another location. bottom is the deepest layer and
        ' B-1 sets no total depth, and alone is B-3's only layer with no Location row, so both get
        ' empty.
        Dim edd As New Edd()
        edd.Add("Location_v1", "sys_loc_code=B-1")
        Dim plain = edd.Add("Lithology_v1", "sys_loc_code=B-1", "start_depth=0")
        Dim top = edd.Add("Lithology_v1", "sys_loc_code=B-1", "start_depth=0", "material_type=CL")
        edd.Add("Lithology_v1", "sys_loc_code=B-1", "start_depth=0", "material_type=SP")
        edd.Add("Lithology_v1", "sys_loc_code=B-1", "start_depth=x", "material_type=SP")
        Dim bottom = edd.Add("Lithology_v1", "sys_loc_code=B-1", "start_depth=7.5", "material_type=GW")
        edd.Add("Lithology_v1", "sys_loc_code=B-2", "start_depth=3", "material_type=GW")
        Dim alone = edd.Add("Lithology_v1", "sys_loc_code=B-3", "start_depth=1", "material_type=GW")

        Assert.Equal("", edd.Handler.GetEndDepth(plain))
        Assert.Equal("7.5", edd.Handler.GetEndDepth(top))
        Assert.Equal("", edd.Handler.GetEndDepth(bottom))
        Assert.Equal("", edd.Handler.GetEndDepth(alone))
    End Sub
End Class

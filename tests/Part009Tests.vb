' Drives the 009 handler end to end on its example EDD, loaded from the Delta schema with an empty
' second argument where the 010 and 011 tests pass a package file. Each test calls Loaded, then
' checks error codes per section and row through Repo.Codes, the columns a grid edit rechecks
' through Rechecked, and the strings that mapping methods produce. Rows are numbered from 1 in
' Edit, Codes and error messages, while DataTable.Rows indexes start at 0. Since Assert.Equal
' compares arrays element by element, each expected list fixes both which checks fire and their
' order.
Imports Xunit

''' <summary>009 DeltaHandler on the example EDD of 009.</summary>
Public Class Part009Tests
    ''' <summary>
    ''' Section name of the test results, used by most tests, so it is kept in one place.
    ''' </summary>
    Private Const Result As String = "DeltaTRS_v1"

    Private Shared Function Loaded() As Host
        Return Repo.Loaded("009_part/src/Delta.xsd", "", "009_part/example")
    End Function

    <Fact>
    Public Sub ValidatesSamplesAndResultsAsTheEddLoads()
        Dim host As Host = Loaded()
        ' Codes come back as "column code" strings, and a check on a whole row shows "(row)" in
        ' place of a column.
        Assert.Equal({"sys_loc_code ERR08"}, Repo.Codes(host, "DeltaLSMP_v1", 1))
        Assert.Equal({"parent_sample_code ERR42"}, Repo.Codes(host, "DeltaLSMP_v1", 2))
        Assert.Equal({"(row) ERR04"}, Repo.Codes(host, "DeltaLSMP_v1", 3))
        Assert.Equal({"parent_sample_code ERR10", "depth_unit ERR38"}, Repo.Codes(host, "DeltaFSMP_v1", 1))
        Assert.Equal({"sample_type_code ERR30", "fs_qualifier ERR30"}, Repo.Codes(host, "DeltaFSMP_v1", 2))
        Assert.Equal({"sample_type_code ERR30", "fs_qualifier ERR30"}, Repo.Codes(host, "DeltaFSMP_v1", 3))
        ' One results row can carry several codes at once, reported in the order the checks ran
        ' rather than in column order.
        Assert.Equal({"analysis_date ERR9", "detect_flag ERR06", "reportable_result ERR02", "dilution_factor ERR66"}, Repo.Codes(host, Result, 1))
        Assert.Equal({"result_unit ERR39", "detect_flag ERR05"}, Repo.Codes(host, Result, 2))
        Assert.Equal({"detect_flag ERR33", "lab_qualifiers ERR33"}, Repo.Codes(host, Result, 3))
        Assert.Equal({"analysis_date ERR9", "detect_flag ERR40", "result_value ERR40"}, Repo.Codes(host, "DeltaFieldResults_v1", 1))
        Assert.Equal({"result_unit ERR39"}, Repo.Codes(host, "DeltaFieldResults_v1", 2))
        Assert.Equal({"(row) ERR65"}, Repo.Codes(host, "DeltaBAT_v1", 2))
        ' Errors holds full lines in the form "section row N column code: message", so a single
        ' assertion can pin the message text as well as the code.
        Assert.Contains("DeltaTRS_v1 row 3 detect_flag ERR33: Detect_flag cannot = 'Y' when lab_qualifiers = 'U' or '<'.", host.Errors)
    End Sub

    <Fact>
    Public Sub ValidatesWaterLevelsPurgesAndLocations()
        Dim host As Host = Loaded()
        Assert.Equal({"water_level_depth ERR29", "wl_qualifier ERR29", "dry_indicator_yn ERR29", "product_present ERR31", "product_depth ERR31"}, Repo.Codes(host, "DeltaGWTR_v1", 1))
        Assert.Equal({"depth_unit ERR34", "water_level_depth ERR29", "wl_qualifier ERR29", "dry_indicator_yn ERR29", "product_present ERR31", "product_depth ERR31"}, Repo.Codes(host, "DeltaGWTR_v1", 2))
        Assert.Equal({"casing_volume_unit ERR35", "purge_volume_unit ERR36", "depth_unit ERR37"}, Repo.Codes(host, "DeltaPurgeEvent_v1", 1))
        Assert.Equal({"datum_start_date ERR66"}, Repo.Codes(host, "DeltaLOC_v1", 1))
    End Sub

    <Fact>
    Public Sub MissingQualifierOnANonDetectIsFlagged()
        Dim host As Host = Loaded()
        ' Clearing lab_qualifiers on row 2 keeps its earlier two codes and adds ERR32 to both
        ' detect_flag and lab_qualifiers.
        host.Edit(Result, 2, "lab_qualifiers", "")
        Assert.Equal({"result_unit ERR39", "detect_flag ERR05", "detect_flag ERR32", "lab_qualifiers ERR32"}, Repo.Codes(host, Result, 2))
        ' With result_type_code set to SUR, both detect_flag codes and both ERR32 codes drop off
        ' and only result_unit ERR39 remains, so these checks depend on the result type.
        host.Edit(Result, 2, "result_type_code", "SUR")
        Assert.Equal({"result_unit ERR39"}, Repo.Codes(host, Result, 2))
    End Sub

    <Fact>
    Public Sub SampleChecksFollowTheirResults()
        Dim host As Host = Loaded()
        host.Edit(Result, 1, "analysis_date", "2012-01-11")
        ' Deleting a sample row and editing result dates must not clear the date check on results
        ' row 3.
        host.Efd.Tables("DeltaLSMP_v1").Rows(0).Delete()
        host.Edit(Result, 3, "analysis_date", "2012-01-09")
        Assert.Contains("analysis_date ERR9", Repo.Codes(host, Result, 3))
        ' The row-level sample codes are rerun when result rows are added or deleted, not only
        ' when cells are edited: adding a result with first value S3 empties sample row 2, and
        ' deleting a results row brings ERR04 back on sample row 1.
        host.Efd.Tables(Result).Rows.Add("S3")
        Assert.Empty(Repo.Codes(host, "DeltaLSMP_v1", 2))
        host.Efd.Tables(Result).Rows(2).Delete()
        Assert.Contains("(row) ERR04", Repo.Codes(host, "DeltaLSMP_v1", 1))
    End Sub

    <Fact>
    Public Sub GridEditsRecheckDependentCells()
        Dim host As Host = Loaded()
        host.Edit("DeltaGWTR_v1", 2, "water_level_depth", "")
        ' Rechecked lists, in order, the columns revalidated by the latest edit. Emptying
        ' water_level_depth on row 2 removes the three ERR29 codes, while ERR34 and both ERR31
        ' codes stay.
        Assert.Equal({"wl_qualifier", "dry_indicator_yn", "depth_unit"}, host.Rechecked)
        Assert.Equal({"depth_unit ERR34", "product_present ERR31", "product_depth ERR31"}, Repo.Codes(host, "DeltaGWTR_v1", 2))
        host.Edit(Result, 3, "lab_qualifiers", "")
        Assert.Empty(Repo.Codes(host, Result, 3))
        host.Edit("DeltaFSMP_v1", 2, "sample_type_code", "N")
        ' Rechecked holds only this edit's columns; nothing is carried over from the earlier
        ' water-level edit.
        Assert.Equal({"sys_loc_code", "parent_sample_code", "fs_qualifier", "sample_matrix_code"}, host.Rechecked)
        Assert.Empty(Repo.Codes(host, "DeltaFSMP_v1", 2))
    End Sub

    <Fact>
    Public Sub MapsEquipmentCodesAndDates()
        Dim host As Host = Loaded()
        ' Map yields one "method => value" string per row of the section, in row order.
        Assert.Equal({"GetEquipCode => OM.test.MW1", "GetEquipCode => OM.test.MW2"}, host.Map("DeltaGWTR_v1", "GetEquipCode"))
        Assert.Equal({"GetMeasureDate => 01/10/2012 14:30:00", "GetMeasureDate => 01/10/2012 00:00:00"}, host.Map("DeltaGWTR_v1", "GetMeasureDate"))
        Assert.Equal({"GetStartMeasurementDate => 01/10/2012 09:15:00"}, host.Map("DeltaPurgeEvent_v1", "GetStartMeasurementDate"))
        Assert.Equal({"GetEndMeasurementDate => 01/10/2012 10:45:00"}, host.Map("DeltaPurgeEvent_v1", "GetEndMeasurementDate"))
        ' The second location maps to an empty value, so its string ends right after the arrow.
        Assert.Equal({"HandleSubcontractorLongNames => Drilling Contractors", "HandleSubcontractorLongNames => "}, host.Map("DeltaLOC_v1", "HandleSubcontractorLongNames"))
    End Sub

    <Fact>
    Public Sub EquipmentCodeTakesTheSelectedFacility()
        ' Loaded runs inside the Using block, so the selected facility F09 replaces "test" in the
        ' equipment code.
        Using db As New TestDatabase("F09")
            Assert.Equal("GetEquipCode => OM.F09.MW1", Loaded.Map("DeltaGWTR_v1", "GetEquipCode").First)
        End Using
    End Sub

    <Fact>
    Public Sub MapsConditions()
        Dim host As Host = Loaded()
        ' The last space-separated token of each mapped line is the condition's True or False.
        Assert.Equal({"True", "True"}, host.Map("DeltaLOC_v1", "Populate_dt_measure_datum").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"True", "False"}, host.Map("DeltaLOC_v1", "Populate_dt_coordinate").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"True", "False", "False"}, host.Map("DeltaFSMP_v1", "Populate_dt_static_props").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"True", "False", "False"}, host.Map("DeltaFSMP_v1", "Populate_dt_atterberg").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"True", "False"}, host.Map("DeltaLOC_v1", "Populate_rt_company").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"True", "False", "False"}, host.Map(Result, "Populate_lab_name_code").Select(Function(l) l.Split(" "c).Last))
    End Sub
End Class

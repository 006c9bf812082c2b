Imports Xunit

''' <summary>003 WELVORAHandler on the example EDD of 003.</summary>
Public Class Part003Tests
    Private Const Result As String = "TestResults_v1"

    Private Shared Function Loaded() As Host
        Return Repo.Loaded("003_part/src/WELVORA.xsd", "003_part/example/package.xml", "003_part/example")
    End Function

    <Fact>
    Public Sub ValidatesEverySectionAsTheEddLoads()
        Dim host As Host = Loaded()
        Assert.Empty(Repo.Codes(host, "FieldSample_v1", 1))
        Assert.Equal({"sys_loc_code ERR08"}, Repo.Codes(host, "FieldSample_v1", 2))
        Assert.Equal({"parent_sample_code ERR10"}, Repo.Codes(host, "FieldSample_v1", 3))
        Assert.Equal({"(row) ERR04"}, Repo.Codes(host, "FieldSample_v1", 4))
        Assert.Equal({"analysis_date ERR9", "detect_flag ERR06", "reportable_result ERR02", "interpreted_qualifiers ERR66", "qc_level ERR66"}, Repo.Codes(host, Result, 1))
        Assert.Equal({"detect_flag ERR05"}, Repo.Codes(host, Result, 2))
        Assert.Empty(Repo.Codes(host, "TestResultsQC_v1", 1))
        Assert.Empty(Repo.Codes(host, "TestBatch_v1", 1))
        Assert.Equal({"(row) ERR65"}, Repo.Codes(host, "TestBatch_v1", 2))
        Assert.Equal({"datum_start_date ERR66", "depth_to_top_of_screen ERR66"}, Repo.Codes(host, "Location_v1", 1))
        Assert.Equal({"datum_start_date ERR66"}, Repo.Codes(host, "Well_v1", 1))
        Assert.Equal({"screen_result ERR66"}, Repo.Codes(host, "WELVORAResults_v1", 1))
        Assert.Equal({"result_value ERR74"}, Repo.Codes(host, "WELVORAResults_v1", 2))
        Assert.Equal({"segment_type ERR69", "material_type_code ERR69"}, Repo.Codes(host, "WellConstruction_v1", 1))
        Assert.Contains("TestResults_v1 row 1 analysis_date ERR9: Date cannot precede sample_date. (9)", host.Errors)
    End Sub

    <Fact>
    Public Sub ChecksHistoricalChemistryAndLocation()
        Dim host As Host = Loaded()
        Assert.Equal({"sys_loc_code ERR08", "analysis_date ERR9", "qc_level ERR66"}, Repo.Codes(host, "HistoricalChemistry_v1", 1))
        Assert.Equal({"parent_sample_code ERR65", "detect_flag ERR06", "reportable_result ERR02", "interpreted_qualifiers ERR66"}, Repo.Codes(host, "HistoricalChemistry_v1", 2))
        Assert.Equal({"depth_to_top_of_screen ERR66"}, Repo.Codes(host, "HistoricalLocation_v1", 1))
    End Sub

    <Fact>
    Public Sub GridEditsRecheckTheirPartners()
        Dim host As Host = Loaded()
        host.Edit("WellConstruction_v1", 1, "material_type_code", "")
        Assert.Empty(Repo.Codes(host, "WellConstruction_v1", 1))
        host.Edit("WellConstruction_v1", 1, "material_type_code", "PVC")
        Assert.Equal({"segment_type", "material_type_code"}, host.Rechecked)
        Assert.Empty(Repo.Codes(host, "WellConstruction_v1", 1))
        host.Edit("WELVORAResults_v1", 2, "result_value", "7")
        Assert.Empty(Repo.Codes(host, "WELVORAResults_v1", 2))
        host.Edit("WELVORAResults_v1", 1, "screen_result", "POS")
        Assert.Empty(Repo.Codes(host, "WELVORAResults_v1", 1))
        host.Edit(Result, 1, "analysis_location", "FI")
        Assert.Equal({"analysis_date ERR9", "detect_flag ERR06", "reportable_result ERR02", "interpreted_qualifiers ERR66"}, Repo.Codes(host, Result, 1))
        host.Edit(Result, 2, "lab_qualifiers", "J")
        Assert.Equal({"detect_flag ERR05", "interpreted_qualifiers ERR66"}, Repo.Codes(host, Result, 2))
        host.Edit("WELVORAResults_v1", 3, "cas_rn", "")
        Assert.Equal({"cas_rn ERR66"}, Repo.Codes(host, "WELVORAResults_v1", 3))
    End Sub

    <Fact>
    Public Sub MapsResultsAndTestIds()
        Dim host As Host = Loaded()
        Assert.Equal({"GetResultValue => ", "GetResultValue => 1.5  [result_numeric=1.5]"}, host.Map(Result, "GetResultValue", "dt_result"))
        Assert.Equal({"GetTestID => 61", "GetTestID => -1"}, host.Map(Result, "GetTestID", "dt_result"))
        Assert.Equal({"62", "62", "62"}, host.Map("WELVORAResults_v1", "GetTestID", "dt_result").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"HandleSubcontractorLongNames => A long laboratory co", "HandleSubcontractorLongNames => "}, host.Map(Result, "HandleSubcontractorLongNames"))
    End Sub

    <Fact>
    Public Sub MapsConditions()
        Dim host As Host = Loaded()
        Assert.Equal({"False", "True", "False", "False"}, host.Map("FieldSample_v1", "Populate_dt_static_props").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"False", "True", "True", "False"}, host.Map("FieldSample_v1", "Populate_dt_atterberg").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"True", "False"}, host.Map("Location_v1", "Populate_dt_coordinate").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"True", "False"}, host.Map("Location_v1", "PopulatedLatLong").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"True"}, host.Map("Well_v1", "Populate_construct_contractor").Select(Function(l) l.Split(" "c).Last))
        Dim location As DataRow = host.Efd.Tables("Location_v1").Rows(1)
        location("datum_value") = DBNull.Value
        Dim well As DataRow = host.Efd.Tables("Well_v1").Rows(0)
        well("datum_unit") = DBNull.Value
        well("start_date") = #1/5/2012#
        Assert.True(CType(host.Handler, WELVORAHandler).Populate_dt_measure_datum(location) AndAlso CType(host.Handler, WELVORAHandler).Populate_dt_measure_datum(well))
    End Sub

    <Fact>
    Public Sub CoordinateConversionStopsAtTheLicence()
        Dim host As Host = Loaded()
        Assert.Equal({"ConvertCoord => threw GpsToolsNET is not licensed: no licence key was accepted.", "ConvertCoord => "}, host.Map("Location_v1", "ConvertCoord", "dt_coordinate"))
    End Sub
End Class

Imports Xunit

''' <summary>001 PELBETRAHandler on the example EDD of 001, with a database of its own (AddDataHandlers reads dt_location).</summary>
Public Class Part001Tests
    Private Shared Function Loaded() As Host
        Using db As New TestDatabase("F01")
            db.Insert("dt_location", "facility_id", 1, "sys_loc_code", "777", "si_report_no", "R1", "si_report_bh_no", "BH1")
            Return Repo.Loaded("001_part/src/PELBETRA.xsd", "001_part/example/package.xml", "001_part/example")
        End Using
    End Function

    <Fact>
    Public Sub ValidatesEverySectionAsTheEddLoads()
        Assert.Equal({
            "LOCATION row 2 start_date CustomError1: The start date cannot be in the future (1)",
            "CHEMISTRY row 1 result_value CustomError8: Soil pH values must be between 6.0 and 10.0 (8)",
            "CHEMISTRY row 2 result_value CustomError9: Water soluble soil sulphate must be wetween 0.01 and 100 g/l (9)",
            "CHEMISTRY row 4 result_value CustomError11: Water pH values must be between 6.0 and 10.5 (11)",
            "CHEMISTRY row 5 result_value CustomError12: Water sulphate must be wetween 0.1 and 50 g/l (12)",
            "CHEMISTRY row 6 result_value CustomError13: Water chloride must be wetween 0.1 and 1000 g/l (13)",
            "LITHOLOGY row 3 end_depth CustomError2: The bottom depth of a stratum must be greater than the top depth (2)",
            "SPT row 1 PEN4 CustomError4: The total penetration of the test drive must be less than 300mm (4)",
            "SPT row 3 start_depth CustomError3: The top depth must be less than or equal to the base depth of the lowest geological strata (3)",
            "UCS row 2 start_depth CustomError3: The top depth must be less than or equal to the base depth of the lowest geological strata (3)",
            "CORE row 1 end_depth CustomError6: The top depth must be less than or equal to the base depth of the lowest geological strata (6)",
            "CORE row 1 RQD CustomError7: RQD must be less than or equal to TCR (7)",
            "CORE row 2 (row) CustomError5: Rotary coring data cannot be entered unless location type is some form of RC (5)"}, Loaded.Errors)
    End Sub

    <Fact>
    Public Sub BlankCellsAndPenetrationSumsAreChecked()
        Dim host As Host = Loaded()
        host.Edit("SPT", 1, "PEN4", "150")
        host.Edit("LITHOLOGY", 3, "end_depth", "")
        host.Edit("CORE", 1, "RQD", "")
        host.Edit("CHEMISTRY", 1, "CAS_RN", "")
        host.Edit("CHEMISTRY", 1, "result_value", "")
        Assert.DoesNotContain(host.Errors, Function(e) e.StartsWith("SPT row 1") OrElse e.StartsWith("LITHOLOGY") OrElse e.StartsWith("CORE row 1 RQD") OrElse e.StartsWith("CHEMISTRY row 1"))
        host.Edit("SPT", 2, "PEN3", "250")
        Assert.Contains("SPT row 2 PEN4 CustomError4: The total penetration of the test drive must be less than 300mm (4)", host.Errors)
    End Sub

    <Fact>
    Public Sub MapsLocationCodesFromTheDatabase()
        Using db As New TestDatabase("F01")
            db.Insert("dt_location", "facility_id", 1, "sys_loc_code", "777", "si_report_no", "R1", "si_report_bh_no", "BH1")
            Dim host As Host = Repo.Loaded("001_part/src/PELBETRA.xsd", "001_part/example/package.xml", "001_part/example")
            Assert.Equal({"CreateLocation => 777", "CreateLocation => 1000"}, host.Map("LOCATION", "CreateLocation", "dt_location"))
            Assert.Equal({"GetCurrentLocation => 1000", "GetCurrentLocation => 1000"}, host.Map("LOCATION", "GetCurrentLocation", "dt_location"))
            Assert.Equal("CreateLocation => 1001", host.Map("LOCATION", "CreateLocation", "dt_location")(1))
        End Using
    End Sub

    <Fact>
    Public Sub MapsSampleCodesAndIds()
        Dim host As Host = Loaded()
        Assert.Equal("FindSysLocCode => 1001", host.Map("CHEMISTRY", "FindSysLocCode", "dt_sample").First)
        Assert.Equal({"1001_2D", "1001_2D", "1001_3D", "1001_W", "1001_4W", "1001_4W"}, host.Map("CHEMISTRY", "CreateSysSampleCode", "dt_sample").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"1001_2SPT", "1001_5SPT", "1001_12SPT"}, host.Map("SPT", "CreateSPTSampleCode", "dt_sample").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"1001_3C", "1001_15C"}, host.Map("UCS", "CreateUCSSampleCode", "dt_sample").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal("CreatePSDSampleCode => 1001_6D", host.Map("PSD", "CreatePSDSampleCode", "dt_sample").Last)
        Assert.Equal({"101", "101", "-1", "-1", "-1", "-1"}, host.Map("CHEMISTRY", "FindSampleId", "dt_sample").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"101", "-1"}, host.Map("PSD", "FindPSDSampleId", "dt_sample").Select(Function(l) l.Split(" "c).Last).Distinct)
    End Sub

    <Fact>
    Public Sub MapsRowValuesAndConditions()
        Dim host As Host = Loaded()
        Assert.Equal({"Populate_water_elev => 98", "Populate_water_elev => 0"}, host.Map("LOCATION", "Populate_water_elev", "dt_location"))
        Assert.Equal({"SO", "SO", "SO", "WG", "WG", "WG"}, host.Map("CHEMISTRY", "Populate_Matrix_Code").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"True", "False"}, host.Map("LOCATION", "Populate_dt_coordinate").Select(Function(l) l.Split(" "c).Last))
        For Each field As String In {"MAIN", "REP", "INC1", "PEN1", "INC3", "PEN3", "INC4", "PEN4"}
            Dim expected As String() = If(field = "MAIN" OrElse field = "REP", {"False", "False", "True"}, {"True", "True", "False"})
            Assert.Equal(expected, host.Map("SPT", "conditional_dt_sample_parameter_ISPT_" & field).Select(Function(l) l.Split(" "c).Last))
        Next
        Assert.Equal({"CLAY2", "SAND1", "CLAY2", "SAND1"}, host.Map("LITHOLOGY", "PopulateLegend").Select(Function(l) l.Split(" "c).Last))
    End Sub

    <Fact>
    Public Sub CalculatesSptNValues()
        Dim host As Host = Loaded()
        Assert.Equal({"325", "175", "300"}, host.Map("SPT", "CalculateMPEN").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"26", "28", "23"}, host.Map("SPT", "CalculateMain").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"0", "48", "23"}, host.Map("SPT", "CalculateSPTN").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"nope", "(48)", "23"}, host.Map("SPT", "CalculateReportN").Select(Function(l) l.Split(" "c).Last))
        Dim spt As DataTable = host.Efd.Tables("SPT")
        spt.Rows(1)("PEN3") = "150" : spt.Rows(1)("PEN4") = "150"
        spt.Rows(2)("N") = DBNull.Value : spt.Rows(2)("INC1") = "7" : spt.Rows(2)("PEN1") = "0"
        Assert.Equal({"0", "28", "50"}, host.Map("SPT", "CalculateSPTN").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"nope", "28", ">50"}, host.Map("SPT", "CalculateReportN").Select(Function(l) l.Split(" "c).Last))
    End Sub

    <Fact>
    Public Sub CalculatesGrainSizes()
        Dim host As Host = Loaded()
        Dim first As Func(Of String, String) = Function(f) host.Map("PSD", f).First.Substring(f.Length + 4)
        Assert.Equal({"0.02", "0.48", "0.86", "4", "20", "24", "66", "10", ""},
            {"CalculateD10", "CalculateD50", "CalculateD60", "CalculatePercentClay", "CalculatePercentSilt", "CalculatePercentFines", "CalculatePercentSand", "CalculatePercentGravel", "CalculatePermeability"}.Select(first))
        host.Efd.Tables("PSD").Rows(7)("percent_finer") = "0"
        Assert.Equal("CalculatePercentFines => ", host.Map("PSD", "CalculatePercentFines").Last)
    End Sub

    <Fact>
    Public Sub RatesDataContent()
        Dim host As Host = Loaded()
        Assert.Equal({"2", "5"}, host.Map("LOCATION", "CalculateContentRating").Select(Function(l) l.Split(" "c).Last))
        Dim handler As PELBETRAHandler = CType(host.Handler, PELBETRAHandler)
        Assert.Equal(3, handler.ScorePSDDetails("BH1", "R1"))
        Assert.Equal(2, handler.ScoreDepth("BH1", "R1"))
        Assert.Equal(6, handler.ScoreSoilChemistry("BH1", "R1") + handler.ScoreWaterChemistry("BH1", "R1"))
    End Sub
End Class

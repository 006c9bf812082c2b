' Drives the EQEDD handler on the 011 example EDD in two hosts. One is the default application
' domain (the office host); the other is a separate domain named "EDGE tests", and only there do
' the field checks fire. Beyond codes and rechecks, the tests cover values filled on load, mapping
' methods that may read configuration from a TestDatabase, and PreSample. PreSample builds field
' and lab pre-sampling EDDs from planned samples inserted into that database. Every test calls
' Loaded, or Repo.Loaded directly, after any database rows it needs are in place.
Imports Xunit

''' <summary>011 EQEDDHandler on the example EDD of 011, in the office host and in the field host (EDGE).</summary>
Public Class Part011Tests
    Private Shared Function Loaded() As Host
        Return Repo.Loaded("011_part/src/EQEDD.xsd", "011_part/example/package.xml", "011_part/example")
    End Function

    <Fact>
    Public Sub ValidatesAsTheEddLoads()
        Dim host As Host = Loaded()
        Assert.Equal({"parent_sample_code ERR10"}, Repo.Codes(host, "LabSample_v1", 2))
        Assert.Equal({"(row) ERR04"}, Repo.Codes(host, "LabSample_v1", 3))
        Assert.Equal({"sys_loc_code ERR08"}, Repo.Codes(host, "FieldSample_v1", 2))
        Assert.Equal({"analysis_date ERR9", "detect_flag ERR06", "reportable_result ERR02", "qc_level ERR11"}, Repo.Codes(host, "TestResults_v1", 1))
        Assert.Equal({"detect_flag ERR05"}, Repo.Codes(host, "TestResults_v1", 2))
        Assert.Equal({"(row) ERR65"}, Repo.Codes(host, "TestBatch_v1", 2))
        ' MissingValue is reported as a warning, as the full message at the end of this test
        ' shows.
        Assert.Equal({"datum_start_date ERR66", "y_coord MissingValue"}, Repo.Codes(host, "Location_v1", 1))
        Assert.Equal({"datum_start_date ERR66"}, Repo.Codes(host, "Well_v1", 1))
        Assert.Empty(Repo.Codes(host, "FieldResults_v1", 1))
        Assert.Contains("Location_v1 row 1 y_coord MissingValue: Warning: field should be populated.", host.Errors)
    End Sub

    <Fact>
    Public Sub FillsSampleCodesAndWaterLevelElevations()
        Dim host As Host = Loaded()
        ' Sample codes are filled in on load: field sample row 1 gets MW1_201201101430.
        Assert.Equal("MW1_201201101430", host.Efd.Tables("FieldSample_v1").Rows(0)("sys_sample_code"))
        Assert.Equal(89.25, host.Efd.Tables("WaterLevel_v1").Rows(0)("water_level_elev"))
        Assert.True(host.Efd.Tables("WaterLevel_v1").Rows(1).IsNull("water_level_elev"))
        ' Editing water_level_depth on row 1 recomputes that row's elevation, from 89.25 to 91.5.
        ' Row 2 has no elevation after load.
        host.Edit("WaterLevel_v1", 1, "water_level_depth", "10")
        Assert.Equal(91.5, host.Efd.Tables("WaterLevel_v1").Rows(0)("water_level_elev"))
    End Sub

    ''' <summary>
    ''' Runs inside the EDGE domain through DoCallBack, so it must be Shared. It passes results back
    ''' with SetData as string arrays, which can cross the domain boundary. Clearing
    ''' quantitation_limit on row 3 is what makes that row fail ERR15.
    ''' </summary>
    Private Shared Sub LoadInTheFieldHost()
        Dim host As Host = Loaded()
        host.Edit("FieldResults_v1", 3, "quantitation_limit", "")
        AppDomain.CurrentDomain.SetData("errors", host.Errors.ToArray)
        AppDomain.CurrentDomain.SetData("codes", host.Efd.Tables("FieldSample_v1").Rows.Cast(Of DataRow).Select(Function(r) r("sys_sample_code").ToString).ToArray)
    End Sub

    <Fact>
    Public Sub ChecksActionLevelsInTheFieldHost()
        ' The new domain reuses the current setup information, so it loads the same test
        ' assemblies.
        Dim edge As AppDomain = AppDomain.CreateDomain("EDGE tests", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            edge.DoCallBack(AddressOf LoadInTheFieldHost)
            Dim errors As String() = CType(edge.GetData("errors"), String())
            Assert.Contains("FieldResults_v1 row 1 result_value ResultOutOfBaselineRange: Warning: The result is outside the baseline range for this parameter.", errors)
            Assert.Contains("FieldResults_v1 row 2 result_value ResultOutOfBaselineRange: Warning: The result is outside the baseline range for this parameter.", errors)
            Assert.Contains("FieldResults_v1 row 3 result_value ERR15: Result_value is required unless detect_flag='N', qualifier='<', and quantitation_limit is populated.", errors)
            Assert.Contains("FieldResults_v1 row 4 result_value ERR15: Result_value is required unless detect_flag='N', qualifier='<', and quantitation_limit is populated.", errors)
            ' Sample codes are filled in this domain too: the first row gets the same code as in
            ' the office host.
            Assert.Equal({"MW1_201201101430", "F2"}, CType(edge.GetData("codes"), String()))
        Finally
            ' The domain is unloaded even when an assertion fails. Afterwards the same example
            ' loaded in the default domain must show neither warning.
            AppDomain.Unload(edge)
        End Try
        Assert.DoesNotContain(Loaded.Errors, Function(e) e.Contains("ResultOutOfBaselineRange") OrElse e.Contains("ERR15"))
    End Sub

    <Fact>
    Public Sub GridEditsRecheckDependentCells()
        Dim host As Host = Loaded()
        host.Edit("TestResults_v1", 1, "analysis_location", "FI")
        ' Setting analysis_location to FI removes qc_level ERR11 from row 1, while the other three
        ' codes stay.
        Assert.Equal({"lab_name_code", "qc_level", "lab_sample_id", "lab_matrix_code", "dilution_factor"}, host.Rechecked)
        Assert.Equal({"analysis_date ERR9", "detect_flag ERR06", "reportable_result ERR02"}, Repo.Codes(host, "TestResults_v1", 1))
        host.Edit("FieldSample_v1", 2, "sys_loc_code", "MW2")
        ' Changing sys_loc_code rechecks only sys_sample_code, and the row's earlier ERR08 clears.
        Assert.Equal({"sys_sample_code"}, host.Rechecked)
        Assert.Empty(Repo.Codes(host, "FieldSample_v1", 2))
        host.Edit("TestResults_v1", 1, "analysis_date", "2012-01-11")
        host.Efd.Tables("LabSample_v1").Rows(0).Delete()
        host.Edit("TestResultsQC_v1", 1, "analysis_date", "2012-01-09")
        ' The date check on QC results still fires after the lab sample row is deleted.
        Assert.Equal({"analysis_date ERR9"}, Repo.Codes(host, "TestResultsQC_v1", 1))
    End Sub

    <Fact>
    Public Sub MapsTestIdsThroughTheConfiguredMethod()
        Dim host As Host = Loaded()
        ' FieldResults rows map to test ids 22, 22, -1, -1.
        Assert.Equal({"22", "22", "-1", "-1"}, host.Map("FieldResults_v1", "GetTestID", "dt_result").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"-1", "21"}, host.Map("TestResults_v1", "GetTestID", "dt_result").Select(Function(l) l.Split(" "c).Last))
        Using db As New TestDatabase("F11")
            ' The st_config row stores "FIELD PARAM" as the analytic_method for EQEDD. Loaded is
            ' called after the insert, so the handler reads it during load.
            db.Insert("st_config", "config_section", "EarthSoft.EDP.Formats", "config_key", "EQEDD", "object_type", "column", "object_value", "analytic_method", "string_value", "FIELD PARAM")
            Dim configured As Host = Loaded()
            Assert.Equal("FIELD PARAM", CType(configured.Handler, EQEDDHandler).GetAnalyticMethod(Nothing))
            Assert.Equal({"GetLiquidLimit => 35  [sample_id=1]"}, configured.Map("Lithology_v1", "GetLiquidLimit", "dt_geo_test"))
            ' A DBNull liquid_limit maps to "Nothing".
            configured.Efd.Tables("Lithology_v1").Rows(0)("liquid_limit") = DBNull.Value
            Assert.StartsWith("GetLiquidLimit => Nothing ", configured.Map("Lithology_v1", "GetLiquidLimit", "dt_geo_test").First)
        End Using
    End Sub

    <Fact>
    Public Sub MapsValuesAndConditions()
        Dim host As Host = Loaded()
        Assert.Equal({"GetResultValue => 9.5  [result_numeric=9.5]", "GetResultValue => 800  [result_numeric=800]", "GetResultValue => ", "GetResultValue => "}, host.Map("FieldResults_v1", "GetResultValue", "dt_result"))
        Assert.Equal({"dt_equipment_size => PVC cap  [EQUIP_SIZE=2in]"}, host.Map("Well_v1", "dt_equipment_size", "dt_equipment"))
        ' Mapping with lnapl_cas_rn set adds a row keyed by that value to the package's
        ' rt_analyte_detail, and Single checks that exactly one is there.
        host.Efd.Tables("FieldResults_v1").Rows(1)("lnapl_cas_rn") = "8006-61-9"
        Assert.Equal("Populate_lnapl_analyte_detail => 8006-61-9", host.Map("FieldResults_v1", "Populate_lnapl_analyte_detail", "dt_result").First)
        Assert.Single(host.Efd.package.Tables("rt_analyte_detail").Rows.Cast(Of DataRow), Function(r) r(0).ToString = "8006-61-9")
        Assert.Equal({"True", "False", "False"}, host.Map("LabSample_v1", "HasTaskCode").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"True", "False", "False"}, host.Map("LabSample_v1", "HasChainOfCustody").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"True", "False", "False"}, host.Map("LabSample_v1", "HasSampleDeliveryGroup").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"True"}, host.Map("Lithology_v1", "PopulateStaticProp").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"True"}, host.Map("Lithology_v1", "Populate_dt_static_props").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"False", "True"}, host.Map("Location_v1", "Populate_dt_coordinate").Select(Function(l) l.Split(" "c).Last))
    End Sub

    <Fact>
    Public Sub FillsThePreSamplingEddFromPlannedSamples()
        Using db As New TestDatabase("F11")
            ' The planned sample, test, contract method, analyte group, task, location and well
            ' all belong to facility 1. The well's top_casing_elev of 101.5 should appear in the
            ' output.
            db.Insert("dt_planned_sample", "facility_id", 1, "sample_id", 1, "sys_sample_code", "PS-1", "matrix_code", "WG", "sample_type_code", "N", "sample_date", #1/10/2012#, "sys_loc_code", "MW1", "task_code", "T1")
            db.Insert("dt_planned_test", "facility_id", 1, "sample_id", 1, "contract_method_id", 10, "mth_anl_group_code", "FIELDPARAMS")
            db.Insert("dt_sample_plan_contract_method", "contract_method_id", 10, "analytic_method", "FIELD", "preservative", "NONE", "contractor_code", "LAB1")
            db.Insert("rt_mth_anl_group", "method_analyte_group_code", "FIELDPARAMS", "group_type", "field")
            db.Insert("rt_mth_anl_group_member", "method_analyte_group_code", "FIELDPARAMS", "cas_rn", "PH")
            db.Insert("rt_analyte", "cas_rn", "PH", "chemical_name", "pH")
            db.Insert("dt_task", "facility_id", 1, "task_code", "T1", "task_desc", "Quarterly")
            db.Insert("dt_location", "facility_id", 1, "sys_loc_code", "MW1")
            db.Insert("dt_well", "facility_id", 1, "sys_loc_code", "MW1", "top_casing_elev", 101.5)
            ' A second facility F99 also has a location MW1, with top_casing_elev 55. The Single
            ' assertions below show that only facility 1's MW1 is exported.
            db.Insert("dt_facility", "facility_id", 2, "facility_code", "F99", "facility_name", "Another facility")
            db.Insert("dt_location", "facility_id", 2, "sys_loc_code", "MW1")
            db.Insert("dt_well", "facility_id", 2, "sys_loc_code", "MW1", "top_casing_elev", 55)
            ' PreSample takes a task code and a group type. Its first line is the EDD name,
            ' "task_group.facility.EQEDD"; each later line reads "section: comma-separated
            ' values".
            Dim field As List(Of String) = Repo.Loaded("011_part/src/EQEDD.xsd", "").PreSample("T1", "field")
            Assert.Equal("T1_field.F11.EQEDD", field(0))
            Assert.Contains(field, Function(l) l.StartsWith("FieldSample_v1: PS-1,,WG,N,"))
            Assert.Contains(field, Function(l) l.StartsWith("FieldResults_v1: 1,T1,MW1,,PS-1,") AndAlso l.Contains(",WG,PH,pH,"))
            Assert.Contains("Task_v1: 1,T1,Quarterly", field)
            Assert.Single(field, Function(l) l.StartsWith("Location_v1: MW1,"))
            Assert.Contains(field, Function(l) l.StartsWith("Location_v1: MW1,") AndAlso l.EndsWith(",101.5"))
            Assert.Single(field, Function(l) l.StartsWith("Well_v1: MW1,"))
            Assert.Contains(field, Function(l) l.StartsWith("Well_v1: MW1,,,,,,,101.5"))
            ' The lab group type gives lab sections and a Facility_v1 line for F11, from the same
            ' planned sample.
            Dim lab As List(Of String) = Repo.Loaded("011_part/src/EQEDD.xsd", "").PreSample("T1", "lab")
            Assert.Equal("T1_lab.F11.EQEDD", lab(0))
            Assert.Contains(lab, Function(l) l.StartsWith("LabSample_v1: PS-1,"))
            Assert.Contains(lab, Function(l) l.StartsWith("TestResults_v1: PS-1,FIELD,") AndAlso l.Contains(",WG,NONE,PH,pH,"))
            Assert.Contains("Facility_v1: F11,Test facility F11,", lab)
        End Using
    End Sub
End Class

Imports Xunit

''' <summary>002 JALLABEX4Handler on the example EDD of 002.</summary>
Public Class Part002Tests
    Private Const Sample As String = "VELBEVIK_FSample_v1"
    Private Const Result As String = "VELBEVIK_RES_v1"

    Private Shared Function Loaded() As Host
        Return Repo.Loaded("002_part/src/JALLABEX4.xsd", "002_part/example/package.xml", "002_part/example")
    End Function

    <Fact>
    Public Sub ValidatesEverySectionAsTheEddLoads()
        Dim host As Host = Loaded()
        Assert.Equal({"elev_datum_code _022", "elev_collect_method_code _022"}, Repo.Codes(host, "VELBEVIK_Location_v1", 1))
        Assert.Equal({"site_code _065"}, Repo.Codes(host, "VELBEVIK_SiteLoc_v1", 2))
        Assert.Equal({"sample_date _011", "sys_loc_code _021", "start_depth _012"}, Repo.Codes(host, Sample, 1))
        Assert.Equal({"parent_sample_code _010", "end_depth _013"}, Repo.Codes(host, Sample, 2))
        Assert.Equal({"lab_sample_id _015", "percent_moisture _001"}, Repo.Codes(host, "VELBEVIK_TST_v1", 1))
        Assert.Equal({"detect_flag _006", "detection_limit_unit _017", "lab_qualifiers EDDLookupViolationError", "test_batch_id _066"}, Repo.Codes(host, Result, 1))
        Assert.Equal({"detect_flag _006", "test_batch_type _066"}, Repo.Codes(host, Result, 2))
        Assert.Equal({"depth_unit _066"}, Repo.Codes(host, "VELBEVIK_FieldResults_v1", 1))
        Assert.Equal({"K_unit _066", "density_unit _066", "organic_carbon_unit _066"}, Repo.Codes(host, "VELBEVIK_StaticProps_v1", 1))
        Assert.Equal({"capped_pressure_unit _066", "temperature_unit _066"}, Repo.Codes(host, "VELBEVIK_WaterTable_v1", 1))
        Assert.Contains("VELBEVIK_FSample_v1 row 2 parent_sample_code _010: Parent_sample_code is required where sample_type_code= FD,MS (10)", host.Errors)
    End Sub

    <Fact>
    Public Sub ResultChecksFollowTheirColumns()
        Dim host As Host = Loaded()
        host.Edit(Result, 2, "cas_rn", "R4-6500")
        host.Edit(Result, 1, "result_value", "3")
        host.Edit(Result, 1, "detection_limit_unit", "ug/l")
        host.Edit(Result, 1, "lab_qualifiers", "J")
        host.Edit(Result, 2, "detect_flag", "N")
        Assert.Equal({"test_batch_id _066"}, Repo.Codes(host, Result, 1))
        Assert.Equal({"test_batch_type _066", "detect_flag _005"}, Repo.Codes(host, Result, 2))
        host.Edit(Result, 2, "result_type_code", "SUR")
        Assert.Equal({"test_batch_type _066"}, Repo.Codes(host, Result, 2))
        host.Edit(Result, 2, "result_type_code", "TRG")
        host.Edit(Result, 2, "quantitation_limit", "1")
        Assert.Equal({"test_batch_type _066"}, Repo.Codes(host, Result, 2))
        Dim handler As JALLABEX4Handler = CType(host.Handler, JALLABEX4Handler)
        handler.ERR20(Nothing, New DataRowChangeEventArgs(host.Efd.Tables(Sample).Rows(1), DataRowAction.Change))
        Assert.DoesNotContain(host.Errors, Function(e) e.Contains("_004"))
        host.Efd.Tables(Result).Clear()
        handler.ERR20(Nothing, New DataRowChangeEventArgs(host.Efd.Tables(Sample).Rows(1), DataRowAction.Change))
        Assert.Contains("VELBEVIK_FSample_v1 row 2 (row) _004: Sample must have related test/result. (20)", host.Errors)
    End Sub

    <Fact>
    Public Sub GridEditsRecheckDependentSampleCells()
        Dim host As Host = Loaded()
        host.Edit(Sample, 1, "sample_matrix_code", "WG")
        Assert.Equal({"sample_date _011", "sys_loc_code _021"}, Repo.Codes(host, Sample, 1))
        Assert.Equal({"lab_sample_id _015"}, Repo.Codes(host, "VELBEVIK_TST_v1", 1))
        host.Edit(Sample, 1, "sample_type_code", "MS")
        Assert.Equal({"parent_sample_code _010"}, Repo.Codes(host, Sample, 1))
        host.Edit(Sample, 2, "start_depth", "")
        Assert.Equal({"parent_sample_code _010"}, Repo.Codes(host, Sample, 2))
    End Sub

    <Fact>
    Public Sub CasNumberPickFillsChemicalName()
        Dim host As Host = Loaded()
        host.Pick(Result, 2, "cas_rn", "108-88-3")
        Assert.Equal("Toluene", host.Efd.Tables(Result).Rows(1)("chemical_name"))
    End Sub

    <Fact>
    Public Sub MapsSamplesAndTests()
        Dim host As Host = Loaded()
        Assert.Equal({"CreateFieldSample => True", "CreateFieldSample => True"}, host.Map(Sample, "CreateFieldSample"))
        host.Efd.Tables(Sample).Rows(0)("sample_type_code") = "LQ"
        Assert.Equal({"CreateFieldSample => False", "CreateFieldSample => True"}, host.Map(Sample, "CreateFieldSample"))
        Assert.Equal({"CreateLabSample => True", "CreateLabSample => False"}, host.Map(Sample, "CreateLabSample"))
        Assert.Equal({"CreateFieldSampleCode => T1MW0101152012103000"}, host.Map("VELBEVIK_FieldResults_v1", "CreateFieldSampleCode", "dt_sample"))
        Assert.Equal({"FindSampleId => 31"}, host.Map("VELBEVIK_FieldResults_v1", "FindSampleId", "dt_sample"))
        Assert.Equal({"FindTestId => 41"}, host.Map("VELBEVIK_FieldResults_v1", "FindTestId", "dt_result"))
        Assert.Equal({"CreateTestSurrogateKey => 1", "CreateTestSurrogateKey => 2"}, host.Map(Result, "CreateTestSurrogateKey", "dt_test"))
        Assert.Equal("CreateTestSurrogateKey => 2", host.Map(Result, "CreateTestSurrogateKey", "dt_result").First)
    End Sub

    <Fact>
    Public Sub MapsConditionsAndAnalyteDetails()
        Dim host As Host = Loaded()
        host.Efd.Tables(Result).Rows(1)("lnapl_cas_rn") = "71-43-2"
        host.Efd.Tables(Result).Rows(1)("dnapl_cas_rn") = "108-88-3"
        Assert.Equal({"Populate_dt_coordinate => True", "Populate_dt_coordinate => False"}, host.Map("VELBEVIK_Location_v1", "Populate_dt_coordinate"))
        Assert.Equal({"IsData_ProviderPopulated => True", "IsData_ProviderPopulated => False"}, host.Map("VELBEVIK_Location_v1", "IsData_ProviderPopulated"))
        Assert.Equal({"HasSiteTaskCode => True", "HasSiteTaskCode => False"}, host.Map(Result, "HasSiteTaskCode"))
        Assert.Equal("Populate_lnapl_analyte_detail => 71-43-2", host.Map(Result, "Populate_lnapl_analyte_detail", "dt_result").First)
        Assert.Equal("Populate_dnapl_analyte_detail => 108-88-3", host.Map(Result, "Populate_dnapl_analyte_detail", "dt_result").First)
        Dim details As DataTable = host.Efd.package.Tables("rt_analyte_detail")
        Assert.Equal({"71-43-2", "108-88-3"}, details.Rows.Cast(Of DataRow).Where(Function(r) Not r.IsNull(0)).Select(Function(r) r(0).ToString))
        Assert.Equal("R", details.Rows(0)("detail_type"))
    End Sub

    <Fact>
    Public Sub SetsUpTheOpenDialog()
        Assert.Equal("Select JALLABEX4 Data File|False", Repo.DialogSetup(Loaded, "JALLABEX4"))
    End Sub
End Class

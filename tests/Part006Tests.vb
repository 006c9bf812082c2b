' Checks the JALSALIA chemistry handler on the example EDD through load-time validation, edits and
' mappings, and the geology handler on one lithology file. Repo.Codes gives the "column code"
' pairs reported for one table row in order, so each assertion fixes both which rules fire and
' their sequence.
Imports Xunit

''' <summary>006 JALSALIA chemistry and geology handlers on the example EDD of 006.</summary>
Public Class Part006Tests
    Private Const Sample As String = "JALSALIA_SMP_v1"
    Private Const Result As String = "JALSALIA_TRSQC_v1"

    Private Shared Function Chemistry() As Host
        Return Repo.Loaded("006_part/src/JALSALIAChemistry.xsd", "006_part/example/package.xml", "006_part/example")
    End Function

    <Fact>
    Public Sub ValidatesSamplesResultsAndBatchesAsTheEddLoads()
        Dim host As Host = Chemistry()
        ' The expected pairs for sample row 1 are in the order they were reported.
        Assert.Equal({"sys_loc_code ERR19", "start_depth ERR25", "sample_delivery_group ERR40", "sample_receipt_date ERR46", "sample_delivery_group ERR37_or_ERR38"}, Repo.Codes(host, Sample, 1))
        Assert.Equal({"parent_sample_code ERR21", "sample_date ERR24", "sample_time ERR39", "depth_unit ERR34", "end_depth ERR12_or_ERR13"}, Repo.Codes(host, Sample, 2))
        ' ERR20 is a row-level error, shown with (row) in place of a column.
        Assert.Equal({"end_depth ERR12_or_ERR13", "(row) ERR20"}, Repo.Codes(host, Sample, 3))
        Assert.Equal({"analysis_date ERR09_or_ERR10", "result_value ERR48", "qc_spike_measured EDDInvalidRangeError", "lab_name_code ERR27", "lab_sample_id ERR28", "detect_flag ERR22"}, Repo.Codes(host, Result, 1))
        Assert.Equal({"result_unit ERR29", "detection_limit_unit ERR30"}, Repo.Codes(host, Result, 2))
        Assert.Equal({"sys_sample_code ERR47"}, Repo.Codes(host, "JALSALIA_Bat_v1", 2))
        Assert.Contains("JALSALIA_SMP_v1 row 3 (row) ERR20: Check ERR20 failed.", host.Errors)
    End Sub

    <Fact>
    Public Sub SampleSourceRulesFollowTheSource()
        Dim host As Host = Chemistry()
        ' With source Lab, row 1 no longer needs a delivery group.
        host.Edit(Sample, 1, "sample_source", "Lab")
        Assert.DoesNotContain("sample_delivery_group ERR40", Repo.Codes(host, Sample, 1))
        host.Edit(Sample, 2, "sample_source", "FIELD")
        ' Switching row 2 to FIELD brings in the five ERR4x requirements that apply to field
        ' samples.
        Assert.Equal({"sample_delivery_group ERR40", "sample_date ERR41", "sample_time ERR42", "sent_to_lab_date ERR43", "sample_receipt_date ERR44"}, Repo.Codes(host, Sample, 2).Where(Function(c) c.Contains("ERR4")))
    End Sub

    <Fact>
    Public Sub GridEditsRecheckDependentResultCells()
        Dim host As Host = Chemistry()
        host.Edit(Result, 1, "lab_qualifiers", "J")
        host.Edit(Result, 1, "organic_yn", "Y")
        host.Edit(Result, 1, "qc_original_conc", "7")
        host.Edit(Result, 1, "analysis_location", "XX")
        ' After four edits to related cells, row 1 keeps three errors.
        Assert.Equal({"analysis_date ERR09_or_ERR10", "result_value ERR48", "detect_flag ERR22"}, Repo.Codes(host, Result, 1))
        host.Edit(Result, 1, "result_value", "2")
        ' A result value of 2 clears ERR48 and detect_flag ERR22 but raises ERR29 on result_unit.
        Assert.Equal({"analysis_date ERR09_or_ERR10", "result_unit ERR29"}, Repo.Codes(host, Result, 1))
    End Sub

    <Fact>
    Public Sub MapsChemistry()
        Dim host As Host = Chemistry()
        Assert.Equal({True, True, True}, host.Map(Result, "GetInterpretAsHit").Select(Function(l) l.EndsWith("True")))
        Assert.Equal({False, False, False}, host.Map(Result, "GetInterpretAsReject").Select(Function(l) l.EndsWith("True")))
        Assert.Equal({False, True, False}, host.Map(Sample, "IsLabSample").Select(Function(l) l.EndsWith("True")))
        Assert.Equal({True, False, True}, host.Map(Sample, "IsFieldSample").Select(Function(l) l.EndsWith("True")))
        ' Before dt_test has been mapped, result keys are -1.
        Assert.Equal({"-1", "-1", "-1"}, host.Map(Result, "CreateTestSurrogateKey", "dt_result").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"7", "8", "9"}, host.Map(Result, "CreateTestSurrogateKey", "dt_test").Select(Function(l) l.Split(" "c).Last))
        ' Once dt_test has been mapped, the same call returns the keys 7 to 9.
        Assert.Equal({"7", "8", "9"}, host.Map(Result, "CreateTestSurrogateKey", "dt_result").Select(Function(l) l.Split(" "c).Last))
    End Sub

    <Fact>
    Public Sub MapsGeologyMaterialTypes()
        ' Geology loads a single lithology file instead of the whole folder.
        Dim host As Host = Repo.Loaded("006_part/src/JALSALIAGeology.xsd", "006_part/example/package.xml", "006_part/example/JALSALIA_Lithology_v1.txt")
        Assert.Equal({"LookupMaterialType => CL", "LookupMaterialType => SA"}, host.Map("JALSALIA_Lithology_v1", "LookupMaterialType", "dt_lithology"))
        ' An unrecognized material type maps to Nothing.
        host.Efd.Tables("JALSALIA_Lithology_v1").Rows(0)("material_type") = "Silt"
        Assert.Equal("LookupMaterialType => Nothing", host.Map("JALSALIA_Lithology_v1", "LookupMaterialType", "dt_lithology").First)
    End Sub
End Class

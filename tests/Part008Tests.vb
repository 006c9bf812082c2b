' Checks the Solrevel handler on the example EDD. The tests cover the error codes each section
' reports on load, which cells a qualifier or CAS edit rechecks, and what the condition and text
' mapping methods return per row. Repo.Codes returns the "column code" pairs for a row in report
' order. Some tests change DataRow cells directly, without host.Edit, before calling the handler
' so that a specific blank case is reached.
Imports Xunit

''' <summary>008 SolrevelHandler on the example EDD of 008.</summary>
Public Class Part008Tests
    Private Const Result As String = "TestResults_v1"

    Private Shared Function Loaded() As Host
        Return Repo.Loaded("008_part/src/Solrevel.xsd", "008_part/example/package.xml", "008_part/example")
    End Function

    <Fact>
    Public Sub ValidatesEverySectionAsTheEddLoads()
        Dim host As Host = Loaded()
        ' Sample rules also apply to geologic samples: ERR08 and ERR10 appear on both sections.
        Assert.Equal({"sys_loc_code ERR08", "parent_sample_code ERR10"}, Repo.Codes(host, "GeologicSample_v1", 2))
        Assert.Equal({"sys_loc_code ERR08"}, Repo.Codes(host, "Sample_v1", 1))
        Assert.Equal({"parent_sample_code ERR10"}, Repo.Codes(host, "Sample_v1", 2))
        Assert.Equal({"(row) ERR04"}, Repo.Codes(host, "Sample_v1", 3))
        ' These are result row 1's errors, in report order.
        Assert.Equal({"analysis_date ERR9", "detect_flag ERR06", "reportable_result ERR02", "interpreted_qualifiers ERR01"}, Repo.Codes(host, Result, 1))
        ' ERR11 is reported on both cas_rn and result_value when a negative value comes with a CAS
        ' number outside ORP and TEMP.
        Assert.Equal({"cas_rn ERR11", "result_value ERR11", "result_unit ERR07", "detect_flag ERR05", "reporting_detection_limit ERR05", "interpreted_qualifiers ERR01"}, Repo.Codes(host, Result, 2))
        ' Result row 3 raises nothing.
        Assert.Empty(Repo.Codes(host, Result, 3))
        Assert.Equal({"datum_start_date ERR66", "depth_to_top_of_screen ERR66"}, Repo.Codes(host, "Location_v1", 1))
        Assert.Equal({"datum_start_date ERR66"}, Repo.Codes(host, "Well_v1", 1))
        Assert.Equal({"analysis_date ERR9"}, Repo.Codes(host, "HistoricalChemistry_v1", 1))
        Assert.Equal({"parent_sample_code ERR65", "detect_flag ERR05", "reporting_detection_limit ERR05", "reportable_result ERR02", "interpreted_qualifiers ERR01"}, Repo.Codes(host, "HistoricalChemistry_v1", 2))
        Assert.Equal({"depth_to_top_of_screen ERR66"}, Repo.Codes(host, "HistoricalLocation_v1", 1))
        Assert.Contains("TestResults_v1 row 2 cas_rn ERR11: Result value must be >= 0 unless the Cas_rn is in ORP|TEMP (11)", host.Errors)
    End Sub

    <Fact>
    Public Sub QualifierEditsRecheckEveryQualifierCell()
        Dim host As Host = Loaded()
        host.Edit(Result, 1, "lab_qualifiers", "J")
        ' A lab qualifier edit rechecks four related columns.
        Assert.Equal({"reportable_result", "organic_yn", "validator_qualifiers", "interpreted_qualifiers"}, host.Rechecked)
        host.Edit(Result, 1, "interpreted_qualifiers", "J")
        ' An interpreted qualifier edit rechecks the other two qualifier columns and clears ERR02
        ' and ERR01 on row 1.
        Assert.Equal({"lab_qualifiers", "validator_qualifiers"}, host.Rechecked)
        Assert.Equal({"analysis_date ERR9", "detect_flag ERR06"}, Repo.Codes(host, Result, 1))
        ' The same sequence runs on current and historical results. With interpreted qualifiers
        ' empty while a lab qualifier is set, and a value given without a unit, the sequence must
        ' produce ERR01 and ERR07 on both tables.
        For Each table As String In {Result, "HistoricalChemistry_v1"}
            host.Edit(table, 1, "interpreted_qualifiers", "")
            host.Edit(table, 1, "lab_qualifiers", "J")
            host.Edit(table, 1, "result_unit", "")
            host.Edit(table, 1, "result_value", "3")
            Assert.Equal({"interpreted_qualifiers ERR01", "result_unit ERR07"}, Repo.Codes(host, table, 1).Where(Function(c) c.StartsWith("interpreted") OrElse c.StartsWith("result_unit")))
        Next
        ' Clearing parent_sample_code removes ERR65 from historical row 2.
        host.Edit("HistoricalChemistry_v1", 2, "parent_sample_code", "")
        Assert.DoesNotContain("parent_sample_code ERR65", Repo.Codes(host, "HistoricalChemistry_v1", 2))
    End Sub

    <Fact>
    Public Sub CasNumberPickFillsChemicalNameAndRechecksTheValue()
        Dim host As Host = Loaded()
        ' Picking the CAS number fills chemical_name and rechecks the name and the value.
        host.Pick(Result, 2, "cas_rn", "71-43-2")
        Assert.Equal("Benzene", host.Efd.Tables(Result).Rows(1)("chemical_name"))
        Assert.Equal({"chemical_name", "result_value"}, host.Rechecked)
    End Sub

    <Fact>
    Public Sub MapsConditions()
        Dim host As Host = Loaded()
        Assert.Equal({"True", "True"}, host.Map("Location_v1", "Populate_dt_measure_datum").Select(Function(l) l.Split(" "c).Last))
        Dim location As DataRow = host.Efd.Tables("Location_v1").Rows(1)
        location("datum_value") = DBNull.Value
        Dim well As DataRow = host.Efd.Tables("Well_v1").Rows(0)
        well("datum_unit") = DBNull.Value
        ' The location's datum value and the well's datum unit are blanked. A start date is also
        ' set, and both rows must still qualify for dt_measure_datum.
        well("start_date") = #1/5/2012#
        Assert.True(CType(host.Handler, SolrevelHandler).Populate_dt_measure_datum(location) AndAlso CType(host.Handler, SolrevelHandler).Populate_dt_measure_datum(well))
        Assert.Equal({"True", "False"}, host.Map("Location_v1", "Populate_dt_coordinate").Select(Function(l) l.Split(" "c).Last))
        ' Only the second location gets a well segment.
        Assert.Equal({"False", "True"}, host.Map("Location_v1", "Populate_dt_well_segment").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"True", "True", "False"}, host.Map("GeologicSample_v1", "Populate_dt_static_props").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"True", "False", "True"}, host.Map("GeologicSample_v1", "Populate_dt_atterberg").Select(Function(l) l.Split(" "c).Last))
        ' The third result gets no lab name code.
        Assert.Equal({"True", "True", "False"}, host.Map(Result, "Populate_lab_name_code").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"True", "False"}, host.Map("Location_v1", "IsSubcontractor_Name_CodePopulated").Select(Function(l) l.Split(" "c).Last))
    End Sub

    <Fact>
    Public Sub MapsLongNamesAndMeasureDates()
        Dim host As Host = Loaded()
        Assert.Equal({"HandleSubcontractorLongNames => Drilling Contractors", "HandleSubcontractorLongNames => "}, host.Map("Location_v1", "HandleSubcontractorLongNames"))
        ' This laboratory name comes back as 20 characters, cut mid-word.
        Assert.Equal("HandleSubcontractorLongNames => A very long laborato", host.Map(Result, "HandleSubcontractorLongNames")(1))
        Assert.Equal({"HandleSubcontractorLongNames => Builder"}, host.Map("Well_v1", "HandleSubcontractorLongNames"))
        ' Start and end measure dates are reported as date-times in month/day/year order.
        Assert.Equal({"GetStartMeasureDate => 01/10/2012 14:30:00"}, host.Map("Well_v1", "GetStartMeasureDate"))
        Assert.Equal({"GetEndMeasureDate => 01/11/2012 00:00:00"}, host.Map("Well_v1", "GetEndMeasureDate"))
    End Sub
End Class

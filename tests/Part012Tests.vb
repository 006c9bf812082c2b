' Drives the HZST handler through Host on the example EDD and checks what it does: the error list
' after loading, rechecks after grid edits, lookup fills after picks, the per-row lines from Map,
' and the open-file dialog setup. Each test builds a fresh Host through Loaded, so one test's
' edits never reach another. Map yields one "function => value" line per source row, in row order.
Imports EarthSoft.EDP
Imports Xunit

''' <summary>012 HZSTHandler: each job run through the example host on the example EDD of 012.</summary>
Public Class Part012Tests
    Private Shared Function Loaded() As Host
        Return Repo.Loaded("012_part/src/HZST.xsd", "012_part/example/package.xml", "012_part/example")
    End Function

    <Fact>
    Public Sub ValidatesAsTheEddLoads()
        ' Errors come in load order as "TABLE row N CELL CODE: message", with rows counted from 1
        ' and "(row)" in place of the cell when the error concerns the whole record.
        Assert.Equal({
            "HZSAMPLE row 1 DEPTH_BOTM ERR04: If DEPTH_TOP is not null, DEPTH_BOTM must be greater than DEPTH_TOP.",
            "HZSAMPLE row 2 (row) ERR01: HZSAMPLE record must have related HZRESULT record.",
            "HZRESULT row 1 DANALYZ ERR03: Analysis Date (DANALYZ) cannot precede Sample Date (SAMPDATE)."}, Loaded.Errors)
    End Sub

    <Fact>
    Public Sub NoResultsLoadedRaisesNoMissingResult()
        ' With an empty package path the host gets no package, and only the sample file is loaded,
        ' so there are no HZRESULT rows and the related-result check must stay silent.
        Dim host As Host = Repo.Loaded("012_part/src/HZST.xsd", "", "012_part/example/HZSAMPLE.txt")
        Assert.DoesNotContain(host.Errors, Function(e) e.Contains("ERR01"))
    End Sub

    <Fact>
    Public Sub GridEditOfTopDepthRechecksBottomDepth()
        Dim host As Host = Loaded()
        ' Edit follows the grid path, so changing DEPTH_TOP must re-run the bottom-depth check: in
        ' the example row, tops of 2 and 3 raise no ERR04, but 3.5 brings it back.
        host.Edit("HZSAMPLE", 1, "DEPTH_TOP", "2")
        Assert.DoesNotContain(host.Errors, Function(e) e.Contains("ERR04"))
        host.Edit("HZSAMPLE", 1, "DEPTH_TOP", "3")
        Assert.DoesNotContain(host.Errors, Function(e) e.Contains("ERR04"))
        host.Edit("HZSAMPLE", 1, "DEPTH_TOP", "3.5")
        Assert.Contains(host.Errors, Function(e) e.Contains("ERR04"))
    End Sub

    <Fact>
    Public Sub CasNumberPickFillsChemicalName()
        Dim host As Host = Loaded()
        host.Pick("HZRESULT", 1, "cas_rn", "108-88-3")
        ' Pick and Edit count rows from 1 and the DataTable counts from 0, so grid row 1 is
        ' Rows(0).
        Assert.Equal("Toluene", host.Efd.Tables("HZRESULT").Rows(0)("chemical_name"))
    End Sub

    <Fact>
    Public Sub MapsSampleValues()
        Dim host As Host = Loaded()
        Assert.Equal({"hzGetSysSampleCode => A1-01/10/2012-7", "hzGetSysSampleCode => A1-01/10/2012-8"}, host.Map("HZSAMPLE", "hzGetSysSampleCode"))
        Assert.Equal({"hzGetParentSampleCode => ", "hzGetParentSampleCode => A1-01/10/2012-7"}, host.Map("HZSAMPLE", "hzGetParentSampleCode"))
        Assert.Equal({"hzGetSampleDate => 01/10/2012 14:30:00", "hzGetSampleDate => 01/10/2012 00:00:00"}, host.Map("HZSAMPLE", "hzGetSampleDate"))
        Assert.Equal({"hzGetDEPTH_TOP => 5", "hzGetDEPTH_TOP => "}, host.Map("HZSAMPLE", "hzGetDEPTH_TOP"))
        Assert.Equal("hzGetLat => 40.510000", host.Map("HZSAMPLE", "hzGetLat").First)
        Assert.Equal("hzGetLong => 105.250000", host.Map("HZSAMPLE", "hzGetLong").First)
        Assert.Equal({"Populate_dt_coordinate => True", "Populate_dt_coordinate => False"}, host.Map("HZSAMPLE", "Populate_dt_coordinate"))
        Assert.Equal({"Populate_dt_coordinate_alt => True", "Populate_dt_coordinate_alt => False"}, host.Map("HZSAMPLE", "Populate_dt_coordinate_alt"))
        Assert.Equal({"Populate_dt_well => False", "Populate_dt_well => True"}, host.Map("HZSAMPLE", "Populate_dt_well"))
    End Sub

    <Fact>
    Public Sub MapsResultValuesAndIds()
        Dim host As Host = Loaded()
        ' When a target table is named, the columns the function also set follow the value in
        ' brackets; the non-detect row sets none.
        Assert.Equal({"hzGetConcentration => 1.2  [result_numeric=1.2]", "hzGetConcentration => ND"}, host.Map("HZRESULT", "hzGetConcentration", "dt_result"))
        Assert.Equal({"hzGetDetectFlag => Y", "hzGetDetectFlag => N"}, host.Map("HZRESULT", "hzGetDetectFlag"))
        Assert.Equal({"hzGetMDL => ", "hzGetMDL => 0.1"}, host.Map("HZRESULT", "hzGetMDL"))
        Assert.Equal({"hzGetQUANTLEVEL => 0.5", "hzGetQUANTLEVEL => "}, host.Map("HZRESULT", "hzGetQUANTLEVEL"))
        Assert.Equal({"hzGetSampleId => 11", "hzGetSampleId => 11"}, host.Map("HZRESULT", "hzGetSampleId", "dt_test"))
        Assert.Equal({"GetTestID => -1", "GetTestID => 21"}, host.Map("HZRESULT", "GetTestID", "dt_result"))
        ' Without a target table, GetTestID hits a null reference that is reported on standard
        ' error instead of being thrown, and Map returns an empty value. The error stream is
        ' captured here and restored in Finally, even if the assertion fails.
        Dim messages As New System.IO.StringWriter
        Dim standardError As System.IO.TextWriter = Console.Error
        Console.SetError(messages)
        Try
            Assert.Equal("GetTestID => ", host.Map("HZRESULT", "GetTestID").First)
        Finally
            Console.SetError(standardError)
        End Try
        Assert.StartsWith("ERROR HZSTHandler: Object reference not set", messages.ToString)
    End Sub

    <Fact>
    Public Sub DetectFlagOfZeroOrNullConcentrationIsNo()
        Dim host As Host = Loaded()
        ' Cells set directly on the table are read by the next Map call, so a zero concentration
        ' and a null one each give N.
        host.Efd.Tables("HZRESULT").Rows(0)("CONC") = "0"
        Assert.Equal("hzGetDetectFlag => N", host.Map("HZRESULT", "hzGetDetectFlag").First)
        host.Efd.Tables("HZRESULT").Rows(0)("CONC") = DBNull.Value
        Assert.Equal("hzGetDetectFlag => N", host.Map("HZRESULT", "hzGetDetectFlag").First)
    End Sub

    <Fact>
    Public Sub SetsUpTheOpenDialog()
        ' The dialog starts with the title EDD and multi-select on, so the result shows that the
        ' handler replaces the title and turns multi-select off.
        Assert.Equal("Select HZST Data File|False", Repo.DialogSetup(Loaded, "HZST"))
    End Sub
End Class

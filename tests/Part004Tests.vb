' Runs the Geotracker EDF handler against one example package. Each test gets a freshly loaded
' Host from Loaded and then reads row counts, collected error strings, mapping output or the list
' of rechecked columns, editing cells in between where needed. Loaded always passes the same
' schema and package and varies only the data source. As a result, the folder, a shipped zip and a
' zip built at run time must all yield the same tables and the same Expected errors. Mapping tests
' call host.Map with a table, a handler method name and an optional target, then split each
' returned line to compare its value part.
Imports Xunit

''' <summary>004 GeotrackerEDFHandler on the example EDF of 004: a folder (fixed-width EDFCL, delimited sections) and a zip.</summary>
Public Class Part004Tests
    ''' <summary>
    ''' By default this loads the fixed-width EDFCL file of the example folder. The zip test passes
    ''' an archive path here instead, so it reuses the same schema and package.
    ''' </summary>
    Private Shared Function Loaded(Optional ByVal file As String = "004_part/example/EDFCL.txt") As Host
        Return Repo.Loaded("004_part/src/GeotrackerEDF.xsd", "004_part/example/package.xml", file)
    End Function

    ''' <summary>
    ''' These are the four errors the example data raises, in the order host.Errors lists them.
    ''' Assert.Equal compares sequences in order, so the folder and both zips must report them in
    ''' exactly this sequence.
    ''' </summary>
    Private Shared ReadOnly Expected As String() = {
        "EDFSAMP row 2 LOGDATE EDF02: Check EDF02 failed.",
        "EDFTEST row 1 EXTDATE ERR06: LOGDATE must be earlier than or equal to EXTDATE.",
        "EDFTEST row 1 REP_DATE ERR08: LOGDATE must be earlier than or equal to REP_DATE.",
        "EDFTEST row 3 (row) EDF01: If SAMPID is null, a matching record based on MATRIX, LABCODE, and ANMCODE must exist in EDFCL."}

    <Fact>
    Public Sub OpensEveryFileOfTheFolderAndValidates()
        Dim host As Host = Loaded()
        ' Row counts are paired with the table names by position. GEO_WELL and GEO_XY are counted
        ' here but not in the zip test, because the archive built there packs only the five EDF
        ' sections.
        Assert.Equal({2, 2, 3, 3, 2, 2, 2}, {"EDFCL", "EDFSAMP", "EDFTEST", "EDFRES", "EDFQC", "GEO_WELL", "GEO_XY"}.Select(Function(t) host.Efd.Tables(t).Rows.Count))
        ' Rows(1) is the second EDFCL row, so this reads a value parsed out of the fixed-width
        ' file.
        Assert.Equal("SW8260P", host.Efd.Tables("EDFCL").Rows(1)("CLCODE"))
        Assert.Equal(Expected, host.Errors)
    End Sub

    <Fact>
    Public Sub OpensAZipThroughSharpZipLib()
        Dim folderZip As String = IO.Path.Combine(IO.Path.GetTempPath, "folder_EDFCL.zip")
        ' ZipArchiveMode.Create opens the file with CreateNew and throws if it already exists, so
        ' any archive left by an earlier run is removed first. File.Delete does nothing when the
        ' file is absent.
        IO.File.Delete(folderZip)
        Using zip As IO.Compression.ZipArchive = IO.Compression.ZipFile.Open(folderZip, IO.Compression.ZipArchiveMode.Create)
            For Each table As String In {"EDFCL", "EDFSAMP", "EDFTEST", "EDFRES", "EDFQC"}
                ' Entries are stored under a site/ folder, so the loader has to find sections at a
                ' nested path inside the archive.
                IO.Compression.ZipFileExtensions.CreateEntryFromFile(zip, Repo.Path("004_part/example/" & table & ".txt"), "site/" & table & ".txt")
            Next
        End Using
        ' The same assertions run on the shipped archive and on the one just built. Both layouts
        ' therefore have to produce the folder's counts and errors.
        For Each file As String In {"004_part/example/zip/site_EDFCL.zip", folderZip}
            Dim host As Host = Loaded(file)
            Assert.Equal({2, 2, 3, 3, 2}, {"EDFCL", "EDFSAMP", "EDFTEST", "EDFRES", "EDFQC"}.Select(Function(t) host.Efd.Tables(t).Rows.Count))
            Assert.Equal(Expected, host.Errors)
        Next
    End Sub

    <Fact>
    Public Sub RequiresTheLogFieldsOfAFieldSample()
        Dim host As Host = Loaded()
        ' Clearing LOGCODE and SAMPID on this row raises ERR04, which is reported on LOGCODE.
        host.Edit("EDFTEST", 1, "LOGCODE", "")
        host.Edit("EDFTEST", 1, "SAMPID", "")
        Assert.Contains("EDFTEST row 1 LOGCODE ERR04: If QCCODE='CS' then LOGCODE, LOGDATE, LOGTIME and SAMPID are required.", host.Errors)
        ' Setting QCCODE to NC makes the handler recheck all four log fields. That clears ERR04
        ' even though the fields stay empty.
        host.Edit("EDFTEST", 1, "QCCODE", "NC")
        Assert.Equal({"LOGCODE", "LOGDATE", "LOGTIME", "SAMPID"}, host.Rechecked)
        Assert.DoesNotContain(host.Errors, Function(e) e.Contains("ERR04"))
    End Sub

    <Fact>
    Public Sub LogDateEditRechecksTheLaterDates()
        Dim host As Host = Loaded()
        ' A compact LOGDATE triggers a recheck of the four dates that must not precede it. With
        ' 20120104 none of them fails, so the row 1 ERR06 and ERR08 from the load are gone.
        host.Edit("EDFTEST", 1, "LOGDATE", "20120104")
        Assert.Equal({"ANADATE", "EXTDATE", "RECDATE", "REP_DATE"}, host.Rechecked)
        Assert.DoesNotContain(host.Errors, Function(e) e.StartsWith("EDFTEST row 1"))
        ' The dashed form of the same date is rejected by EDF02 on LOGDATE, and that becomes the
        ' only row 1 error.
        host.Edit("EDFTEST", 1, "LOGDATE", "2012-01-04")
        Assert.Equal({"EDFTEST row 1 LOGDATE EDF02: Check EDF02 failed."}, host.Errors.Where(Function(e) e.StartsWith("EDFTEST row 1")))
    End Sub

    <Fact>
    Public Sub MapsSampleCodesAndIds()
        Dim host As Host = Loaded()
        ' Each line has the form "Method => value", with one line per EDFSAMP row. The second code
        ' carries its date text with dashes as it stands in the data.
        Assert.Equal({"CreateFieldSysSampleCode => MW1201201101430", "CreateFieldSysSampleCode => MW22012-01-100900"}, host.Map("EDFSAMP", "CreateFieldSysSampleCode"))
        Assert.Equal({"20120109WGCSSW8260L-1SW8260A", "20120112WGLB1SW8260LB-1SW8260A", "20120112WGMS1SW8260MS-1"}, host.Map("EDFTEST", "CreateLabSysSampleCode").Select(Function(l) l.Split(" "c).Last))
        ' The first test row resolves to the field sample code from the first EDFSAMP row. The
        ' other two keep their lab codes, which match the CreateLabSysSampleCode values above.
        Assert.Equal({"MW1201201101430", "20120112WGLB1SW8260LB-1SW8260A", "20120112WGMS1SW8260MS-1"}, host.Map("EDFTEST", "CreateSysSampleCode").Select(Function(l) l.Split(" "c).Last))
        ' The first field sample finds id 81, while the second gets -1.
        Assert.Equal({"GetFieldSampleID => 81", "GetFieldSampleID => -1"}, host.Map("EDFSAMP", "GetFieldSampleID", "dt_sample"))
        Assert.Equal("GetSampleId => 81", host.Map("EDFTEST", "GetSampleId", "dt_test").First.Split(" "c).Take(3).Aggregate(Function(a, b) a & " " & b))
        Dim samples As DataTable = host.Efd.package.Tables("dt_sample")
        ' After mapping, dt_sample holds the three system codes in row order.
        Assert.Equal({"MW1201201101430", "20120112WGLB1SW8260LB-1SW8260A", "20120112WGMS1SW8260MS-1"}, samples.Rows.Cast(Of DataRow).Select(Function(r) r("sys_sample_code").ToString))
        Assert.Equal({"", "LB1", "MS1"}, samples.Rows.Cast(Of DataRow).Select(Function(r) r("sample_type_code").ToString))
        ' The third sample's parent is the field sample code from the first row.
        Assert.Equal("MW1201201101430", samples.Rows(2)("parent_sample_code"))
        ' The cell is changed after the earlier mapping. The new suffix in the code below, MS-1
        ' becoming MS-9, shows that GetTestSysSampleCode reads the current row value.
        host.Efd.Tables("EDFTEST").Rows(2)("LABSAMPID") = "MS-9"
        Assert.StartsWith("GetTestSysSampleCode => 20120112WGMS1SW8260MS-9 ", host.Map("EDFTEST", "GetTestSysSampleCode", "dt_test").Last)
    End Sub

    <Fact>
    Public Sub CarriesTestIdsToResults()
        Dim host As Host = Loaded()
        ' Only the first test row matches an existing test, id 91. The other two return -1.
        Assert.Equal({"91", "-1", "-1"}, host.Map("EDFTEST", "FindTestID", "dt_test").Select(Function(l) l.Split(" "c)(2)))
        ' New surrogate keys count up from 100, one per test row.
        Assert.Equal({"100", "101", "102"}, host.Map("EDFTEST", "CreateTestSurrogateKey", "dt_test.test_id").Select(Function(l) l.Split(" "c)(2)))
        ' Mapped into dt_test_batch_assign, every row reports 102.
        Assert.Equal({"102", "102", "102"}, host.Map("EDFTEST", "CreateTestSurrogateKey", "dt_test_batch_assign").Select(Function(l) l.Split(" "c)(2)))
        host.Efd.Tables("EDFRES").Rows(0)("PVCCODE") = DBNull.Value
        ' With PVCCODE cleared on the first result, the results still receive keys 100 to 102 in
        ' row order.
        Assert.Equal({"100", "101", "102"}, host.Map("EDFRES", "GetTestSurrogateKey", "dt_result.test_id").Select(Function(l) l.Split(" "c)(2)))
        ' Filtering on test_id >= 100 keeps only the rows added by mapping.
        Dim tests As DataRow() = host.Efd.package.Tables("dt_test").Select("test_id >= 100")
        Assert.Equal({"NA", "1C", "2C"}, tests.Select(Function(r) r("column_number").ToString))
        Assert.Equal({"1", "1", "2"}, tests.Select(Function(r) r("dilution_factor").ToString))
        host.Efd.Tables("EDFTEST").Rows(0)("BASIS") = DBNull.Value
        ' With BASIS cleared on the test row and fraction set to N on the first dt_test row, the
        ' lookup still returns 91.
        host.Efd.package.Tables("dt_test").Rows(0)("fraction") = "N"
        Assert.Equal("91", host.Map("EDFTEST", "FindTestID", "dt_test")(0).Split(" "c)(2))
    End Sub

    <Fact>
    Public Sub MapsQcResultsAndControlLimits()
        Dim host As Host = Loaded()
        ' This call matters for what it writes into dt_result and dt_result_qc. Its returned lines
        ' are discarded.
        host.Map("EDFRES", "GetResultAndLimits", "dt_result.result_value")
        Dim results As DataTable = host.Efd.package.Tables("dt_result")
        Assert.Equal({"1.2", "0", ""}, results.Rows.Cast(Of DataRow).Select(Function(r) r("result_numeric").ToString))
        Assert.Equal("Precision (upper) = 20", results.Rows(0)("custom_field_3"))
        Dim qc As DataTable = host.Efd.package.Tables("dt_result_qc")
        ' Each string joins the lower limit, upper limit, original concentration and measured
        ' spike with "|". Only the third row has a measured spike (9.5), and the next line shows
        ' 10 added.
        Assert.Equal({"70|130||", "70|130|0|", "|||9.5"}, qc.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r("qc_spike_lcl"), r("qc_spike_ucl"), r("qc_original_conc"), r("qc_spike_measured"))))
        Assert.Equal("10", qc.Rows(2)("qc_spike_added"))
    End Sub

    <Fact>
    Public Sub MapsCodesDatesAndWellValues()
        Dim host As Host = Loaded()
        Assert.Equal({"T", "N", "N"}, host.Map("EDFRES", "GetTotalOrDissolved").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"NA", "Dry", "Wet"}, host.Map("EDFRES", "GetBasis").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"Yes", "No", "No"}, host.Map("EDFRES", "GetReportableResult").Select(Function(l) l.Split(" "c).Last))
        Dim blank As DataRow = host.Efd.Tables("EDFRES").Rows(0)
        blank("BASIS") = DBNull.Value
        ' BASIS was cleared on the first result before this call.
        Assert.Equal({"Y", "N", "Y"}, host.Map("EDFRES", "GetDetectFlag").Select(Function(l) l.Split(" "c).Last))
        blank("PVCCODE") = DBNull.Value
        blank("PARVQ") = DBNull.Value
        Dim handler As GeotrackerEDFHandler = CType(host.Handler, GeotrackerEDFHandler)
        ' With BASIS, PVCCODE and PARVQ cleared, calling the handler directly shows the values it
        ' returns for a blank row: N, NA, No, TRG and N.
        Assert.Equal({"N", "NA", "No", "TRG", "N"}, {handler.GetTotalOrDissolved(blank), handler.GetBasis(blank), handler.GetReportableResult(blank), handler.GetResultType(blank), handler.GetDetectFlag(blank)})
        ' The expected text is in month/day/year order, so these assertions assume a culture that
        ' formats dates that way. The second sample has no date, so only its time lands on
        ' Date.MinValue's day.
        Assert.Equal({"GetSampleDate => 01/10/2012 14:30:00", "GetSampleDate => 01/01/0001 09:00:00"}, host.Map("EDFSAMP", "GetSampleDate"))
        ' The first line also reports chain_of_custody, which the mapping sets on dt_sample
        ' alongside the date.
        Assert.Equal({"GetRECDATE => 01/11/2012 00:00:00  [chain_of_custody=COC-1]", "GetRECDATE => 01/01/0001 00:00:00"}, host.Map("EDFSAMP", "GetRECDATE", "dt_sample"))
        Assert.Equal({"DepthUnit => FT", "DepthUnit => "}, host.Map("GEO_WELL", "DepthUnit"))
        Assert.Equal({"ScreenEndDepth => 30  [depth_unit=FT]", "ScreenEndDepth => "}, host.Map("GEO_WELL", "ScreenEndDepth", "dt_well"))
        ' The first expected code ends with today's date, built from Date.Now when the assertion
        ' runs.
        Assert.Equal({"GetSurveyorCode => ACME SURVEYI" & Date.Now.ToString("yyyyMMdd"), "GetSurveyorCode => ACME"}, host.Map("GEO_XY", "GetSurveyorCode"))
        Assert.Equal({"True", "False"}, host.Map("GEO_WELL", "MeasureDatum").Select(Function(l) l.Split(" "c).Last))
        ' Only the first test row reports a chain of custody number.
        Assert.Equal({"True", "False", "False"}, host.Map("EDFTEST", "HasCocNum").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"True", "False"}, host.Map("EDFSAMP", "HasCocId").Select(Function(l) l.Split(" "c).Last))
    End Sub
End Class

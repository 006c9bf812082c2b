' Drives the UK_EQEDD handler through Host on the example EDD under the en-GB culture, checking
' load-time validation, database lookups, coordinate edits, grid rechecks, mapping functions,
' LNAPL analyte records and pre-sampling output. Tests that need database rows open a TestDatabase
' first, which points the connection and facility environment variables at a fresh database until
' it is disposed, so hosts must be loaded inside its Using block. Parallel tests are switched off
' for the whole assembly, so the thread culture and environment variables are never shared between
' tests running at once.
Imports Xunit

''' <summary>013 UK_EQEDDHandler on the example EDD of 013, in the UK culture that its dates are written in.</summary>
Public Class Part013Tests
    Implements IDisposable

    ''' <summary>
    ''' This is captured during field initialisation, which runs before the constructor body, so
    ''' Dispose can restore the culture the runner had.
    ''' </summary>
    Private ReadOnly _Culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture

    Public Sub New()
        ' xUnit creates a new instance for each test and disposes it afterwards, so every test
        ' reads day-first dates: 10/01/2012 is 10 January.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Threading.Thread.CurrentThread.CurrentCulture = _Culture
    End Sub

    Private Shared Function Loaded() As Host
        Return Repo.Loaded("013_part/src/UK_EQEDD.xsd", "013_part/example/package.xml", "013_part/example")
    End Function

    <Fact>
    Public Sub ValidatesFieldSamplesLabDataAndReceiptsAsTheEddLoads()
        Dim host As Host = Loaded()
        ' Codes gives the cell and code of each error on one row, in the order the errors were
        ' raised; rows 1 and 4 load with no errors.
        Assert.Empty(Repo.Codes(host, "FieldSample", 1))
        Assert.Equal({"end_depth ERR11", "chain_of_custody_identifier ERR66"}, Repo.Codes(host, "FieldSample", 2))
        Assert.Equal({"sys_loc_code ERR66", "parent_sample_code ERR10", "sent_to_lab_date ERR66"}, Repo.Codes(host, "FieldSample", 3))
        Assert.Empty(Repo.Codes(host, "FieldSample", 4))
        Assert.Empty(Repo.Codes(host, "LabData", 1))
        Assert.Empty(Repo.Codes(host, "LabData", 2))
        ' Rows(1) is grid row 2; after loading, its detection limit holds the number 1.0.
        Assert.Equal(1.0, host.Efd.Tables("LabData").Rows(1)("reporting_detection_limit"))
        Assert.Equal({"sys_sample_code ERR65", "result_value ERR07", "reporting_detection_limit ERR01"}, Repo.Codes(host, "LabData", 3))
        Assert.Equal({"sys_sample_code ERR65"}, Repo.Codes(host, "LabReceipt", 2))
        Assert.Contains("LabData row 3 result_value ERR07: Result_value must be numeric unless cas_rn='ASB' and detect_flag='N'. (7)", host.Errors)
    End Sub

    <Fact>
    Public Sub SampleCodesInTheDatabasePass()
        Using db As New TestDatabase("F13")
            ' Once DB-9 is in the database, LabData row 3 loses its unknown-sample error and row 4
            ' keeps it, so the sample-code check also consults the database.
            db.Insert("dt_sample", "facility_id", 1, "sample_id", 901, "sys_sample_code", "DB-9")
            Dim host As Host = Loaded()
            Assert.Equal({"result_value ERR07", "reporting_detection_limit ERR01"}, Repo.Codes(host, "LabData", 3))
            Assert.Equal({"sys_sample_code ERR65"}, Repo.Codes(host, "LabData", 4))
            ' Splitting "name => value" on spaces leaves the value at index 2; the third row takes
            ' the database's sample id 901.
            Assert.Equal("901", host.Map("LabData", "GetDbSampleId", "dt_result")(2).Split(" "c)(2))
            ' Both lookups give the package ids on rows 1, 2 and 4; they differ only on row 3,
            ' where the combined lookup gives 901 and the package-only lookup gives 902.
            Assert.Equal({"501", "501", "901", "502"}, host.Map("LabData", "GetPkgOrDbSampleId", "dt_result").Select(Function(l) l.Split(" "c)(2)))
            Assert.Equal({"501", "501", "902", "502"}, host.Map("LabData", "GetPkgSampleId", "dt_result").Select(Function(l) l.Split(" "c)(2)))
        End Using
    End Sub

    <Fact>
    Public Sub CoordinateConversionStopsAtTheLicence()
        Dim host As Host = Loaded()
        ' Neither conversion direction fills the other coordinate pair: an easting leaves latitude
        ' empty, and a latitude leaves x_coord empty but is kept. A later northing empties both
        ' latitude and longitude.
        host.Edit("Location", 1, "x_coord", "530100")
        host.Edit("Location", 2, "latitude", "51.6")
        Dim rows As DataRowCollection = host.Efd.Tables("Location").Rows
        Assert.True(rows(0).IsNull("latitude"))
        Assert.True(rows(1).IsNull("x_coord"))
        Assert.Equal(51.6, rows(1)("latitude"))
        host.Edit("Location", 2, "y_coord", "180000")
        Assert.True(rows(1).IsNull("latitude") AndAlso rows(1).IsNull("longitude"))
    End Sub

    <Fact>
    Public Sub GridPicksAndEditsRecheckTheirCells()
        Dim host As Host = Loaded()
        host.Pick("Lithology", 1, "material", "SA")
        Assert.Equal("Sand", host.Efd.Tables("Lithology").Rows(0)("material_description"))
        ' Rechecked lists the cells the last edit re-validated; the new sample type clears ERR10
        ' on parent_sample_code, while the ERR66 errors stay.
        host.Edit("FieldSample", 3, "sample_type_code", "N")
        Assert.Equal({"sys_loc_code", "parent_sample_code"}, host.Rechecked)
        Assert.Equal({"sys_loc_code ERR66", "sent_to_lab_date ERR66"}, Repo.Codes(host, "FieldSample", 3))
        ' Setting cas_rn to ASB rechecks the result and detection-limit cells, and both their
        ' errors clear, leaving only the unknown sample code.
        host.Edit("LabData", 3, "cas_rn", "ASB")
        Assert.Equal({"reporting_detection_limit", "result_value"}, host.Rechecked)
        Assert.Equal({"sys_sample_code ERR65"}, Repo.Codes(host, "LabData", 3))
    End Sub

    <Fact>
    Public Sub MapsTestsAndResults()
        Dim host As Host = Loaded()
        ' Rows 1 and 2 find test 601, row 3's lookup throws, and row 4 finds no test and gets -1.
        Assert.Equal({"601", "601", "threw", "-1"}, host.Map("LabData", "GetTestID", "dt_result").Select(Function(l) l.Split(" "c)(2)))
        ' Only the first three rows are compared; the second row has an empty result, and the
        ' "<0.1" row sets no result_numeric.
        Assert.Equal({"GetResultValue => 1.5  [facility_id=1 ebatch=7 result_numeric=1.5]", "GetResultValue =>   [facility_id=1 ebatch=7]", "GetResultValue => <0.1  [facility_id=1 ebatch=7]"}, host.Map("LabData", "GetResultValue", "dt_result").Take(3))
        Assert.Equal({"1.5", "Nothing", "Nothing", "2"}, host.Map("LabData", "IsResultNumeric").Select(Function(l) l.Split(" "c).Last))
        ' A row with no analysis date still finds test 601, and a FieldResult row holding only a
        ' sample code gets -1; Substring keeps just the fixed prefix of that line.
        host.Efd.Tables("LabData").Rows(0)("analysis_date") = DBNull.Value
        host.Efd.Tables("FieldResult").Rows.Add().Item("sys_sample_code") = "BH1-1"
        Assert.Equal("601", host.Map("LabData", "GetTestID", "dt_result")(0).Split(" "c)(2))
        Assert.Equal("GetTestID => -1", host.Map("FieldResult", "GetTestID", "dt_result")(0).Substring(0, 15))
    End Sub

    <Fact>
    Public Sub MapsConditionsAndDates()
        Dim host As Host = Loaded()
        Assert.Equal({"False", "False", "False", "True"}, host.Map("FieldSample", "PopulateChainOfCustody").Select(Function(l) l.Split(" "c).Last))
        ' The chain-of-custody text uses a two-digit year, unlike the four-digit dates that
        ' follow.
        Assert.Equal("GetChainOfCustody => 11/01/12 COC-8", host.Map("FieldSample", "GetChainOfCustody").Last)
        Assert.Equal({"False", "True", "False", "True"}, host.Map("FieldSample", "PopulateFieldSample").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal("GetSampleDate => 10/01/2012 14:30:00", host.Map("FieldSample", "GetSampleDate")(1))
        Assert.Equal("GetSurveyDate => 05/01/2012 10:15:00", host.Map("Location", "GetSurveyDate").First)
        Assert.Equal({"GetMeasurementDate => 10/01/2012 12:00:00"}, host.Map("Well", "GetMeasurementDate"))
        Assert.Equal("GetLeachateDate => 12/01/2012 08:00:00", host.Map("LabData", "GetLeachateDate").First)
        Assert.Equal({"False", "True"}, host.Map("Lithology", "PopulateStaticProp").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"True", "False"}, host.Map("Location", "Populate_dt_coordinate_WGS84").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"True", "False"}, host.Map("Location", "Populate_dt_measure_datum").Select(Function(l) l.Split(" "c).Last))
        ' VB date literals are month-first whatever the culture, so this is 5 January; setting the
        ' date turns the second location's datum record on.
        host.Efd.Tables("Location").Rows(1)("datum_start_date") = #1/5/2012#
        Assert.Equal({"True", "True"}, host.Map("Location", "Populate_dt_measure_datum").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"False"}, host.Map("Well", "Populate_dt_measure_datum").Select(Function(l) l.Split(" "c).Last))
        host.Efd.Tables("Well").Rows(0)("start_date") = #1/5/2012#
        Assert.Equal({"True"}, host.Map("Well", "Populate_dt_measure_datum").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"False", "True"}, host.Map("Lithology", "Populate_dt_static_props").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"True", "False"}, host.Map("Lithology", "Populate_dt_atterberg").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"True", "False"}, host.Map("Location", "IsDrilling_SubcontractorPopulated").Select(Function(l) l.Split(" "c).Last))
        ' With rt_coord_type as the target, the coordinate-type record also carries status_flag R.
        Assert.Equal("CreateRtCoordType => LAT LONG  [status_flag=R]", host.Map("Location", "CreateRtCoordType", "rt_coord_type").First)
        Assert.Equal({"dt_equipment_size => Steel cover  [EQUIP_SIZE=50mm]"}, host.Map("Well", "dt_equipment_size", "dt_equipment"))
    End Sub

    <Fact>
    Public Sub AddsLnaplAnalytes()
        Dim host As Host = Loaded()
        ' Giving LabData row 2 an LNAPL analyte makes CreateParentRecordLnapl append it to the
        ' package's rt_analyte after the existing row, flagged R.
        host.Efd.Tables("LabData").Rows(1)("lnapl_cas_rn") = "8006-61-9"
        host.Map("LabData", "CreateParentRecordLnapl")
        Assert.Equal({"71-43-2", "8006-61-9"}, host.Efd.package.Tables("rt_analyte").Rows.Cast(Of DataRow).Select(Function(r) r("cas_rn").ToString))
        Assert.Equal("R", host.Efd.package.Tables("rt_analyte").Rows(1)("status_flag"))
        host.Efd.Tables("LabData").Rows(2)("lnapl_cas_rn") = "71-43-2"
        ' The first 40 characters are exactly the function name, the arrow and the CAS number; the
        ' detail rows then hold both analytes, with detail_type R on the first.
        Assert.Equal("Populate_lnapl_analyte_detail => 71-43-2", host.Map("LabData", "Populate_lnapl_analyte_detail", "dt_result").First.Substring(0, 40))
        Assert.Equal("R", host.Efd.package.Tables("rt_analyte_detail").Rows(0)("detail_type"))
        Assert.Equal({"71-43-2", "8006-61-9"}, host.Efd.package.Tables("rt_analyte_detail").Rows.Cast(Of DataRow).Where(Function(r) Not r.IsNull(0)).Select(Function(r) r(0).ToString))
    End Sub

    <Fact>
    Public Sub FillsThePreSamplingEddFromPlannedSamples()
        Using db As New TestDatabase("F13")
            ' Inserts a planned sample with one planned test whose contract method and analyte
            ' group resolve to one analyte, plus the task, location and lithology it needs, all
            ' under facility 1.
            db.Insert("dt_planned_sample", "facility_id", 1, "sample_id", 1, "sys_sample_code", "PS-1", "sample_name", "S1", "matrix_code", "SO", "sample_type_code", "N", "sample_source", "Field", "sample_date", #1/10/2012#, "sys_loc_code", "BH1", "sampler", "JS", "sampling_company_code", "ACME", "task_code", "T1")
            db.Insert("dt_planned_test", "facility_id", 1, "sample_id", 1, "contract_method_id", 10, "mth_anl_group_code", "METALS")
            db.Insert("dt_sample_plan_contract_method", "contract_method_id", 10, "analytic_method", "ICP", "preservative", "HNO3", "contractor_code", "LAB1")
            db.Insert("rt_mth_anl_group_member", "method_analyte_group_code", "METALS", "cas_rn", "7440-43-9")
            db.Insert("rt_analyte", "cas_rn", "7440-43-9", "chemical_name", "Cadmium")
            db.Insert("dt_task", "facility_id", 1, "task_code", "T1", "task_desc", "Quarterly")
            db.Insert("dt_location", "facility_id", 1, "sys_loc_code", "BH1")
            db.Insert("dt_lithology", "facility_id", 1, "sys_loc_code", "BH1", "start_depth", 0, "end_depth", 2, "material", "CL")
            ' Adds a second facility with the same location code and another lithology; because
            ' output must come only from F13, BH1 appears once and the 5-6 lithology is absent.
            db.Insert("dt_facility", "facility_id", 2, "facility_code", "F99", "facility_name", "Another facility")
            db.Insert("dt_location", "facility_id", 2, "sys_loc_code", "BH1")
            db.Insert("dt_lithology", "facility_id", 2, "sys_loc_code", "BH1", "start_depth", 5, "end_depth", 6, "material", "SA")
            ' PreSample builds the field EDD lines for task T1 from the database; the first line
            ' is a name made from the task, the kind, the facility code and the format.
            Dim field As List(Of String) = Repo.Loaded("013_part/src/UK_EQEDD.xsd", "").PreSample("T1", "field")
            Assert.Equal("T1_field.F13.UK_EQEDD", field(0))
            Assert.Contains(field, Function(l) l.StartsWith("FieldSample: PS-1,S1,SO,N,,Field,BH1,"))
            Assert.Contains(field, Function(l) l.StartsWith("FieldResult: 1,T1,BH1,PS-1,") AndAlso l.EndsWith(",SO,7440-43-9,Cadmium,ACME,"))
            Assert.Contains("Task: 1,T1,Quarterly", field)
            Assert.Single(field, Function(l) l.StartsWith("Location: BH1,"))
            Assert.Single(field, Function(l) l.StartsWith("Well: BH1"))
            Assert.Single(field, Function(l) l.StartsWith("Lithology: BH1,0,2,CL,"))
            Assert.DoesNotContain(field, Function(l) l.StartsWith("Lithology: BH1,5,"))
            Assert.Contains("Facility: F13,Test facility F13,", field)
            Dim lab As List(Of String) = Repo.Loaded("013_part/src/UK_EQEDD.xsd", "").PreSample("T1", "lab")
            Assert.Equal("T1_lab.F13.UK_EQEDD", lab(0))
            ' The lab EDD's test line joins the sample with its contract method's analytic method,
            ' preservative and contractor, and with the group's analyte and its name.
            Assert.Contains(lab, Function(l) l.StartsWith("TestResults: PS-1,ICP,") AndAlso l.EndsWith(",SO,LB,HNO3,7440-43-9,Cadmium,LAB1"))
        End Using
    End Sub
End Class

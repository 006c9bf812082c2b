' Loads the MIMEVEX example for each test and checks the rule errors raised, how edits and a
' reload clear them, and what several mapping methods return. Field rows are read by column name
' and lab rows by ordinal. Some lab row errors depend on field sample types. ERR9 on field row 3
' is cleared either by a cell edit or by reloading a rewritten field file.
Imports Xunit

''' <summary>005 MIMEVEXHandler: field rows by name, lab rows by ordinal, on the example EDD of 005.</summary>
Public Class Part005Tests
    ''' <summary>
    ''' This is the lab section's table name, which also prefixes its error strings.
    ''' </summary>
    Private Const Lab As String = "WELVIMEX-EDD_v1"

    Private Shared Function Loaded() As Host
        Return Repo.Loaded("005_part/src/MIMEVEX.xsd", "005_part/example/package.xml", "005_part/example")
    End Function

    <Fact>
    Public Sub ValidatesFieldAndLabRowsAsTheEddLoads()
        Dim errors As List(Of String) = Loaded.Errors
        ' The exact count catches extra errors that the individual Contains checks below would
        ' miss.
        Assert.Equal(17, errors.Count)
        Assert.Contains("WELVIMEX-Field_EDD_v1 row 1 sys_loc_code ERR01: Sys_loc_code is required where sample_source=FIELD and sample_type_code=N. (1)", errors)
        Assert.Contains("WELVIMEX-Field_EDD_v1 row 2 parent_sample_code ERR02: Parent_sample_code is required where sample_type_code= MS, SD. (2)", errors)
        Assert.Contains("WELVIMEX-Field_EDD_v1 row 3 end_depth ERR03: If start_depth is not null, end_depth must also not be null. (3)", errors)
        Assert.Contains("WELVIMEX-Field_EDD_v1 row 3 depth_unit ERR04: Start_depth is not null and so depth_unit cannot be null (4)", errors)
        Assert.Contains("WELVIMEX-Field_EDD_v1 row 3 qc_sys_sample_code ERR9: qc_sys_sample_code is required where sample type code=TB,N and validated_yn = N(9)", errors)
        Assert.Contains(Lab & " row 1 result_value ERR05: Result_value is required where detect_yn='Y' and result_type =TRG(5)", errors)
        Assert.Contains(Lab & " row 1 reporting_detection_limit ERR07: This Field cannot be null when result_type_code=TRG (7))", errors)
        ' ERR06 is raised once per missing QC cell. The fourth space-separated token of each
        ' message is the column name.
        Assert.Equal({"qc_original_conc", "qc_spike_added", "qc_spike_lcl", "qc_spike_ucl"}, errors.Where(Function(e) e.Contains("ERR06")).Select(Function(e) e.Split(" "c)(3)))
        Assert.Contains(Lab & " row 3 qc_spike_measured ERR10: If result_type_code = SUR then qc_spike_added, qc_spike_measured, qc_spike_recovery must be populated.", errors)
        ' Lab row 4 must carry five ERR08 errors.
        Assert.Equal(5, errors.Where(Function(e) e.StartsWith(Lab & " row 4") AndAlso e.Contains("ERR08")).Count)
    End Sub

    <Fact>
    Public Sub QcSampleCodeClearsTheTripBlankError()
        Dim host As Host = Loaded()
        ' Giving the trip blank a QC sample code satisfies ERR9.
        host.Edit("WELVIMEX-Field_EDD_v1", 3, "qc_sys_sample_code", "QC-3")
        Assert.DoesNotContain(host.Errors, Function(e) e.Contains("ERR9"))
    End Sub

    <Fact>
    Public Sub ReloadingTheFieldTableForgetsTheTripBlank()
        Dim host As Host = Loaded()
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "WELVIMEX-Field_EDD_v1.txt")
        ' This writes a copy of the field file in which S3,TB becomes S3,N, changing that row's
        ' sample type to N. It then reloads both sections from disk, and the ERR9 from the first
        ' load must not remain.
        IO.File.WriteAllText(file, IO.File.ReadAllText(Repo.Path("005_part/example/WELVIMEX-Field_EDD_v1.txt")).Replace("S3,TB", "S3,N"))
        host.Load(file, Repo.Path("005_part/example/WELVIMEX-EDD_v1.txt"))
        Assert.DoesNotContain(host.Errors, Function(e) e.Contains("ERR9"))
    End Sub

    <Fact>
    Public Sub FixOnTheSameRowClearsItsError()
        Dim host As Host = Loaded()
        ' An edit to another cell on the same row comes first, then result_value is filled. ERR05
        ' must still clear.
        host.Edit(Lab, 1, "cas_rn", "108-88-3")
        host.Edit(Lab, 1, "result_value", "7")
        Assert.DoesNotContain(host.Errors, Function(e) e.Contains("ERR05"))
    End Sub

    <Fact>
    Public Sub ResultTypeEditRechecksTheQcCells()
        Dim host As Host = Loaded()
        ' Row 2 as TRG no longer needs the QC cells, so its ERR06 errors disappear.
        host.Edit(Lab, 2, "result_type_code", "TRG")
        Assert.DoesNotContain(host.Errors, Function(e) e.StartsWith(Lab & " row 2") AndAlso e.Contains("ERR06"))
        host.Edit(Lab, 4, "qc_dup_original_conc", "")
        ' The field sample type changes between two identical lab edits. The second lab edit makes
        ' its check rerun against sample type N.
        host.Edit("WELVIMEX-Field_EDD_v1", 4, "sample_type_code", "N")
        host.Edit(Lab, 4, "qc_dup_original_conc", "")
        Assert.DoesNotContain(host.Errors, Function(e) e.StartsWith(Lab & " row 4 qc_dup_original_conc"))
        ' Clearing start_depth removes the conditions behind both the end_depth and the depth_unit
        ' errors.
        host.Edit("WELVIMEX-Field_EDD_v1", 3, "start_depth", "")
        Assert.DoesNotContain(host.Errors, Function(e) e.Contains("ERR03") OrElse e.Contains("ERR04"))
    End Sub

    <Fact>
    Public Sub MapsSampleKindsAndTestKeys()
        Dim host As Host = Loaded()
        ' Only the fourth field row counts as a QC sample and as a lab sample.
        Assert.Equal({False, False, False, True}, host.Map("WELVIMEX-Field_EDD_v1", "IsValidQCSampleCode").Select(Function(l) l.EndsWith("True")))
        Assert.Equal({False, False, False, True}, host.Map("WELVIMEX-Field_EDD_v1", "IsLabSample").Select(Function(l) l.EndsWith("True")))
        ' Setting a QC sample code on field row 1 makes it the only field sample.
        host.Efd.Tables("WELVIMEX-Field_EDD_v1").Rows(0)("qc_sys_sample_code") = "QC-1"
        Assert.Equal({True, False, False, False}, host.Map("WELVIMEX-Field_EDD_v1", "IsFieldSample").Select(Function(l) l.EndsWith("True")))
        Assert.Equal({"5", "6", "7", "8"}, host.Map(Lab, "CreateTestSurrogateKey", "dt_test").Select(Function(l) l.Split(" "c).Last))
        ' A later run into dt_result gives 8 for the first row, the last key issued by the dt_test
        ' run above.
        Assert.Equal("CreateTestSurrogateKey => 8", host.Map(Lab, "CreateTestSurrogateKey", "dt_result").First)
    End Sub
End Class

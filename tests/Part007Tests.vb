' Checks the ZALNERIO handler on the lab example and its field variant through load-time
' validation codes, error statuses, a message box shown during load, grid edits, mappings and date
' helpers. Loaded always uses the same schema and package and, when given no paths, loads the
' example folder. Some tests reload through host.Load so that a changed error status or file
' content is applied during validation.
Imports Xunit

''' <summary>007 ZALNERIOHandler on the example EDD of 007 (lab samples) and its field variant.</summary>
Public Class Part007Tests
    Private Const Result As String = "ZALNERIOLabRES"
    Private Const Test As String = "ZALNERIOLabTST"

    Private Shared Function Loaded(ByVal ParamArray files As String()) As Host
        ' With no arguments, the whole example folder is loaded.
        Return Repo.Loaded("007_part/src/ZALNERIO.xsd", "007_part/example/package.xml", If(files.Length > 0, files, {"007_part/example"}))
    End Function

    <Fact>
    Public Sub ValidatesLabSamplesResultsAndTestsAsTheEddLoads()
        Dim host As Host = Loaded()
        Assert.Equal({"sample_delivery_group QC_VXX_DataRequired"}, Repo.Codes(host, "ZALNERIOLabSMP", 1))
        Assert.Equal({"parent_sample_code QC_V10_ParentSampleCodeRequired", "sample_date QC_V11_SampleDateRequired", "(row) QA_V20_ResultReqd"}, Repo.Codes(host, "ZALNERIOLabSMP", 2))
        Assert.Equal({"analysis_date QA_V09_CollectDtGte", "detect_flag QC_V06_SampleResultType", "detection_limit_unit QC_V17_DetectLimitUnitRequired"}, Repo.Codes(host, Result, 1))
        Assert.Equal({"qc_spike_lcl QL_V21_SpikeVerify", "qc_spike_ucl QL_V21_SpikeVerify", "detect_flag QC_V05_ReportDetecLimitValueRequired"}, Repo.Codes(host, Result, 2))
        Assert.Equal({"prep_date QA_V09_CollectDtGte", "lab_sample_id QC_V15_LabSampleIdRequired", "percent_moisture QC_V01_PercentMoisRequired", "subsample_amount QV_V08_SubsampleAmountExists"}, Repo.Codes(host, Test, 1))
        Assert.Equal({"subsample_amount_unit QV_V08_SubsampleAmountExists"}, Repo.Codes(host, Test, 2))
        Assert.Contains("ZALNERIOLabSMP row 2 parent_sample_code QC_V10_ParentSampleCodeRequired: Parent_sample_code is required where sample_type_code= FD,SD (10)", host.Errors)
    End Sub

    <Fact>
    Public Sub ErrSetterDisablesTheDataValidationCodes()
        Dim host As Host = Loaded()
        ' Three codes are not reported after a normal load.
        Assert.DoesNotContain(host.Errors, Function(e) e.Contains("QA_V22") OrElse e.Contains("QA_V23") OrElse e.Contains("QL_V24"))
        For Each code As EarthSoft.EDP.EddErrors In {EarthSoft.EDP.EddErrors.QA_V22_AnalysisDtGte, EarthSoft.EDP.EddErrors.QA_V23_SdgFormat, EarthSoft.EDP.EddErrors.QL_V24_DupResultLcl}
            ' Each code is enabled through the handler's error setter. The folder is then reloaded
            ' so validation runs again with them on.
            host.Handler.Err.SetStatus(code, EarthSoft.EDP.EddError.ErrorStatus.Enabled)
        Next
        host.Load(Repo.Path("007_part/example"))
        Assert.Contains(host.Errors, Function(e) e.StartsWith(Test & " row 1 prep_date QA_V22"))
        Assert.Contains(host.Errors, Function(e) e.StartsWith("ZALNERIOLabBCH row 1 test_batch_id QA_V23"))
        ' Each enabled code now appears on its expected table, row and column.
        Assert.Contains(host.Errors, Function(e) e.StartsWith(Result & " row 3 qc_dup_spike_added QL_V24"))
    End Sub

    <Fact>
    Public Sub ValidatesFieldSamples()
        Dim host As Host = Loaded("007_part/example/field")
        Assert.Equal({"sample_delivery_group QC_VXX_DataRequired", "start_depth QC_V12_StartDepthRequired"}, Repo.Codes(host, "AECOMFSample", 1))
        Assert.Equal({"parent_sample_code QC_V10_ParentSampleCodeRequired", "sample_date QC_V11_SampleDateRequired", "end_depth QC_V13_EndDepthGtStartDepth"}, Repo.Codes(host, "AECOMFSample", 2))
    End Sub

    <Fact>
    Public Sub BothSampleSectionsShowTheMessageBox()
        Dim shown As New List(Of String)
        ' A Windows Forms timer ticks only while messages are pumped, and a modal dialog pumps
        ' them. Each tick therefore records the title of every open form and closes it, so the
        ' load can continue.
        Using timer As New Windows.Forms.Timer With {.Interval = 200}
            AddHandler timer.Tick, Sub()
                                       For Each form As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToArray
                                           shown.Add(form.Text)
                                           form.Close()
                                       Next
                                   End Sub
            timer.Start()
            ' This loads both the lab and the field sections together.
            Loaded("007_part/example", "007_part/example/field")
        End Using
        ' Exactly one dialog titled Invalid EDD appears.
        Assert.Equal({"Invalid EDD"}, shown)
    End Sub

    <Fact>
    Public Sub GridEditsOnTheTestBandRecheckItsCells()
        Dim host As Host = Loaded()
        ' Changing the test row's sample type triggers a recheck of four dependent columns.
        host.Edit(Test, 1, "sample_type_code", "LQ")
        Assert.Equal({"sample_date", "parent_sample_code", "sample_delivery_group", "subsample_amount"}, host.Rechecked)
        host.Edit(Test, 2, "sample_matrix_code", "WG")
        Assert.Equal({"percent_moisture"}, host.Rechecked)
        ' Pick simulates choosing a CAS number, which fills the chemical name on that result row.
        host.Pick(Result, 2, "cas_rn", "108-88-3")
        Assert.Equal("Toluene", host.Efd.Tables(Result).Rows(1)("chemical_name"))
        host.Edit(Test, 1, "analysis_date", "2012-03-20")
        ' An analysis date edit on the test band rechecks prep_date.
        Assert.Equal({"prep_date"}, host.Rechecked)
        host.Edit(Result, 1, "analysis_date", "2012-03-20")
        ' The same edit on the result band rechecks nothing.
        Assert.Empty(host.Rechecked)
    End Sub

    <Fact>
    Public Sub MapsSamplesSdgAndOriginalResults()
        Dim host As Host = Loaded()
        Assert.Equal({"True", "True", "False", "False"}, host.Map("ZALNERIOLabSMP", "CreateFieldSample").Select(Function(l) l.Split(" "c).Last))
        ' The third result has no delivery group.
        Assert.Equal({"GetSDG => SDG7", "GetSDG => SDG7", "GetSDG => Nothing"}, host.Map(Result, "GetSDG", "dt_result"))
        ' Only the first result saves an original-result string.
        Assert.Equal({"SaveOrigResult => ;J;0.5;Y", "SaveOrigResult => ", "SaveOrigResult => "}, host.Map(Result, "SaveOrigResult"))
    End Sub

    <Fact>
    Public Sub JoinsPrepAndAnalysisDates()
        ' A separate handler instance, not the host's, reads the dates straight from the row.
        Dim handler As New ZALNERIOHandler
        Dim host As Host = Loaded()
        Dim row As DataRow = host.Efd.Tables(Test).Rows(0)
        ' In this row the prep date falls a day after the analysis date.
        Assert.Equal(#1/8/2012 10:00:00 AM#, handler.GetPrepDate(row))
        Assert.Equal(#1/7/2012 9:00:00 AM#, handler.GetAnalysisDate(row))
        row("prep_date") = DBNull.Value
        ' An empty prep_date yields Date.MinValue.
        Assert.Equal(Date.MinValue, handler.GetPrepDate(row))
    End Sub

    <Fact>
    Public Sub SetsUpTheOpenDialog()
        ' The expected string joins the dialog title and a False flag.
        Assert.Equal("Select ZALNERIO EDD File|False", Repo.DialogSetup(Loaded, "ZALNERIO"))
    End Sub
End Class

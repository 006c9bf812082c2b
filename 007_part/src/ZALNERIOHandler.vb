Imports System.Data
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.Windows.Forms
Imports EarthSoft.Common
Imports EarthSoft.EDP


''' <summary>
''' Validates the rows of five EDD tables as their columns change. Each table's ColumnChanged
''' handler sends the changed column to the rule routines below, and each routine adds or removes
''' one EddErrors value on one cell. Two pieces of state are shared across calls: the sampleRow
''' cache and the usesFSample flag. AddDataHandlers must run before any check, because it sets the
''' tables, relations, pkg and the ERR21 list.
''' </summary>
Public Class ZALNERIOHandler
    Inherits EarthSoft.EDP.EddCustomHandler

#Region "Variables"
    ''' <summary>
    ''' Holds the last dialog passed to SetupOpenFileDialog; nothing else in this class reads it.
    ''' </summary>
    Dim _OpenDialog As Object
    ''' <summary>
    ''' Set from the format definition in AddDataHandlers. Its rt_sample_type table is the lookup
    ''' for sample_type_class in DVA03, DVA05 and CreateFieldSample.
    ''' </summary>
    Dim pkg As EddPackage
    ''' <summary>
    ''' Looked up by name in AddDataHandlers. AECOMFSample and ZALNERIOLabSMP are the two
    ''' alternative parent sample sections; RES, TST and BCH are children of either.
    ''' </summary>
    Dim AECOMFSample, ZALNERIOLabSMP, ZALNERIOLabRES, ZALNERIOLabTST, ZALNERIOLabBCH As EddTable
    ''' <summary>
    ''' Each child table has one parent relation to each sample section. Most checks choose between
    ''' the pair by usesFSample.
    ''' </summary>
    Dim LabSMP_Res, FSample_Res, LabSMP_Tst, FSample_Tst, LabSMP_Bch, FSample_Bch As EddRelation
    ''' <summary>
    ''' Cache of the parent sample row found last, shared by ERR08_09, DQM01, DQM02, DVA01, DVA03
    ''' and DVA04. It is reused while the child row's sys_sample_code equals the cached one, so
    ''' consecutive rows of one sample skip the relation lookup. BeforeDataLoad clears it at the
    ''' start of every load.
    ''' </summary>
    Dim sampleRow As DataRow
    ''' <summary>
    ''' Filled in AddDataHandlers with the upper-cased codes of sample types whose
    ''' needs_parent_sample is 'Y'. It stays empty if that table or column is absent, and then ERR21
    ''' only ever removes its error.
    ''' </summary>
    Private sampleTypeCode_for_ERR21 As New StringCollection
    ''' <summary>
    ''' Sample types for which ERR24 requires sample_date.
    ''' </summary>
    Private sampleTypeCode_for_ERR39 As New StringCollection
    ''' <summary>
    ''' Sample types for which DQM01 requires percent_moisture and DQM02 requires subsample_amount.
    ''' </summary>
    Private sampleTypeCode_for_DQM21 As New StringCollection
    Private resultTypeCode_for_DVA01 As New StringCollection
    Private field_for_DVA01 As New StringCollection
    Private sampleTypeCode_for_DVA04 As New StringCollection
    Private resultTypeCode_for_DVA04 As New StringCollection
    Private field_for_DVA04 As New StringCollection
    ''' <summary>
    ''' Comma-joined sample type codes, spliced into the QC_V10 message by ErrorMessage. It stays
    ''' Nothing when no type needs a parent, and VB concatenation then inserts an empty string.
    ''' </summary>
    Private customError10Message As String
    ''' <summary>
    ''' Set to True when AECOMFSample loads at least one row, and never set back to False in this
    ''' class. It decides which relation the RES, TST and BCH checks use, and whether the Err setter
    ''' disables QC_VXX_DataRequired.
    ''' </summary>
    Dim usesFSample As Boolean = False
#End Region

#Region "Error checking"

    ''' <summary>
    ''' The setter stores the error object and disables three QA/QL errors, so they are not reported
    ''' even though DVA02, DVA03 and DVA04 still add them to cells.
    ''' </summary>
    Public Overrides Property Err() As EddError
        Get
            Return MyBase.Err
        End Get
        Set(ByVal value As EddError)
            ' _Err is the base class field that the getter reads back through MyBase.Err.
            _Err = value
            ' Don't throw any QA_V errors
            _Err.SetStatus(EddErrors.QA_V22_AnalysisDtGte, EddError.ErrorStatus.Disabled)
            _Err.SetStatus(EddErrors.QA_V23_SdgFormat, EddError.ErrorStatus.Disabled)
            _Err.SetStatus(EddErrors.QL_V24_DupResultLcl, EddError.ErrorStatus.Disabled)
            ' This reads usesFSample only when Err is assigned. If AECOMFSample loads rows later,
            ' this setting is not revisited.
            If usesFSample Then
                _Err.SetStatus(EddErrors.QC_VXX_DataRequired, EddError.ErrorStatus.Disabled)
            End If
        End Set
    End Property

    Public Sub New()
        '' Initialize collections
        sampleTypeCode_for_ERR39.Add("TB")
        ' Every code in these lists is upper case. The checks compare each list against
        ' Utilities.String.ToUpper of the cell value, and StringCollection.Contains is
        ' case-sensitive.
        sampleTypeCode_for_ERR39.Add("N")
        sampleTypeCode_for_ERR39.Add("MB")
        sampleTypeCode_for_ERR39.Add("FD")
        sampleTypeCode_for_ERR39.Add("FB")
        sampleTypeCode_for_ERR39.Add("EB")
        sampleTypeCode_for_ERR39.Add("AB")

        ' Also used by DQM02, so percent_moisture and subsample_amount are required for the same
        ' sample types.
        sampleTypeCode_for_DQM21.Add("N")
        sampleTypeCode_for_DQM21.Add("FD")
        sampleTypeCode_for_DQM21.Add("FR")
        sampleTypeCode_for_DQM21.Add("FS")
        sampleTypeCode_for_DQM21.Add("LR")
        sampleTypeCode_for_DQM21.Add("MS")
        sampleTypeCode_for_DQM21.Add("SD")
        sampleTypeCode_for_DQM21.Add("MSD")

        ' DVA01 checks each of these cells separately, so each missing one gets its own QL_V21
        ' error.
        field_for_DVA01.Add("qc_spike_added")
        field_for_DVA01.Add("qc_spike_measured")
        field_for_DVA01.Add("qc_spike_recovery")
        field_for_DVA01.Add("qc_spike_lcl")
        field_for_DVA01.Add("qc_spike_ucl")

        ' Only rows with these result types have their spike fields required by DVA01; rows of any
        ' other type get the error cleared on all five cells.
        resultTypeCode_for_DVA01.Add("SUR")
        resultTypeCode_for_DVA01.Add("IS")
        resultTypeCode_for_DVA01.Add("SC")

        ' qc_spike_lcl and qc_spike_ucl are also in the DVA01 list, so those two cells can carry
        ' both QL_V21 and QL_V24.
        field_for_DVA04.Add("qc_dup_spike_added")
        field_for_DVA04.Add("qc_dup_spike_measured")
        field_for_DVA04.Add("qc_dup_spike_recovery")
        field_for_DVA04.Add("qc_spike_lcl")
        field_for_DVA04.Add("qc_spike_ucl")
        field_for_DVA04.Add("qc_rpd")
        field_for_DVA04.Add("qc_rpd_cl")

        ' Used two ways. DVA04 requires the dup fields for these sample types, while DVA01 skips
        ' its IS and SC spike checks for them and still checks SUR.
        sampleTypeCode_for_DVA04.Add("SD")
        sampleTypeCode_for_DVA04.Add("MSD")
        sampleTypeCode_for_DVA04.Add("BD")
        sampleTypeCode_for_DVA04.Add("BSD")

        ' SUR is absent here, so DVA04 clears QL_V24 on all seven fields for SUR results.
        resultTypeCode_for_DVA04.Add("IS")
        resultTypeCode_for_DVA04.Add("SC")

    End Sub

    ''' <summary>
    ''' Resolves the tables and relations by exact name, wires the per-table handlers, and builds
    ''' the ERR21 code list and its message. It must run once, before any data loads, since every
    ''' check reads the fields it sets.
    ''' </summary>
    Public Overrides Sub AddDataHandlers(ByRef Efd As EddFormatDefinition)
        AECOMFSample = DirectCast(Efd.Tables("AECOMFSample"), EddTable)
        ZALNERIOLabSMP = DirectCast(Efd.Tables("ZALNERIOLabSMP"), EddTable)
        ZALNERIOLabTST = DirectCast(Efd.Tables("ZALNERIOLabTST"), EddTable)
        ZALNERIOLabRES = DirectCast(Efd.Tables("ZALNERIOLabRES"), EddTable)
        ZALNERIOLabBCH = DirectCast(Efd.Tables("ZALNERIOLabBCH"), EddTable)


        pkg = Efd.package

        ' Every table clears the sample cache before loading. Only the two sample sections and BCH
        ' get AfterDataLoad, because only they act after a load.
        AddHandler ZALNERIOLabRES.ColumnChanged, AddressOf Check_ZALNERIOLabRES
        AddHandler ZALNERIOLabRES.BeforeDataLoad, AddressOf BeforeDataLoad

        AddHandler AECOMFSample.ColumnChanged, AddressOf Check_AECOMFSample
        AddHandler AECOMFSample.BeforeDataLoad, AddressOf BeforeDataLoad
        AddHandler AECOMFSample.AfterDataLoad, AddressOf AfterDataLoad

        AddHandler ZALNERIOLabSMP.ColumnChanged, AddressOf Check_ZALNERIOLabSMP
        AddHandler ZALNERIOLabSMP.BeforeDataLoad, AddressOf BeforeDataLoad
        AddHandler ZALNERIOLabSMP.AfterDataLoad, AddressOf AfterDataLoad

        AddHandler ZALNERIOLabTST.ColumnChanged, AddressOf Check_ZALNERIOLabTST
        AddHandler ZALNERIOLabTST.BeforeDataLoad, AddressOf BeforeDataLoad

        AddHandler ZALNERIOLabBCH.ColumnChanged, AddressOf Check_ZALNERIOLabBCH
        AddHandler ZALNERIOLabBCH.BeforeDataLoad, AddressOf BeforeDataLoad
        AddHandler ZALNERIOLabBCH.AfterDataLoad, AddressOf AfterDataLoad

        ' ERR20 is hooked to RowChanged rather than ColumnChanged because it judges the whole
        ' sample row by its child results, not one column.
        AddHandler ZALNERIOLabSMP.RowChanged, AddressOf ERR20

        ' The relation names follow the pattern FK_<child>_<parent>, so each child table has one
        ' relation to each sample section.
        FSample_Res = ZALNERIOLabRES.ParentRelations("FK_ZALNERIOLabRES_AECOMFSample")
        LabSMP_Res = ZALNERIOLabRES.ParentRelations("FK_ZALNERIOLabRES_ZALNERIOLabSMP")

        FSample_Tst = ZALNERIOLabTST.ParentRelations("FK_ZALNERIOLabTST_AECOMFSample")
        LabSMP_Tst = ZALNERIOLabTST.ParentRelations("FK_ZALNERIOLabTST_ZALNERIOLabSMP")

        FSample_Bch = ZALNERIOLabBCH.ParentRelations("FK_ZALNERIOLabBCH_AECOMFSample")
        LabSMP_Bch = ZALNERIOLabBCH.ParentRelations("FK_ZALNERIOLabBCH_ZALNERIOLabSMP")

        ' Example: rt_sample_type rows with codes "fd" and "MS" flagged 'Y' give the list
        ' {"FD","MS"} and the message "fd,MS,". The message keeps the original case.
        If Efd.package.Tables.Contains("rt_sample_type") Then
            If Efd.package.Tables("rt_sample_type").Columns.Contains("needs_parent_sample") Then
                Dim r As DataRow
                For Each r In Efd.package.Tables("rt_sample_type").Select("needs_parent_sample='Y'")
                    sampleTypeCode_for_ERR21.Add(Utilities.String.ToUpper(r("sample_type_code")))
                    customError10Message += r("sample_type_code").ToString & ","
                Next
                ' Drops the trailing comma, turning "fd,MS," into "fd,MS". The IsNullOrEmpty guard
                ' keeps Substring from running on Nothing when no row matched.
                If Not String.IsNullOrEmpty(customError10Message) Then
                    customError10Message = customError10Message.Substring(0, customError10Message.Length - 1)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the cache so the first row of a new load always looks up its own parent, instead of
    ''' matching a row from an earlier load.
    ''' </summary>
    Private Sub BeforeDataLoad(ByVal eddTable As EddTable)
        sampleRow = Nothing
    End Sub

    Private Sub AfterDataLoad(ByVal eddTable As EddTable)
        ' An empty table does nothing here, so loading an empty AECOMFSample leaves usesFSample
        ' False.
        If eddTable.Rows.Count > 0 Then
            Select Case eddTable.TableName
                Case "AECOMFSample"
                    ' Whichever sample section loads second triggers the warning, so both load
                    ' orders are caught. The message is only shown; the load still goes on and
                    ' both sections keep their rows.
                    usesFSample = True
                    If ZALNERIOLabSMP.Rows.Count > 0 Then
                        MessageBox.Show("Only one of the sample sections should be used in an EDD", "Invalid EDD", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                Case "ZALNERIOLabSMP"
                    If usesFSample Then
                        MessageBox.Show("Only one of the sample sections should be used in an EDD", "Invalid EDD", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                Case "ZALNERIOLabBCH"
                    eddTable.Refresh()
            End Select
        End If
    End Sub


    ''' <summary>
    ''' Maps each EddErrors value to the text shown to the user; any value not listed returns
    ''' String.Empty. The number in parentheses is the rule number shown to users, not the enum's,
    ''' e.g. both QA_V20 and QL_V20 show (20) and QC_VXX shows (25).
    ''' </summary>
    Public Overrides Function ErrorMessage(ByVal err As EddErrors) As String
        Select Case err
            Case EddErrors.QC_V01_PercentMoisRequired
                Return "Percent_moisture cannot be null when sample matrix = SO or SE and sample type = N, FD, FR, FS, LR, MS, SD or MSD. (1)"
            Case EddErrors.QC_V02_DetectFlagRequiredTic
                Return "Reportable_result cannot be 'Yes' where lab_qualifiers=E, G, P, or R. (2)"
            Case EddErrors.QC_V03_DatumUnitRequired
                Return "Datum_unit cannot be null if datum_value is not null. (3)"
            Case EddErrors.QA_V20_ResultReqd
                Return "Sample must have related test/result. (20)"
            Case EddErrors.QC_V05_ReportDetecLimitValueRequired
                Return "Reporting_detection_limit cannot be null when detect_flag=N. (5)"
            Case EddErrors.QC_V06_SampleResultType
                Return "Result_value is required where detect_flag=Y and result_type_code=TRG, TIC. (6)"
            Case EddErrors.QC_V07_SampleDiluteFactorGtEqual1
                Return "Cannot be less than the original concentration. (7)"
            Case EddErrors.QV_V08_SubsampleAmountExists
                Return "Subsample_amount and subsample_amount_unit cannot be null when sample type = N, FD, FR, FS, LR, MS, SD or MSD. (8)"
            Case EddErrors.QA_V09_CollectDtGte
                Return "Date cannot precede sample_date. (9)"
            ' The sample type list comes from rt_sample_type in AddDataHandlers, so it matches the
            ' codes ERR21 actually tests.
            Case EddErrors.QC_V10_ParentSampleCodeRequired
                Return "Parent_sample_code is required where sample_type_code= " & customError10Message & " (10)"
            Case EddErrors.QC_V11_SampleDateRequired
                Return "Sample_date cannot be null when when sample_type_code=TB, N, MB, FD, FB, EB, AB. (11)"
            Case EddErrors.QC_V12_StartDepthRequired
                Return "Start_depth cannot be null when sample_matrix_code=SO or SE. (12)"
            Case EddErrors.QC_V13_EndDepthGtStartDepth
                Return "If start_depth is not null, end_depth must be greater than start_depth. (13)"
            Case EddErrors.QC_V14_LabNameCodeRequired
                Return "Lab_name_code cannot be null when analysis_location=LB or FL. (14)"
            Case EddErrors.QC_V15_LabSampleIdRequired
                Return "Lab_sample_id cannot be null when analysis_location=LB. (15)"
            Case EddErrors.QC_V16_ResultUnitRequired
                Return "Result_unit cannot be null when result_value is not null. (16)"
            Case EddErrors.QC_V17_DetectLimitUnitRequired
                Return "Detection_limit_unit cannot be null when reporting_detection_limit is not null. (17)"
            Case EddErrors.QC_V18_DepthUnitRequired
                Return "Depth_unit cannot be null if start_depth is not null. (18)"
            Case EddErrors.QC_V19_SampleTimeRequired
                Return "Sample_time cannot be null when sample_type_code=TB, N, MB, FD, FB, EB, AB. (19)"
            Case EddErrors.QL_V20_SampleLocCodeCheck
                Return "If analysis_location=LB, sample_delivery_group, sent_to_lab_date, and sample_receipt_date cannot be null. (20)"
            Case EddErrors.QL_V21_SpikeVerify
                Return "qc_spike_added, _measured, _recovery, _lcl, _ucl cannot be null for result_type_code = SC, IS, SUR. (21)"
            Case EddErrors.QA_V22_AnalysisDtGte
                Return "analysis_date cannot precede prep_date. (22)"
            Case EddErrors.QA_V23_SdgFormat
                Return "Each lab QC sample must be included in a prep and/or analysis batch with at least one field sample. (23)"
            Case EddErrors.QL_V24_DupResultLcl
                Return "qc_dup_*, qc_lcl, qc_ucl, qc_rpd, qc_rpd_cl cannot be null for result_type_code = SC, IS and sample_type_code = SD, MSD, BD. (24)"
            Case EddErrors.QC_VXX_DataRequired
                Return "sample_delivery_group required for samples originating in the Field. (25)"
        End Select
        Return String.Empty
    End Function

    ''' <summary>
    ''' Dispatches on the lower-cased column name. A column used by several rules calls each of
    ''' them, so a change on either side of a rule rechecks it. When ColumnChanged fires, the row
    ''' already holds the new value, which the rules read back from e.Row.
    ''' </summary>
    Private Sub Check_ZALNERIOLabRES(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim fieldLower As String = e.Column.ColumnName.ToLower
        Select Case fieldLower
            Case "analysis_date"
                ' analysis_date is compared with the sample_date of whichever sample section is in
                ' use.
                If usesFSample Then
                    ERR08_09(e, e.Column.ColumnName, FSample_Res)
                Else
                    ERR08_09(e, e.Column.ColumnName, LabSMP_Res)
                End If
            Case "result_value"
                ERR22(e)
            Case "detect_flag"
                ERR22(e)
                ERR23(e)
            Case "reporting_detection_limit"
                ERR23(e)
                ERR30(e)
            Case "detection_limit_unit"
                ERR30(e)
            ' A changed result_type_code can switch the spike and dup-spike requirements on or
            ' off, so both QC field rules rerun.
            Case "result_type_code"
                DVA01(e)
                DVA04(e)
            Case "qc_spike_added"
                DVA01(e)
            Case "qc_spike_measured"
                DVA01(e)
            Case "qc_spike_recovery"
                DVA01(e)
            Case "qc_dup_spike_added"
                DVA04(e)
            Case "qc_dup_spike_measured"
                DVA04(e)
            Case "qc_dup_spike_recovery"
                DVA04(e)
            Case "qc_spike_lcl"
                DVA01(e)
                DVA04(e)
            Case "qc_spike_ucl"
                DVA01(e)
                DVA04(e)
            Case "qc_rpd"
                DVA04(e)
            Case "qc_rpd_cl"
                DVA04(e)
        End Select
    End Sub

    ''' <summary>
    ''' start_depth reruns both depth rules. A sample_matrix_code change is not routed here;
    ''' Grid_AfterCellUpdate re-fires start_depth for it instead.
    ''' </summary>
    Private Sub Check_AECOMFSample(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim fieldLower As String = e.Column.ColumnName.ToLower
        Select Case fieldLower
            Case "sample_type_code"
                ERR21(e)
                ERR24(e)
                DVA05(e)
            Case "parent_sample_code"
                ERR21(e)
            Case "sample_date"
                ERR24(e)
            Case "start_depth"
                ERR25(e)
                ERR26(e)
            Case "end_depth"
                ERR26(e)
            Case "sample_delivery_group"
                DVA05(e)
        End Select
    End Sub

    ''' <summary>
    ''' Lab samples get the same sample-type, parent and delivery-group rules as field samples, but
    ''' no depth rules.
    ''' </summary>
    Private Sub Check_ZALNERIOLabSMP(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim fieldLower As String = e.Column.ColumnName.ToLower
        Select Case fieldLower
            Case "parent_sample_code"
                ERR21(e)
            Case "sample_type_code"
                ERR21(e)
                ERR24(e)
                DVA05(e)
            Case "sample_date"
                ERR24(e)
            Case "sample_delivery_group"
                DVA05(e)
        End Select
    End Sub

    ''' <summary>
    ''' The prep_date check passes the relation of the sample section in use, as the moisture and
    ''' subsample rules do.
    ''' </summary>
    Private Sub Check_ZALNERIOLabTST(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim fieldLower As String = e.Column.ColumnName.ToLower
        Select Case fieldLower
            Case "prep_date"
                If usesFSample Then
                    ERR08_09(e, e.Column.ColumnName, FSample_Tst)
                Else
                    ERR08_09(e, e.Column.ColumnName, LabSMP_Tst)
                End If
                DVA02(e)
            Case "prep_time"
                DVA02(e)
            Case "analysis_date"
                DVA02(e)
            Case "analysis_time"
                DVA02(e)
            ' Both moisture and subsample rules read matrix and sample type from the parent
            ' sample, so they need the relation of the section in use.
            Case "percent_moisture"
                If usesFSample Then
                    DQM01(e, FSample_Tst)
                Else
                    DQM01(e, LabSMP_Tst)
                End If
            Case "subsample_amount"
                If usesFSample Then
                    DQM02(e, FSample_Tst)
                Else
                    DQM02(e, LabSMP_Tst)
                End If
                DQM03(e)
            Case "subsample_amount_unit"
                DQM03(e)
            Case "lab_name_code"
            Case "analysis_location"
                ERR28(e)
            Case "lab_sample_id"
                ERR28(e)
        End Select
    End Sub

    ''' <summary>
    ''' Only test_batch_id triggers the batch rule, which looks at every row sharing that batch id.
    ''' </summary>
    Private Sub Check_ZALNERIOLabBCH(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim fieldLower As String = e.Column.ColumnName.ToLower
        Select Case fieldLower
            Case "test_batch_id"
                If usesFSample Then
                    DVA03(e, FSample_Bch)
                Else
                    DVA03(e, LabSMP_Bch)
                End If
        End Select
    End Sub
#End Region

#Region "Save Record"
    ''' <summary>
    ''' Returns True when the row's sample type has class FQ or NF in rt_sample_type. It reads only
    ''' the first row the Select returns.
    ''' </summary>
    Function CreateFieldSample(ByVal eddRow As DataRow) As Boolean
        Dim r() As DataRow
        r = pkg.Tables("rt_sample_type").Select("sample_type_code = '" & eddRow("sample_type_code") & "'")
        If r(0)("sample_type_class") = "FQ" Or r(0)("sample_type_class") = "NF" Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Follows sys_sample_code to dt_sample.sample_id and then to dt_field_sample.field_sdg, all in
    ''' the target row's DataSet. Any missing table, unmatched row or cast failure is caught and
    ''' returns Nothing.
    ''' </summary>
    Function GetSDG(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Try
            Dim sampleRows() As DataRow = targetRow.Table.DataSet.Tables("dt_sample").Select("sys_sample_code = '" & FixQuote(eddRow("sys_sample_code")) & "'")
            Dim fieldSampleRows() As DataRow = targetRow.Table.DataSet.Tables("dt_field_sample").Select("sample_id = '" & sampleRows(0)("sample_id") & "'")
            Return fieldSampleRows(0)("field_sdg")
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' For TRG and TIC results, joins four values with semicolons, e.g. 12.5, J, 0.5, Y gives
    ''' "12.5;J;0.5;Y". Other result types return "", and any exception returns Nothing.
    ''' </summary>
    Function SaveOrigResult(ByVal eddRow As DataRow) As String
        Dim s As String = ""
        Try
            Select Case eddRow("result_type_code").ToUpper
                Case "TRG", "TIC"
                    s = eddRow("result_value") & ";" & eddRow("lab_qualifiers") & ";" & eddRow("reporting_detection_limit") & ";" & eddRow("detect_flag")
            End Select
        Catch ex As Exception
            Return Nothing
        End Try
        Return s
    End Function
#End Region

#Region "Helpers"

    '' Parameter set by code calling this method.
    Private Function FixQuote(ByVal StringToFix As String) As String
        ' Doubles each single quote so the value can sit inside a quoted DataTable.Select filter;
        ' for example, MW-1'A becomes MW-1''A.
        FixQuote = Replace(StringToFix, "'", "''")
    End Function

#End Region

#Region "ERR08, ERR09"

    '' ERR08, ERR09: The given date cannot precede the sample_date of the parent sample.
    ''  Handler triggered by LabTST and LabRES tables.


    Friend Sub ERR08_09(ByVal e As DataColumnChangeEventArgs, ByVal date_field As String, ByVal relation As EarthSoft.EDP.EddRelation)
        ' Returns when the sample section behind the relation has no rows. Only LabSMP_Res and
        ' FSample_Tst are guarded; any other relation goes straight to the parent lookup.
        If relation Is LabSMP_Res AndAlso ZALNERIOLabSMP.Rows.Count <= 0 Then
            Return
        ElseIf relation Is FSample_Tst AndAlso AECOMFSample.Rows.Count <= 0 Then
            Return
        End If

        Dim eddRow As DataRow = e.Row

        Try
            ' Refreshes the cache only when the child row names a different sample, so a run of
            ' results for one sample costs a single GetParentRow.
            If sampleRow Is Nothing OrElse (Not sampleRow("sys_sample_code").ToString.Equals(eddRow("sys_sample_code"))) Then
                sampleRow = relation.GetParentRow(e.Row)
                ' With no parent row found, any existing error on the date cell is left as it was.
                If sampleRow Is Nothing Then Return
            End If

            ' If either date is null, the error state is left unchanged, neither added nor
            ' removed.
            If Not eddRow(date_field) Is DBNull.Value AndAlso Not sampleRow("sample_date") Is DBNull.Value Then
                ' The comparison is strictly less-than: an analysis one day before sample_date
                ' gets the error, and one on the same day clears it. A CDate failure on unparsable
                ' text is swallowed and leaves the state unchanged.
                If CDate(eddRow(date_field)) < CDate(sampleRow("sample_date")) Then
                    AddError(e.Row, eddRow.Table.Columns(date_field), EddErrors.QA_V09_CollectDtGte)
                Else
                    RemoveError(e.Row, eddRow.Table.Columns(date_field), EddErrors.QA_V09_CollectDtGte)
                End If
            End If
        Catch ex As Exception
            ' Do Nothing
        End Try

        eddRow = Nothing

    End Sub

    '' ERR20: The sample must have a related result.


    Public Sub ERR20(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)

        ' Hooked only to ZALNERIOLabSMP, so field samples never get this error here.
        Try
            ' With no results loaded at all, no sample is flagged. This covers loading samples
            ' before their results arrive.
            If ZALNERIOLabRES.Rows.Count = 0 Then
                RemoveError(e.Row, EddErrors.QA_V20_ResultReqd)
            ElseIf LabSMP_Res.GetChildRows(e.Row).Length > 0 Then
                RemoveError(e.Row, EddErrors.QA_V20_ResultReqd)
            Else
                AddError(e.Row, EddErrors.QA_V20_ResultReqd)
            End If
        Catch ex As Exception

        End Try

    End Sub


#End Region

#Region "ERR21"

    '' ERR21: Sample.ParentSampleCode is required if the sample type needs a parent sample.
    Friend Sub ERR21(ByVal e As DataColumnChangeEventArgs)
        Dim eddRow As DataRow = e.Row
        ' The error goes on parent_sample_code when it is null and the upper-cased sample type is
        ' in the list built from rt_sample_type. An empty list means this always takes the Remove
        ' branch.
        If eddRow("parent_sample_code") Is DBNull.Value _
                And sampleTypeCode_for_ERR21.Contains(Utilities.String.ToUpper(eddRow("sample_type_code"))) Then
            AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.QC_V10_ParentSampleCodeRequired)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.QC_V10_ParentSampleCodeRequired)
        End If
        eddRow = Nothing
    End Sub
#End Region

#Region "ERR22" 'detect_flag

    '' ERR22: LabRES.ResultValue is required when LabRES.DetectFlag is 'Y' and LabRES.ResultTypeCode is TRG or TIC.
    Friend Sub ERR22(ByVal e As DataColumnChangeEventArgs)
        Dim eddRow As DataRow = e.Row
        ' The error sits on the detect_flag cell, not result_value, so the same cell carries the
        ' V05 error from ERR23 as well.
        If Not eddRow("detect_flag") Is DBNull.Value AndAlso _
                    Utilities.String.ToUpper(eddRow("detect_flag")) = "Y" Then

            If Utilities.String.ToUpper(eddRow("result_type_code")) = "TRG" OrElse _
            Utilities.String.ToUpper(eddRow("result_type_code")) = "TIC" Then
                If eddRow("result_value") Is DBNull.Value Then
                    ' The early Return skips the RemoveError below; every other path through the
                    ' checks clears the error.
                    AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.QC_V06_SampleResultType)
                    Return
                End If
            End If
        End If

        RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.QC_V06_SampleResultType)
        eddRow = Nothing
    End Sub
#End Region

#Region "ERR23" 'reporting_detection_limit

    '' ERR23: LabRES.ReportingDetectionLimit is required when LabRES.DetectFlag is 'N' and LabRES.ResultTypeCode is TRG, TIC or SC.
    Friend Sub ERR23(ByVal e As DataColumnChangeEventArgs)
        Dim eddRow As DataRow = e.Row
        ' Both detect_flag and result type are compared upper-cased, so "n" and "trg" match. SC is
        ' included here though not in ERR22.
        Dim resultType As String = Utilities.String.ToUpper(eddRow("result_type_code"))

        If Utilities.String.ToUpper(eddRow("detect_flag")) = "N" Then
            If resultType = "TRG" OrElse resultType = "TIC" OrElse resultType = "SC" Then
                If eddRow("reporting_detection_limit") Is DBNull.Value Then
                    ' Also placed on detect_flag, so changing reporting_detection_limit updates a
                    ' flag on the detect_flag cell.
                    AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.QC_V05_ReportDetecLimitValueRequired)
                    Return
                End If
            End If
        End If

        RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.QC_V05_ReportDetecLimitValueRequired)
        eddRow = Nothing
    End Sub
#End Region

#Region "ERR24" 'sample_date

    '' ERR24: Sample.SampleDate is required when Sample.SampleTypeCode is "TB", "N", "MB", "FD", "FB", "EB" or "AB".
    Friend Sub ERR24(ByVal e As DataColumnChangeEventArgs)
        Dim eddRow As DataRow = e.Row
        ' Example: type "fd" with a null sample_date gets the error; a type outside the seven-code
        ' list, or any sample_date value, clears it.
        If eddRow("sample_date") Is DBNull.Value _
                AndAlso sampleTypeCode_for_ERR39.Contains(Utilities.String.ToUpper(eddRow("sample_type_code"))) Then
            AddError(e.Row, eddRow.Table.Columns("sample_date"), EddErrors.QC_V11_SampleDateRequired)
        Else
            RemoveError(e.Row, eddRow.Table.Columns("sample_date"), EddErrors.QC_V11_SampleDateRequired)
        End If
        eddRow = Nothing
    End Sub
#End Region

#Region "ERR25" 'start_depth

    '' ERR25: Sample.StartDepth is required when Sample.SampleMatrixCode is "SO" or "SE".
    Friend Sub ERR25(ByVal e As DataColumnChangeEventArgs)
        Dim eddRow As DataRow = e.Row
        ' Only reruns when start_depth changes; a matrix change reaches it through the grid
        ' re-firing start_depth.
        If (Utilities.String.ToUpper(eddRow("sample_matrix_code")) = "SO" _
                    Or Utilities.String.ToUpper(eddRow("sample_matrix_code")) = "SE") _
                    And eddRow("start_depth") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors.QC_V12_StartDepthRequired)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors.QC_V12_StartDepthRequired)
        End If
        eddRow = Nothing
    End Sub
#End Region

#Region "ERR26" 'end_depth

    '' ERR26: If start_depth is given, end_depth must be given and not be less than start_depth.
    Friend Sub ERR26(ByVal e As DataColumnChangeEventArgs)
        Dim eddRow As DataRow = e.Row
        Dim ed As Double
        Dim sd As Double

        Dim provider As System.IFormatProvider = Nothing
        If Not eddRow("end_depth") Is DBNull.Value Then
            ' TryParse with a null provider uses the current culture. A value that fails to parse
            ' leaves the variable at 0, so an end_depth of "abc" with a start_depth of 5 compares
            ' 0 < 5 and gets the error.
            Double.TryParse(eddRow("end_depth"), NumberStyles.Any, provider, ed)
        End If
        If Not eddRow("start_depth") Is DBNull.Value Then
            Double.TryParse(eddRow("start_depth"), NumberStyles.Any, provider, sd)
        End If

        ' Worked cases: start 5, end null → error; start 5, end 3 → error; start 5, end 5 →
        ' cleared, since only a smaller end fails; start null → always cleared.
        If (eddRow("end_depth") Is DBNull.Value AndAlso (Not eddRow("start_depth") Is DBNull.Value)) OrElse _
                (Not (eddRow("start_depth") Is DBNull.Value OrElse eddRow("end_depth") Is DBNull.Value) AndAlso _
    ed < sd) Then
            AddError(e.Row, eddRow.Table.Columns("end_depth"), EddErrors.QC_V13_EndDepthGtStartDepth)
        Else
            RemoveError(e.Row, eddRow.Table.Columns("end_depth"), EddErrors.QC_V13_EndDepthGtStartDepth)
        End If
        eddRow = Nothing
    End Sub
#End Region

#Region "ERR28" 'lab_sample_id
    '' ERR28: Sample.LabSampleId is required when Sample.AnalysisLocation is "LB".
    Friend Sub ERR28(ByVal e As DataColumnChangeEventArgs)
        Dim eddRow As DataRow = e.Row
        ' Only lab_sample_id is tested; lab_name_code is not checked by this rule.
        If (Utilities.String.ToUpper(eddRow("analysis_location")) = "LB") _
                AndAlso eddRow("lab_sample_id") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.QC_V15_LabSampleIdRequired)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.QC_V15_LabSampleIdRequired)
        End If
        eddRow = Nothing
    End Sub
#End Region

#Region "ERR30" 'detection_limit_unit

    '' ERR30: Detection_limit_unit is required when reporting_detection_limit is not null.

    Friend Sub ERR30(ByVal e As DataColumnChangeEventArgs)

        Dim eddRow As DataRow = e.Row

        ' Example: limit 0.5 with a null unit gets the error on the unit cell; a null limit always
        ' clears it, whatever the unit holds.
        If Not (eddRow("reporting_detection_limit") Is DBNull.Value) AndAlso eddRow("detection_limit_unit") Is DBNull.Value Then
            AddError(e.Row, eddRow.Table.Columns("detection_limit_unit"), EddErrors.QC_V17_DetectLimitUnitRequired)
        Else
            RemoveError(e.Row, eddRow.Table.Columns("detection_limit_unit"), EddErrors.QC_V17_DetectLimitUnitRequired)
        End If
        eddRow = Nothing
    End Sub
#End Region

#Region "DQM01 percent_moisture"

    Private Sub DQM01(ByVal e As DataColumnChangeEventArgs, ByVal relation As EarthSoft.EDP.EddRelation)
        ' Same guards and cache reuse as ERR08_09, so an empty sample section leaves this rule
        ' untouched.
        If relation Is FSample_Tst AndAlso AECOMFSample.Rows.Count <= 0 Then
            Return
        ElseIf relation Is LabSMP_Tst AndAlso ZALNERIOLabSMP.Rows.Count <= 0 Then
            Return
        End If

        Dim eddRow As DataRow = e.Row

        Try
            If sampleRow Is Nothing OrElse (Not sampleRow("sys_sample_code").ToString.Equals(eddRow("sys_sample_code"))) Then
                sampleRow = relation.GetParentRow(e.Row)
                If sampleRow Is Nothing Then Return
            End If

            ' Example: parent matrix "so", parent type "fd", null percent_moisture → error. A
            ' non-null value, another matrix or another type each fall through to RemoveError.
            If eddRow("percent_moisture") Is DBNull.Value Then
                If Utilities.String.ToUpper(sampleRow("sample_matrix_code")) = "SE" OrElse _
                Utilities.String.ToUpper(sampleRow("sample_matrix_code")) = "SO" Then
                    If sampleTypeCode_for_DQM21.Contains(Utilities.String.ToUpper(sampleRow("sample_type_code"))) Then
                        AddError(e.Row, eddRow.Table.Columns("percent_moisture"), EddErrors.QC_V01_PercentMoisRequired)
                        Return
                    End If
                End If
            End If

            ' A missing parent row returns before this line, so stale errors stay; exceptions from
            ' lookups are swallowed likewise.
            RemoveError(e.Row, eddRow.Table.Columns("percent_moisture"), EddErrors.QC_V01_PercentMoisRequired)
        Catch ex As Exception
            ' Do Nothing
        End Try
        eddRow = Nothing
    End Sub
#End Region

#Region "DQM02 & DQM03 subsample_amount, subsample_amount_unit"

    Private Sub DQM02(ByVal e As DataColumnChangeEventArgs, ByVal relation As EarthSoft.EDP.EddRelation)
        If relation Is FSample_Tst AndAlso AECOMFSample.Rows.Count <= 0 Then
            Return
        ElseIf relation Is LabSMP_Tst AndAlso ZALNERIOLabSMP.Rows.Count <= 0 Then
            Return
        End If

        Dim eddRow As DataRow = e.Row

        Try
            If sampleRow Is Nothing OrElse (Not sampleRow("sys_sample_code").ToString.Equals(eddRow("sys_sample_code"))) Then
                sampleRow = relation.GetParentRow(e.Row)
                If sampleRow Is Nothing Then Return
            End If

            ' Unlike DQM01, there is no matrix condition: the parent's sample type alone decides
            ' whether a null subsample_amount fails.
            If eddRow("subsample_amount") Is DBNull.Value Then
                If sampleTypeCode_for_DQM21.Contains(Utilities.String.ToUpper(sampleRow("sample_type_code"))) Then
                    AddError(e.Row, eddRow.Table.Columns("subsample_amount"), EddErrors.QV_V08_SubsampleAmountExists)
                    Return
                End If
            End If

            RemoveError(e.Row, eddRow.Table.Columns("subsample_amount"), EddErrors.QV_V08_SubsampleAmountExists)
        Catch ex As Exception
            ' Do Nothing
        End Try
        eddRow = Nothing
    End Sub
    ''' <summary>
    ''' Uses the same QV_V08 error as DQM02, but on the unit cell, so both cells show the one
    ''' message about amount and unit.
    ''' </summary>
    Private Sub DQM03(ByVal e As DataColumnChangeEventArgs)

        Dim eddRow As DataRow = e.Row

        ' A null amount always clears the unit error, so the unit is only required alongside an
        ' amount.
        If Not eddRow("subsample_amount") Is DBNull.Value AndAlso eddRow("subsample_amount_unit") Is DBNull.Value Then
            AddError(e.Row, eddRow.Table.Columns("subsample_amount_unit"), EddErrors.QV_V08_SubsampleAmountExists)
        Else
            RemoveError(e.Row, eddRow.Table.Columns("subsample_amount_unit"), EddErrors.QV_V08_SubsampleAmountExists)
        End If
        eddRow = Nothing
    End Sub
#End Region

#Region "DVA check"
    Friend Sub DVA01(ByVal e As DataColumnChangeEventArgs)
        Dim relation As EddRelation
        ' The relation follows usesFSample; an empty parent table returns at once and leaves every
        ' spike cell unchanged.
        If usesFSample Then
            relation = FSample_Res
        Else
            relation = LabSMP_Res
        End If

        If relation.ParentTable.Rows.Count <= 0 Then
            Return
        End If
        Dim field As String
        Dim eddRow As DataRow = e.Row
        Try
            If sampleRow Is Nothing OrElse (Not sampleRow("sys_sample_code").ToString.Equals(eddRow("sys_sample_code"))) Then
                sampleRow = relation.GetParentRow(e.Row)
                If sampleRow Is Nothing Then Return
            End If

            ' Each of the five fields gets its own error or clear, so filling one cell clears only
            ' that cell's error.
            For Each field In field_for_DVA01
                If resultTypeCode_for_DVA01.Contains(Utilities.String.ToUpper(eddRow("result_type_code"))) Then
                    ' For sample types outside the DVA04 list, all three result types need every
                    ' spike field. Example: an SC result on an N sample with null qc_spike_added
                    ' gets the error on that cell.
                    If Not sampleTypeCode_for_DVA04.Contains(Utilities.String.ToUpper(sampleRow("sample_type_code"))) Then
                        If eddRow(field) Is DBNull.Value Then
                            AddError(e.Row, eddRow.Table.Columns(field), EddErrors.QL_V21_SpikeVerify)
                        Else
                            RemoveError(e.Row, eddRow.Table.Columns(field), EddErrors.QL_V21_SpikeVerify)
                        End If
                    ElseIf Utilities.String.ToUpper(eddRow("result_type_code")) = "SUR" Then
                        If eddRow(field) Is DBNull.Value Then
                            AddError(e.Row, eddRow.Table.Columns(field), EddErrors.QL_V21_SpikeVerify)
                        Else
                            RemoveError(e.Row, eddRow.Table.Columns(field), EddErrors.QL_V21_SpikeVerify)
                        End If

                    End If
                Else
                    RemoveError(e.Row, eddRow.Table.Columns(field), EddErrors.QL_V21_SpikeVerify)
                End If
            Next

        Catch ex As Exception
            ' Do Nothing
        End Try
        eddRow = Nothing
    End Sub
    ''' <summary>
    ''' The row's prep_date and prep_time as one Date, joined as GetMeasureDate joins a date and a
    ''' time; Date.MinValue when prep_date is empty.
    ''' </summary>
    Public Function GetPrepDate(ByVal eddRow As DataRow) As Date
        Return JoinDateAndTime(eddRow, "prep_date", "prep_time")
    End Function

    ''' <summary>
    ''' The row's analysis_date and analysis_time as one Date, in the same way.
    ''' </summary>
    Public Function GetAnalysisDate(ByVal eddRow As DataRow) As Date
        Return JoinDateAndTime(eddRow, "analysis_date", "analysis_time")
    End Function

    Private Function JoinDateAndTime(ByVal eddRow As DataRow, ByVal dateColumn As String, ByVal timeColumn As String) As Date
        If eddRow.IsNull(dateColumn) Then
            Return Date.MinValue
        End If
        Return Date.Parse(String.Format("{0} {1}", _
                                        CDate(eddRow(dateColumn)).ToString("yyyy-MM-dd"), _
                                        eddRow(timeColumn)))
    End Function

    ''' <summary>
    ''' Compares the values GetPrepDate and GetAnalysisDate return for the row, only when both
    ''' prep_date and prep_time are set. The error goes on both prep cells; any missing prep part
    ''' clears both.
    ''' </summary>
    Friend Sub DVA02(ByVal e As DataColumnChangeEventArgs)
        If Not e.Row("prep_date") Is DBNull.Value AndAlso Not e.Row("prep_time") Is DBNull.Value Then
            ' Equal values pass; only a prep later than analysis fails. The Err setter disables
            ' this error, so it is tracked but not reported.
            If GetPrepDate(e.Row) > GetAnalysisDate(e.Row) Then
                AddError(e.Row, e.Row.Table.Columns("prep_date"), EddErrors.QA_V22_AnalysisDtGte)
                AddError(e.Row, e.Row.Table.Columns("prep_time"), EddErrors.QA_V22_AnalysisDtGte)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("prep_date"), EddErrors.QA_V22_AnalysisDtGte)
                RemoveError(e.Row, e.Row.Table.Columns("prep_time"), EddErrors.QA_V22_AnalysisDtGte)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("prep_date"), EddErrors.QA_V22_AnalysisDtGte)
            RemoveError(e.Row, e.Row.Table.Columns("prep_time"), EddErrors.QA_V22_AnalysisDtGte)
        End If
    End Sub
    ''' <summary>
    ''' Runs in two phases. First the row's own sample: an FQ or NF class clears the error, and
    ''' anything else adds it provisionally. Then any other row in the same batch whose sample has
    ''' class FQ or NF clears it again.
    ''' </summary>
    Friend Sub DVA03(ByVal e As DataColumnChangeEventArgs, ByVal relation As EarthSoft.EDP.EddRelation)
        Dim eddRow As DataRow = e.Row
        Dim row(), sample(), batchRows() As DataRow
        Dim batchRow As DataRow

        ' This cache lookup sits outside the Try, so a failure here is not swallowed.
        If sampleRow Is Nothing OrElse (Not sampleRow("sys_sample_code").ToString.Equals(e.Row("sys_sample_code"))) Then
            sampleRow = relation.GetParentRow(e.Row)
            If sampleRow Is Nothing Then Return
        End If

        Try
            row = pkg.Tables("rt_sample_type").Select("sample_type_code = '" & sampleRow("sample_type_code") & "'")
            ' An unknown sample type returns before the error is added, leaving the earlier state.
            If row.Length = 0 Then
                Return
            End If
            If Not row(0)("sample_type_class") Is DBNull.Value Then
                If row(0)("sample_type_class") = "FQ" Or row(0)("sample_type_class") = "NF" Then
                    RemoveError(e.Row, e.Row.Table.Columns("test_batch_id"), EddErrors.QA_V23_SdgFormat)
                    Return
                End If
            End If
            AddError(e.Row, e.Row.Table.Columns("test_batch_id"), EddErrors.QA_V23_SdgFormat)
        Catch ex As Exception

        End Try

        batchRows = ZALNERIOLabBCH.Select("test_batch_id = '" & FixQuote(e.Row("test_batch_id").ToString) & "'")
        ' A batch with only this row cannot contain another sample, so a provisionally added error
        ' stays.
        If batchRows.Length <= 1 Then
            Return
        End If

        Try
            ' The first row whose sample or type is not found returns and keeps the error.
            For Each batchRow In batchRows
                sample = relation.ParentTable.Select("sys_sample_code = '" & FixQuote(batchRow("sys_sample_code")) & "'")
                If sample.Length = 0 Then
                    Return
                End If
                row = pkg.Tables("rt_sample_type").Select("sample_type_code = '" & sample(0)("sample_type_code") & "'")
                If row.Length = 0 Then
                    Return
                End If
                ' Example: a batch whose own row's sample type has no FQ/NF class, but which also
                ' holds a row for a sample of class FQ, ends with the error removed.
                If row(0)("sample_type_class") = "FQ" Or row(0)("sample_type_class") = "NF" Then
                    RemoveError(e.Row, e.Row.Table.Columns("test_batch_id"), EddErrors.QA_V23_SdgFormat)
                    Return
                End If
            Next
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Same relation choice, empty-parent guard and cache as DVA01.
    ''' </summary>
    Friend Sub DVA04(ByVal e As DataColumnChangeEventArgs)
        Dim relation As EddRelation
        If usesFSample Then
            relation = FSample_Res
        Else
            relation = LabSMP_Res
        End If

        If relation.ParentTable.Rows.Count <= 0 Then
            Return
        End If

        Dim field As String
        Dim eddRow As DataRow = e.Row
        Try
            If sampleRow Is Nothing OrElse (Not sampleRow("sys_sample_code").ToString.Equals(eddRow("sys_sample_code"))) Then
                sampleRow = relation.GetParentRow(e.Row)
                If sampleRow Is Nothing Then Return
            End If

            For Each field In field_for_DVA04
                ' Only IS and SC results on SD, MSD, BD or BSD samples need all seven fields; the
                ' list also holds BSD, which the message text omits. IS or SC on any other sample
                ' type leaves the cells unchanged, and other result types clear them.
                If resultTypeCode_for_DVA04.Contains(Utilities.String.ToUpper(eddRow("result_type_code"))) Then
                    If sampleTypeCode_for_DVA04.Contains(Utilities.String.ToUpper(sampleRow("sample_type_code"))) Then
                        If eddRow(field) Is DBNull.Value Then
                            AddError(e.Row, eddRow.Table.Columns(field), EddErrors.QL_V24_DupResultLcl)
                        Else
                            RemoveError(e.Row, eddRow.Table.Columns(field), EddErrors.QL_V24_DupResultLcl)
                        End If
                    End If
                Else
                    RemoveError(e.Row, eddRow.Table.Columns(field), EddErrors.QL_V24_DupResultLcl)
                End If
            Next

        Catch ex As Exception
            ' Do Nothing
        End Try
        eddRow = Nothing
    End Sub

    Friend Sub DVA05(ByVal e As DataColumnChangeEventArgs)
        Dim eddRow As DataRow = e.Row
        Dim s() As DataRow
        ' The sample type is matched exactly as stored in rt_sample_type, without upper-casing; no
        ' match returns and leaves the cell unchanged.
        s = pkg.Tables("rt_sample_type").Select("sample_type_code = '" & eddRow("sample_type_code") & "'")
        If s.Length = 0 Then
            Return
        End If

        ' Example: null sample_delivery_group on a sample whose type has class NF gets the error.
        ' The Err setter disables it when usesFSample was True at the time Err was assigned.
        If eddRow("sample_delivery_group") Is DBNull.Value AndAlso (s(0)("sample_type_class") = "FQ" Or s(0)("sample_type_class") = "NF") Then
            AddError(e.Row, e.Row.Table.Columns("sample_delivery_group"), EddErrors.QC_VXX_DataRequired)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("sample_delivery_group"), EddErrors.QC_VXX_DataRequired)
        End If
        eddRow = Nothing
    End Sub
#End Region

    Public Overrides Sub Grid_AfterCellListCloseUp(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' Grid objects are late-bound, which the Object parameters require. Picking a cas_rn from
        ' the drop-down copies chemical_name from the selected list row into the same grid row.
        If e.Cell.Column.Key = "cas_rn" AndAlso e.Cell.Column.ValueList.SelectedRow IsNot Nothing Then
            Dim DataBoundRow As Object = e.Cell.Column.ValueList.SelectedRow
            e.Cell.Row.Cells.Item("chemical_name").Value = DataBoundRow.Cells.Item("chemical_name").Value
        End If
    End Sub

    ''' <summary>
    ''' After a cell edit, asks edp to rerun its update for the cells whose rules depend on the
    ''' edited one, so their error display follows. Example: editing start_depth reruns end_depth,
    ''' matching ERR26.
    ''' </summary>
    Public Overrides Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            Case "qc_original_conc"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_spike_measured"))
            Case "qc_dup_original_conc"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_dup_spike_measured"))
            Case "sample_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_delivery_group"))
                ' Band keys are compared upper-cased, so these extra refreshes run only in the
                ' band whose key matches.
                If e.Cell.Row.Band.Key.ToUpper = "AECOMFSAMPLE" Then
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
                End If
                If e.Cell.Row.Band.Key.ToUpper = "ZALNERIOLABTST" Then
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("subsample_amount"))
                End If
            Case "sample_date"
            Case "result_value"
                ' Matches ERR22 and ERR23, which put their errors on detect_flag, and the unit
                ' rules keyed to these values.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_unit"))
            Case "reporting_detection_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))
            Case "start_depth"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_depth"))
            Case "analysis_location"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_name_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_sample_id"))
            Case "sample_matrix_code"
                ' Refreshes start_depth for ERR25 in the field sample band, and percent_moisture
                ' for DQM01 in the band keyed ZALNERIOLABTST.
                If e.Cell.Row.Band.Key.ToUpper = "AECOMFSAMPLE" Then
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("start_depth"))
                End If
                If e.Cell.Row.Band.Key.ToUpper = "ZALNERIOLABTST" Then
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("percent_moisture"))
                End If
            Case "subsample_amount"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("subsample_amount_unit"))
            ' All ten fields reruns the spike and dup-spike rules, since DVA01 and DVA04 key on
            ' result_type_code.
            Case "result_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_spike_added"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_spike_measured"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_spike_recovery"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_dup_spike_added"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_dup_spike_measured"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_dup_spike_recovery"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_spike_lcl"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_spike_ucl"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_rpd"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_rpd_cl"))
            ' DVA02 places its error on the prep cells, so changing either analysis part refreshes
            ' prep_date in the band keyed ZALNERIOLABTST, the one that holds it.
            Case "analysis_date", "analysis_time"
                If e.Cell.Row.Band.Key.ToUpper = "ZALNERIOLABTST" Then
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("prep_date"))
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Late-bound. For a FormatName of X, the title becomes "Select X EDD File"; only one file can
    ''' be chosen, and the dialog is kept in _OpenDialog.
    ''' </summary>
    Public Overrides Sub SetupOpenFileDialog(ByVal dialog As Object, ByVal FormatName As String)
        dialog.title = String.Format("Select {0} EDD File", FormatName)
        dialog.multiselect = False
        _OpenDialog = dialog
    End Sub


End Class

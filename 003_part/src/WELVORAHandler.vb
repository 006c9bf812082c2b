Imports EarthSoft.EDP
Imports EarthSoft.Common
Imports System.Reflection
Imports System.Text

''' <summary>
''' Validation handler for the format. Column and row change events on the format's tables drive the
''' ERR checks below, which add or remove EddErrors on whole rows or single cells. The public
''' Populate, Get and Convert functions test rows and derive values from them.
''' </summary>
Public Class WELVORAHandler
    Inherits EarthSoft.EDP.EddCustomHandler

    ''' <summary>
    ''' Format definition kept from AddDataHandlers; ERR18 reads the package's rt_well_segment_type
    ''' table through it.
    ''' </summary>
    Private _Efd As EddFormatDefinition
    ''' <summary>
    ''' GpsToolsNET assembly loaded by reflection in the constructor; its types are reached only
    ''' through late-bound objects.
    ''' </summary>
    Private _Assembly As Assembly
    ''' <summary>
    ''' One late-bound Position object, created in the constructor and reused by every ConvertCoord
    ''' call, so each call overwrites the grid, zone, northing and easting set by the call before
    ''' it.
    ''' </summary>
    Private _Position As Object
    ''' <summary>
    ''' Sample type codes that require a parent_sample_code in ERR21; they are matched against the
    ''' upper-cased sample_type_code, so "fd" counts as well.
    ''' </summary>
    Private sampleTypeCode_for_ERR21 As New Specialized.StringCollection
    ''' <summary>
    ''' Table references filled in AddDataHandlers; they stay Nothing until then, so every check
    ''' assumes AddDataHandlers has already run.
    ''' </summary>
    Private FieldSample_v1 As DataTable
    Private WELVORAResults_v1 As DataTable
    Private TestResults_v1 As DataTable
    Private TestResultsQC_v1 As DataTable
    Private Location_v1 As DataTable
    Private Well_v1 As DataTable
    Private HistoricalChemistry_v1 As DataTable
    Private WellConstruction_v1 As DataTable
    ''' <summary>
    ''' Relations from result rows to their parent sample rows: ERR08_09_10 uses them to reach the
    ''' sample date and ERR20 uses them to find a sample's results.
    ''' </summary>
    Private Smp_Trs As EddRelation
    Private Smp_TrsQc As EddRelation
    ''' <summary>
    ''' Last sample row found by ERR08_09_10, kept between calls so consecutive results with the
    ''' same sys_sample_code skip the relation lookup.
    ''' </summary>
    Private sampleRow As DataRow
    Private resultChecker As Checks.Result
    ''' <summary>
    ''' Lab qualifiers that forbid reportable_result = YES in ERR02; the whole lab_qualifiers value
    ''' must equal one entry, so "E" matches but a combined value such as "EJ" does not.
    ''' </summary>
    Private qualifiers As New Specialized.StringCollection
    ''' <summary>
    ''' Filled by CheckTestBatch_v1 through String.Format over a TestBatch row's ItemArray, so the
    ''' placeholders pick values by column position: 0, 1, 2, 3 and 5.
    ''' </summary>
    Private Const TEST_CRITERIA As String = "sys_sample_code = '{0}' AND lab_anl_method_name = '{1}' AND analysis_date = '{2}' AND total_or_dissolved = '{3}' AND test_type = '{5}'"
    'This code section will error check the new EDD data file format.

    Public Sub New()
        ' The lookup lists are filled before any handler can run; ERR21 and ERR02 read them on
        ' every relevant column change.
        sampleTypeCode_for_ERR21.Add("BD")
        sampleTypeCode_for_ERR21.Add("FD")
        sampleTypeCode_for_ERR21.Add("FR")
        sampleTypeCode_for_ERR21.Add("FS")
        sampleTypeCode_for_ERR21.Add("LR")
        sampleTypeCode_for_ERR21.Add("MS")
        sampleTypeCode_for_ERR21.Add("SD")
        sampleTypeCode_for_ERR21.Add("MSD")

        qualifiers.Add("E")
        qualifiers.Add("G")
        qualifiers.Add("P")
        qualifiers.Add("R")

        resultChecker = New Checks.Result(Me)

        Try
            ' The GPS library is loaded by assembly name and must resolve at runtime, or the
            ' handler cannot be constructed, because every failure below is rethrown.
            _Assembly = Assembly.Load("GpsToolsNET")
            Dim lic As Object = _Assembly.CreateInstance("GpsToolsNET.License")
            ' CreateInstance returns Nothing when the type is absent from the loaded assembly;
            ' that case gets a marker message so the Catch can recognise it.
            If lic Is Nothing Then
                Throw New Exception("dll not found.")
            End If
            lic.LicenseKey = "YOUR_GPSTOOLS_LICENSE_KEY"
            ' The Position instance is created after the license object is set up; ConvertCoord
            ' works only through this instance.
            _Position = _Assembly.CreateInstance("GpsToolsNET.Position")
        Catch ex As Exception
            ' Only the marker message from above is replaced with the text naming the file; any
            ' other exception, including a failed Assembly.Load, propagates as is.
            If ex.Message = "dll not found." Then
                Throw New Exception("The file GpsToolsNET.dll may not be found.")
            End If
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Gives display text for the handler's own codes; other codes the checks raise, such as ERR65,
    ''' ERR66, ERR69 and ERR74, fall through to the base handler. The number in parentheses is the
    ''' rule number, not the code: ERR04 shows 20, matching the ERR20 method that raises it.
    ''' </summary>
    Public Overrides Function ErrorMessage(ByVal err As EddErrors) As String
        Select Case err
            Case EddErrors.ERR01
                Return "Reportable_result cannot be 'Yes' where organic_yn=Y and lab_qualifiers=B. (1)"
            Case EddErrors.ERR02
                Return "Reportable_result cannot be 'Yes' where lab_qualifiers=E, G, P, or R. (2)"
            Case EddErrors.ERR03
                Return "Measurement_date cannot precede calibration_date. (3)"
            Case EddErrors.ERR04
                Return "Sample must have related test/result. (20)"
            Case EddErrors.ERR05
                Return "Reporting_detection_limit cannot be null when detect_flag=N. (5)"
            Case EddErrors.ERR06
                Return "Result_value is required where detect_flag=Y. (6)"
            Case EddErrors.ERR07
                Return "Cannot be less than the original concentration. (7)"
            Case EddErrors.ERR08
                Return "Sys_loc_code is required where sample_type_code=N. (8)"
            Case EddErrors.ERR09
                Return "Date cannot precede sample_date. (9)"
            Case EddErrors.ERR10
                Return "Parent_sample_code is required where sample_type_code=BD, FD, FR, FS, LR, MS, SD, or MSD. (10)"
            Case Else
                Return MyBase.ErrorMessage(err)
        End Select
    End Function

    ''' <summary>
    ''' Called with the format definition before any data is checked. It caches tables and relations
    ''' and wires the event handlers. ColumnChanged fires after a value is stored, so each check
    ''' reads the current values of every column in the row.
    ''' </summary>
    Public Overrides Sub AddDataHandlers(ByRef Efd As EddFormatDefinition)
        _Efd = Efd
        FieldSample_v1 = Efd.Tables("FieldSample_v1")
        TestResults_v1 = Efd.Tables("TestResults_v1")
        TestResultsQC_v1 = Efd.Tables("TestResultsQC_v1")
        Location_v1 = Efd.Tables("Location_v1")
        Well_v1 = Efd.Tables("Well_v1")
        WELVORAResults_v1 = Efd.Tables("WELVORAResults_v1")
        WellConstruction_v1 = Efd.Tables("WellConstruction_v1")
        Efd.CustomHandler.CommentIndicator = New String() {"$"}
        HistoricalChemistry_v1 = Efd.Tables("HistoricalChemistry_v1")
        AddHandler FieldSample_v1.ColumnChanged, AddressOf CheckFieldSample_v1

        AddHandler TestResults_v1.ColumnChanged, AddressOf CheckTestResults_v1
        AddHandler TestResultsQC_v1.ColumnChanged, AddressOf CheckTestResultsQC_v1
        AddHandler Location_v1.ColumnChanged, AddressOf CheckLocation_v1
        AddHandler WELVORAResults_v1.ColumnChanged, AddressOf CheckWELVORAResults_v1
        ' TestBatch and FieldSample rows are checked per row (RowChanged), because their rules
        ' compare the whole row against other tables rather than one column.
        AddHandler Efd.Tables("TestBatch_v1").RowChanged, AddressOf CheckTestBatch_v1
        AddHandler Well_v1.ColumnChanged, AddressOf CheckWell_v1
        AddHandler WellConstruction_v1.ColumnChanged, AddressOf CheckWellConstruction_v1
        AddHandler FieldSample_v1.RowChanged, AddressOf ERR20
        AddHandler HistoricalChemistry_v1.ColumnChanged, AddressOf CheckHistoricalChemistry_v1
        AddHandler Efd.Tables("HistoricalLocation_v1").ColumnChanged, AddressOf CheckHistoricalLocation_v1

        ' Parent relations are fetched by constraint name. ERR08_09_10 and ERR20 move between
        ' sample and result rows through them.
        Smp_Trs = CType(TestResults_v1, EddTable).ParentRelations("FK_TestResults_v1_LabSample_v1")
        Smp_TrsQc = CType(TestResultsQC_v1, EddTable).ParentRelations("FK_TestResultsQC_v1_LabSample_v1")

        ' Each well construction lookup is replaced with the distinct values of its own column, so
        ' segment_type and material_type_code are validated one at a time; ERR18 checks whether
        ' the pair is valid.
        Dim newLookup As DataTable = CType(WellConstruction_v1.Columns("segment_type"), EddColumn).Lookup.ToTable(True, "segment_type")
        CType(WellConstruction_v1.Columns("segment_type"), EddColumn).Lookup = New EddLookup(newLookup, "segment_type")

        newLookup = CType(WellConstruction_v1.Columns("material_type_code"), EddColumn).Lookup.ToTable(True, "material_type_code")
        CType(WellConstruction_v1.Columns("material_type_code"), EddColumn).Lookup = New EddLookup(newLookup, "material_type_code")
    End Sub

    ''' <summary>
    ''' Dispatch is on the lower-cased column name, so each change reruns every rule that reads that
    ''' column. sample_type_code feeds both the sys_loc_code rule (ERR19) and the parent code rule
    ''' (ERR21).
    ''' </summary>
    Private Sub CheckFieldSample_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "sys_loc_code"
                ERR19(e)
            Case "sample_type_code"
                ERR19(e)
                ERR21(e)
            Case "parent_sample_code"
                ERR21(e)
            Case "sample_date"

        End Select
    End Sub

    ''' <summary>
    ''' All four columns rerun ERR32, because its outcome depends on result_value, result_unit,
    ''' screen_result and cas_rn together.
    ''' </summary>
    Private Sub CheckWELVORAResults_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "result_value"
                ERR32(e)
            Case "screen_result"
                ERR32(e)
            Case "result_unit"

                ERR32(e)
            Case "cas_rn"
                ERR32(e)
        End Select
    End Sub

    ''' <summary>
    ''' Dates go to ERR08_09_10 with the lab result relation, and the lab field list goes to ERR25.
    ''' Select Case runs only the first matching branch, so a change to lab_qualifiers runs ERR30
    ''' in its own branch, before the later ERR30 branch.
    ''' </summary>
    Private Sub CheckTestResults_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "reportable_result"
                ERR02(e)
            Case "lab_qualifiers"
                ERR02(e)
                ERR30(e)
            Case "organic_yn"
            Case "analysis_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_Trs)
            Case "prep_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_Trs)
            Case "leachate_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_Trs)
            Case "result_value"
                ERR22(e)
            Case "detect_flag"
                ERR22(e)
                ERR23(e)
            Case "reporting_detection_limit"
                ERR23(e)
            Case "analysis_location", "lab_name_code", "qc_level", "lab_sample_id", "lab_matrix_code", "dilution_factor"
                ERR25(e)
            Case "interpreted_qualifiers", "validator_qualifiers", "lab_qualifiers"
                ERR30(e)
        End Select
    End Sub

    ''' <summary>
    ''' Same dispatch as CheckTestResults_v1, except that dates are compared through the QC relation
    ''' Smp_TrsQc.
    ''' </summary>
    Private Sub CheckTestResultsQC_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "reportable_result"
                ERR02(e)
            Case "lab_qualifiers"
                ERR02(e)
                ERR30(e)
            Case "organic_yn"
            Case "analysis_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)
            Case "prep_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)
            Case "leachate_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)
            Case "result_value"
                ERR22(e)
            Case "detect_flag"
                ERR22(e)
                ERR23(e)
            Case "reporting_detection_limit"
                ERR23(e)
            Case "analysis_location", "lab_name_code", "qc_level", "lab_sample_id", "lab_matrix_code", "dilution_factor"
                ERR25(e)
            Case "interpreted_qualifiers", "validator_qualifiers", "lab_qualifiers"
                ERR30(e)
        End Select
    End Sub

    ''' <summary>
    ''' Any datum column change reruns ERR27, since whether datum_start_date is required depends on
    ''' all of them; either screen depth reruns ERR28.
    ''' </summary>
    Private Sub CheckLocation_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "datum_start_date", "datum_value", "datum_unit", "step_or_linear", "datum_collection_method_code", "datum_desc"
                ERR27(e)
            Case "depth_to_bottom_of_screen", "depth_to_top_of_screen"
                ERR28(e)
        End Select
    End Sub

    Private Sub CheckWell_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "datum_start_date", "datum_value", "datum_unit", "step_or_linear", "datum_collection_method_code", "datum_desc"
                ERR27(e)
        End Select
    End Sub

    ''' <summary>
    ''' Either half of the segment and material pair reruns ERR18, which checks the combination.
    ''' </summary>
    Private Sub CheckWellConstruction_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "segment_type", "material_type_code"
                ERR18(e)
        End Select
    End Sub

    ''' <summary>
    ''' Checks that a test batch row refers to an existing result. The batch row's values fill
    ''' TEST_CRITERIA, and the row gets ERR65 unless TestResults_v1 or TestResultsQC_v1 has a
    ''' matching row.
    ''' </summary>
    Private Sub CheckTestBatch_v1(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        ' Detached rows are not part of the table yet, so they are not checked.
        If e.Row.RowState = DataRowState.Detached Then
            Return
        End If

        Dim values As Object() = e.Row.ItemArray
        For i As Integer = 0 To values.Length - 1
            ' Single quotes are doubled so text such as O'Brien cannot end the quoted literal in
            ' the filter; it becomes O''Brien.
            If TypeOf values(i) Is String Then values(i) = CStr(values(i)).Replace("'", "''")
        Next
        Dim sCriteria As String = String.Format(TEST_CRITERIA, values)
        ' DataTable.Select reads '#' as a date delimiter, so rows whose values contain one are not
        ' checked and keep any earlier flag.
        If sCriteria.IndexOf("#") >= 0 Then
            Return
        End If

        ' A match in either table clears the flag; a batch row that matches only a QC result still
        ' passes.
        If TestResults_v1.Select(sCriteria).Length > 0 OrElse TestResultsQC_v1.Select(sCriteria).Length > 0 Then
            RemoveError(e.Row, EddErrors.ERR65)
        Else
            AddError(e.Row, EddErrors.ERR65)
        End If
    End Sub

    ''' <summary>
    ''' Historical chemistry rows carry sample and result columns together, so the analysis date is
    ''' compared with sample_date on the same row by ERR08ForHistChem instead of through a relation.
    ''' </summary>
    Private Sub CheckHistoricalChemistry_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "reportable_result"
                ERR02(e)
            Case "lab_qualifiers"
                ERR02(e)
                ERR30(e)
            Case "organic_yn"
            Case "analysis_date"
                ERR08ForHistChem(e)
            Case "sample_date"
                ERR08ForHistChem(e)
            Case "sys_loc_code"
                ERR19(e)
            Case "sample_type_code"
                ERR19(e)
                ERR21(e)
            Case "parent_sample_code"
                ERR21(e)
                ERR24(e)
            Case "result_value"
                ERR22(e)
            Case "detect_flag"
                ERR22(e)
                ERR23(e)
            Case "reporting_detection_limit"
                ERR23(e)
            Case "analysis_location", "qc_level"
                ERR26(e)
            Case "interpreted_qualifiers", "validator_qualifiers", "lab_qualifiers"
                ERR30(e)
        End Select
    End Sub

    ''' <summary>
    ''' Screen depth rule for historical locations, the same ERR28 check Location_v1 uses.
    ''' </summary>
    Private Sub CheckHistoricalLocation_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "depth_to_bottom_of_screen", "depth_to_top_of_screen"
                ERR28(e)
        End Select
    End Sub

    ''' <summary>
    ''' Raises ERR02 on reportable_result. For example, lab_qualifiers "g" with reportable_result
    ''' "yes" upper-cases to a match and is flagged; with lab_qualifiers "J" or null, any earlier
    ''' ERR02 is cleared. Every path adds or removes the error, so the flag always reflects the
    ''' current pair.
    ''' </summary>
    Private Sub ERR02(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If row.Item("lab_qualifiers") IsNot DBNull.Value AndAlso qualifiers.IndexOf(row.Item("lab_qualifiers").ToUpper()) >= 0 Then
            If row.Item("reportable_result") IsNot DBNull.Value AndAlso row.Item("reportable_result").ToUpper() = "YES" Then
                AddError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.ERR02)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.ERR02)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.ERR02)
        End If
    End Sub

    ''' <summary>
    ''' Raises ERR09 on the changed date column when that date is earlier than the parent sample's
    ''' sample_date. An analysis_date one day before sample_date is flagged; equal dates pass,
    ''' because the comparison is strict.
    ''' </summary>
    Private Sub ERR08_09_10(ByVal e As DataColumnChangeEventArgs, ByVal date_field As String, ByVal relation As EddRelation)
        'If no data in field_sample_v1 table, skip the check. e.g. Water minimum QC
        If FieldSample_v1.Rows.Count <= 0 Then Return
        Dim row As DataRow = e.Row
        Try
            ' The cached sample row is reused while sys_sample_code stays the same; otherwise the
            ' parent is looked up through the given relation. When no parent exists, the check
            ' returns without touching any flag.
            If sampleRow Is Nothing OrElse Not sampleRow.Item("sys_sample_code").ToString().Equals(row.Item("sys_sample_code")) Then
                sampleRow = relation.GetParentRow(e.Row)
                If sampleRow Is Nothing Then Return
            End If

            ' A null date on either side clears the flag.
            If row.Item(date_field) IsNot DBNull.Value AndAlso _
                sampleRow.Item("sample_date") IsNot DBNull.Value AndAlso _
                CDate(row.Item(date_field)) < CDate(sampleRow.Item("sample_date")) Then
                AddError(e.Row, row.Table.Columns(date_field), EddErrors.ERR09)
            Else
                RemoveError(e.Row, row.Table.Columns(date_field), EddErrors.ERR09)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Same rule as ERR08_09_10, but both dates are on the same row. A value CDate cannot convert
    ''' is caught, and the current flags are left as they are.
    ''' </summary>
    Friend Sub ERR08ForHistChem(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row

        Try
            If row.Item("sample_date") IsNot DBNull.Value AndAlso row.Item("analysis_date") IsNot DBNull.Value AndAlso _
                CDate(row.Item("analysis_date")) < CDate(row.Item("sample_date")) Then
                AddError(e.Row, row.Table.Columns("analysis_date"), EddErrors.ERR09)
            Else
                RemoveError(e.Row, row.Table.Columns("analysis_date"), EddErrors.ERR09)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Flags both segment_type and material_type_code with ERR69 when the pair is not a row of
    ''' rt_well_segment_type. It checks only when both are filled, and clears both otherwise; two
    ''' values that are each valid alone but not listed together get both cells flagged.
    ''' </summary>
    Friend Sub ERR18(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If row.IsNull("segment_type") = False AndAlso row.IsNull("material_type_code") = False Then
            ' Quotes are doubled in both values so they stay inside the filter literals.
            Dim rows As DataRow() = _Efd.package.Tables("rt_well_segment_type").Select(String.Format("segment_type='{0}' and material_type_code='{1}'", row.Item("segment_type").ToString().Replace("'", "''"), row.Item("material_type_code").ToString().Replace("'", "''")))
            If rows.Length = 0 Then
                AddError(e.Row, e.Row.Table.Columns("segment_type"), EddErrors.ERR69)
                AddError(e.Row, e.Row.Table.Columns("material_type_code"), EddErrors.ERR69)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("segment_type"), EddErrors.ERR69)
                RemoveError(e.Row, e.Row.Table.Columns("material_type_code"), EddErrors.ERR69)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("segment_type"), EddErrors.ERR69)
            RemoveError(e.Row, e.Row.Table.Columns("material_type_code"), EddErrors.ERR69)
        End If

    End Sub

    ''' <summary>
    ''' Raises ERR08 on sys_loc_code: a sample of type N, in any case, must have a location. Other
    ''' types, and N with a location, clear it.
    ''' </summary>
    Friend Sub ERR19(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If row.Item("sample_type_code") IsNot DBNull.Value AndAlso Utilities.String.ToUpper(row.Item("sample_type_code")) = "N" AndAlso row.Item("sys_loc_code") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR08)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR08)
        End If
    End Sub

    ''' <summary>
    ''' Row-level rule ERR04: each field sample needs at least one child row in the lab or QC
    ''' results. When both result tables are empty the rule is skipped, so a file with samples only
    ''' passes.
    ''' </summary>
    Public Sub ERR20(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If TestResults_v1.Rows.Count + TestResultsQC_v1.Rows.Count = 0 Then
            RemoveError(e.Row, EddErrors.ERR04)
        ElseIf Smp_Trs.GetChildRows(e.Row).Length > 0 OrElse _
            Smp_TrsQc.GetChildRows(e.Row).Length > 0 Then
            RemoveError(e.Row, EddErrors.ERR04)
        Else
            AddError(e.Row, EddErrors.ERR04)
        End If
    End Sub

    ''' <summary>
    ''' Raises ERR10 on parent_sample_code when it is null and the upper-cased sample_type_code is
    ''' in sampleTypeCode_for_ERR21. Type "ms" without a parent is flagged; type "N" never is.
    ''' </summary>
    Friend Sub ERR21(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row

        If row.Item("parent_sample_code") Is DBNull.Value AndAlso _
            row.Item("sample_type_code") IsNot DBNull.Value AndAlso _
            sampleTypeCode_for_ERR21.Contains(row.Item("sample_type_code").ToUpper()) Then
            AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR10)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR10)
        End If
    End Sub

    ''' <summary>
    ''' Raises ERR06 on detect_flag when a detected (Y) result of type TRG or TIC has no
    ''' result_value. Other result types, or a null result_type_code, always clear it.
    ''' </summary>
    Friend Sub ERR22(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row

        If row.IsNull("detect_flag") = False AndAlso _
            Utilities.String.ToUpper(row.Item("detect_flag")) = "Y" AndAlso _
            row.IsNull("result_value") AndAlso row.IsNull("result_type_code") = False AndAlso _
            (Utilities.String.ToUpper(row.Item("result_type_code")) = "TRG" Or Utilities.String.ToUpper(row.Item("result_type_code")) = "TIC") Then
            AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR06)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR06)
        End If
    End Sub

    ''' <summary>
    ''' Raises ERR05 on detect_flag when a non-detect (N) result of type TRG, TIC or SC has no
    ''' reporting_detection_limit. resultType stays empty when result_type_code is null, so such
    ''' rows always pass.
    ''' </summary>
    Friend Sub ERR23(ByVal e As DataColumnChangeEventArgs)
        Dim resultType As String = String.Empty
        Dim row As DataRow = e.Row

        If row.IsNull("result_type_code") = False Then
            resultType = Utilities.String.ToUpper(row.Item("result_type_code").ToString)
        End If

        If row.IsNull("detect_flag") = False AndAlso Utilities.String.ToUpper(row.Item("detect_flag")) = "N" AndAlso _
            (resultType = "TRG" OrElse resultType = "TIC" OrElse resultType = "SC") Then
            If row.IsNull("reporting_detection_limit") Then
                AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR05)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR05)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR05)
        End If
    End Sub

    ''' <summary>
    ''' Raises ERR65 on parent_sample_code unless some HistoricalChemistry_v1 row has that code as
    ''' sys_sample_code. An empty or null parent code skips the check and leaves any earlier flag in
    ''' place.
    ''' </summary>
    Friend Sub ERR24(ByVal e As DataColumnChangeEventArgs)
        If e.Row.Item("parent_sample_code").ToString() <> "" Then
            If HistoricalChemistry_v1.Select("sys_sample_code='" & e.Row.Item("parent_sample_code").ToString.Replace("'", "''") + "'").Length = 0 Then
                AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR65)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR65)
            End If
        End If
    End Sub

    ''' <summary>
    ''' When analysis_location is null or anything other than exactly "FI" (case-sensitive), each of
    ''' the five lab columns gets ERR66 if it is null. For "FI", all five flags are cleared. For
    ''' example, "LB" with only dilution_factor null flags just dilution_factor.
    ''' </summary>
    Friend Sub ERR25(ByVal e As DataColumnChangeEventArgs)
        If e.Row("analysis_location") Is DBNull.Value OrElse Not e.Row("analysis_location").ToString.Equals("FI") Then
            If e.Row.IsNull("lab_name_code") Then
                AddError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.ERR66)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.ERR66)
            End If

            If e.Row.IsNull("qc_level") Then
                AddError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.ERR66)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.ERR66)
            End If

            If e.Row.IsNull("lab_sample_id") Then
                AddError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.ERR66)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.ERR66)
            End If

            If e.Row.IsNull("lab_matrix_code") Then
                AddError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.ERR66)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.ERR66)
            End If


            If e.Row.IsNull("dilution_factor") Then
                AddError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.ERR66)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.ERR66)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.ERR66)
            RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.ERR66)
            RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.ERR66)
            RemoveError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.ERR66)
            RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.ERR66)
        End If
    End Sub
    ''' <summary>
    ''' Historical chemistry form of ERR25, which requires only qc_level when the analysis is not at
    ''' location "FI".
    ''' </summary>
    Friend Sub ERR26(ByVal e As DataColumnChangeEventArgs)
        If e.Row("analysis_location") Is DBNull.Value OrElse Not e.Row("analysis_location").ToString.Equals("FI") Then
            If e.Row.IsNull("qc_level") Then
                AddError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.ERR66)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.ERR66)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.ERR66)
        End If
    End Sub

    ''' <summary>
    ''' Raises ERR66 on datum_start_date once any of datum_value, datum_unit, step_or_linear,
    ''' datum_collection_method_code or datum_desc is filled. When all five are null the date is
    ''' optional and the flag is cleared.
    ''' </summary>
    Friend Sub ERR27(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row

        If row.Item("datum_value") Is DBNull.Value AndAlso _
            row.Item("datum_unit") Is DBNull.Value AndAlso _
            row.Item("step_or_linear") Is DBNull.Value AndAlso _
            row.Item("datum_collection_method_code") Is DBNull.Value AndAlso _
            row.Item("datum_desc") Is DBNull.Value Then
            RemoveError(e.Row, row.Table.Columns("datum_start_date"), EddErrors.ERR66)
        ElseIf row.Item("datum_start_date") Is DBNull.Value Then
            AddError(e.Row, row.Table.Columns("datum_start_date"), EddErrors.ERR66)
        Else
            RemoveError(e.Row, row.Table.Columns("datum_start_date"), EddErrors.ERR66)
        End If
    End Sub

    ''' <summary>
    ''' Raises ERR66 on depth_to_top_of_screen when a bottom depth is given without a top; a top
    ''' alone, or neither, passes.
    ''' </summary>
    Friend Sub ERR28(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row

        If row.Item("depth_to_bottom_of_screen") IsNot DBNull.Value AndAlso row.Item("depth_to_top_of_screen") Is DBNull.Value Then
            AddError(e.Row, row.Table.Columns("depth_to_top_of_screen"), EddErrors.ERR66)
        Else
            RemoveError(e.Row, row.Table.Columns("depth_to_top_of_screen"), EddErrors.ERR66)
        End If
    End Sub

    ''' <summary>
    ''' Raises ERR66 on interpreted_qualifiers when lab_qualifiers or validator_qualifiers has a
    ''' value; with both null it is optional.
    ''' </summary>
    Friend Sub ERR30(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row

        If row.Item("lab_qualifiers") IsNot DBNull.Value OrElse row.Item("validator_qualifiers") IsNot DBNull.Value Then
            If row.Item("interpreted_qualifiers") Is DBNull.Value Then
                AddError(e.Row, row.Table.Columns("interpreted_qualifiers"), EddErrors.ERR66)
            Else
                RemoveError(e.Row, row.Table.Columns("interpreted_qualifiers"), EddErrors.ERR66)
            End If
        Else
            RemoveError(e.Row, row.Table.Columns("interpreted_qualifiers"), EddErrors.ERR66)
        End If
    End Sub
    'ERR32 checks result value, result_unit, screen result, cas_rn
    Friend Sub ERR32(ByVal e As DataColumnChangeEventArgs)
        ' Works in two stages: first it sets the ERR66 requirements by whether result_value is the
        ' word "other", then it checks result_value as a number. The last three lines clear ERR66
        ' from any of the three columns that hold text, so only empty required columns stay
        ' flagged.
        Dim row As DataRow = e.Row
        Dim testNum As Double
        Dim result_value As String = row("result_value").ToString()

        ' "other", in any case, marks a screening outcome: screen_result becomes required and
        ' result_unit and cas_rn do not. Any other value, empty included, requires result_unit and
        ' cas_rn instead.
        If result_value <> String.Empty AndAlso result_value.ToLower.Equals("other") Then
            RemoveError(e.Row, row.Table.Columns("cas_rn"), EddErrors.ERR66)
            RemoveError(e.Row, row.Table.Columns("result_unit"), EddErrors.ERR66)
            AddError(e.Row, row.Table.Columns("screen_result"), EddErrors.ERR66)
            RemoveError(e.Row, row.Table.Columns("result_value"), EddErrors.ERR74)

        Else
            AddError(e.Row, row.Table.Columns("result_unit"), EddErrors.ERR66)
            RemoveError(e.Row, row.Table.Columns("screen_result"), EddErrors.ERR66)
            AddError(e.Row, row.Table.Columns("cas_rn"), EddErrors.ERR66)

        End If

        ' Raises ERR74 when result_value is not empty, not a number Double.TryParse accepts in the
        ' current culture, and not "other". "12.5" passes; "<5" is flagged.
        If result_value <> String.Empty AndAlso Double.TryParse(result_value, testNum) = False AndAlso _
                    Not (result_value.ToString.ToLower.Equals("other")) Then
            AddError(e.Row, row.Table.Columns("result_value"), EddErrors.ERR74)
        Else
            RemoveError(e.Row, row.Table.Columns("result_value"), EddErrors.ERR74)
        End If

        ' For example, result_value "12.5" with result_unit "mg/L" and cas_rn empty ends with only
        ' cas_rn keeping ERR66.
        If row("result_unit").ToString() <> String.Empty Then RemoveError(e.Row, row.Table.Columns("result_unit"), EddErrors.ERR66)
        If row("screen_result").ToString() <> String.Empty Then RemoveError(e.Row, row.Table.Columns("screen_result"), EddErrors.ERR66)
        If row("cas_rn").ToString() <> String.Empty Then RemoveError(e.Row, row.Table.Columns("cas_rn"), EddErrors.ERR66)
    End Sub

    ''' <summary>
    ''' After a grid edit, reruns the cell update for the other cells whose rules read the edited
    ''' column, so their error marks follow the new value; editing detect_flag refreshes
    ''' result_value and reporting_detection_limit. Any exception is caught, so an edit is never
    ''' blocked here.
    ''' </summary>
    Public Overrides Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        Try
            Select Case e.Cell.Column.Key.ToLower
                Case "reportable_result"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_qualifiers"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("organic_yn"))
                Case "lab_qualifiers"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("organic_yn"))
                Case "organic_yn"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_qualifiers"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
                Case "sys_loc_code"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_type_code"))
                Case "sample_type_code"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
                Case "parent_sample_code"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_type_code"))
                ' result_value also refreshes itself along with its ERR32 partners.
                Case "result_value"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("cas_rn"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("screen_result"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_unit"))
                Case "detect_flag"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
                Case "reporting_detection_limit"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
                Case "sample_date"
                Case "datum_value", "datum_unit", "step_or_linear", "datum_collection_method_code", "datum_desc"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_start_date"))
                ' Both pair cells are refreshed so ERR18's marks on segment_type and
                ' material_type_code change together.
                Case "segment_type", "material_type_code"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("segment_type"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("material_type_code"))
            End Select
        Catch ex As Exception
            'pass errors now...
        End Try
    End Sub
    ''' <summary>
    ''' True when a table name contains "LOC" and datum_start_date is filled, when it contains "WEL"
    ''' and start_date is filled, or when any of the five datum detail columns is filled. The name
    ''' is matched upper-cased.
    ''' </summary>
    Public Function Populate_dt_measure_datum(ByVal eddRow As DataRow) As Boolean
        If eddRow.Table.TableName.ToUpper.IndexOf("LOC") >= 0 AndAlso Not eddRow.IsNull("datum_start_date") Then
            Return True
        ElseIf eddRow.Table.TableName.ToUpper.IndexOf("WEL") >= 0 AndAlso Not eddRow.IsNull("start_date") Then
            Return True
        ElseIf Not eddRow.IsNull("datum_value") OrElse _
        Not eddRow.IsNull("datum_unit") OrElse _
        Not eddRow.IsNull("datum_desc") OrElse _
        Not eddRow.IsNull("step_or_linear") OrElse _
        Not eddRow.IsNull("datum_collection_method_code") Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' True as soon as any static property column, geo_sample_code included, holds a value; a row
    ''' with all of them null gives False.
    ''' </summary>
    Public Function Populate_dt_static_props(ByVal eddRow As DataRow) As Boolean
        If eddRow.Item("geo_sample_code") IsNot DBNull.Value OrElse _
            eddRow.Item("e") IsNot DBNull.Value OrElse _
            eddRow.Item("e_max") IsNot DBNull.Value OrElse _
            eddRow.Item("e_min") IsNot DBNull.Value OrElse _
            eddRow.Item("n") IsNot DBNull.Value OrElse _
            eddRow.Item("specific_gravity") IsNot DBNull.Value OrElse _
            eddRow.Item("w") IsNot DBNull.Value OrElse _
            eddRow.Item("opt_w") IsNot DBNull.Value OrElse _
            eddRow.Item("s") IsNot DBNull.Value OrElse _
            eddRow.Item("k") IsNot DBNull.Value OrElse _
            eddRow.Item("k_unit") IsNot DBNull.Value OrElse _
            eddRow.Item("unit_wt") IsNot DBNull.Value OrElse _
            eddRow.Item("sat_unit_wt") IsNot DBNull.Value OrElse _
            eddRow.Item("dry_unit_wt") IsNot DBNull.Value OrElse _
            eddRow.Item("dry_unit_wt_max") IsNot DBNull.Value OrElse _
            eddRow.Item("dry_unit_wt_min") IsNot DBNull.Value OrElse _
            eddRow.Item("density_unit") IsNot DBNull.Value OrElse _
            eddRow.Item("rel_density") IsNot DBNull.Value OrElse _
            eddRow.Item("rel_compaction") IsNot DBNull.Value OrElse _
            eddRow.Item("consistency") IsNot DBNull.Value OrElse _
            eddRow.Item("organic_carbon") IsNot DBNull.Value OrElse _
            eddRow.Item("organic_carbon_unit") IsNot DBNull.Value OrElse _
            eddRow.Item("material_type") IsNot DBNull.Value OrElse _
            eddRow.Item("geologic_unit_code") IsNot DBNull.Value Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same test over the Atterberg limit columns and geo_sample_code.
    ''' </summary>
    Public Function Populate_dt_atterberg(ByVal eddRow As DataRow) As Boolean
        If eddRow.Item("geo_sample_code") IsNot DBNull.Value OrElse _
            eddRow.Item("liquid_limit") IsNot DBNull.Value OrElse _
            eddRow.Item("plastic_limit") IsNot DBNull.Value OrElse _
            eddRow.Item("shrinkage_limit") IsNot DBNull.Value OrElse _
            eddRow.Item("flow_index") IsNot DBNull.Value OrElse _
            eddRow.Item("plasticity_index") IsNot DBNull.Value OrElse _
            eddRow.Item("activity") IsNot DBNull.Value Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Picks the name column for the row's table, with the table name compared case-insensitively,
    ''' and returns its value cut to the first 20 characters. A 25-character name returns characters
    ''' 1 to 20; a shorter name or null is returned unchanged.
    ''' </summary>
    Public Function HandleSubcontractorLongNames(ByVal eddRow As DataRow) As Object
        Dim fieldName As String
        Select Case eddRow.Table.TableName.ToUpper()
            Case "Location_v1".ToUpper()
                fieldName = "subcontractor_name_code"
            Case "TestResults_v1".ToUpper(), "TestResultsQC_v1".ToUpper()
                fieldName = "lab_name_code"
            Case "Well_v1".ToUpper()
                fieldName = "construct_contractor"
        End Select

        If eddRow.Item(fieldName) IsNot DBNull.Value AndAlso eddRow.Item(fieldName).length > 20 Then
            Return CStr(eddRow.Item(fieldName)).Substring(0, 20)
        End If

        Return eddRow.Item(fieldName)
    End Function

    ''' <summary>
    ''' True when any coordinate detail column holds a value.
    ''' </summary>
    Public Function Populate_dt_coordinate(ByVal eddRow As DataRow) As Boolean
        If eddRow.IsNull("observation_date") = False OrElse _
            eddRow.IsNull("source_scale") = False OrElse _
            eddRow.IsNull("subcontractor_name_code") = False OrElse _
            eddRow.IsNull("horz_accuracy_value") = False OrElse _
            eddRow.IsNull("horz_accuracy_unit") = False OrElse _
            eddRow.IsNull("horz_datum_code") = False OrElse _
            eddRow.IsNull("horz_collect_method_code") = False OrElse _
            eddRow.IsNull("elev_accuracy_value") = False OrElse _
            eddRow.IsNull("elev_accuracy_unit") = False OrElse _
            eddRow.IsNull("elev_datum_code") = False OrElse _
            eddRow.IsNull("elev_collect_method_code") = False OrElse _
            eddRow.IsNull("verification_code") = False OrElse _
            eddRow.IsNull("reference_point") = False OrElse _
            eddRow.IsNull("geometric_type_code") = False OrElse _
            eddRow.IsNull("rank") = False OrElse _
            eddRow.IsNull("alt_y_coord") = False OrElse _
            eddRow.IsNull("alt_x_coord") = False Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Each of these returns True only when its single column has a value.
    ''' </summary>
    Public Function Populate_rt_company(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("subcontractor_name_code")
    End Function

    Public Function Populate_construct_contractor(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("construct_contractor")
    End Function

    Public Function Populate_lab_name_code(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("lab_name_code")
    End Function

    Public Function Populate_dt_well_segment(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("depth_to_top_of_screen")
    End Function

    ''' <summary>
    ''' Returns the result_value text unchanged and, when it parses as a Double, also writes that
    ''' number to the target row's result_numeric. "0.05" sets 0.05; "ND" or empty leaves
    ''' result_numeric untouched.
    ''' </summary>
    Public Function GetResultValue(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim testNum As Double
        Dim result_value As String

        result_value = eddRow("result_value").ToString

        If result_value <> String.Empty AndAlso _
                    Double.TryParse(result_value, testNum) Then targetRow("result_numeric") = testNum

        Return result_value
    End Function

    ''' <summary>
    ''' Cache of the last test key and the test_id found for it, so consecutive rows of the same
    ''' test skip the dt_test search.
    ''' </summary>
    Private Test_id As Integer
    Private Test_AlternateKey As TestAlternateKey
    ''' <summary>
    ''' Builds a key from the sample id (taken from GetSampleId), method, analysis date, fraction,
    ''' column number and test type, then looks up test_id in the target data set's dt_test table.
    ''' Returns -1 when no test matches.
    ''' </summary>
    Public Function GetTestID(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Integer
        Dim newTestAlternateKey As TestAlternateKey
        newTestAlternateKey.sample_id = GetSampleId(eddRow, targetRow)
        ' Field result tables have fixed key parts: WELVORA rows take their field method name,
        ' FieldResults rows use FIELD MEASURE, and both use result_date, fraction N, no column
        ' number and test type INITIAL. Lab rows take every part from their own columns.
        If eddRow.Table.TableName = "WELVORAResults_v1" Then
            newTestAlternateKey.analytic_method = eddRow("field_anl_meth_name").ToString
            newTestAlternateKey.analysis_date = CDate(eddRow("result_date").ToString)
            newTestAlternateKey.fraction = "N"
            newTestAlternateKey.column_number = String.Empty
            newTestAlternateKey.test_type = "INITIAL"
        ElseIf eddRow.Table.TableName = "FieldResults_v1" Then
            newTestAlternateKey.analytic_method = "FIELD MEASURE"
            newTestAlternateKey.analysis_date = CDate(eddRow("result_date").ToString)
            newTestAlternateKey.fraction = "N"
            newTestAlternateKey.column_number = String.Empty
            newTestAlternateKey.test_type = "INITIAL"
        Else
            newTestAlternateKey.analytic_method = eddRow("lab_anl_method_name").ToString
            newTestAlternateKey.analysis_date = CDate(eddRow("analysis_date").ToString)
            newTestAlternateKey.fraction = eddRow("total_or_dissolved").ToString
            newTestAlternateKey.column_number = eddRow("column_number").ToString
            newTestAlternateKey.test_type = eddRow("test_type").ToString

        End If

        ' When the new key equals the cached one, the previous Test_id is returned without a
        ' query.
        If Test_AlternateKey.Equals(newTestAlternateKey) = False Then
            Test_AlternateKey = newTestAlternateKey
            Dim filter As New StringBuilder(255)
            filter.Append("sample_id = '" & newTestAlternateKey.sample_id & "' AND analytic_method = '" & newTestAlternateKey.analytic_method.Replace("'", "''") & "' ")
            ' Parts left at their default (a default date or an empty string) are left out of the
            ' filter and so match any value; an WELVORA key, for example, adds no column_number
            ' condition. The date goes between # delimiters as yyyy-MM-dd HH:mm:ss.
            If newTestAlternateKey.analysis_date.Equals(Date.MinValue) = False Then filter.Append(" AND analysis_date = #" & newTestAlternateKey.analysis_date.ToString("yyyy-MM-dd HH:mm:ss") & "# ")
            If newTestAlternateKey.fraction.Length > 0 Then filter.Append(" AND fraction = '" & newTestAlternateKey.fraction.Replace("'", "''") & "' ")
            If newTestAlternateKey.column_number.Length > 0 Then filter.Append(" AND column_number = '" & newTestAlternateKey.column_number.Replace("'", "''") & "' ")
            If newTestAlternateKey.test_type.Length > 0 Then filter.Append(" AND test_type = '" & newTestAlternateKey.test_type.Replace("'", "''") & "' ")

            ' Setting RowFilter changes the DefaultView of dt_test itself; the first matching
            ' row's test_id is taken.
            Dim dvTest As DataView = targetRow.Table.DataSet.Tables("dt_test").DefaultView
            dvTest.RowFilter = filter.ToString
            If dvTest.Count > 0 Then
                Test_id = CInt(dvTest(0).Item("test_id"))
            Else
                Test_id = -1
            End If
        End If

        Return Test_id
    End Function

    ''' <summary>
    ''' True only for the coordinate types GetZone recognises.
    ''' </summary>
    Public Function PopulatedLatLong(ByVal eddRow As DataRow) As Boolean
        Return GetZone(eddRow("coord_type_code").ToString) <> String.Empty
    End Function
    ''' <summary>
    ''' Maps an exact coordinate type text to the zone number at its end, so "SP NAD 83 PA 3702"
    ''' gives "3702". Any other text, including a difference in case or spacing, gives an empty
    ''' string.
    ''' </summary>
    Private Function GetZone(ByVal coordType As String) As String
        Dim zone As String = ""

        Select Case coordType
            Case "SP NAD 83 DE 0700"
                zone = "0700"
            Case "SP NAD 83 MD 1900"
                zone = "1900"
            Case "SP NAD 83 NJ 2900"
                zone = "2900"
            Case "SP NAD 83 PA 3701"
                zone = "3701"
            Case "SP NAD 83 PA 3702"
                zone = "3702"
            Case "SP NAD 83 VA 4501"
                zone = "4501"
            Case "SP NAD 83 VA 4502"
                zone = "4502"
        End Select
        Return zone
    End Function
    ''' <summary>
    ''' Puts x_coord and y_coord into the shared Position object as easting and northing for the
    ''' zone of the row's coordinate type. It then writes the latitude into the target row's y_coord
    ''' and returns the longitude. Each call overwrites the inputs the previous call set; a row whose
    ''' inputs cannot be set returns DBNull and writes nothing.
    ''' </summary>
    Public Function ConvertCoord(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Object
        Try
            _Position.Grid = 31
            _Position.Zone = GetZone(eddRow("coord_type_code"))
            _Position.Northing = eddRow("y_coord")
            _Position.Easting = eddRow("x_coord")
        Catch ex As Exception
            Return DBNull.Value
        End Try
        targetRow("y_coord") = _Position.Latitude
        Return _Position.Longitude
    End Function
End Class

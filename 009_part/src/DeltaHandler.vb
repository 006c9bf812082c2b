Imports System
Imports System.Data
Imports System.Collections.Specialized
Imports EarthSoft.EDP
Imports EarthSoft.Common
''' <summary>
''' Enforces the project's cross-field rules on the rows of an EDD format. AddDataHandlers attaches
''' column- and row-change handlers to the format's tables, and each change is routed to the ERRnn
''' checks that read that column. Each check re-evaluates its whole rule and either adds or removes
''' one error code on specific cells, so running it again after any edit leaves the flags current.
''' Grid_AfterCellUpdate re-fires the grid update on dependent cells so their flags redraw. The
''' Populate_ and Get functions compute per-row yes/no decisions and derived values from a single
''' row.
''' </summary>
Public Class DeltaHandler
    Inherits EddCustomHandler
    ' Sample Type Codes found in delta file
    Dim sampleTypeCode_for_ERR21 As StringCollection = New StringCollection()
    ''' <summary>
    ''' Used only by ERR42 on DeltaLSMP_v1 rows. It is the ERR21 list without BD and FD.
    ''' StringCollection.Contains is case-sensitive, so callers upper-case the cell value before
    ''' matching these upper-case entries.
    ''' </summary>
    Dim sampleTypeCode_for_Lab As StringCollection = New StringCollection()

    ''' <summary>
    ''' Set in AddDataHandlers and read by GetEquipCode; it is not filled until AddDataHandlers has
    ''' run.
    ''' </summary>
    Dim FacilityCode As String

    ''' <summary>
    ''' Table references are cached by AddDataHandlers so the checks can query sibling tables, such
    ''' as counting DeltaTRS_v1 rows in ERR20 or selecting DeltaLSMP_v1 sample codes in ERR24.
    ''' </summary>
    Dim DeltaLSMP_v1 As DataTable
    Dim DeltaTRS_v1 As DataTable
    Dim DeltaLOC_v1 As DataTable
    Dim DeltaFSMP_v1 As DataTable
    Dim DeltaGWTR_v1 As DataTable
    Dim DeltaFieldResults_v1 As DataTable
    Dim DeltaPurgeEvent_v1 As DataTable

    ''' <summary>
    ''' The named foreign-key relation between DeltaTRS_v1 child rows and their DeltaLSMP_v1 parent
    ''' sample. ERR20 uses it to count a sample's results, and ERR08_09_10 uses it to find a
    ''' result's sample.
    ''' </summary>
    Dim Smp_Trs As EddRelation
    ''' <summary>
    ''' Holds the last parent sample row found by ERR08_09_10. A later date check on a row with the
    ''' same sys_sample_code reuses it instead of walking the relation again. The field is shared by
    ''' every table whose date columns route to that check.
    ''' </summary>
    Dim sampleRow As DataRow
    Dim resultChecker As EarthSoft.EDP.Checks.Result

    ''' <summary>
    ''' The placeholders are positional indexes into a DeltaBAT_v1 row's ItemArray, so {0} is that
    ''' table's first column and so on. Reordering DeltaBAT_v1 columns changes which values are
    ''' compared. Each value sits inside single quotes, which is why CheckDeltaBAT_v1 doubles
    ''' apostrophes before formatting.
    ''' </summary>
    Const TEST_CRITERIA As String = _
    "sys_sample_code = '{0}' AND lab_anl_method_name = '{1}' AND analysis_date = '{2}' AND analysis_time = '{3}' AND total_or_dissolved = '{4}' AND test_type = '{6}'"

    ''' <summary>
    ''' Fills the two sample-type lists that the parent-sample-code rules match against, and creates
    ''' a result checker bound to this handler.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' The codes after which ERR21 requires a parent_sample_code on DeltaFSMP_v1 rows; ERR21
        ' reports this as ERR10.
        sampleTypeCode_for_ERR21.Add("BD")
        sampleTypeCode_for_ERR21.Add("FD")
        sampleTypeCode_for_ERR21.Add("FR")
        sampleTypeCode_for_ERR21.Add("FS")
        sampleTypeCode_for_ERR21.Add("LR")
        sampleTypeCode_for_ERR21.Add("MS")
        sampleTypeCode_for_ERR21.Add("SD")
        sampleTypeCode_for_ERR21.Add("MSD")

        ' The codes after which ERR42 requires a parent_sample_code on DeltaLSMP_v1 rows.
        sampleTypeCode_for_Lab.Add("FR")
        sampleTypeCode_for_Lab.Add("FS")
        sampleTypeCode_for_Lab.Add("LR")
        sampleTypeCode_for_Lab.Add("MS")
        sampleTypeCode_for_Lab.Add("SD")
        sampleTypeCode_for_Lab.Add("MSD")

        resultChecker = New EarthSoft.EDP.Checks.Result(Me)
    End Sub


    ''' <summary>
    ''' Supplies the message text for each error code this handler raises; any code not listed,
    ''' including ERR65 and ERR66, takes the base class text. The check methods are not named after
    ''' the code they raise: ERR19 raises ERR08, ERR20 raises ERR04, ERR21 raises ERR10, ERR22
    ''' raises ERR06, ERR23 raises ERR05, and ERR24, ERR25, ERR26, ERR27 and ERR28 raise ERR65 or
    ''' ERR66. The number in parentheses at the end of a message can therefore differ from the enum
    ''' name.
    ''' </summary>
    Public Overrides Function ErrorMessage(ByVal err As EddErrors) As String
        Select Case err
            Case EddErrors.ERR01
                Return "Reportable_result cannot be 'Yes' where organic_yn=Y and lab_qualifiers=B. (1)"
            Case EddErrors.ERR02
                Return "Reportable_result cannot be 'Yes' where lab_qualifiers=E, G, P, or R. (2)"
            Case EddErrors.ERR03
                Return "Measurement_date cannot precede calibration_date. (3)"
            ' Raised at row level by ERR20 when a DeltaLSMP_v1 sample has no DeltaTRS_v1 results.
            Case EddErrors.ERR04
                Return "Sample must have related test/result. (20)"
            Case EddErrors.ERR05
                Return "Reporting_detection_limit cannot be null when detect_flag=N and result_type_code = 'TRG' or 'TIC'. (5)"
            Case EddErrors.ERR06
                Return "Result_value is required where detect_flag=Y and result_type_code = 'TRG' or 'TIC'. (6)"
            Case EddErrors.ERR07
                Return "Cannot be less than the original concentration. (7)"
            ' Raised by ERR19 on sys_loc_code.
            Case EddErrors.ERR08
                Return "Sys_loc_code is required where sample_type_code=N. (8)"
            Case EddErrors.ERR09
                Return "Date cannot precede sample_date. (9)"
            ' Raised by ERR21 on DeltaFSMP_v1 rows, using the longer sample-type list that
            ' includes BD and FD.
            Case EddErrors.ERR10
                Return "Parent_sample_code is required where sample_type_code=BD, FD, FR, FS, LR, MS, SD, or MSD. (10)"""
            Case EddErrors.ERR29
                Return "Exactly one of Water_level_depth OR wl_qualifier must be populated unless the well is dry (dry_indicator_yn=Y). (29)"
            Case EddErrors.ERR30
                Return "EITHER Sample_type_code must be populated OR fs_qualifier must be populated. (30)"
            Case EddErrors.ERR31
                Return "When product_present = 'UnknownProduct', product_depth must be populated (>0); otherwise, when product_present = 'NoProduct', product_depth must be NULL (empty)."
            Case EddErrors.ERR32
                Return "Lab_qualifiers cannot be null when detect_flag = 'N'."
            Case EddErrors.ERR33
                Return "Detect_flag cannot = 'Y' when lab_qualifiers = 'U' or '<'."
            Case EddErrors.ERR34
                Return "Depth_unit cannot be NULL (empty) when water_level_depth and/or product_depth are populated."
            Case EddErrors.ERR35
                Return "Casing_volume_unit must be populated when casing_vol is populated."
            Case EddErrors.ERR36
                Return "Purge_volume_unit must be populated when total_purge_volume is populated."
            Case EddErrors.ERR37
                Return "Depth_unit must be populated when pre_sampling_depth_to_water is populated."
            Case EddErrors.ERR38
                Return "Depth_unit must be populated when start_depth or end_depth is populated."
            Case EddErrors.ERR39
                Return "Result_unit must be populated when result_value is populated."
            Case EddErrors.ERR40
                Return "Result_value is required where detect_flag=Y."
            ' Raised by ERR42 on DeltaLSMP_v1 rows, using the shorter list without BD and FD.
            Case EddErrors.ERR42
                Return "Parent_sample_code is required where sample_type_code=FR, FS, LR, MS, SD, or MSD. (42)"""
            Case Else
                Return MyBase.ErrorMessage(err)
        End Select

    End Function
    ''' <summary>
    ''' Runs once per format definition and must finish before the checks can do their work. It
    ''' records the facility code, caches the tables, attaches the column-level handlers, attaches
    ''' row-level handlers for the two rules that span a whole row or another table, and then
    ''' resolves the TRS-to-LSMP relation.
    ''' </summary>
    Overrides Sub AddDataHandlers(ByRef Efd As EddFormatDefinition)

        ' Without an open connection that has a selected facility, the facility code falls back to
        ' a fixed placeholder, so GetEquipCode still produces a code.
        If Efd.package.Connection IsNot Nothing _
                AndAlso Efd.package.Connection.SelectedFacility IsNot Nothing Then
            FacilityCode = String.Format(Efd.package.Connection.SelectedFacility.Code)
        Else
            FacilityCode = "test"
        End If

        ' The table names must match the names defined in the format, because each reference is
        ' used directly by the AddHandler calls that follow.
        DeltaLSMP_v1 = Efd.Tables("DeltaLSMP_v1")
        DeltaTRS_v1 = Efd.Tables("DeltaTRS_v1")
        DeltaLOC_v1 = Efd.Tables("DeltaLOC_v1")
        DeltaFSMP_v1 = Efd.Tables("DeltaFSMP_v1")
        DeltaGWTR_v1 = Efd.Tables("DeltaGWTR_v1")
        DeltaFieldResults_v1 = Efd.Tables("DeltaFieldResults_v1")
        DeltaPurgeEvent_v1 = Efd.Tables("DeltaPurgeEvent_v1")

        ' ColumnChanged fires once for each cell value assigned. Each table's dispatcher then runs
        ' only the checks that read the changed column.
        AddHandler DeltaLSMP_v1.ColumnChanged, AddressOf CheckDeltaLSMP_v1
        AddHandler DeltaFSMP_v1.ColumnChanged, AddressOf CheckDeltaFSMP_v1

        AddHandler DeltaTRS_v1.ColumnChanged, AddressOf CheckDeltaTRS_v1

        AddHandler DeltaGWTR_v1.ColumnChanged, AddressOf CheckDeltaGWTR_v1
        AddHandler DeltaFieldResults_v1.ColumnChanged, AddressOf CheckDeltaFieldResults_v1
        AddHandler DeltaPurgeEvent_v1.ColumnChanged, AddressOf CheckDeltaPurgeEvent_v1
        AddHandler DeltaLOC_v1.ColumnChanged, AddressOf CheckDeltaLOC_v1

        ' DeltaBAT_v1 is checked per row rather than per column, because its rule needs six
        ' columns together plus a lookup in DeltaTRS_v1. No field keeps this table.
        AddHandler Efd.Tables("DeltaBAT_v1").RowChanged, AddressOf CheckDeltaBAT_v1

        ' The row-level check that every sample has at least one result runs whenever a
        ' DeltaLSMP_v1 row changes, and for its sample when a result row changes or is deleted.
        AddHandler DeltaLSMP_v1.RowChanged, AddressOf ERR20
        AddHandler DeltaTRS_v1.RowChanged, AddressOf CheckResultSample
        AddHandler DeltaTRS_v1.RowDeleting, AddressOf CheckResultSample

        ' The relation is fetched through the EddTable view of DeltaTRS_v1 by its constraint name,
        ' so the name must match the foreign key defined in the format.
        Smp_Trs = CType(DeltaTRS_v1, EddTable).ParentRelations("FK_DeltaTRS_v1_DeltaLSMP_v1")
    End Sub

    ''' <summary>
    ''' Routes DeltaLSMP_v1 edits by lower-cased column name. A rule that reads two columns is
    ''' listed under both, so changing either side re-evaluates it; for example, sample_type_code
    ''' runs both the location rule and the parent-code rule.
    ''' </summary>
    Private Sub CheckDeltaLSMP_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "sys_loc_code"
                ERR19(e)
            Case "sample_type_code"
                ERR19(e)
                ERR42(e)
            Case "parent_sample_code"
                ERR42(e)
            Case "sample_date"
        End Select
    End Sub

    ''' <summary>
    ''' Routes DeltaFSMP_v1 edits. Here the parent-code rule is ERR21, which uses the longer list.
    ''' This table also enforces the either-or rule between sample_type_code and fs_qualifier, and
    ''' the depth-unit rule for start_depth and end_depth.
    ''' </summary>
    Private Sub CheckDeltaFSMP_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "sys_loc_code"
                ERR19(e)
            Case "sample_type_code"
                ERR19(e)
                ERR21(e)
                ERR30(e)
            Case "parent_sample_code"
                ERR21(e)
            Case "sample_date"
            Case "fs_qualifier"
                ERR30(e)
            Case "start_depth", "end_depth", "depth_unit"
                ERR38(e)
        End Select
    End Sub

    ''' <summary>
    ''' Routes DeltaGWTR_v1 edits. water_level_depth and product_depth each feed two rules, the
    ''' either-or water-level rule or the product rule, plus the shared depth_unit rule.
    ''' </summary>
    Private Sub CheckDeltaGWTR_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "dry_indicator_yn", "wl_qualifier"
                ERR29(e)
            Case "water_level_depth"
                ERR29(e)
                ERR34(e)
            Case "product_present"
                ERR31(e)
            Case "product_depth"
                ERR31(e)
                ERR34(e)
            Case "depth_unit"
                ERR34(e)
        End Select
    End Sub
    ''' <summary>
    ''' Routes purge-event edits. Each value column shares a case with its unit column, so filling
    ''' in the unit re-runs the rule and clears the flag.
    ''' </summary>
    Private Sub CheckDeltaPurgeEvent_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "casing_vol", "casing_volume_unit"
                ERR35(e)
            Case "total_purge_volume", "purge_volume_unit"
                ERR36(e)
            Case "pre_sampling_depth_to_water", "depth_unit"
                ERR37(e)
        End Select
    End Sub

    ''' <summary>
    ''' Routes DeltaTRS_v1 lab-result edits. The three date columns are each checked against the
    ''' parent sample's sample_date. detect_flag and result_type_code feed four rules because each
    ''' of them reads both. Any of the six lab-detail columns re-runs the lab-field rule, which
    ''' covers all five lab-detail fields as one set.
    ''' </summary>
    Private Sub CheckDeltaTRS_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "reportable_result"
                ERR02(e)
            Case "lab_qualifiers"
                ERR02(e)
                ERR32(e)
                ERR33(e)
            Case "organic_yn"
            Case "analysis_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_Trs)
            Case "prep_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_Trs)
            Case "leachate_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_Trs)
            Case "result_value"
                ERR22(e)
                ERR39(e)
            Case "detect_flag", "result_type_code"
                ERR22(e)
                ERR23(e)
                ERR32(e)
                ERR33(e)
            Case "reporting_detection_limit"
                ERR23(e)
            Case "analysis_location", "lab_name_code", "qc_level", "lab_sample_id", "lab_matrix_code", "dilution_factor"
                ERR25(e)
            Case "result_unit"
                ERR39(e)
        End Select
    End Sub

    ''' <summary>
    ''' Routes field-result edits. Unlike DeltaTRS_v1, the result_value rule here is ERR40, which
    ''' requires a value whenever detect_flag is Y, whatever the result_type_code.
    ''' </summary>
    Private Sub CheckDeltaFieldResults_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "reportable_result"
                ERR02(e)
            Case "lab_qualifiers"
                ERR02(e)
            Case "organic_yn"
            Case "analysis_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_Trs)
            Case "prep_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_Trs)
            Case "leachate_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_Trs)
            Case "result_value"
                ERR40(e)
                ERR39(e)
            Case "detect_flag"
                ERR40(e)
            Case "analysis_location", "lab_name_code", "qc_level", "lab_sample_id", "lab_matrix_code", "dilution_factor"
                ERR25(e)
            Case "result_unit"
                ERR39(e)
        End Select
    End Sub

    ''' <summary>
    ''' Routes location edits. Changing datum_start_date or any of the datum columns that depend on
    ''' it re-runs the single datum rule.
    ''' </summary>
    Private Sub CheckDeltaLOC_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "datum_start_date", "datum_value", "datum_unit", "step_or_linear", "datum_collection_method_code", "datum_desc"
                ERR27(e)
        End Select
    End Sub

    ''' <summary>
    ''' Flags a DeltaBAT_v1 row with ERR65 when DeltaTRS_v1 has no row matching its sample, method,
    ''' analysis date and time, total_or_dissolved and test_type. ItemArray hands back a copy of the
    ''' row's values, so the quote-escaping below changes only the filter text and not the row. For
    ''' example, a value O'Neil becomes O''Neil, so the quoted literal in the filter stays intact.
    ''' </summary>
    Private Sub CheckDeltaBAT_v1(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        Dim values As Object() = e.Row.ItemArray
        For i As Integer = 0 To values.Length - 1
            If values(i) IsNot Nothing Then
                values(i) = values(i).ToString().Replace("'", "''")
            End If
        Next
        Dim filter As String = String.Format(TEST_CRITERIA, values)

        ' When DeltaTRS_v1 is empty the rule is not applied and any earlier ERR65 is cleared. The
        ' flag is set on the whole row, not on a single cell.
        If DeltaTRS_v1.Rows.Count > 0 _
            AndAlso DeltaTRS_v1.Select(filter).Length = 0 Then
            ' Err65 - In DeltaBAT_v1 table, sys_sample_code, lab_anl_method_name, analysis_date,  analysis_time, total_or_dissolved, test_type must exist in DeltaTRS_v1 table
            AddError(e.Row, EddErrors.ERR65)

        Else

            RemoveError(e.Row, EddErrors.ERR65)

        End If
    End Sub

    ''' <summary>
    ''' Raises ERR02 on reportable_result when the upper-cased lab_qualifiers text occurs within
    ''' "EGPR" and reportable_result is YES in any case. The match is a substring match, not a
    ''' per-letter match. For example, "g" or "GP" matches, while "EB" does not, because it is not a
    ''' contiguous part of "EGPR".
    ''' </summary>
    Private Sub ERR02(ByVal e As DataColumnChangeEventArgs)
        Dim qualifiers As String = "EGPR"
        With e.Row
            If .Item("lab_qualifiers") IsNot DBNull.Value Then
                If qualifiers.IndexOf(.Item("lab_qualifiers").ToUpper()) >= 0 Then
                    If .Item("reportable_result") IsNot DBNull.Value Then
                        If .Item("reportable_result").ToUpper() = "YES" Then
                            ' Err2 - Sample with reportable_result = Y cannot have lab_qualifier = two types (EGPR)
                            AddError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.ERR02)
                            ' Leaving here skips the RemoveError below; every other path clears
                            ' ERR02.
                            Exit Sub
                        End If
                    End If
                End If
            End If
            RemoveError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.ERR02)
        End With
    End Sub

    ''' <summary>
    ''' Raises ERR09 on the edited date column when it is earlier than the parent sample's
    ''' sample_date. When DeltaLSMP_v1 has no rows, or the parent cannot be found, the check exits
    ''' without changing any flag. Any exception, such as text that CDate cannot convert, also ends
    ''' the check with the flags as they were.
    ''' </summary>
    Private Sub ERR08_09_10(ByVal e As DataColumnChangeEventArgs, ByVal date_field As String, ByVal relation As EddRelation)
        If DeltaLSMP_v1.Rows.Count <= 0 Then
            Exit Sub
        End If
        With e.Row
            Try
                ' The cached parent is reused only while it is still in its table and its
                ' sys_sample_code text equals this row's sys_sample_code; otherwise the parent is
                ' looked up again through the relation passed in.
                If sampleRow Is Nothing OrElse sampleRow.RowState = DataRowState.Deleted OrElse sampleRow.RowState = DataRowState.Detached OrElse Not sampleRow("sys_sample_code").ToString().Equals(.Item("sys_sample_code")) Then
                    sampleRow = relation.GetParentRow(e.Row)

                    If sampleRow Is Nothing Then
                        Exit Sub
                    End If
                End If

                ' Both dates must be present. For example, a prep_date one day before sample_date
                ' is flagged, while the same date or a later one clears the flag.
                If .Item(date_field) IsNot DBNull.Value _
                            AndAlso sampleRow.Item("sample_date") IsNot DBNull.Value _
                            AndAlso CDate(.Item(date_field)) < CDate(sampleRow.Item("sample_date")) Then
                    ' Err9 -- Date cannot precede sample_date        
                    AddError(e.Row, .Table.Columns(date_field), EddErrors.ERR09)
                    Exit Sub

                End If

                RemoveError(e.Row, .Table.Columns(date_field), EddErrors.ERR09)

            Catch ex As Exception
            End Try
        End With
    End Sub

    ''' <summary>
    ''' The same earlier-than-sample-date rule, but for a row that carries both sample_date and
    ''' analysis_date itself, so no parent lookup is needed. The flag goes on analysis_date.
    ''' </summary>
    Friend Sub ERR08ForHistChem(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            Try

                If .Item("sample_date") IsNot DBNull.Value _
                            AndAlso .Item("analysis_date") IsNot DBNull.Value _
                            AndAlso CDate(.Item("analysis_date")) < CDate(.Item("sample_date")) Then
                    ' Err9 -- Date cannot precede sample_date        
                    AddError(e.Row, .Table.Columns("analysis_date"), EddErrors.ERR09)
                    Exit Sub

                End If

                RemoveError(e.Row, .Table.Columns("analysis_date"), EddErrors.ERR09)

            Catch ex As Exception
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Raises ERR08 on sys_loc_code when sample_type_code is N in any case and sys_loc_code is
    ''' empty. Any other type, or a filled location, clears the flag.
    ''' </summary>
    Friend Sub ERR19(ByVal e As DataColumnChangeEventArgs)
        With e.Row

            If .Item("sample_type_code") IsNot DBNull.Value _
                    AndAlso Utilities.String.ToUpper(.Item("sample_type_code")) = "N" Then

                If .Item("sys_loc_code") Is DBNull.Value Then
                    AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR08)
                    Exit Sub
                End If

            End If

            RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR08)
        End With
    End Sub

    ''' <summary>
    ''' Runs ERR20 again on the sample of a result row that is added, changed or about to be
    ''' deleted, so ERR04 follows the sample's results. A result being deleted no longer counts.
    ''' </summary>
    Private Sub CheckResultSample(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        Dim sample As DataRow = Smp_Trs.GetParentRow(e.Row)
        If sample Is Nothing Then Exit Sub
        If e.Action = DataRowAction.Delete AndAlso DeltaTRS_v1.Rows.Count > 1 AndAlso Smp_Trs.GetChildRows(sample).Length = 1 Then
            AddError(sample, EddErrors.ERR04)
        Else
            ERR20(sender, New DataRowChangeEventArgs(sample, e.Action))
        End If
    End Sub

    ''' <summary>
    ''' Runs on every DeltaLSMP_v1 row change. It flags the row with ERR04 when DeltaTRS_v1 has rows
    ''' but none of them is a child of this sample through Smp_Trs. An empty DeltaTRS_v1 suspends
    ''' the rule rather than flagging every sample.
    ''' </summary>
    Sub ERR20(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If DeltaTRS_v1.Rows.Count = 0 Then
            RemoveError(e.Row, EddErrors.ERR04)
        ElseIf Smp_Trs.GetChildRows(e.Row).Length > 0 Then
            RemoveError(e.Row, EddErrors.ERR04)
        Else
            AddError(e.Row, EddErrors.ERR04)
        End If
    End Sub

    ''' <summary>
    ''' Raises ERR10 on parent_sample_code when it is empty and the upper-cased sample_type_code is
    ''' in the ERR21 list. For example, type "fd" with no parent is flagged, while type N is not.
    ''' </summary>
    Friend Sub ERR21(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If .Item("parent_sample_code") Is DBNull.Value _
                    AndAlso .Item("sample_type_code") IsNot DBNull.Value _
                    AndAlso sampleTypeCode_for_ERR21.Contains(.Item("sample_type_code").ToUpper()) Then
                ' Err10 - Parent_sample_code is required where sample_type_code=BD, FD, FR, FS, LR, MS, SD, or MSD
                AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR10)

            Else
                RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR10)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Raises ERR06 on detect_flag for a detected result with no result_value, but only when
    ''' result_type_code is TRG or TIC. For example, detect_flag Y, an empty result_value and type
    ''' SC is cleared, because SC is not in this rule.
    ''' </summary>
    Friend Sub ERR22(ByVal e As DataColumnChangeEventArgs)

        With e.Row
            If Not .IsNull("detect_flag") _
                AndAlso Utilities.String.ToUpper(.Item("detect_flag")) = "Y" _
                AndAlso .IsNull("result_value") _
                AndAlso Not .IsNull("result_type_code") Then
                If Utilities.String.ToUpper(.Item("result_type_code")) = "TRG" Or Utilities.String.ToUpper(.Item("result_type_code")) = "TIC" Then
                    AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR06)
                    Exit Sub

                End If
            End If

            RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR06)

        End With
    End Sub

    ''' <summary>
    ''' Raises ERR05 on detect_flag. A non-detect ("N") with result_type_code TRG, TIC or SC must
    ''' carry a reporting_detection_limit, unless lab_anl_method_name is HISTORICAL in any case.
    ''' </summary>
    Friend Sub ERR23(ByVal e As DataColumnChangeEventArgs)
        Dim resultCode As String = String.Empty

        With e.Row
            ' An empty result_type_code leaves resultCode empty, and an empty code matches none of
            ' the three types.
            If Not .IsNull("result_type_code") Then
                resultCode = Utilities.String.ToUpper(.Item("result_type_code").ToString)
            End If
            ' Err5 - Reporting_detection_limit cannot be null when detect_flag=N and result_type_code = 'TRG', 'TIC', or 'SC'.
            If Not .IsNull("detect_flag") _
                AndAlso Utilities.String.ToUpper(.Item("lab_anl_method_name")) <> "HISTORICAL" _
                AndAlso Utilities.String.ToUpper(.Item("detect_flag")) = "N" Then
                If resultCode = "TRG" OrElse resultCode = "TIC" OrElse resultCode = "SC" Then
                    If .IsNull("reporting_detection_limit") Then
                        AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR05)
                        Exit Sub
                    End If
                End If

            End If
            RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR05)
        End With
    End Sub

    ''' <summary>
    ''' Raises ERR65 on parent_sample_code when the code is filled but no DeltaLSMP_v1 row has that
    ''' sys_sample_code. Apostrophes are doubled for the Select filter. A blank parent code leaves
    ''' any existing flag as it was.
    ''' </summary>
    Friend Sub ERR24(ByVal e As DataColumnChangeEventArgs)
        If e.Row.Item("parent_sample_code").ToString <> "" Then
            If DeltaLSMP_v1.Select("sys_sample_code='" + e.Row.Item("parent_sample_code").ToString.Replace("'", "''") + "'").Length = 0 Then
                AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR65)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR65)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Requires all five lab-detail fields for any result whose analysis_location is not exactly
    ''' "FI". Each empty field gets its own ERR66, and each filled field has its ERR66 cleared. For
    ''' example, location "LB" with only qc_level empty flags qc_level alone. Location "FI" clears
    ''' all five. The comparison is case-sensitive, so "fi" is treated as a lab location.
    ''' </summary>
    Friend Sub ERR25(ByVal e As DataColumnChangeEventArgs)
        If e.Row.Item("analysis_location") Is DBNull.Value OrElse Not e.Row.Item("analysis_location").ToString.Equals("FI") Then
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
    ''' The same location test as ERR25, but it applies only to qc_level.
    ''' </summary>
    Friend Sub ERR26(ByVal e As DataColumnChangeEventArgs)
        If e.Row.Item("analysis_location") Is DBNull.Value OrElse Not e.Row.Item("analysis_location").ToString.Equals("FI") Then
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
    ''' The existing rule comment names the fields. The flag sits only on datum_start_date and is
    ''' cleared on every path other than the error path.
    ''' </summary>
    Friend Sub ERR27(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            ' Err66 - datum_start_date is required if any of the datum_value, datum_unit, datum_desc, step_or_linear, or datum_collection_method_code are populated
            If .Item("datum_value") IsNot DBNull.Value _
                    OrElse .Item("datum_unit") IsNot DBNull.Value _
                    OrElse .Item("step_or_linear") IsNot DBNull.Value _
                    OrElse .Item("datum_collection_method_code") IsNot DBNull.Value _
                    OrElse .Item("datum_desc") IsNot DBNull.Value Then

                If .Item("datum_start_date") Is DBNull.Value Then
                    AddError(e.Row, .Table.Columns("datum_start_date"), EddErrors.ERR66)
                    Exit Sub
                End If
            End If

            RemoveError(e.Row, .Table.Columns("datum_start_date"), EddErrors.ERR66)

        End With
    End Sub

    ''' <summary>
    ''' Raises ERR66 on depth_to_top_of_screen when depth_to_bottom_of_screen is filled without it;
    ''' filling the top value, or removing the bottom value, clears it.
    ''' </summary>
    Friend Sub ERR28(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If .Item("depth_to_bottom_of_screen") IsNot DBNull.Value AndAlso .Item("depth_to_top_of_screen") Is DBNull.Value Then
                AddError(e.Row, .Table.Columns("depth_to_top_of_screen"), EddErrors.ERR66)
            Else
                RemoveError(e.Row, .Table.Columns("depth_to_top_of_screen"), EddErrors.ERR66)
            End If
        End With
    End Sub


    ''' <summary>
    ''' Applies ERR29 to the three water-level cells together. When dry_indicator_yn is Y, both
    ''' water_level_depth and wl_qualifier must be empty. Otherwise exactly one of them must be
    ''' filled. For example, not dry with a depth of 12.3 and no qualifier passes, while dry Y with
    ''' a depth of 12.3 fails.
    ''' </summary>
    Friend Sub ERR29(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            Dim error_flag As Boolean = False

            ' All three flags are cleared first because the edited column may be any of the three,
            ' and a flag left earlier on a sibling cell would otherwise remain after the row
            ' becomes valid.
            RemoveError(e.Row, .Table.Columns("dry_indicator_yn"), EddErrors.ERR29)
            RemoveError(e.Row, .Table.Columns("water_level_depth"), EddErrors.ERR29)
            RemoveError(e.Row, .Table.Columns("wl_qualifier"), EddErrors.ERR29)


            ' An all-empty row is an error. The else branch below reaches the same result, because
            ' with both depth and qualifier empty it also sets the flag.
            If .Item("dry_indicator_yn") Is DBNull.Value _
                AndAlso .Item("wl_qualifier") Is DBNull.Value _
                AndAlso .Item("water_level_depth") Is DBNull.Value Then

                error_flag = True
            End If

            If .Item("dry_indicator_yn") IsNot DBNull.Value _
                    AndAlso .Item("dry_indicator_yn") = "Y" Then
                If .Item("water_level_depth") IsNot DBNull.Value Then
                    error_flag = True
                End If
                If .Item("wl_qualifier") IsNot DBNull.Value Then
                    error_flag = True
                End If
            Else

                ' If every field populated, this is an error.
                If .Item("water_level_depth") IsNot DBNull.Value _
                        AndAlso .Item("wl_qualifier") IsNot DBNull.Value Then
                    error_flag = True

                ElseIf .Item("water_level_depth") Is DBNull.Value _
                        AndAlso .Item("wl_qualifier") Is DBNull.Value Then
                    error_flag = True
                End If
            End If

            ' The error is placed on all three cells so it shows whichever of them the user looks
            ' at.
            If error_flag Then
                AddError(e.Row, .Table.Columns("water_level_depth"), EddErrors.ERR29)
                AddError(e.Row, .Table.Columns("wl_qualifier"), EddErrors.ERR29)
                AddError(e.Row, .Table.Columns("dry_indicator_yn"), EddErrors.ERR29)
            End If

        End With
    End Sub

    ''' <summary>
    ''' Enforces that exactly one of sample_type_code and fs_qualifier is filled. When both are
    ''' empty, or both are filled, ERR30 goes on both cells. Both flags are cleared first so that
    ''' fixing either side clears them together.
    ''' </summary>
    Friend Sub ERR30(ByVal e As DataColumnChangeEventArgs)
        With e.Row

            RemoveError(e.Row, .Table.Columns("sample_type_code"), EddErrors.ERR30)
            RemoveError(e.Row, .Table.Columns("fs_qualifier"), EddErrors.ERR30)

            If .Item("fs_qualifier") Is DBNull.Value Then
                If .Item("sample_type_code") Is DBNull.Value Then
                    AddError(e.Row, .Table.Columns("sample_type_code"), EddErrors.ERR30)
                    AddError(e.Row, .Table.Columns("fs_qualifier"), EddErrors.ERR30)
                End If
            Else
                If Not .Item("sample_type_code") Is DBNull.Value Then
                    AddError(e.Row, .Table.Columns("sample_type_code"), EddErrors.ERR30)
                    AddError(e.Row, .Table.Columns("fs_qualifier"), EddErrors.ERR30)
                End If
            End If

        End With
    End Sub

    ''' <summary>
    ''' Both flags are cleared first, then the rule is re-evaluated for both cells together.
    ''' </summary>
    Friend Sub ERR31(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            ' Remove error no matter what
            RemoveError(e.Row, .Table.Columns("product_present"), EddErrors.ERR31)
            RemoveError(e.Row, .Table.Columns("product_depth"), EddErrors.ERR31)

            ' Only the upper-cased text UNKNOWNPRODUCT takes this branch. Every other
            ' product_present value, including an empty one, falls to the branch that requires
            ' product_depth to be empty.
            If Utilities.String.ToUpper(.Item("product_present")) = "UNKNOWNPRODUCT" Then
                ' When product_present = 'UnknownProduct', product_depth must be populated
                If .Item("product_depth") Is DBNull.Value OrElse .Item("product_depth") = "0" Then
                    AddError(e.Row, .Table.Columns("product_present"), EddErrors.ERR31)
                    AddError(e.Row, .Table.Columns("product_depth"), EddErrors.ERR31)
                End If

            Else
                ' When product_present = 'NoProduct', product_depth must be NULL
                If Not .Item("product_depth") Is DBNull.Value Then
                    AddError(e.Row, .Table.Columns("product_present"), EddErrors.ERR31)
                    AddError(e.Row, .Table.Columns("product_depth"), EddErrors.ERR31)
                End If
            End If

        End With
    End Sub

    ''' <summary>
    ''' Raises ERR32 on both detect_flag and lab_qualifiers when a non-detect ("N") with
    ''' result_type_code TRG, TIC or SC has no lab qualifier. Every path ends at MyExit, which
    ''' either adds the flag to both cells or clears it from both.
    ''' </summary>
    Friend Sub ERR32(ByVal e As DataColumnChangeEventArgs)
        Dim resultCode As String = String.Empty
        Dim error_flag As Boolean = False

        With e.Row
            If Not .IsNull("result_type_code") Then
                resultCode = Utilities.String.ToUpper(.Item("result_type_code").ToString)
            End If

            If Not .IsNull("detect_flag") _
            AndAlso Utilities.String.ToUpper(.Item("detect_flag")) = "N" Then

                If resultCode = "TRG" OrElse resultCode = "TIC" OrElse resultCode = "SC" Then

                    If .IsNull("lab_qualifiers") Then
                        error_flag = True
                        GoTo MyExit
                    End If
                End If
            End If

            ' This line is reached only when the error condition failed; the GoTo above jumps past
            ' it so the flag stays set.
            error_flag = False

MyExit:
            If error_flag Then
                AddError(e.Row, .Table.Columns("detect_flag"), EddErrors.ERR32)
                AddError(e.Row, .Table.Columns("lab_qualifiers"), EddErrors.ERR32)
            Else
                RemoveError(e.Row, .Table.Columns("detect_flag"), EddErrors.ERR32)
                RemoveError(e.Row, .Table.Columns("lab_qualifiers"), EddErrors.ERR32)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Raises ERR33 on detect_flag and lab_qualifiers when a detected result ("Y") of type TRG, TIC
    ''' or SC has lab_qualifiers exactly U or &lt;. The whole field is compared, so "UJ" or "U,"
    ''' does not match. Empty qualifiers or type fields become empty strings, which never match.
    ''' </summary>
    Friend Sub ERR33(ByVal e As DataColumnChangeEventArgs)
        Dim resultCode As String = String.Empty
        Dim labQualifier As String = String.Empty

        With e.Row
            If Not .IsNull("result_type_code") Then
                resultCode = Utilities.String.ToUpper(.Item("result_type_code").ToString)
            End If

            If Not .IsNull("lab_qualifiers") Then
                labQualifier = Utilities.String.ToUpper(.Item("lab_qualifiers").ToString)
            End If

            If Not .IsNull("detect_flag") _
            AndAlso Utilities.String.ToUpper(.Item("detect_flag")) = "Y" Then

                If resultCode = "TRG" OrElse resultCode = "TIC" OrElse resultCode = "SC" Then

                    If labQualifier = "U" OrElse labQualifier = "<" Then
                        AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR33)
                        AddError(e.Row, e.Row.Table.Columns("lab_qualifiers"), EddErrors.ERR33)
                        Exit Sub
                    End If

                End If
            End If
            RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR33)
            RemoveError(e.Row, e.Row.Table.Columns("lab_qualifiers"), EddErrors.ERR33)
        End With
    End Sub

    ''' <summary>
    ''' Places ERR34 only on depth_unit; filling either depth column or clearing both depth columns
    ''' re-runs the rule through the GWTR dispatcher.
    ''' </summary>
    Friend Sub ERR34(ByVal e As DataColumnChangeEventArgs)

        With e.Row
            ' Depth_unit cannot be NULL (empty) when water_level_depth and/or product_depth are populated.
            If Not .IsNull("water_level_depth") _
                OrElse Not .IsNull("product_depth") Then

                If .IsNull("depth_unit") Then
                    AddError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.ERR34)
                    Exit Sub
                End If

            End If

            RemoveError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.ERR34)
        End With
    End Sub


    ''' <summary>
    ''' The unit flag is placed on casing_volume_unit. Editing either casing column re-runs the
    ''' rule, so adding the unit clears the flag.
    ''' </summary>
    Friend Sub ERR35(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            ' Err35 - Casing_volume_unit must be populated when casing_vol is populated.        
            If Not .IsNull("casing_vol") _
                 AndAlso .IsNull("casing_volume_unit") Then
                AddError(e.Row, e.Row.Table.Columns("casing_volume_unit"), EddErrors.ERR35)

            Else
                RemoveError(e.Row, e.Row.Table.Columns("casing_volume_unit"), EddErrors.ERR35)
            End If
        End With
    End Sub

    ''' <summary>
    ''' The flag is placed on purge_volume_unit. Removing total_purge_volume also clears it, because
    ''' the rule then no longer applies.
    ''' </summary>
    Friend Sub ERR36(ByVal e As DataColumnChangeEventArgs)
        With e.Row

            ' Err36 - Purge_volume_unit must be populated when total_purge_volume is populated.        
            If Not .IsNull("total_purge_volume") _
                AndAlso .IsNull("purge_volume_unit") Then
                AddError(e.Row, e.Row.Table.Columns("purge_volume_unit"), EddErrors.ERR36)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("purge_volume_unit"), EddErrors.ERR36)
            End If
        End With
    End Sub

    ''' <summary>
    ''' The flag is placed on depth_unit. It uses its own code, ERR37, so it never clears ERR34 or
    ''' ERR38 flags on a depth_unit column in another table.
    ''' </summary>
    Friend Sub ERR37(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            ' Err37 - Depth_unit must be populated when pre_sampling_depth_to_water is populated.        
            If Not .IsNull("pre_sampling_depth_to_water") _
                AndAlso .IsNull("depth_unit") Then
                AddError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.ERR37)

            Else
                RemoveError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.ERR37)
            End If
        End With
    End Sub

    ''' <summary>
    ''' The two empty branches pick out the error cases and fall through to AddError. Only the Else
    ''' branch clears the flag and leaves. For example, end_depth 5 with no depth_unit is flagged,
    ''' while start_depth and end_depth both empty clears the flag.
    ''' </summary>
    Friend Sub ERR38(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            ' Err38 - depth_unit must be populated when start_depth or end_depth is populated.
            If Not .IsNull("start_depth") _
                 AndAlso .IsNull("depth_unit") Then

            ElseIf Not .IsNull("end_depth") _
                 AndAlso .IsNull("depth_unit") Then

            Else
                RemoveError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.ERR38)

                Exit Sub
            End If
            AddError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.ERR38)
        End With
    End Sub

    ''' <summary>
    ''' The flag is placed on result_unit. This rule is shared by lab and field results and is
    ''' re-run from both the result_value and result_unit columns.
    ''' </summary>
    Friend Sub ERR39(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            ' Result_unit must be populated when result_value is populated.
            If Not .IsNull("result_value") _
             AndAlso .IsNull("result_unit") Then
                AddError(e.Row, e.Row.Table.Columns("result_unit"), EddErrors.ERR39)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("result_unit"), EddErrors.ERR39)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Unlike ERR22, this rule ignores result_type_code and places ERR40 on both detect_flag and
    ''' result_value. Either edit then clears both flags together.
    ''' </summary>
    Friend Sub ERR40(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            ' Result value is required where detect_flag = Y.
            If Not .IsNull("detect_flag") _
                 AndAlso Utilities.String.ToUpper(.Item("detect_flag")) = "Y" _
                 AndAlso .IsNull("result_value") Then
                AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR40)
                AddError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR40)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR40)
                RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR40)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Raises ERR42 on parent_sample_code for DeltaLSMP_v1 rows whose upper-cased sample_type_code
    ''' is in the shorter lab list. For example, a BD sample with no parent passes here, although
    ''' ERR21 would flag it on a DeltaFSMP_v1 row.
    ''' </summary>
    Friend Sub ERR42(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If .Item("parent_sample_code") Is DBNull.Value _
                    AndAlso .Item("sample_type_code") IsNot DBNull.Value _
                    AndAlso sampleTypeCode_for_Lab.Contains(.Item("sample_type_code").ToUpper()) Then
                ' Err42 - Parent_sample_code is required where sample_type_code=FR, FS, LR, MS, SD, or MSD
                AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR42)

            Else
                RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR42)
            End If
        End With
    End Sub


    ''' <summary>
    ''' Called after a grid cell is edited. For each edited column it asks the host to re-run its
    ''' cell update on the cells whose rules read that column, so their error marks redraw. The
    ''' pairs mirror the check dispatchers above. Because e and edp are late-bound objects, the
    ''' members are resolved at run time. Any exception ends the refresh without reporting it.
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
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("fs_qualifier"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_matrix_code"))
                Case "sample_matrix_code"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("fs_qualifier"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_type_code"))
                Case "fs_qualifier"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_type_code"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_matrix_code"))

                Case "water_level_depth"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("wl_qualifier"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("dry_indicator_yn"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
                Case "dry_indicator_yn"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("wl_qualifier"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("water_level_depth"))
                Case "wl_qualifier"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("dry_indicator_yn"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("water_level_depth"))
                Case "parent_sample_code"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_type_code"))

                Case "result_value"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_unit"))
                Case "detect_flag"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
                Case "reporting_detection_limit"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))

                Case "sample_date"
                Case "datum_value", "datum_unit", "step_or_linear", "datum_collection_method_code", "datum_desc"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_start_date"))

                ' Both product cells are refreshed, including the edited one, because ERR31 sets
                ' or clears flags on the two together. depth_unit is refreshed for ERR34.
                Case "product_depth", "product_present"
                    edp.AfterCellUpdate(sender, e.cell.Row.Cells.Item("product_present"))
                    edp.AfterCellUpdate(sender, e.cell.Row.Cells.Item("product_depth"))
                    edp.AfterCellUpdate(sender, e.cell.Row.Cells.Item("depth_unit"))

                Case "casing_vol"
                    edp.AfterCellUpdate(sender, e.cell.Row.Cells.Item("casing_volume_unit"))
                Case "total_purge_volume"
                    edp.AfterCellUpdate(sender, e.cell.Row.Cells.Item("purge_volume_unit"))
                Case "pre_sampling_depth_to_water"
                    edp.AfterCellUpdate(sender, e.cell.Row.Cells.Item("depth_unit"))
                ' Both depth columns share the single depth_unit flag set by ERR38 and also read
                ' by ERR37.
                Case "start_depth", "end_depth"
                    edp.AfterCellUpdate(sender, e.cell.Row.Cells.Item("depth_unit"))
                Case Else

            End Select

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the row holds any measure-datum data. For a table whose name contains LOC,
    ''' datum_start_date counts. For a table whose name contains WEL, start_date counts. In any
    ''' table, datum_value, datum_unit, datum_desc, step_or_linear or datum_collection_method_code
    ''' counts. The empty branches mean a match was found. For example, a DeltaLOC_v1 row with only
    ''' datum_unit filled returns True, and a row with all of them empty returns False.
    ''' </summary>
    Function Populate_dt_measure_datum(ByVal eddRow As DataRow) As Boolean
        With eddRow
            If .Table.TableName.IndexOf("LOC") >= 0 _
            AndAlso Not .IsNull("datum_start_date") Then
            ElseIf .Table.TableName.IndexOf("WEL") >= 0 _
            AndAlso Not .IsNull("start_date") Then
            ElseIf Not .IsNull("datum_value") Then
            ElseIf Not .IsNull("datum_unit") Then
            ElseIf Not .IsNull("datum_desc") Then
            ElseIf Not .IsNull("step_or_linear") Then
            ElseIf Not .IsNull("datum_collection_method_code") Then
            Else
                Return False
            End If
            Return True
        End With
    End Function

    ''' <summary>
    ''' Returns True at once when geo_sample_code is filled. Otherwise it returns True when any of
    ''' the listed property columns is filled. The final test is inverted: when none of the earlier
    ''' columns is filled, the result depends only on geologic_unit_code. For example, a row with
    ''' every property empty but geologic_unit_code set still returns True.
    ''' </summary>
    Function Populate_dt_static_props(ByVal eddRow As DataRow) As Boolean
        With eddRow
            If .Item("geo_sample_code") Is DBNull.Value Then
                If .Item("e") IsNot DBNull.Value Then
                ElseIf .Item("e_max") IsNot DBNull.Value Then
                ElseIf .Item("e_min") IsNot DBNull.Value Then
                ElseIf .Item("n") IsNot DBNull.Value Then
                ElseIf .Item("specific_gravity") IsNot DBNull.Value Then
                ElseIf .Item("w") IsNot DBNull.Value Then
                ElseIf .Item("opt_w") IsNot DBNull.Value Then
                ElseIf .Item("s") IsNot DBNull.Value Then
                ElseIf .Item("k") IsNot DBNull.Value Then
                ElseIf .Item("k_unit") IsNot DBNull.Value Then
                ElseIf .Item("unit_wt") IsNot DBNull.Value Then
                ElseIf .Item("sat_unit_wt") IsNot DBNull.Value Then
                ElseIf .Item("dry_unit_wt") IsNot DBNull.Value Then
                ElseIf .Item("dry_unit_wt_max") IsNot DBNull.Value Then
                ElseIf .Item("dry_unit_wt_min") IsNot DBNull.Value Then
                ElseIf .Item("density_unit") IsNot DBNull.Value Then
                ElseIf .Item("rel_density") IsNot DBNull.Value Then
                ElseIf .Item("rel_compaction") IsNot DBNull.Value Then
                ElseIf .Item("consistency") IsNot DBNull.Value Then
                ElseIf .Item("organic_carbon") IsNot DBNull.Value Then
                ElseIf .Item("organic_carbon_unit") IsNot DBNull.Value Then
                ElseIf .Item("material_type") IsNot DBNull.Value Then
                ElseIf .Item("geologic_unit_code") Is DBNull.Value Then
                    ' Only upload the row when geologic_unit_code is not null
                    Return False
                End If
            End If
            Return True
        End With
    End Function

    ''' <summary>
    ''' Follows the same pattern as Populate_dt_static_props. A filled geo_sample_code or any filled
    ''' limit or index column returns True. With all of those empty, the row returns False only when
    ''' activity is also empty.
    ''' </summary>
    Function Populate_dt_atterberg(ByVal eddRow As DataRow) As Boolean
        With eddRow
            If .Item("geo_sample_code") Is DBNull.Value Then
                If .Item("liquid_limit") IsNot DBNull.Value Then
                ElseIf .Item("plastic_limit") IsNot DBNull.Value Then
                ElseIf .Item("shrinkage_limit") IsNot DBNull.Value Then
                ElseIf .Item("flow_index") IsNot DBNull.Value Then
                ElseIf .Item("plasticity_index") IsNot DBNull.Value Then
                ElseIf .Item("activity") Is DBNull.Value Then
                    ' Only upload the row when activity is not null
                    Return False
                End If
            End If
            Return True
        End With
    End Function

    ''' <summary>
    ''' Picks the company-name column by upper-cased table name, then returns the value cut to its
    ''' first 20 characters when it is longer. For example, a 25-character lab_name_code comes back
    ''' as characters 1 to 20. Shorter values, and empty values, are returned as they are.
    ''' </summary>
    Function HandleSubcontractorLongNames(ByVal eddRow As DataRow) As Object
        Dim fieldName As String
        Try
            ' This change makes samplemanager to save at least some subcontractor data.
            Select Case eddRow.Table.TableName.ToUpper
                Case "DELTALOC_V1" : fieldName = "subcontractor_name_code"
                Case "DELTATRS_V1", "JALLABEX5TRSQC_V2" : fieldName = "lab_name_code"
                Case "JALLABEX5WEL_V2" : fieldName = "construct_contractor"
            End Select

            ' The length test runs only on a non-empty value, so an empty value is passed through
            ' unchanged rather than cut.
            If eddRow(fieldName) IsNot DBNull.Value _
                    AndAlso eddRow(fieldName).length > 20 Then

                Return CStr(eddRow(fieldName)).Substring(0, 20)

            Else

                Return eddRow(fieldName)

            End If
        Catch ex As Exception

            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Builds an equipment code by joining a fixed prefix, the facility code and the row's
    ''' sys_loc_code with dots. For example, facility ABC and location MW-1 give OM.ABC.MW-1. An
    ''' empty facility code is replaced, and the replacement is also kept in the shared field for
    ''' later calls.
    ''' </summary>
    Function GetEquipCode(ByVal eddRow As DataRow) As String
        If FacilityCode = "" Then
            FacilityCode = "testing"
        End If
        Return String.Format("OM.{0}.{1}", _
                        FacilityCode, _
                        eddRow.Item("sys_loc_code"))
    End Function

    ''' <summary>
    ''' Joins the row's measurement_date, written as yyyy-MM-dd, with the text of measurement_time,
    ''' then parses the result. For example, a time of 14:30 yields that day at 14:30. An empty
    ''' measurement_date returns Date.MinValue, so callers can tell "no date" apart from a real one.
    ''' </summary>
    Public Function GetMeasureDate(ByVal eddRow As DataRow) As Date
        If eddRow.IsNull("measurement_date") Then
            Return Date.MinValue
        End If
        Return Date.Parse(String.Format("{0} {1}", _
                                        CDate(eddRow("measurement_date")).ToString("yyyy-MM-dd"), _
                                        eddRow("measurement_time")))
    End Function

    ''' <summary>
    ''' Applies the same date-plus-time combination as GetMeasureDate to the start_measure columns,
    ''' with Date.MinValue when start_measure_date is empty.
    ''' </summary>
    Public Function GetStartMeasurementDate(ByVal eddRow As DataRow) As Date
        If eddRow.IsNull("start_measure_date") Then
            Return Date.MinValue
        End If
        Return Date.Parse(String.Format("{0} {1}", _
                                        CDate(eddRow("start_measure_date")).ToString("yyyy-MM-dd"), _
                                        eddRow("start_measure_time")))
    End Function

    ''' <summary>
    ''' Applies the same date-plus-time combination to the end_measure columns, with Date.MinValue
    ''' when end_measure_date is empty.
    ''' </summary>
    Public Function GetEndMeasurementDate(ByVal eddRow As DataRow) As Date
        If eddRow.IsNull("end_measure_date") Then
            Return Date.MinValue
        End If
        Return Date.Parse(String.Format("{0} {1}", _
                                        CDate(eddRow("end_measure_date")).ToString("yyyy-MM-dd"), _
                                        eddRow("end_measure_time")))
    End Function

    ''' <summary>
    ''' Returns True when observation_date is filled. Otherwise it returns True when any of the
    ''' listed coordinate, accuracy, datum, method or reference columns is filled, and False only
    ''' when every one of them is empty. The empty ElseIf branches mean a match was found.
    ''' </summary>
    Function Populate_dt_coordinate(ByVal eddRow As DataRow) As Boolean
        With eddRow
            If .IsNull("observation_date") Then
                If Not .IsNull("x_coord") Then
                ElseIf Not .IsNull("y_coord") Then
                ElseIf Not .IsNull("source_scale") Then
                ElseIf Not .IsNull("subcontractor_name_code") Then
                ElseIf Not .IsNull("horz_accuracy_value") Then
                ElseIf Not .IsNull("horz_accuracy_unit") Then
                ElseIf Not .IsNull("horz_datum_code") Then
                ElseIf Not .IsNull("horz_collect_method_code") Then
                ElseIf Not .IsNull("elev_accuracy_value") Then
                ElseIf Not .IsNull("elev_accuracy_unit") Then
                ElseIf Not .IsNull("elev_datum_code") Then
                ElseIf Not .IsNull("elev_collect_method_code") Then
                ElseIf Not .IsNull("verification_code") Then
                ElseIf Not .IsNull("reference_point") Then
                ElseIf Not .IsNull("geometric_type_code") Then
                ElseIf Not .IsNull("rank") Then
                Else
                    Return False
                End If
            End If
            Return True
        End With
    End Function

    ''' <summary>
    ''' Returns True only when subcontractor_name_code is filled.
    ''' </summary>
    Function Populate_rt_company(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("subcontractor_name_code")
    End Function

    ''' <summary>
    ''' Returns True only when construct_contractor is filled.
    ''' </summary>
    Function Populate_construct_contractor(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("construct_contractor")
    End Function

    ''' <summary>
    ''' Returns True only when lab_name_code is filled.
    ''' </summary>
    Function Populate_lab_name_code(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("lab_name_code")
    End Function

    ''' <summary>
    ''' Only depth_to_top_of_screen decides the result; a row with only depth_to_bottom_of_screen
    ''' returns False, and ERR28 flags that case.
    ''' </summary>
    Function Populate_dt_well_segment(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("depth_to_top_of_screen")
    End Function

End Class

Imports System.Collections.Specialized

Imports EarthSoft.Common
Imports EarthSoft.EDP

Public Class JALSALIAChemistryHandler
    Inherits JALSALIAHandler

    ''' <summary>
    ''' Sample type codes for which ERR21 demands a parent_sample_code. The list is filled once in
    ''' the constructor and matched against the upper-cased sample_type_code, so entries must stay
    ''' upper case.
    ''' </summary>
    Private sampleTypeCode_for_ERR21 As New Specialized.StringCollection()
    ''' <summary>
    ''' Sample type codes that need a sample date and time. ERR24 reads this list as well as ERR39,
    ''' so changing it changes both rules.
    ''' </summary>
    Private sampleTypeCode_for_ERR39 As New Specialized.StringCollection()

    ''' <summary>
    ''' The sample and result tables are looked up by name in AddDataHandlers. Every check that
    ''' reaches across tables reads these fields, so they stay Nothing until that method has run.
    ''' </summary>
    Dim JALSALIA_SMP_v1 As DataTable
    Dim JALSALIA_TRSQC_v1 As DataTable
    ''' <summary>
    ''' Parent relation from a result row to its sample row. ERR08_09_10 and ERR37_38_40 use it to
    ''' find a result's sample, and ERR20 uses it to find a sample's results.
    ''' </summary>
    Dim Smp_TrsQc As EddRelation

    ''' <summary>
    ''' Receives the two QC spike comparisons from the result-table dispatcher. It is built with
    ''' this handler as its argument.
    ''' </summary>
    Private resultChecker As Checks.Result

    ''' <summary>
    ''' Fills both code lists here, so they are complete whenever a column-change handler later
    ''' consults them.
    ''' </summary>
    Sub New()
        MyBase.New()
        EddType = "Chemistry"
        ' Initialize sample type codes for ERR21
        sampleTypeCode_for_ERR21.Add("BSD")
        sampleTypeCode_for_ERR21.Add("EBD")
        sampleTypeCode_for_ERR21.Add("FD")
        sampleTypeCode_for_ERR21.Add("RD")
        sampleTypeCode_for_ERR21.Add("LR")
        sampleTypeCode_for_ERR21.Add("SPLIT")
        sampleTypeCode_for_ERR21.Add("SBD")
        sampleTypeCode_for_ERR21.Add("TBD")
        sampleTypeCode_for_ERR21.Add("TBR")
        ' Initialize sample type code for ERR39
        sampleTypeCode_for_ERR39.Add("TB")
        sampleTypeCode_for_ERR39.Add("N")
        sampleTypeCode_for_ERR39.Add("MB")
        sampleTypeCode_for_ERR39.Add("FD")
        sampleTypeCode_for_ERR39.Add("FB")
        sampleTypeCode_for_ERR39.Add("EB")
        sampleTypeCode_for_ERR39.Add("AB")
        resultChecker = New Checks.Result(Me)
    End Sub

    ''' <summary>
    ''' Must run before any edit is validated. It binds the table fields, attaches the column-change
    ''' dispatchers for the sample, result and batch tables, and resolves the sample-result
    ''' relation. ERR20 is hooked to RowChanged rather than ColumnChanged, so it runs once per
    ''' committed sample row instead of once per cell.
    ''' </summary>
    Public Overrides Sub AddDataHandlers(ByRef Efd As EddFormatDefinition)
        ' Base handlers are attached before this class adds its own.
        MyBase.AddDataHandlers(Efd)
        JALSALIA_SMP_v1 = Efd.Tables("JALSALIA_SMP_v1")
        JALSALIA_TRSQC_v1 = Efd.Tables("JALSALIA_TRSQC_v1")

        AddHandler JALSALIA_SMP_v1.ColumnChanged, AddressOf Check_JALSALIA_SMP_v1
        AddHandler JALSALIA_TRSQC_v1.ColumnChanged, AddressOf Check_JALSALIA_TRSQC_v1

        AddHandler Efd.Tables("JALSALIA_Bat_v1").ColumnChanged, AddressOf check_JALSALIA_Bat_v1
        AddHandler JALSALIA_SMP_v1.RowChanged, AddressOf ERR20

        ' The relation is resolved by its constraint name among the result table's parent
        ' relations. The name must match the one defined in the format definition.
        Smp_TrsQc = CType(JALSALIA_TRSQC_v1, EddTable).ParentRelations("FK_JALSALIA_TRSQC_v1_JALSALIA_SMP_v1")
    End Sub

    ''' <summary>
    ''' Routes each changed sample column to every rule that reads it, so a rule is re-evaluated
    ''' whenever any of its inputs changes. For example, editing start_depth reruns ERR25 (matrix
    ''' needs depth), ERR26 (depth order) and ERR34 (depth unit). Column names are compared in lower
    ''' case.
    ''' </summary>
    Private Sub Check_JALSALIA_SMP_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR19(e)
            Case "sample_type_code"
                ERR19(e)
                ERR21(e)
                ERR24(e)
                ERR39(e)
            Case "parent_sample_code"
                ERR21(e)
            Case "sample_date"
                ERR24(e)
                ERR41(e)
            Case "sample_time"
                ERR39(e)
                ERR42(e)
            Case "sample_matrix_code"
                ERR25(e)
            Case "start_depth"
                ERR25(e)
                ERR26(e)
                ERR34(e)
            Case "end_depth"
                ERR26(e)
            Case "depth_unit"
                ERR34(e)
            Case "sample_source"
                ERR40(e)
                ERR41(e)
                ERR42(e)
                ERR43(e)
                ERR44(e)
            Case "sample_delivery_group"
                ERR40(e)
            Case "sent_to_lab_date"
                ERR43(e)
                ERR46(e)
            Case "sample_matrix_code"
                ERR45(e)
            Case "sample_receipt_date"
                ERR46(e)
                ERR44(e)
        End Select
    End Sub

    ''' <summary>
    ''' Does the same routing for result rows. The date columns are checked against the parent
    ''' sample's sample_date through Smp_TrsQc. analysis_location also drives ERR37_38_40, which
    ''' marks the parent sample row rather than the result row.
    ''' </summary>
    Private Sub Check_JALSALIA_TRSQC_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            ' reportable_result, lab_qualifiers and organic_yn have no data-level rule in this
            ' handler.
            Case "reportable_result"
            Case "lab_qualifiers", "organic_yn"
            Case "analysis_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)
            Case "prep_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)
            Case "leachate_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)
            Case "result_value"
                ERR22(e)
                ERR29(e)
                ERR48(e)
            Case "detect_flag"
                ERR22(e)
                ERR23(e)
            Case "reporting_detection_limit"
                ERR23(e)
                ERR30(e)
            ' Both members of each QC pair route to the same comparison, so editing either value
            ' re-evaluates it.
            Case "qc_spike_measured"
                resultChecker.qc_spike_measured_NotLessThan_qc_original_conc(e)
            Case "qc_original_conc"
                resultChecker.qc_spike_measured_NotLessThan_qc_original_conc(e)
            Case "qc_dup_spike_measured"
                resultChecker.qc_dup_spike_measured_NotLessThan_qc_dup_original_conc(e)
            Case "qc_dup_original_conc"
                resultChecker.qc_dup_spike_measured_NotLessThan_qc_dup_original_conc(e)
            Case "lab_name_code"
                ERR27(e)
            Case "lab_sample_id"
                ERR28(e)
            Case "analysis_location"
                ERR27(e)
                ERR28(e)
                ERR37_38_40(e, Smp_TrsQc)
            Case "result_unit"
                ERR29(e)
            Case "detection_limit_unit"
                ERR30(e)
            Case "result_type_code"
                ERR48(e)
        End Select
    End Sub


    ''' <summary>
    ''' Batch rows only check that their sys_sample_code appears among the result rows.
    ''' </summary>
    Private Sub check_JALSALIA_Bat_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sys_sample_code"
                ERR47(e)
        End Select

    End Sub

    ' The given date field must be >= the sample_date of the parent sample
    Private Sub ERR08_09_10(ByVal e As DataColumnChangeEventArgs, ByVal date_field As String, ByVal relation As EddRelation)
        ' Skips entirely while the sample table is empty, leaving any existing flag on the date
        ' column as it was.
        If JALSALIA_SMP_v1.Rows.Count > 0 Then
            Dim row As DataRow = e.Row

            ' The parent sample row is cached in sampleRow and reused while consecutive edits
            ' belong to the same sys_sample_code. Otherwise it is looked up again through the
            ' relation. A result with no parent sample gets no check.
            Try  ' find smp_trsQc
                If (sampleRow Is Nothing OrElse Not sampleRow("sys_sample_code").ToString.Equals(row("sys_sample_code"))) Then
                    sampleRow = relation.GetParentRow(e.Row)
                    If sampleRow Is Nothing Then Exit Sub
                End If

                ' Flags only when both dates are present and the result date is strictly earlier;
                ' equal dates pass. For example, a prep_date one day before sample_date sets
                ' ERR09_or_ERR10 on prep_date, and editing it to the same day clears it. The
                ' column is passed by name, so one method serves analysis_date, prep_date and
                ' leachate_date.
                If (row(date_field) IsNot DBNull.Value AndAlso sampleRow("sample_date") IsNot DBNull.Value AndAlso CDate(row(date_field)) < CDate(sampleRow("sample_date"))) Then
                    AddError(e.Row, row.Table.Columns(date_field), EddErrors.ERR09_or_ERR10)
                Else
                    RemoveError(e.Row, row.Table.Columns(date_field), EddErrors.ERR09_or_ERR10)
                End If
            Catch ex As Exception
            End Try
            row = Nothing
        End If
    End Sub

    ' ERR19: If sample_type_code = 'N' required the field sys_loc_code
    Public Sub ERR19(ByVal e As DataColumnChangeEventArgs)
        ' Only the upper-cased code "N" with no sys_loc_code is flagged. The error is placed on
        ' sys_loc_code even when the edit was to sample_type_code, which is why both columns
        ' dispatch here.
        Dim row As DataRow = e.Row
        If row("sample_type_code") IsNot DBNull.Value AndAlso _
            (Utilities.String.ToUpper(row("sample_type_code")) = "N" AndAlso _
            row("sys_loc_code") Is DBNull.Value) Then
            AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR19)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR19)

        End If
        row = Nothing
    End Sub

    ' ERR20:  At least one result in TRSQC for every sample in the sample table
    Public Sub ERR20(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        ' While the result table has no rows at all, no sample is flagged. Once any result exists,
        ' a sample with zero child rows through Smp_TrsQc is flagged on the row as a whole rather
        ' than on a column. Only a change to the sample row reruns this check.
        If JALSALIA_TRSQC_v1.Rows.Count = 0 Then
            RemoveError(e.Row, EddErrors.ERR20)
        Else
            If Smp_TrsQc.GetChildRows(e.Row).Length > 0 Then
                RemoveError(e.Row, EddErrors.ERR20)
            Else
                AddError(e.Row, EddErrors.ERR20)
            End If
        End If
    End Sub

    ' ERR21: If sample_type = 'Field Duplicate', must associate Duplicate with original sample 
    Public Sub ERR21(ByVal e As DataColumnChangeEventArgs)
        ' For example, sample_type_code "fd" is upper-cased to "FD" and found in the ERR21 list,
        ' so an empty parent_sample_code is flagged. Code "N" is not in the list, so it always
        ' clears the flag.
        Dim row As DataRow = e.Row

        If row("parent_sample_code") Is DBNull.Value And _
            sampleTypeCode_for_ERR21.Contains(Utilities.String.ToUpper(row("sample_type_code"))) Then
            AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR21)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR21)

        End If
        row = Nothing
    End Sub

    ' ERR22: If result_type= 'TRG/TIC/SC', detect_flag ='Y'  required result_value 
    Public Sub ERR22(ByVal e As DataColumnChangeEventArgs)
        ' All three conditions must hold: detect_flag "Y", a result type of TRG, TIC or SC, and no
        ' result_value. The flag sits on detect_flag, and editing result_value alone reruns the
        ' check, so filling in the value clears it.
        Dim row As DataRow = e.Row
        Dim type As String = Utilities.String.ToUpper(row("result_type_code"))
        If Utilities.String.ToUpper(row("detect_flag")) = "Y" AndAlso _
                ((type = "TRG" OrElse type = "TIC" OrElse type = "SC") AndAlso _
                (row("result_value") Is DBNull.Value)) Then
            AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR22)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR22)
        End If
        row = Nothing

    End Sub

    ' ERR23: If detect_flag= 'N', reporting_detection_limit required 
    Public Sub ERR23(ByVal e As DataColumnChangeEventArgs)
        ' A non-detect needs a reporting_detection_limit. The flag is kept on detect_flag, so both
        ' columns dispatch here.
        Dim row As DataRow = e.Row
        If Utilities.String.ToUpper(row("detect_flag")) = "N" And _
            row("reporting_detection_limit") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR23)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR23)
        End If
        row = Nothing
    End Sub

    ' ERR24: If sample_type_code = 'TB','N','MB','FD','FB','EB','AB', must contain sample_date.
    Public Sub ERR24(ByVal e As DataColumnChangeEventArgs)
        ' Uses the ERR39 code list, and the error lands on sample_date.
        Dim row As DataRow = e.Row
        If row("sample_date") Is DBNull.Value AndAlso sampleTypeCode_for_ERR39.Contains(Utilities.String.ToUpper(row("sample_type_code"))) Then
            AddError(e.Row, row.Table.Columns("sample_date"), EddErrors.ERR24)
        Else
            RemoveError(e.Row, row.Table.Columns("sample_date"), EddErrors.ERR24)
        End If
        row = Nothing
    End Sub

    ' ERR25: If sample_matrix_code = 'SO' or 'SE', start_depth element requires data
    Public Sub ERR25(ByVal e As DataColumnChangeEventArgs)
        ' Matrix codes SO and SE are compared upper-cased, so "so" also requires start_depth. The
        ' flag sits on start_depth.
        Dim row As DataRow = e.Row
        If (Utilities.String.ToUpper(row("sample_matrix_code")) = "SO" Or Utilities.String.ToUpper(row("sample_matrix_code")) = "SE") _
            And row("start_depth") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors.ERR25)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors.ERR25)
        End If
        row = Nothing
    End Sub

    ' ERR26: End depth must be > = start_depth.
    Public Sub ERR26(ByVal e As DataColumnChangeEventArgs)
        ' Values are read before the Try, so only parsing can fail inside it.
        Dim startDepth = e.Row("start_depth")
        Dim endDepth = e.Row("end_depth")

        Try
            ' Both depths must be present; if either is missing, the flag is cleared. For example,
            ' start 5 and end 3 flags end_depth, while 3 and 3 pass because only a strictly
            ' smaller end counts. Text such as "abc" makes Double.Parse throw FormatException, and
            ' the Catch sets the same error code.
            If startDepth IsNot DBNull.Value AndAlso endDepth IsNot DBNull.Value AndAlso Double.Parse(endDepth) < Double.Parse(startDepth) Then
                AddError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.ERR12_or_ERR13)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.ERR12_or_ERR13)
            End If
        Catch ex As FormatException
            ' If start_depth or end_depth cannot be converted into doubles it'll throw an exception. Throw ERR12_or_ERR13
            AddError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.ERR12_or_ERR13)
        End Try
    End Sub

    ' ERR27: If analysis_location is 'LB or FL' from TRSQC table, lab name required
    Public Sub ERR27(ByVal e As DataColumnChangeEventArgs)
        ' Analysis locations LB and FL both need lab_name_code. Any other location clears the
        ' flag, even when the lab name is empty.
        Dim row As DataRow = e.Row
        If Utilities.String.ToUpper(row("analysis_location")) = "LB" OrElse Utilities.String.ToUpper(row("analysis_location")) = "FL" Then
            If row("lab_name_code") Is DBNull.Value Then
                AddError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.ERR27)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.ERR27)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.ERR27)
        End If
        row = Nothing
    End Sub

    ' ERR28: If analysis_location ='LB' in TRSQC table, lab_sample_id is required
    Public Sub ERR28(ByVal e As DataColumnChangeEventArgs)
        ' Only LB requires a lab_sample_id, whereas ERR27 also accepts FL.
        Dim row As DataRow = e.Row
        If Utilities.String.ToUpper(row("analysis_location")) = "LB" AndAlso row("lab_sample_id") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.ERR28)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.ERR28)

        End If
        row = Nothing
    End Sub

    ' ERR29: result_value requires result_unit
    Public Sub ERR29(ByVal e As DataColumnChangeEventArgs)
        ' ERR29 and ERR30 follow the same pattern: a value without its unit flags the unit column,
        ' and clearing the value clears the flag.
        Dim row As DataRow = e.Row
        If row("result_value") IsNot DBNull.Value AndAlso row("result_unit") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("result_unit"), EddErrors.ERR29)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("result_unit"), EddErrors.ERR29)
        End If
        row = Nothing
    End Sub

    ' ERR30: reporting_detection_limit requires detection_limit_unit
    Public Sub ERR30(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If row("reporting_detection_limit") IsNot DBNull.Value AndAlso row("detection_limit_unit") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("detection_limit_unit"), EddErrors.ERR30)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("detection_limit_unit"), EddErrors.ERR30)
        End If
        row = Nothing
    End Sub

    ' ERR34: start_depth requires depth_unit
    Public Sub ERR34(ByVal e As DataColumnChangeEventArgs)
        ' The depth unit is needed as soon as start_depth has a value; end_depth alone does not
        ' require it.
        Dim row As DataRow = e.Row
        If row("start_depth") IsNot DBNull.Value AndAlso row("depth_unit") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.ERR34)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.ERR34)
        End If
        row = Nothing
    End Sub

    ' ERR37, ERR38, ERR40: If analysis_location = 'LB' and the sample is a field sample,
    ' the sample requires sample_delivery_group, sent_to_lab_date and sample_receipt_date
    Private Sub ERR37_38_40(ByVal e As DataColumnChangeEventArgs, ByVal relation As EddRelation)
        ' Uses the same cached lookup of the parent sample as ERR08_09_10, sharing the sampleRow
        ' field between the two methods.
        If JALSALIA_SMP_v1.Rows.Count > 0 Then
            Dim row As DataRow = e.Row

            Try  ' find smp_trsQc
                If (sampleRow Is Nothing OrElse Not sampleRow("sys_sample_code").ToString.Equals(row("sys_sample_code"))) Then
                    sampleRow = relation.GetParentRow(e.Row)
                    If sampleRow Is Nothing Then Exit Sub
                End If

                ' Each of the three sample fields is tested and flagged separately on the parent
                ' sample row, under one shared error code. A flag is set only when the result is
                ' analysed at LB and sample_source upper-cases to FIELD. These flags are
                ' recomputed only when a result's analysis_location changes.
                If Utilities.String.ToUpper(row("analysis_location")) = "LB" And Utilities.String.ToUpper(sampleRow("sample_source")) = "FIELD" AndAlso sampleRow("sample_delivery_group") Is DBNull.Value Then
                    AddError(sampleRow, sampleRow.Table.Columns("sample_delivery_group"), EddErrors.ERR37_or_ERR38)
                Else
                    RemoveError(sampleRow, sampleRow.Table.Columns("sample_delivery_group"), EddErrors.ERR37_or_ERR38)
                End If

                If Utilities.String.ToUpper(row("analysis_location")) = "LB" And Utilities.String.ToUpper(sampleRow("sample_source")) = "FIELD" AndAlso sampleRow("sent_to_lab_date") Is DBNull.Value Then
                    AddError(sampleRow, sampleRow.Table.Columns("sent_to_lab_date"), EddErrors.ERR37_or_ERR38)
                Else
                    RemoveError(sampleRow, sampleRow.Table.Columns("sent_to_lab_date"), EddErrors.ERR37_or_ERR38)
                End If

                If Utilities.String.ToUpper(row("analysis_location")) = "LB" And Utilities.String.ToUpper(sampleRow("sample_source")) = "FIELD" AndAlso sampleRow("sample_receipt_date") Is DBNull.Value Then
                    AddError(sampleRow, sampleRow.Table.Columns("sample_receipt_date"), EddErrors.ERR37_or_ERR38)
                Else
                    RemoveError(sampleRow, sampleRow.Table.Columns("sample_receipt_date"), EddErrors.ERR37_or_ERR38)
                End If
            Catch ex As Exception
            End Try
            row = Nothing
        End If
    End Sub

    ' ERR39: If sample_type_code = 'TB','N','MB','FD','FB','EB','AB', must contain sample_time.
    Public Sub ERR39(ByVal e As DataColumnChangeEventArgs)
        ' Follows the same list and pattern as ERR24, but for sample_time, which is where the flag
        ' goes.
        Dim row As DataRow = e.Row
        If row("sample_time") Is DBNull.Value AndAlso sampleTypeCode_for_ERR39.Contains(Utilities.String.ToUpper(row("sample_type_code"))) Then
            AddError(e.Row, e.Row.Table.Columns("sample_time"), EddErrors.ERR39)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("sample_time"), EddErrors.ERR39)
        End If
        row = Nothing
    End Sub

    ' ERR40: If sample_source = 'Field', sample_delivery_group is required
    Public Sub ERR40(ByVal e As DataColumnChangeEventArgs)
        ' ERR40 to ERR44 share one pattern: a Field sample needs the named column, and the flag
        ' sits on that same column. The source is compared upper-cased, as in ERR37_38_40.
        Dim row As DataRow = e.Row
        If Utilities.String.ToUpper(row("sample_source")) = "FIELD" AndAlso row("sample_delivery_group") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("sample_delivery_group"), EddErrors.ERR40)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("sample_delivery_group"), EddErrors.ERR40)
        End If
        row = Nothing
    End Sub

    ' ERR41: If sample_source = 'Field', sample_date is required
    Public Sub ERR41(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If Utilities.String.ToUpper(row("sample_source")) = "FIELD" AndAlso row("sample_date") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR41)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.ERR41)
        End If
        row = Nothing
    End Sub

    ' ERR42: If sample_source = 'Field', sample_time is required
    Public Sub ERR42(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If Utilities.String.ToUpper(row("sample_source")) = "FIELD" AndAlso row("sample_time") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("sample_time"), EddErrors.ERR42)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("sample_time"), EddErrors.ERR42)
        End If
        row = Nothing
    End Sub

    ' ERR43: If sample_source = 'Field', sent_to_lab_date is required
    Public Sub ERR43(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If Utilities.String.ToUpper(row("sample_source")) = "FIELD" AndAlso row("sent_to_lab_date") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("sent_to_lab_date"), EddErrors.ERR43)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("sent_to_lab_date"), EddErrors.ERR43)
        End If
        row = Nothing
    End Sub

    ' ERR44: If sample_source = 'Field', sample_receipt_date is required
    Public Sub ERR44(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If Utilities.String.ToUpper(row("sample_source")) = "FIELD" AndAlso row("sample_receipt_date") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("sample_receipt_date"), EddErrors.ERR44)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("sample_receipt_date"), EddErrors.ERR44)
        End If
        row = Nothing
    End Sub

    ' ERR45: sample_matrix_code check on start_depth
    Public Sub ERR45(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If Utilities.String.ToUpper(row("sample_matrix_code")) <> "SE" AndAlso Utilities.String.ToUpper(row("sample_matrix_code")) <> "SO" Then
            AddError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors.ERR45)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors.ERR45)
        End If
        row = Nothing
    End Sub

    ' ERR46: sample_receipt_date must be >= sent_to_lab_date
    Public Sub ERR46(ByVal e As DataColumnChangeEventArgs)
        ' Both dates are needed, and a receipt date equal to the sent date passes. For example, a
        ' sample received the day before it was sent flags sample_receipt_date.
        Dim row As DataRow = e.Row
        If row("sent_to_lab_date") IsNot DBNull.Value AndAlso row("sample_receipt_date") IsNot DBNull.Value AndAlso CDate(row("sample_receipt_date")) < CDate(row("sent_to_lab_date")) Then
            AddError(e.Row, e.Row.Table.Columns("sample_receipt_date"), EddErrors.ERR46)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("sample_receipt_date"), EddErrors.ERR46)
        End If
        row = Nothing
    End Sub

    ' ERR 47: Every sys_sample_code in the JALSALIA_Bat_v1 table must be present in the JALSALIA_TRSQC_v1 table
    Public Sub ERR47(ByVal E As System.Data.DataColumnChangeEventArgs)
        ' Blank codes are skipped, leaving whatever flag the cell already had.
        If E.Row.Item("sys_sample_code").ToString() <> "" Then
            ' Single quotes are doubled, so a code like A'1 becomes 'A''1' inside the
            ' DataTable.Select filter. An exact match on any result row clears the flag.
            If Me.JALSALIA_TRSQC_v1.Select("sys_sample_code = '" & E.Row.Item("sys_sample_code").ToString().Replace("'", "''") & "'").Length = 0 Then
                Me.AddError(E.Row, E.Row.Table.Columns("sys_sample_code"), EddErrors.ERR47)
            Else
                Me.RemoveError(E.Row, E.Row.Table.Columns("sys_sample_code"), EddErrors.ERR47)
            End If
        End If

    End Sub

    ' ERR48: If 'result_type_code' = TRG, TIC or Tent Result, result_value must be present
    Public Sub ERR48(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        ' Result types TRG, TIC and TR need a value, and anything else does not. The flag goes on
        ' result_value when such a type has no value. The check reruns on edits to result_value
        ' and result_type_code.
        Dim type As String = Utilities.String.ToUpper(row("result_type_code"))
        Dim needsValue As Boolean
        If type = "TRG" OrElse _
        type = "TIC" OrElse _
        type = "TR" Then
            needsValue = True
        Else
            needsValue = False
        End If

        If needsValue AndAlso row("result_value") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR48)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR48)
        End If
        row = Nothing

    End Sub

    ''' <summary>
    ''' Always returns True, whatever row is passed.
    ''' </summary>
    Public Function GetInterpretAsHit(ByVal EddRow As System.Data.DataRow) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Always returns False, whatever row is passed.
    ''' </summary>
    Public Function GetInterpretAsReject(ByVal EddRow As System.Data.DataRow) As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Any row that is not a lab sample counts as a field sample, including one with no
    ''' sample_source.
    ''' </summary>
    Public Function IsFieldSample(ByVal eddRow As System.Data.DataRow) As Boolean
        Return Not IsLabSample(eddRow)
    End Function
    Public Function IsLabSample(ByVal eddRow As System.Data.DataRow) As Boolean
        ' A null source is not a lab source. Otherwise the comparison is case-insensitive, so
        ' "lab" and "Lab" both count.
        If eddRow.IsNull("sample_source") Then Return False
        If eddRow.Item("sample_source").ToString.ToUpper.Equals("LAB") Then
            Return True
        End If
        Return False

    End Function
    ''' <summary>
    ''' Returns one surrogate id for every row whose seven key fields match. Only a dt_test target
    ''' can create a new id; any other target gets -1 for a key not seen before.
    ''' </summary>
    Public Function CreateTestSurrogateKey(ByVal eddRow As System.Data.DataRow, ByVal targetRow As System.Data.DataRow) As Integer
        Try
            'the key is a unique combination of some of the EDD fields
            Dim key As String = String.Format("{0}#{1}?{2}?{3}?{4}?{5}?{6}", _
                                              eddRow.Item("sys_sample_code"), _
                                              eddRow.Item("lab_anl_method_name"), _
                                              eddRow.Item("analysis_date"), _
                                              eddRow.Item("analysis_time"), _
                                              eddRow.Item("total_or_dissolved"), _
                                              eddRow.Item("column_number"), _
                                              eddRow.Item("test_type"))
            ' The key joins sys_sample_code, lab_anl_method_name, analysis_date, analysis_time,
            ' total_or_dissolved, column_number and test_type with separators, and missing values
            ' format as empty text. Identical combinations get the same id from
            ' _TestSurrogateKeys.
            If _TestSurrogateKeys.ContainsKey(key) Then
                Return _TestSurrogateKeys.Item(key)
            Else
                Select Case targetRow.Table.TableName.ToLower
                    Case "dt_test"
                        'create a new surrogate for anything we haven't seen
                        Dim testPC As PropertyCollection = targetRow.Table.DataSet.Tables("dt_test").Columns("test_surrogate_key").ExtendedProperties
                        ' The next id is kept in the extended properties of the test_surrogate_key
                        ' column. For example, with "next" at 7, an unseen key gets 7 and "next"
                        ' becomes 8. The key is cached, so a later row with the same fields
                        ' returns 7 without advancing the counter.
                        Dim id As Integer = testPC.Item("next")
                        testPC.Item("next") = id + 1
                        _TestSurrogateKeys.Add(key, id)
                        Return id
                    Case Else
                        ' Keys first seen under another table are not cached, so a later dt_test
                        ' call can still create them.
                        Return -1
                End Select
            End If
        Catch ex As Exception
            ' Any failure, such as a missing column, is shown to the user in an error box, and -1
            ' is returned.
            Message.Show(ex.ToString(), Message.Type.Error, "", MessageBoxButtons.OK, MessageBoxDefaultButton.Button1)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Maps each key string to its surrogate id. It only grows and lives as long as this handler.
    ''' </summary>
    Private _TestSurrogateKeys As New Hashtable

    ''' <summary>
    ''' After a grid cell is edited, related cells in the same grid row are passed back to
    ''' edp.AfterCellUpdate so their validation display follows the edit. The pairs mirror the rule
    ''' dependencies; for example, editing start_depth refreshes end_depth (ERR26) and depth_unit
    ''' (ERR34). sender, e and edp are late-bound objects.
    ''' </summary>
    Public Overrides Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' Cells are matched by lower-cased column key, and any other key does nothing.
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
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_date"))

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
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))

            ' sample_date refreshes no other cell here.
            Case "sample_date"

            Case "sample_matrix_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("start_depth"))

            Case "start_depth"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))

            Case "analysis_location"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_name_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_sample_id"))

            ' Datum columns refresh datum_start_date, although no rule in this handler reads them.
            Case "datum_value"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_start_date"))

            Case "datum_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_start_date"))

            Case "step_or_linear"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_start_date"))

            Case "datum_collection_method_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_start_date"))

            Case "datum_desc"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_start_date"))

        End Select
    End Sub

    ''' <summary>
    ''' Lookup cache for the parent sample row, shared by ERR08_09_10 and ERR37_38_40. It is
    ''' replaced whenever an edited result's sys_sample_code differs from the cached row's.
    ''' </summary>
    Dim sampleRow As DataRow

End Class

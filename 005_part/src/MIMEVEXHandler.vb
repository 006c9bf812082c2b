Imports EarthSoft.Common
Imports EarthSoft.EDP
Imports System
Imports System.Data

''' <summary>
''' Validates two linked tables: field sample rows and the lab result rows that hang off them
''' through a named parent relation. Field rows are checked by column name. Lab rows are checked by
''' column ordinal against values cached from the row being edited. Errors are set and cleared cell
''' by cell through AddError and RemoveError. After a grid edit, dependent cells are checked again.
''' </summary>
Public Class MIMEVEXHandler : Inherits EarthSoft.EDP.EddCustomHandler

#Region "Variables"
    ''' <summary>
    ''' The values are column ordinals in the field table. Members without an explicit value get 0,
    ''' 1 and 2, so sample_type_code is ordinal 2.
    ''' </summary>
    Private Enum WELVIMEXField
        sys_sample_code
        sample_matrix_code
        sample_type_code
        qc_sys_sample_code = 12
    End Enum
    ''' <summary>
    ''' The values are column ordinals in the lab table. Check_MIMEVEX casts e.Column.Ordinal to
    ''' this enum to pick a rule, so the numbers must match the table's column order.
    ''' </summary>
    Private Enum MIMEVEX
        result_value = 9
        result_type_code = 11
        method_detection_limit = 19
        reporting_detection_limit = 20
        dilution_factor = 24
        detect_yn = 13
        validate_yn = 15
        reportable_result = 12
        qc_original_conc = 25
        qc_spike_added = 26
        qc_spike_measured = 27
        qc_spike_recovery = 28
        qc_spike_lcl = 34
        qc_spike_ucl = 35
        qc_dup_original_conc = 29
        qc_dup_spike_added = 30
        qc_dup_spike_measured = 31
        qc_dup_spike_recovery = 32
        qc_rpd = 33
        qc_rpd_cl = 34
    End Enum
    ''' <summary>
    ''' Set in AddDataHandlers from the format definition, and compared by reference in Cleared and
    ''' by TableName in Grid_AfterCellUpdate.
    ''' </summary>
    Private WELVIMEXField_EDD_v1 As EddTable
    Private MIMEVEX_v1 As EddTable
    ''' <summary>
    ''' Links a lab row to its field sample row; GetParentRow on it fills sampleRow.
    ''' </summary>
    Private Field_Sample As EddRelation
    ''' <summary>
    ''' Cached parent field row of the lab row last seen by Check_MIMEVEX. It is reused while the
    ''' first column of both rows matches, and reset to Nothing by Cleared.
    ''' </summary>
    Private sampleRow As DataRow

    ''' <summary>
    ''' These codes are compared ordinally, which is case-sensitive, against values that
    ''' Check_MIMEVEX has already upper-cased.
    ''' </summary>
    Private Const SC As String = "SC"
    Private Const SUR As String = "SUR"   'Surrogate recovery measurement
    Private Const TRG As String = "TRG"   'Target measurement
    Private Const MS As String = "MS"   'Matrix spike
    Private Const SD As String = "SD"
    Private Const BD As String = "BD"
    Private Const TB As String = "TB"
    Private Const N As String = "N"
#End Region

#Region "EDD Specific Methods"
    ''' <summary>
    ''' Looks up both tables and the relation by exact name and wires the column-change and clear
    ''' events. The relation must be fetched here because Check_MIMEVEX uses it for every lab row.
    ''' </summary>
    Public Overrides Sub AddDataHandlers(ByRef Efd As EddFormatDefinition)
        WELVIMEXField_EDD_v1 = Efd.Tables("WELVIMEX-Field_EDD_v1")
        MIMEVEX_v1 = Efd.Tables("WELVIMEX-EDD_v1")
        AddHandler WELVIMEXField_EDD_v1.ColumnChanged, AddressOf Check_WELVIMEXField
        AddHandler WELVIMEXField_EDD_v1.Cleared, AddressOf Cleared
        AddHandler MIMEVEX_v1.ColumnChanged, AddressOf Check_MIMEVEX
        AddHandler MIMEVEX_v1.Cleared, AddressOf Cleared
        Field_Sample = MIMEVEX_v1.ParentRelations("FK_WELVIMEX-EDD_v1_WELVIMEX-Field_EDD_v1")
    End Sub

    ''' <summary>
    ''' Maps each error code to its message text; codes not listed fall out of the Select, so the
    ''' function returns Nothing for them.
    ''' </summary>
    Public Overrides Function ErrorMessage(ByVal err As EddErrors) As String
        Select Case err
            Case EddErrors.ERR1
                Return "Sys_loc_code is required where sample_source=FIELD and sample_type_code=N. (1)"
            Case EddErrors.ERR2
                Return "Parent_sample_code is required where sample_type_code= MS, SD. (2)"
            Case EddErrors.ERR3
                Return "If start_depth is not null, end_depth must also not be null. (3)"
            Case EddErrors.ERR4
                Return "Start_depth is not null and so depth_unit cannot be null (4)"
            Case EddErrors.ERR5
                Return "Result_value is required where detect_yn='Y' and result_type =TRG(5)"
            Case EddErrors.ERR6
                Return "The Field is required where result_type_code= SUR (6)"
            Case EddErrors.ERR7
                Return "This Field cannot be null when result_type_code=TRG (7))"
            Case EddErrors.ERR8
                Return "qc_dup values are required where sample_type_code =SD,BD and result_type=SC(8)"
            Case EddErrors.ERR9
                Return "qc_sys_sample_code is required where sample type code=TB,N and validated_yn = N(9)"
            Case EddErrors.ERR10
                Return "If result_type_code = SUR then qc_spike_added, qc_spike_measured, qc_spike_recovery must be populated."
        End Select
    End Function

    ''' <summary>
    ''' Runs when either table is cleared. It drops the cached lab row and parent row so the next
    ''' Check_MIMEVEX reloads all cached values. The trip-blank flag resets only when the field
    ''' table is cleared.
    ''' </summary>
    Private Sub Cleared(ByVal eddTable As EddTable)
        If eddTable Is WELVIMEXField_EDD_v1 Then _TripBlank = False
        _Row = Nothing
        sampleRow = Nothing
    End Sub

    ''' <summary>
    ''' Dispatches on the lower-cased column name, so a rule touching several columns is re-run from
    ''' each of them. Any exception is shown in a message box instead of reaching the table event.
    ''' </summary>
    Private Sub Check_WELVIMEXField(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Try
            Select Case e.Column.ColumnName.ToLower
                Case "sys_loc_code"
                    ERR19(e)
                Case "sample_source"
                    ERR19(e)
                ' A change of sample type affects both the location rule and the parent-sample
                ' rule. It also sets the trip-blank flag the first time any row is typed TB.
                Case "sample_type_code"
                    ERR19(e)
                    ERR21(e)
                    ' The lab rows read the new sample type at their next check.
                    _Row = Nothing
                    sampleRow = Nothing
                    With e.Row
                        If Not .IsNull(e.Column.Ordinal) Then
                            ' The comparison ignores case, so "tb" also sets the flag. Nothing
                            ' here sets it back to False.
                            If String.Compare(CType(.Item(e.Column.Ordinal), String), TB, True) = 0 Then
                                _TripBlank = True 'Note the tripblank variable value and enter the changed value
                            End If
                        End If
                    End With
                Case "parent_sample_code"
                    ERR21(e)
                Case "start_depth"
                    ERR25(e)
                    ERR26(e)
                Case "end_depth"
                    ERR25(e)
                Case "depth_unit"
                    ERR26(e)
                ' Only clears ERR9 once a value is present; ERR9 is raised from the lab table's
                ' validate_yn check, not here.
                Case "qc_sys_sample_code"
                    If Not e.Row.IsNull(e.Column) Then
                        RemoveError(e.Row, e.Column, EddErrors.ERR9)
                    End If
            End Select
        Catch ex As Exception
            Message.Show(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the row's cached strings only when the event row differs from _Row, so several columns
    ''' of one row can be checked without re-reading it. A change to one of the cached columns
    ''' reloads them, so a fix on the same row is seen.
    ''' </summary>
    Private Sub Check_MIMEVEX(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        If {MIMEVEX.result_value, MIMEVEX.result_type_code, MIMEVEX.reportable_result, MIMEVEX.detect_yn, MIMEVEX.validate_yn}.Contains(CType(e.Column.Ordinal, MIMEVEX)) Then _Row = Nothing
        If Not (_Row Is e.Row) Then
            ' Each cached value is upper-cased, with DBNull read as an empty string, so the later
            ' ordinal comparisons with the upper-case constants match regardless of how the data
            ' was typed.
            Dim value As Object = e.Row(MIMEVEX.result_type_code)
            If value Is DBNull.Value Then
                result_type_code = String.Empty
            Else
                result_type_code = value.ToString.ToUpper
            End If
            value = e.Row(MIMEVEX.result_value)
            If value Is DBNull.Value Then
                result_value = String.Empty
            Else
                result_value = value.ToString.ToUpper
            End If
            value = e.Row(MIMEVEX.reportable_result)
            If value Is DBNull.Value Then
                reportable_result = String.Empty
            Else
                reportable_result = value.ToString.ToUpper
            End If
            value = e.Row(MIMEVEX.detect_yn)
            If value Is DBNull.Value Then
                detect_yn = String.Empty
            Else
                detect_yn = value.ToString.ToUpper
            End If
            value = e.Row(MIMEVEX.validate_yn)
            If value Is DBNull.Value Then
                validate_yn = String.Empty
            Else
                validate_yn = value.ToString.ToUpper
            End If
            ' Keeps the previous parent row when its first column equals the lab row's first
            ' column, and otherwise fetches the parent through the relation. With no parent, the
            ' sample type becomes an empty string, and the rules that depend on it then only
            ' remove errors.
            If sampleRow Is Nothing OrElse Not sampleRow(0).ToString.Equals(e.Row(0)) Then
                sampleRow = Field_Sample.GetParentRow(e.Row)
                If Not sampleRow Is Nothing Then
                    value = sampleRow(WELVIMEXField.sample_type_code)
                    If value Is DBNull.Value Then
                        sample_type_code = String.Empty
                    Else
                        sample_type_code = value.ToString.ToUpper
                    End If
                Else
                    sample_type_code = String.Empty
                End If
            End If
            _Row = e.Row
        End If
        ' Selects one rule by the changed column's ordinal. Columns not listed here are not
        ' checked.
        Select Case CType(e.Column.Ordinal, MIMEVEX)
            Case MIMEVEX.result_value
                ERR22(e)
            Case MIMEVEX.result_type_code
                ERR22(e)
            ' This case has no body, so a change to method_detection_limit triggers no check.
            Case MIMEVEX.method_detection_limit
            Case MIMEVEX.reporting_detection_limit
                ERR_Limit(MIMEVEX.reporting_detection_limit, e)
            Case MIMEVEX.dilution_factor
                ERR_Limit(MIMEVEX.dilution_factor, e)
            Case MIMEVEX.detect_yn
                ERR22(e)
            Case MIMEVEX.reportable_result
                ERR22(e)
            ' Acts only when validate_yn is "N"; for any other value the parent's ERR9 is left as
            ' it was. ERR9 goes on the parent field row, not the lab row. It is raised when a trip
            ' blank has been seen, the parent is typed TB or N and its qc_sys_sample_code is null;
            ' in every other case it is removed.
            Case MIMEVEX.validate_yn
                If String.CompareOrdinal(validate_yn, "N") = 0 Then
                    If Me.sampleRow IsNot Nothing AndAlso _TripBlank AndAlso (String.CompareOrdinal(sample_type_code, TB) = 0 OrElse String.CompareOrdinal(sample_type_code, "N") = 0) AndAlso sampleRow.IsNull(WELVIMEXField.qc_sys_sample_code) Then
                        AddError(sampleRow, sampleRow.Table.Columns(WELVIMEXField.qc_sys_sample_code), EddErrors.ERR9)
                    ElseIf Me.sampleRow IsNot Nothing Then
                        RemoveError(sampleRow, sampleRow.Table.Columns(WELVIMEXField.qc_sys_sample_code), EddErrors.ERR9)
                    End If
                End If
            ' The spike fields raise ERR6 only for an SC result on an MS sample, and only while
            ' the cell is null; for every other combination the error is removed.
            Case MIMEVEX.qc_original_conc, MIMEVEX.qc_spike_added, MIMEVEX.qc_spike_measured, MIMEVEX.qc_spike_recovery, MIMEVEX.qc_spike_lcl, MIMEVEX.qc_spike_ucl
                If String.CompareOrdinal(result_type_code, SC) = 0 AndAlso String.CompareOrdinal(Me.sample_type_code, MIMEVEXHandler.MS) = 0 Then
                    If e.Row.IsNull(e.Column.Ordinal) Then
                        AddError(e.Row, e.Column, EddErrors.ERR6)
                    Else
                        RemoveError(e.Row, e.Column, EddErrors.ERR6)
                    End If
                Else
                    RemoveError(e.Row, e.Column, EddErrors.ERR6)
                End If
            ' The duplicate fields matter only for BD or SD samples. ERR8 is raised when the cell
            ' is null and the result type is SC. Otherwise, including for other sample types, ERR8
            ' is cleared.
            Case MIMEVEX.qc_dup_original_conc, MIMEVEX.qc_dup_spike_added, MIMEVEX.qc_dup_spike_measured, MIMEVEX.qc_dup_spike_recovery, MIMEVEX.qc_rpd
                If String.CompareOrdinal(sample_type_code, BD) = 0 OrElse String.CompareOrdinal(sample_type_code, SD) = 0 Then
                    If e.Row.IsNull(e.Column.Ordinal) AndAlso String.CompareOrdinal(Me.result_type_code, SC) = 0 Then
                        AddError(e.Row, e.Column, EddErrors.ERR8)
                    Else
                        RemoveError(e.Row, e.Column, EddErrors.ERR8)
                    End If
                Else
                    RemoveError(e.Row, e.Column, EddErrors.ERR8)
                End If
        End Select
        ' Kept as a separate Select so that spike_added, spike_measured and spike_recovery get the
        ' SUR check as well as the SC/MS check above.
        Select Case CType(e.Column.Ordinal, MIMEVEX)
            Case MIMEVEX.qc_spike_added, MIMEVEX.qc_spike_measured, MIMEVEX.qc_spike_recovery
                ' For example, with result_type_code "SUR" and an empty qc_spike_added, ERR10 is
                ' added; after the cell is filled in, the same call removes it.
                If String.CompareOrdinal(result_type_code, SUR) = 0 AndAlso e.Row.IsNull(e.Column.Ordinal) Then
                    AddError(e.Row, e.Column, EddErrors.ERR10)
                Else
                    RemoveError(e.Row, e.Column, EddErrors.ERR10)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Checked from sys_loc_code, sample_source and sample_type_code, so the ERR1 mark on
    ''' sys_loc_code follows whichever of the three is edited. The type must equal N and the source
    ''' FIELD after upper-casing.
    ''' </summary>
    Friend Sub ERR19(ByVal e As DataColumnChangeEventArgs) '1
        With e.Row
            If .Item("sys_loc_code") Is DBNull.Value AndAlso Me.ToUpper(.Item("sample_type_code")) = N AndAlso Me.ToUpper(.Item("sample_source")) = "FIELD" Then
                AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR1)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR1)
            End If
        End With
    End Sub
    ''' <summary>
    ''' A null parent_sample_code raises ERR2 for sample types MS, SD or FD. A filled parent, or any
    ''' other type, removes it.
    ''' </summary>
    Friend Sub ERR21(ByVal e As DataColumnChangeEventArgs) '2
        With e.Row
            If .Item("parent_sample_code") Is DBNull.Value Then
                If Me.ToUpper(.Item("sample_type_code")) = MIMEVEXHandler.MS OrElse Me.ToUpper(.Item("sample_type_code")) = SD OrElse Me.ToUpper(.Item("sample_type_code")) = "FD" Then
                    AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR2)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR2)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR2)
            End If
        End With
    End Sub
    ''' <summary>
    ''' The error is placed on end_depth, and the check runs from both depth columns so that filling
    ''' either one updates the mark.
    ''' </summary>
    Friend Sub ERR25(ByVal e As DataColumnChangeEventArgs) '3
        With e.Row
            If .Item("start_depth") IsNot DBNull.Value AndAlso .Item("end_depth") Is DBNull.Value Then
                AddError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.ERR3)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.ERR3)
            End If
        End With
    End Sub
    ''' <summary>
    ''' Run on changes to start_depth and depth_unit; a null start_depth clears the error whatever
    ''' the unit holds.
    ''' </summary>
    Friend Sub ERR26(ByVal e As DataColumnChangeEventArgs) '4
        With e.Row
            If .Item("start_depth") IsNot DBNull.Value AndAlso .Item("depth_unit") Is DBNull.Value Then
                AddError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.ERR4)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.ERR4)
            End If
        End With
    End Sub
    ''' <summary>
    ''' Uses the cached strings, not the cell values. When result_type_code is TRG, detect_yn is Y
    ''' and reportable_result is YES, an empty result_value gets ERR5.
    ''' </summary>
    Private Sub ERR22(ByVal e As DataColumnChangeEventArgs) '5,11Y
        With e.Row
            If result_value.Length = 0 AndAlso String.CompareOrdinal(result_type_code, TRG) = 0 AndAlso String.CompareOrdinal(detect_yn, "Y") = 0 AndAlso String.CompareOrdinal(reportable_result, "YES") = 0 Then
                AddError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR5)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR5)
            End If
        End With
    End Sub
    ''' <summary>
    ''' Shared by every column that must be filled for a TRG result. columnIndex is both the null
    ''' test and the cell that carries ERR7.
    ''' </summary>
    Private Sub ERR_Limit(ByVal columnIndex As Integer, ByVal e As DataColumnChangeEventArgs)  '7
        With e.Row
            If String.CompareOrdinal(result_type_code, TRG) = 0 AndAlso .IsNull(columnIndex) Then
                AddError(e.Row, e.Row.Table.Columns(columnIndex), EddErrors.ERR7)
            Else
                RemoveError(e.Row, e.Row.Table.Columns(columnIndex), EddErrors.ERR7)
            End If
        End With
    End Sub
    ''' <summary>
    ''' ToString turns a DBNull cell into an empty string, so both null and empty codes give False.
    ''' </summary>
    Public Function IsValidQCSampleCode(ByVal eddRow As DataRow) As Boolean
        If eddRow.Item("qc_sys_sample_code").ToString.Equals(String.Empty) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' The source text is compared ignoring case, and the row must also carry a qc_sys_sample_code.
    ''' </summary>
    Public Function IsFieldSample(ByVal eddRow As DataRow) As Boolean
        If String.Compare(eddRow.Item("sample_source").ToString, "FIELD", True) = 0 AndAlso IsValidQCSampleCode(eddRow) Then Return True
        Return False
    End Function
    Public Function IsLabSample(ByVal eddRow As DataRow) As Boolean
        If String.Compare(eddRow.Item("sample_source").ToString, "LAB", True) = 0 AndAlso IsValidQCSampleCode(eddRow) Then Return True
        Return False
    End Function

#End Region

#Region "Helper Methods"
    ''' <summary>
    ''' Reads the counter kept in the "next" extended property of dt_test.test_surrogate_key. A
    ''' dt_test row takes the current value and advances the counter. Rows for dt_test_batch_assign
    ''' and dt_result get the counter minus one, which is the key last given to dt_test. For
    ''' example, if next is 5, a test gets 5 and next becomes 6; a result then gets 6 − 1 = 5. Any
    ''' exception, such as a missing table or property, returns -1.
    ''' </summary>
    Public Function CreateTestSurrogateKey(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Integer
        Dim nextKey As Integer
        Try
            With targetRow.Table.DataSet.Tables("dt_test").Columns("test_surrogate_key").ExtendedProperties
                nextKey = CType(.Item("next"), Integer)
                Select Case targetRow.Table.TableName.ToLower
                    Case "dt_test"
                        .Item("next") = nextKey + 1
                    Case "dt_test_batch_assign", "dt_result"
                        nextKey -= 1
                End Select
            End With
        Catch ex As Exception
            Return -1
        End Try
        Return nextKey
    End Function
    ''' <summary>
    ''' Returns an empty string for DBNull. Otherwise it calls ToUpper late-bound on the object, so
    ''' it is meant for string cell values.
    ''' </summary>
    Private Function ToUpper(ByVal value As Object) As String
        If Not value Is DBNull.Value Then Return value.ToUpper
        Return ""
    End Function
#End Region

#Region "Custom actions for EDD's using EddWizard"

    ''' <summary>
    ''' Row whose values are cached in the fields below; Check_MIMEVEX compares it by reference to
    ''' decide whether to reload them.
    ''' </summary>
    Private _Row As DataRow
    Private result_type_code As String = String.Empty
    Private result_value As String = String.Empty
    Private reportable_result As String = String.Empty
    Private detect_yn As String = String.Empty
    Private validate_yn As String = String.Empty
    Private sample_type_code As String = String.Empty
    ''' <summary>
    ''' Set when any field row is typed TB and reset only when the field table is cleared; the
    ''' validate_yn rule requires it before raising ERR9.
    ''' </summary>
    Private _TripBlank As Boolean = False

    ''' <summary>
    ''' Runs after a grid cell edit. It re-runs the EDP's cell update on cells whose rules depend on
    ''' the edited column, so their error marks stay current. The sender, the event args and edp are
    ''' late-bound.
    ''' </summary>
    Public Overrides Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Try
            If WELVIMEXField_EDD_v1 IsNot Nothing OrElse MIMEVEX_v1 IsNot Nothing Then
                Select Case sender.Name
                    Case WELVIMEXField_EDD_v1.TableName
                        ' Each field-table column listed here re-checks the cells that carry
                        ' errors depending on it, e.g. a new start_depth updates end_depth and
                        ' depth_unit.
                        Select Case e.Cell.Column.Key.ToLower
                            Case "sample_type_code"
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("sys_loc_code"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("parent_sample_code"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_sys_sample_code"))
                                Exit Select
                            Case "sample_source"
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("sys_loc_code"))
                                Exit Select
                            Case "start_depth"
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("end_depth"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("depth_unit"))
                                Exit Select
                        End Select
                    Case MIMEVEX_v1.TableName
                        Select Case e.cell.Column.Key.ToLower
                            Case "detect_yn"
                                edp.AfterCellUpdate(sender, e.cell.Row.cells.Item("result_value"))
                            Case "result_type_code"
                                ' result_type_code is cached per row, so _Row is cleared first to
                                ' make the next Check_MIMEVEX reload it. The handler is then
                                ' called directly for each QC, limit and dilution ordinal from the
                                ' lab enum.
                                Dim _table As DataTable = CType(sender.DataSource.Table, DataTable)
                                Dim editedRow As DataRow = CType(e.Cell.Row.ListObject.Row, DataRow)
                                _Row = Nothing
                                Check_MIMEVEX(_table, New DataColumnChangeEventArgs(editedRow, editedRow.Table.Columns(MIMEVEX.qc_original_conc), editedRow(MIMEVEX.qc_original_conc)))
                                Check_MIMEVEX(_table, New DataColumnChangeEventArgs(editedRow, editedRow.Table.Columns(MIMEVEX.qc_spike_added), editedRow(MIMEVEX.qc_spike_added)))
                                Check_MIMEVEX(_table, New DataColumnChangeEventArgs(editedRow, editedRow.Table.Columns(MIMEVEX.qc_spike_measured), editedRow(MIMEVEX.qc_spike_measured)))
                                Check_MIMEVEX(_table, New DataColumnChangeEventArgs(editedRow, editedRow.Table.Columns(MIMEVEX.qc_spike_recovery), editedRow(MIMEVEX.qc_spike_recovery)))
                                Check_MIMEVEX(_table, New DataColumnChangeEventArgs(editedRow, editedRow.Table.Columns(MIMEVEX.qc_spike_lcl), editedRow(MIMEVEX.qc_spike_lcl)))
                                Check_MIMEVEX(_table, New DataColumnChangeEventArgs(editedRow, editedRow.Table.Columns(MIMEVEX.qc_spike_ucl), editedRow(MIMEVEX.qc_spike_ucl)))
                                Check_MIMEVEX(_table, New DataColumnChangeEventArgs(editedRow, editedRow.Table.Columns(MIMEVEX.method_detection_limit), editedRow(MIMEVEX.method_detection_limit)))
                                Check_MIMEVEX(_table, New DataColumnChangeEventArgs(editedRow, editedRow.Table.Columns(MIMEVEX.reporting_detection_limit), editedRow(MIMEVEX.reporting_detection_limit)))
                                Check_MIMEVEX(_table, New DataColumnChangeEventArgs(editedRow, editedRow.Table.Columns(MIMEVEX.dilution_factor), editedRow(MIMEVEX.dilution_factor)))
                                Check_MIMEVEX(_table, New DataColumnChangeEventArgs(editedRow, editedRow.Table.Columns(MIMEVEX.qc_dup_original_conc), editedRow(MIMEVEX.qc_dup_original_conc)))
                                Check_MIMEVEX(_table, New DataColumnChangeEventArgs(editedRow, editedRow.Table.Columns(MIMEVEX.qc_dup_spike_added), editedRow(MIMEVEX.qc_dup_spike_added)))
                                Check_MIMEVEX(_table, New DataColumnChangeEventArgs(editedRow, editedRow.Table.Columns(MIMEVEX.qc_dup_spike_measured), editedRow(MIMEVEX.qc_dup_spike_measured)))
                                Check_MIMEVEX(_table, New DataColumnChangeEventArgs(editedRow, editedRow.Table.Columns(MIMEVEX.qc_dup_spike_recovery), editedRow(MIMEVEX.qc_dup_spike_recovery)))
                                Check_MIMEVEX(_table, New DataColumnChangeEventArgs(editedRow, editedRow.Table.Columns(MIMEVEX.qc_rpd), editedRow(MIMEVEX.qc_rpd)))
                                ' After the direct checks, each dependent cell is passed back to
                                ' the EDP so the grid reflects the updated errors.
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("result_value"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("reporting_detection_limit"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("method_detection_limit"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("dilution_factor"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_original_conc"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_spike_added"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_spike_measured"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_spike_recovery"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_spike_lcl"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_spike_ucl"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_dup_original_conc"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_dup_spike_added"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_dup_spike_measured"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_dup_spike_recovery"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_rpd"))
                            Case "reportable_result"
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("result_value"))
                            ' An edit to any one spike field re-checks all four spike cells, since
                            ' ERR6 and ERR10 are set per cell and the edited cell is included.
                            Case "qc_original_conc"
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_original_conc"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_spike_added"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_spike_measured"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_spike_recovery"))
                            ' The duplicate fields work the same way: editing any of the four
                            ' re-checks the whole group for ERR8.
                            Case "qc_dup_original_conc"
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_dup_original_conc"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_dup_spike_added"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_dup_spike_measured"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_dup_spike_recovery"))
                            Case "qc_dup_spike_added"
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_dup_original_conc"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_dup_spike_added"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_dup_spike_measured"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_dup_spike_recovery"))
                            Case "qc_dup_spike_measured"
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_dup_original_conc"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_dup_spike_added"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_dup_spike_measured"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_dup_spike_recovery"))
                            Case "qc_dup_spike_recovery"
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_dup_original_conc"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_dup_spike_added"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_dup_spike_measured"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_dup_spike_recovery"))
                            Case "qc_spike_added"
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_original_conc"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_spike_added"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_spike_measured"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_spike_recovery"))
                            Case "qc_spike_measured"
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_original_conc"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_spike_added"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_spike_measured"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_spike_recovery"))
                            Case "qc_spike_recovery"
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_original_conc"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_spike_added"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_spike_measured"))
                                edp.AfterCellUpdate(sender, e.Cell.Row.cells.Item("qc_spike_recovery"))
                        End Select
                End Select
            End If
        Catch ex As Exception
            ' Exceptions from the late-bound grid calls are shown to the user instead of leaving
            ' the grid event.
            EarthSoft.Common.Message.Show(ex.ToString)
        End Try
    End Sub

#End Region
End Class

Option Explicit On 

Imports EarthSoft.EDP
Imports System
Imports System.Data
Imports System.Collections.Specialized

Public Class SolrevelHandler
    Inherits EarthSoft.EDP.EddCustomHandler

#Region " Common Tables And Relations "
    ''' <summary>
    ''' Sample type codes that require a parent_sample_code under ERR21. The constructor fills it
    ''' once, and it is matched exactly against the upper-cased sample_type_code, so "msd" matches
    ''' but "MSD " with a trailing space does not.
    ''' </summary>
    Private sampleTypeCode_for_ERR21 As StringCollection = New StringCollection()
    ''' <summary>
    ''' AddDataHandlers takes these tables from the format definition. They stay Nothing until that
    ''' call, so every check below depends on AddDataHandlers having run first.
    ''' </summary>
    Private GeologicSample_v1 As DataTable
    Private Sample_v1 As DataTable
    Private TestResults_v1 As DataTable
    Private Location_v1 As DataTable
    Private Well_v1 As DataTable
    Private HistoricalChemistry_v1 As DataTable
    ''' <summary>
    ''' Relation from a TestResults_v1 row to its parent Sample_v1 row, looked up by name in
    ''' AddDataHandlers. ERR20 reads child rows through it, and the date check reads the parent
    ''' through it.
    ''' </summary>
    Private Smp_Trs As EddRelation
    ''' <summary>
    ''' Parent sample row cached between date checks. It is reused while consecutive result rows
    ''' share its sys_sample_code and replaced when they do not.
    ''' </summary>
    Private sampleRow As DataRow
#End Region

#Region " Result Check Declarations "
    ''' <summary>
    ''' Result checker built once in the constructor, with this handler passed in.
    ''' </summary>
    Private resultChecker As EarthSoft.EDP.Checks.Result
    ''' <summary>
    ''' Row filter template in DataTable.Select syntax whose numbered slots are filled by
    ''' String.Format. It matches a result on sample code, method, analysis date, total_or_dissolved
    ''' and test type.
    ''' </summary>
    Private Const TEST_CRITERIA As String = _
                        "sys_sample_code = '{0}' AND " & _
                        "lab_anl_method_name = '{1}' AND " & _
                        "analysis_date = '{2}' AND " & _
                        "total_or_dissolved = '{3}' AND " & _
                        "test_type = '{5}'"

#End Region

    ''' <summary>
    ''' Fills the ERR21 type list before any check can run. KD and RD sit beside the eight types
    ''' named in the comment on ERR21, and they also appear in the ERR10 message.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        sampleTypeCode_for_ERR21.Add("BD")
        sampleTypeCode_for_ERR21.Add("FD")
        sampleTypeCode_for_ERR21.Add("FR")
        sampleTypeCode_for_ERR21.Add("FS")
        sampleTypeCode_for_ERR21.Add("LR")
        sampleTypeCode_for_ERR21.Add("MS")
        sampleTypeCode_for_ERR21.Add("SD")
        sampleTypeCode_for_ERR21.Add("MSD")

        sampleTypeCode_for_ERR21.Add("KD")
        sampleTypeCode_for_ERR21.Add("RD")

        resultChecker = New EarthSoft.EDP.Checks.Result(Me)
    End Sub

    ''' <summary>
    ''' Maps error codes to the text shown to the user. Code numbers do not follow the rule numbers
    ''' in parentheses: ERR04 carries rule 20 and is raised by ERR20, ERR08 is raised by ERR19, and
    ''' ERR10 by ERR21. Codes without a case here, such as ERR65 and ERR66, fall back to the base
    ''' handler's text.
    ''' </summary>
    Public Overrides Function ErrorMessage(ByVal err As EarthSoft.EDP.EddErrors) As String
        Select Case (err)
            Case EddErrors.ERR01
                Return "Interpreted Qualifier is required if Lab_qualifier or Validation_Qualifier is populated (1)"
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
                Return "result_unit is required if result_value is populated (7)"
            Case EddErrors.ERR08
                Return "Sys_loc_code is required where sample_type_code=N, FD, MS, or MSD. (8)"
            Case EddErrors.ERR09
                Return "Date cannot precede sample_date. (9)"
            Case EddErrors.ERR10
                Return "Parent_sample_code is required where sample_type_code=BD, FD, FR, FS, LR, MS, KD, RD, SD, or MSD. (10)"
            Case EddErrors.ERR11
                Return "Result value must be >= 0 unless the Cas_rn is in ORP|TEMP (11)"
            Case Else
                Return MyBase.ErrorMessage(err)
        End Select
    End Function

    ''' <summary>
    ''' Must run before any data arrives, since it caches the tables the checks read and wires the
    ''' handlers that run them. HistoricalLocation_v1 is not cached; its handler is attached
    ''' straight from the definition.
    ''' </summary>
    Public Overrides Sub AddDataHandlers(ByRef Efd As EarthSoft.EDP.EddFormatDefinition)

        '-- initialize common datatables
        GeologicSample_v1 = Efd.Tables("GeologicSample_v1")
        Sample_v1 = Efd.Tables("Sample_v1")
        TestResults_v1 = Efd.Tables("TestResults_v1")
        Location_v1 = Efd.Tables("Location_v1")
        Well_v1 = Efd.Tables("Well_v1")
        HistoricalChemistry_v1 = Efd.Tables("HistoricalChemistry_v1")

        '-- add table event handlers
        AddHandler GeologicSample_v1.ColumnChanged, AddressOf CheckGeologicSample_v1
        AddHandler Sample_v1.ColumnChanged, AddressOf CheckSample_v1
        AddHandler TestResults_v1.ColumnChanged, AddressOf CheckTestResults_v1
        AddHandler Location_v1.ColumnChanged, AddressOf CheckLocation_v1
        AddHandler Efd.Tables("HistoricalChemistry_v1").ColumnChanged, AddressOf CheckHistoricalChemistry_v1
        AddHandler Efd.Tables("HistoricalLocation_v1").ColumnChanged, AddressOf CheckHistoricalLocation_v1
        AddHandler Well_v1.ColumnChanged, AddressOf CheckWell_v1
        ' RowChanged fires after a row is added or changed, so the related-result rule for samples
        ' is rechecked per row, not per column.
        AddHandler Sample_v1.RowChanged, AddressOf ERR20
        ' The cast to EddTable gives access to the named foreign-key relation, which is stored for
        ' both ERR20 and the result date check.
        Me.Smp_Trs = CType(TestResults_v1, EddTable).ParentRelations("FK_TestResults_v1_Sample_v1")


    End Sub

#Region " ColumnChanged Checks "

    ''' <summary>
    ''' Column names are lower-cased before matching, so dispatch ignores the case used in the
    ''' format. A sample_type_code edit can change both the location rule and the parent rule, so it
    ''' runs both. A sample_date edit matches a case that runs nothing.
    ''' </summary>
    Private Sub CheckGeologicSample_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim column As String = e.Column.ColumnName.ToLower()
        Select Case column
            Case "sys_loc_code"
                Me.ERR19(e)
            Case "sample_type_code"
                Me.ERR19(e)
                Me.ERR21(e)
            Case "parent_sample_code"
                Me.ERR21(e)
            Case "sample_date"

        End Select
    End Sub

    ''' <summary>
    ''' Mirrors the GeologicSample_v1 dispatch exactly, so both sample tables get the same location
    ''' and parent rules.
    ''' </summary>
    Private Sub CheckSample_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim column As String = e.Column.ColumnName.ToLower()
        Select Case column
            Case "sys_loc_code"
                Me.ERR19(e)
            Case "sample_type_code"
                Me.ERR19(e)
                Me.ERR21(e)
            Case "parent_sample_code"
                Me.ERR21(e)
            Case "sample_date"

        End Select
    End Sub

    ''' <summary>
    ''' Each of the three date columns is compared with the parent sample's sample_date under its
    ''' own name, so the error lands on the edited date cell. Edits to result_value and detect_flag
    ''' rerun every rule that reads them, since a rule's outcome can change when either side
    ''' changes.
    ''' </summary>
    Private Sub CheckTestResults_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim column As String = e.Column.ColumnName.ToLower()
        Select Case column
            Case "reportable_result"
                Me.ERR02(e)
            Case "lab_qualifiers"
                Me.ERR02(e)
                Me.ERR30(e)
            Case "analysis_date"
                ' The column name is passed in its original case, and the date check uses it to
                ' read the value and to choose the cell that gets ERR09.
                Me.ERR08_09_10(e, e.Column.ColumnName, Me.Smp_Trs)
            Case "prep_date"
                Me.ERR08_09_10(e, e.Column.ColumnName, Me.Smp_Trs)
            Case "leachate_date"
                Me.ERR08_09_10(e, e.Column.ColumnName, Me.Smp_Trs)
            Case "result_value"
                Me.ERR22(e)
                Me.ERR34(e)
                Me.ERR31(e)
            Case "detect_flag"
                Me.ERR22(e)
                Me.ERR23(e)
            Case "reporting_detection_limit"
                Me.ERR23(e)
            Case "interpreted_qualifiers", "validator_qualifiers", "lab_qualifiers"
                'Verify the Interpreted_Qualifier (spec #30)
                Me.ERR30(e)
            Case "result_unit", "result_value" 'result_unit is required where result_value is populated
                Me.ERR31(e)
            Case Else

        End Select
    End Sub

    ''' <summary>
    ''' Any datum field edit reruns ERR27, because a value in one field can make datum_start_date
    ''' required or release it. An edit to either screen depth reruns ERR28.
    ''' </summary>
    Private Sub CheckLocation_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim column As String = e.Column.ColumnName.ToLower()
        Select Case column

            Case "datum_start_date", "datum_value", "datum_unit", "step_or_linear", _
                    "datum_collection_method_code", "datum_desc"
                Me.ERR27(e)
            Case "depth_to_bottom_of_screen", "depth_to_top_of_screen"
                Me.ERR28(e)
            Case Else

        End Select
    End Sub

    ''' <summary>
    ''' Well_v1 shares the datum rule with Location_v1 but has no screen-depth check here.
    ''' </summary>
    Private Sub CheckWell_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim column As String = e.Column.ColumnName.ToLower()
        Select Case column

            Case "datum_start_date", "datum_value", "datum_unit", "step_or_linear", _
                    "datum_collection_method_code", "datum_desc"
                Me.ERR27(e)
            Case Else

        End Select
    End Sub

    ''' <summary>
    ''' HistoricalChemistry_v1 holds sample and result fields on one row. Its date rule therefore
    ''' compares columns within the row, and its parent check searches this same table instead of
    ''' going through a relation.
    ''' </summary>
    Private Sub CheckHistoricalChemistry_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim column As String = e.Column.ColumnName.ToLower()
        Select Case column
            Case "reportable_result"
                Me.ERR02(e)
            Case "lab_qualifiers"
                Me.ERR02(e)
                Me.ERR30(e)
            Case "organic_yn"

            Case "analysis_date"
                Me.ERR08ForHistChem(e)
            Case "sample_date"
                Me.ERR08ForHistChem(e)
            Case "sys_loc_code"
                Me.ERR19(e)
            Case "sample_type_code"
                Me.ERR19(e)
                Me.ERR21(e)
            Case "parent_sample_code"
                Me.ERR21(e)
                ' Besides being required for some types, a parent code here must also exist as a
                ' sys_sample_code in this table.
                Me.ERR24(e)
            Case "result_value"
                Me.ERR22(e)
                Me.ERR34(e)
                Me.ERR31(e)
            Case "detect_flag"
                Me.ERR22(e)
                Me.ERR23(e)
            Case "reporting_detection_limit"
                Me.ERR23(e)
            Case "interpreted_qualifiers", "validator_qualifiers", "lab_qualifiers"
                'Verify the Interpreted_Qualifier (spec #30)
                Me.ERR30(e)
            Case "result_unit", "result_value" 'result_unit is required where result_value is populated
                Me.ERR31(e)
            Case Else

        End Select
    End Sub

    ''' <summary>
    ''' HistoricalLocation_v1 runs only the screen-depth rule.
    ''' </summary>
    Private Sub CheckHistoricalLocation_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim column As String = e.Column.ColumnName.ToLower()
        Select Case column
            Case "depth_to_bottom_of_screen", "depth_to_top_of_screen"
                Me.ERR28(e)
            Case Else

        End Select
    End Sub
#End Region

#Region " Data Record Checks "

#Region " Common Data Record Checks "

    ''' <summary>
    ''' Flags reportable_result when it is Yes and lab_qualifiers is one of E, G, P or R. Otherwise
    ''' it clears the flag, so a corrected row loses it.
    ''' </summary>
    Private Sub ERR02(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' '02' If lab_qualifier is 'E,G,P, or R' the reportable_result field cannot = 'Yes'
        '***************************************************
        '*  Program Name       :  RQ16                     *
        '*  Error Message      :  Reportable_result cannot *
        '*                     :  be 'Yes' where           *
        '*                     :  lab_qualifier='E'        *
        '*                     :  lab_qualifier='G'        *
        '*                     :  lab_qualifier='P'        *
        '*                     :  lab_qualifier='R'.       *
        '*  File Name          :  test_results             *
        '*  Field Name         :  Reportable_result,       *
        '*                     :  lab_qualifiers           *
        '*  Method             :  RQP16.PRG                *
        '***************************************************
        Const qualifiers As String = "EGPR"
        With e.Row
            If (Not .Item("lab_qualifiers") Is DBNull.Value) Then
                ' The whole upper-cased qualifier is searched as a substring of "EGPR". So "e" or
                ' "R" matches, as does a run of adjacent letters such as "GP", while "EP" or "X"
                ' does not.
                If qualifiers.IndexOf(.Item("lab_qualifiers").ToUpper()) >= 0 Then
                    If Not .Item("reportable_result") Is DBNull.Value AndAlso _
                        .Item("reportable_result").ToUpper() = "YES" Then
                        Me.AddError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.ERR02)
                        ' Exit Sub skips the removal below, which is reached only when the row
                        ' passes.
                        Exit Sub
                    End If
                End If
            End If
            Me.RemoveError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.ERR02)
        End With
    End Sub

    ''' <summary>
    ''' This rule established if the analysis_date is less than the sample_date
    ''' </summary>
    ''' <param name="e">The column change of the test result row</param>
    ''' <param name="date_field">The date column compared with sample_date</param>
    ''' <param name="relation">The relation to the parent sample row</param>
    Private Sub ERR08_09_10(ByVal e As System.Data.DataColumnChangeEventArgs, ByVal date_field As String, ByVal relation As EddRelation)
        ' With no sample rows no parent can be found, so the check returns and leaves any existing
        ' date flags on the row unchanged.
        If Sample_v1.Rows.Count <= 0 Then
            Exit Sub
        End If

        With e.Row
            Try
                'checks to see if the sample row has already been assigned
                'if not, then find the parent row based upon the geologic sample
                If sampleRow Is Nothing OrElse _
                    sampleRow("sys_sample_code").ToString <> .Item("sys_sample_code") Then
                    sampleRow = relation.GetParentRow(e.Row)

                    'check was added in case the parent row could not be attained
                    If sampleRow Is Nothing Then
                        Exit Sub
                    End If
                End If

                ' Both dates must be present; a null on either side clears ERR09 through the Else
                ' branch. Example: an analysis_date one day before sample_date adds ERR09 to that
                ' date cell, while the same day or later removes it.
                If Not .Item(date_field) Is DBNull.Value AndAlso _
                    Not sampleRow.Item("sample_date") Is DBNull.Value AndAlso _
                    CType(.Item(date_field), Date) < CType(sampleRow.Item("sample_date"), Date) Then

                    AddError(e.Row, .Table.Columns(date_field), EddErrors.ERR09)
                Else
                    RemoveError(e.Row, .Table.Columns(date_field), EddErrors.ERR09)
                End If

            Catch ex As Exception

            End Try
        End With
    End Sub

    ''' <summary>
    ''' Same ERR09 rule for HistoricalChemistry_v1, but both dates come from the edited row. The
    ''' flag always goes on analysis_date, even when a sample_date edit triggered the check.
    ''' </summary>
    Friend Sub ERR08ForHistChem(ByVal e As System.Data.DataColumnChangeEventArgs)

        With e.Row
            Try
                If Not .Item("sample_date") Is DBNull.Value AndAlso _
                    Not .Item("analysis_date") Is DBNull.Value AndAlso _
                    CType(.Item("analysis_date"), Date) < CType(.Item("sample_date"), Date) Then

                    AddError(e.Row, .Table.Columns("analysis_date"), EddErrors.ERR09)
                Else
                    RemoveError(e.Row, .Table.Columns("analysis_date"), EddErrors.ERR09)
                End If
            Catch ex As Exception

            End Try
        End With


    End Sub


    ''' <summary>
    ''' Requires sys_loc_code for sample types N, FD, MS and MSD and raises ERR08 on sys_loc_code.
    ''' The method name follows the business rule number, not the error code.
    ''' </summary>
    Friend Sub ERR19(ByVal e As System.Data.DataColumnChangeEventArgs)
        '(19) Sys_Loc_Code is required where sample_type_code is 'N,FD,MS, or MSD.  
        '14(n).2  Business Rules:  38
        '***************************************************
        '*  Program Name       :  RQ17                     *
        '*  Error Message      :  Sys_Loc_Code is required *
        '*                     :  if sample_type_code is   *
        '*                     :  'N','FD','MS','MSD'      *
        '*  File Name          :  Sample                   *
        '*  Field Name         :  sys_loc_code,            *
        '*                     :  sample_type_code         *
        '*  Method             :  RQP17.PRG                *
        '***************************************************
        Const types As String = "N|FD|MS|MSD"
        With e.Row
            If Not .Item("sample_type_code") Is DBNull.Value Then
                ' Wrapping both the list and the value in pipes makes the search match whole codes
                ' only. "ms" becomes "|MS|" and is found, while "M" becomes "|M|" and is not,
                ' although it is a prefix of MS and MSD.
                If ("|" & types & "|").IndexOf("|" & .Item("sample_type_code").ToUpper() & "|") >= 0 Then
                    If .Item("sys_loc_code") Is DBNull.Value Then
                        Me.AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR08)
                        Exit Sub
                    End If
                End If
            End If
            ' Reached for null or unlisted types, and for listed types that already have a
            ' location.
            Me.RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR08)
        End With
    End Sub


    ''' <summary>
    ''' Row-level rule with no column: a sample row is flagged ERR04 when results exist but none
    ''' link to it. An empty TestResults_v1 clears the flag, so files with samples only pass.
    ''' Example: if three result rows all point to one sample, every other sample row is flagged.
    ''' </summary>
    Public Sub ERR20(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        ''20' Sample must have related test/result.  (14(n).2. business rule #39).
        If TestResults_v1.Rows.Count = 0 Then
            Me.RemoveError(e.Row, EddErrors.ERR04)
        ElseIf Smp_Trs.GetChildRows(e.Row).Length > 0 Then
            Me.RemoveError(e.Row, EddErrors.ERR04)
        Else
            Me.AddError(e.Row, EddErrors.ERR04)
        End If

    End Sub


    ''' <summary>
    ''' Requires parent_sample_code for the types in sampleTypeCode_for_ERR21 and raises ERR10 on
    ''' parent_sample_code.
    ''' </summary>
    Friend Sub ERR21(ByVal e As System.Data.DataColumnChangeEventArgs)
        '(21) parent_sample_code is required where sample_type_code is 'BD,FD,FR,FS,LR,MS,SD or MSD.
        '14(n).2 - 20
        '***************************************************
        '*  Program Name       :  RQ19                     *
        '*  Error Message      :  Parent_Sample_Code is    *
        '*                     :  required where           *
        '*                     :  sample_type_code is 'BD' *
        '*                     :  'FD','FR','FS','LR','MS',*
        '*                     :  'SD','MSD'               *
        '*  File Name          :  Sample                   *
        '*  Field Name         :  Parent_Sample_Code,      *
        '*                     :  sample_type_codes        *
        '*  Method             :  RQP19.PRG                *
        '***************************************************

        With e.Row
            ' The flag is added only when the parent is null, the type is present and the
            ' upper-cased type is in the list. Every other combination clears it.
            If .Item("parent_sample_code") Is DBNull.Value AndAlso _
                Not .Item("sample_type_code") Is DBNull.Value AndAlso _
                Me.sampleTypeCode_for_ERR21.Contains(.Item("sample_type_code").ToUpper()) Then

                AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR10)

            Else
                RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR10)
            End If
        End With

    End Sub

    'Result Value is required if Result Type is TRG/TIC
    Friend Sub ERR22(ByVal e As System.Data.DataColumnChangeEventArgs)
        '(22) Checks if Result_value is required for TestResults_v1 where detection flag is yes.
        '14(n).2 -21
        '***************************************************
        '*  Program Name       :  RQ22                     *
        '*  Error Message      :  Result_Value is required *
        '*                     :  where Detect_Flag='Y'    *
        '*  File Name          :  test_results             *
        '*  Field Name         :  Detect_Flag, Result_Value*
        '*  Method             :  RQP22.PRG                *
        '***************************************************

        With e.Row
            ' Raises ERR06 on detect_flag only when three things hold: detect_flag is Y,
            ' result_value is null, and result_type_code is TRG or TIC. A detected row of any
            ' other result type passes without a value.
            If Not .IsNull("detect_flag") AndAlso EarthSoft.Common.Utilities.String.ToUpper(.Item("detect_flag")) = "Y" AndAlso _
                .IsNull("result_value") AndAlso _
                Not .IsNull("result_type_code") AndAlso _
                (EarthSoft.Common.Utilities.String.ToUpper(.Item("result_type_code")) = "TRG" Or _
                EarthSoft.Common.Utilities.String.ToUpper(.Item("result_type_code")) = "TIC") Then
                Me.AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR06)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR06)
            End If

        End With
    End Sub

    ' reporting_detection_limit is required where detect_flag = 'N'
    ' and result_type_code is TRG, TIC or SC
    Friend Sub ERR23(ByVal e As System.Data.DataColumnChangeEventArgs)
        '(23) Check if Reporting_detection_limit is required for TestResults_v1 where detect_flag is 'N'
        '14(n).2 - 22
        Dim result_type_code_upper As String = String.Empty

        ' A null result_type_code leaves the upper-cased copy at its initial value, which matches
        ' none of the cases below, so such rows never get ERR05.
        With e.Row

            If Not .IsNull("result_type_code") Then
                result_type_code_upper = EarthSoft.Common.Utilities.String.ToUpper(.Item("result_type_code").ToString)
            End If

            If Not .IsNull("detect_flag") AndAlso EarthSoft.Common.Utilities.String.ToUpper(.Item("detect_flag")) = "N" Then
                Select Case result_type_code_upper
                    Case "TRG", "TIC", "SC"
                        ' The error is put on both columns so either cell shows it. Exit Sub keeps
                        ' the removal below from clearing them straight away.
                        If .IsNull("reporting_detection_limit") Then
                            Me.AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR05)
                            Me.AddError(e.Row, e.Row.Table.Columns("reporting_detection_limit"), EddErrors.ERR05)
                            Exit Sub
                        End If
                End Select
            End If

            ' Reached in every passing case, and clears both cells together.
            Me.RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR05)
            Me.RemoveError(e.Row, e.Row.Table.Columns("reporting_detection_limit"), EddErrors.ERR05)

        End With
    End Sub

    ''' <summary>
    ''' Checks that a non-blank parent_sample_code names some sys_sample_code in
    ''' HistoricalChemistry_v1, flagging ERR65 on parent_sample_code when none matches. A null or
    ''' blank parent clears the flag.
    ''' </summary>
    Friend Sub ERR24(ByVal e As System.Data.DataColumnChangeEventArgs)
        If e.Row.Item("parent_sample_code").ToString <> "" Then
            ' Single quotes are doubled so the code can sit inside the quoted literal of the
            ' Select filter; for example O'B becomes 'O''B'.
            If HistoricalChemistry_v1.Select("sys_sample_code='" & e.Row.Item("parent_sample_code").ToString().Replace("'", "''") & "'").Length = 0 Then
                Me.AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EarthSoft.EDP.EddErrors.ERR65)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EarthSoft.EDP.EddErrors.ERR65)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EarthSoft.EDP.EddErrors.ERR65)
        End If
    End Sub

    'Used for Well_v1 and Location_v1
    Friend Sub ERR27(ByVal e As System.Data.DataColumnChangeEventArgs)
        '(27) Check if datum_start_date is required for LOC where datums are populated.

        With e.Row
            ' Any populated datum field makes datum_start_date required, and ERR66 lands on
            ' datum_start_date. Example: a datum_value of 2.5 with no start date adds the flag;
            ' clearing datum_value, with no other datum field set, removes it.
            If (Not .Item("datum_value") Is DBNull.Value OrElse _
                Not .Item("datum_unit") Is DBNull.Value OrElse _
                Not .Item("step_or_linear") Is DBNull.Value OrElse _
                Not .Item("datum_collection_method_code") Is DBNull.Value OrElse _
                Not .Item("datum_desc") Is DBNull.Value) AndAlso _
                .Item("datum_start_date") Is DBNull.Value Then
                Me.AddError(e.Row, e.Row.Table.Columns("datum_start_date"), EddErrors.ERR66)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("datum_start_date"), EddErrors.ERR66)
            End If

        End With
    End Sub


    ''' <summary>
    ''' ERR27 also uses ERR66 but places it on datum_start_date, while this rule places it on
    ''' depth_to_top_of_screen, so the two flag different cells. A top depth without a bottom depth
    ''' passes.
    ''' </summary>
    Friend Sub ERR28(ByVal e As System.Data.DataColumnChangeEventArgs)
        '(28) Check if depth_to_top_of_screen is required for LOC and WEL where depth_to_bottom_of_screen is populated.

        With e.Row
            If (Not .Item("depth_to_bottom_of_screen") Is DBNull.Value AndAlso _
                .Item("depth_to_top_of_screen") Is DBNull.Value) Then
                Me.AddError(e.Row, e.Row.Table.Columns("depth_to_top_of_screen"), EddErrors.ERR66)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("depth_to_top_of_screen"), EddErrors.ERR66)
            End If

        End With

    End Sub


    ''' <summary>
    ''' Raises ERR01 on interpreted_qualifiers when lab_qualifiers or validator_qualifiers has a
    ''' value and interpreted_qualifiers does not.
    ''' </summary>
    Friend Sub ERR30(ByVal e As System.Data.DataColumnChangeEventArgs)
        '***************************************************
        '*  Error Message      :  ERR30-Interpreted Qualifier is required if Lab_qualifier or Validation_Qualifier populated
        '*  File Name          :  test_results             *
        '*  Field Name         :  Interpreted_qualifier,   *
        '*                     :  lab_qualifier,           *
        '*                     :  Validation_Qualifier     *
        '***************************************************

        With e.Row
            If (Not .Item("lab_qualifiers") Is DBNull.Value OrElse _
                Not .Item("validator_qualifiers") Is DBNull.Value) AndAlso _
                .Item("interpreted_qualifiers") Is DBNull.Value Then
                Me.AddError(e.Row, e.Row.Table.Columns("interpreted_qualifiers"), EddErrors.ERR01)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("interpreted_qualifiers"), EddErrors.ERR01)
            End If
        End With

    End Sub

    'result_unit is required where result_value is populated
    Friend Sub ERR31(ByVal e As System.Data.DataColumnChangeEventArgs)

        ' Raises ERR07 on result_unit when result_value has a value and result_unit has none; a
        ' unit without a value passes.
        With e.Row

            If .Item("result_unit") Is DBNull.Value AndAlso _
                 Not .Item("result_value") Is DBNull.Value Then
                Me.AddError(e.Row, e.Row.Table.Columns("result_unit"), EddErrors.ERR07)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("result_unit"), EddErrors.ERR07)
            End If
        End With

    End Sub

    ''' <summary>
    ''' Flags a negative result_value unless cas_rn is ORP or TEMP. ERR11 goes on both cas_rn and
    ''' result_value, so a passing recheck from either edit clears both.
    ''' </summary>
    Friend Sub ERR34(ByVal e As System.Data.DataColumnChangeEventArgs)

        ' 34 If result_value <0, then cas_rn = 'ORP/TEMP'
        ' 14(n).2.  Business Rule #55

        Dim cas_rn_token As String = "|" + EarthSoft.Common.Utilities.String.ToUpper(e.Row("Cas_rn")) + "|"
        ' Pipes on both sides make the lookup match whole tokens: cas_rn "temp" gives "|TEMP|" and
        ' is found, while "OR" gives "|OR|" and is not.
        Dim exempt_cas_rns As String = "|ORP|TEMP|"

        With e.Row
            ' result_value is compared late-bound with zero. Example: -0.5 with cas_rn TEMP
            ' passes, -0.5 with any other cas_rn adds both flags, and zero always passes.
            If Not .Item("result_value") Is DBNull.Value AndAlso _
                exempt_cas_rns.IndexOf(cas_rn_token) < 0 AndAlso _
                .Item("result_value") < 0 Then

                Me.AddError(e.Row, e.Row.Table.Columns("cas_rn"), EddErrors.ERR11)
                Me.AddError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR11)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("cas_rn"), EddErrors.ERR11)
                Me.RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR11)
            End If

        End With

    End Sub
#End Region

#End Region

#Region " DataGrid Events "

    '-- Cascading field updates.
    Public Overrides Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' This event fires after the data modification on the grid has been
        ' made (after the value of the grid has been changed).
        Try
            ' Each case hands edp.AfterCellUpdate every cell in the same grid row whose rule reads
            ' the edited column, one call per cell in the order listed. Keys are lower-cased
            ' before matching. An exception from any call, such as a cell key the current grid
            ' lacks, is caught below and stops the remaining calls for that edit.
            Select Case e.Cell.Column.Key.ToLower
                Case "reportable_result"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_qualifiers"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("organic_yn"))
                Case "lab_qualifiers"

                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("organic_yn"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validator_qualifiers"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
                Case "validator_qualifiers"

                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_qualifiers"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
                Case "interpreted_qualifiers"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_qualifiers"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validator_qualifiers"))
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
                Case "result_value"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_unit"))
                Case "result_unit"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))

                Case "detect_flag"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
                Case "reporting_detection_limit"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))

                Case "datum_value", "datum_unit", "step_or_linear", _
                        "datum_collection_method_code", "datum_desc"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_start_date"))
                Case "chemical_name"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("cas_rn"))
                ' LookupChemicalName runs first, so chemical_name already holds the looked-up name
                ' when its cell is passed on. result_value follows because the negative-value rule
                ' reads cas_rn.
                Case "cas_rn"
                    ' For this event, chemical_name is populated according to cas_rn 
                    ' (the constituent table contains the cas_rn and the chemical name).
                    Me.LookupChemicalName(sender, e)
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("chemical_name"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
            End Select
        Catch ex As Exception

        End Try


    End Sub
#End Region

#Region " Public LookupChemicalName "

    ''' <summary>
    ''' Copies chemical_name from the row selected in the cas_rn column's value list into the same
    ''' grid row. It expects that list to have a selected row with a chemical_name cell. The key
    ''' test here is case-sensitive, unlike the lower-cased match in Grid_AfterCellUpdate.
    ''' </summary>
    Public Sub LookupChemicalName(ByVal sender As Object, ByVal e As Object)
        ' When a cas_rn is selected, take the corresponding chemical_name
        ' from the selected row of the value list. Then display the chemical_name.

        If e.Cell.Column.Key = "cas_rn" Then
            e.Cell.Row.Cells.Item("chemical_name").Value = e.Cell.Column.ValueList.SelectedRow.Cells.Item("chemical_name").Value
        End If
    End Sub
#End Region

#Region "Dataload Events"

#Region " Population Filters "

    ''' <summary>
    ''' Decides whether a row yields a datum record. It returns True when a table whose name
    ''' contains LOC has datum_start_date, when one whose name contains WEL has start_date, or when
    ''' any of the five datum fields is populated. It returns False only when none of these holds.
    ''' </summary>
    Public Function Populate_dt_measure_datum(ByVal eddRow As System.Data.DataRow) As Boolean
        If eddRow.Table.TableName.ToUpper.IndexOf("LOC") >= 0 AndAlso Not eddRow.IsNull("datum_start_date") Then
            Return True
        ElseIf eddRow.Table.TableName.ToUpper.IndexOf("WEL") >= 0 AndAlso Not eddRow.IsNull("start_date") Then
            Return True
        End If

        If Not eddRow.IsNull("datum_value") OrElse Not eddRow.IsNull("datum_unit") OrElse _
            Not eddRow.IsNull("datum_desc") OrElse Not eddRow.IsNull("step_or_linear") OrElse _
            Not eddRow.IsNull("datum_collection_method_code") Then
            Return True
        End If
        Return False
    End Function

    'Determines whether the record is inserted or not
    Public Function Populate_dt_static_props(ByVal eddRow As DataRow) As Boolean
        ' Returns False only when every listed column is null. A single populated property, or
        ' just a geo_sample_code, is enough for the record to be inserted.
        If eddRow("geo_sample_code") Is DBNull.Value AndAlso _
            eddRow("e") Is DBNull.Value AndAlso _
            eddRow("e_max") Is DBNull.Value AndAlso _
            eddRow("e_min") Is DBNull.Value AndAlso _
            eddRow("n") Is DBNull.Value AndAlso _
            eddRow("specific_gravity") Is DBNull.Value AndAlso _
            eddRow("w") Is DBNull.Value AndAlso _
            eddRow("opt_w") Is DBNull.Value AndAlso _
            eddRow("s") Is DBNull.Value AndAlso _
            eddRow("k") Is DBNull.Value AndAlso _
            eddRow("k_unit") Is DBNull.Value AndAlso _
            eddRow("unit_wt") Is DBNull.Value AndAlso _
            eddRow("sat_unit_wt") Is DBNull.Value AndAlso _
            eddRow("dry_unit_wt") Is DBNull.Value AndAlso _
            eddRow("dry_unit_wt_max") Is DBNull.Value AndAlso _
            eddRow("dry_unit_wt_min") Is DBNull.Value AndAlso _
            eddRow("density_unit") Is DBNull.Value AndAlso _
            eddRow("rel_density") Is DBNull.Value AndAlso _
            eddRow("rel_compaction") Is DBNull.Value AndAlso _
            eddRow("consistency") Is DBNull.Value AndAlso _
            eddRow("organic_carbon") Is DBNull.Value AndAlso _
            eddRow("organic_carbon_unit") Is DBNull.Value AndAlso _
            eddRow("material_type") Is DBNull.Value AndAlso _
            eddRow("geologic_unit_code") Is DBNull.Value Then
            Return False
        End If
        Return True


    End Function
    Public Function Populate_dt_atterberg(ByVal eddRow As System.Data.DataRow) As Boolean
        ' Same all-null test for the Atterberg limit columns: any one value, or a geo_sample_code
        ' alone, makes the record insertable.
        If eddRow("geo_sample_code") Is DBNull.Value AndAlso _
            eddRow("liquid_limit") Is DBNull.Value AndAlso _
            eddRow("plastic_limit") Is DBNull.Value AndAlso _
            eddRow("shrinkage_limit") Is DBNull.Value AndAlso _
            eddRow("flow_index") Is DBNull.Value AndAlso _
            eddRow("plasticity_index") Is DBNull.Value AndAlso _
            eddRow("activity") Is DBNull.Value Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Returns the company code column for the row's table, cut to its first 20 characters. For
    ''' example, a 26-character lab_name_code returns its first 20, and a null returns DBNull
    ''' unchanged. Table names are compared upper-cased on both sides, so their case in the
    ''' definition does not matter.
    ''' </summary>
    Public Function HandleSubcontractorLongNames(ByVal eddRow As DataRow) As Object
        Dim codeName As String
        Select Case eddRow.Table.TableName.ToUpper()
            Case "Location_v1".ToUpper()
                codeName = "subcontractor_name_code"
            Case "TestResults_v1".ToUpper()
                codeName = "lab_name_code"
            Case "Well_v1".ToUpper()
                codeName = "construct_contractor"
        End Select
        If Not (eddRow(codeName) Is DBNull.Value) AndAlso eddRow(codeName).length > 20 Then
            Return CStr(eddRow(codeName)).Substring(0, 20)
        End If
        Return eddRow(codeName)

    End Function
    ''' <summary>
    ''' True when any of the seventeen coordinate detail columns holds a value; a row with all of
    ''' them null gets no coordinate record.
    ''' </summary>
    Public Function Populate_dt_coordinate(ByVal eddRow As System.Data.DataRow) As Boolean
        If Not eddRow.IsNull("observation_date") OrElse _
            Not eddRow.IsNull("alt_x_coord") OrElse _
            Not eddRow.IsNull("alt_y_coord") OrElse _
            Not eddRow.IsNull("source_scale") OrElse _
            Not eddRow.IsNull("subcontractor_name_code") OrElse _
            Not eddRow.IsNull("horz_accuracy_value") OrElse _
            Not eddRow.IsNull("horz_accuracy_unit") OrElse _
            Not eddRow.IsNull("horz_datum_code") OrElse _
            Not eddRow.IsNull("horz_collect_method_code") OrElse _
            Not eddRow.IsNull("elev_accuracy_value") OrElse _
            Not eddRow.IsNull("elev_accuracy_unit") OrElse _
            Not eddRow.IsNull("elev_datum_code") OrElse _
            Not eddRow.IsNull("elev_collect_method_code") OrElse _
            Not eddRow.IsNull("verification_code") OrElse _
            Not eddRow.IsNull("reference_point") OrElse _
            Not eddRow.IsNull("geometric_type_code") OrElse _
            Not eddRow.IsNull("rank") Then

            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Company, contractor and lab records are produced only when their single code column holds a
    ''' value. Each test matches the column that HandleSubcontractorLongNames reads for that table.
    ''' </summary>
    Public Function Populate_rt_company(ByVal eddRow As System.Data.DataRow) As Boolean
        Return Not eddRow.IsNull("subcontractor_name_code")

    End Function


    Public Function Populate_construct_contractor(ByVal eddRow As System.Data.DataRow) As Boolean
        Return Not eddRow.IsNull("construct_contractor")
    End Function
    Public Function Populate_lab_name_code(ByVal eddRow As System.Data.DataRow) As Boolean
        Return Not eddRow.IsNull("lab_name_code")
    End Function

    ''' <summary>
    ''' A well segment needs a top-of-screen depth; a bottom depth alone does not create one, which
    ''' matches the pairing enforced by ERR28.
    ''' </summary>
    Public Function Populate_dt_well_segment(ByVal eddRow As System.Data.DataRow) As Boolean
        Return Not eddRow.IsNull("depth_to_top_of_screen")
    End Function

    'GetStartMeasureDate and GetEndMeasureDate combine the date and time values given in string format
    Public Function GetStartMeasureDate(ByVal eddRow As System.Data.DataRow) As Date

        ' A null date returns Nothing, which for Date is Date.MinValue, not a null.
        If eddRow.IsNull("start_measure_date") Then
            Return Nothing
        End If

        ' The date is formatted as yyyy-MM-dd, and the time text is appended after a space before
        ' parsing; for example, a time of 14:30 gives "<date> 14:30". A null time formats as empty
        ' text, which yields the date at midnight. Time text that Date.Parse cannot read throws.
        Return Date.Parse(String.Format("{0:yyyy-MM-dd} {1}", _
                                            CDate(eddRow("start_measure_date")), _
                                            eddRow("start_measure_time")))
    End Function

    Public Function GetEndMeasureDate(ByVal eddRow As System.Data.DataRow) As Date

        ' Same combination and null handling as the start date, applied to the end date and end
        ' time columns.
        If eddRow.IsNull("end_measure_date") Then
            Return Nothing
        End If

        Return Date.Parse(String.Format("{0:yyyy-MM-dd} {1}", CDate(eddRow("end_measure_date")), eddRow("end_measure_time")))
    End Function

#End Region

#Region " Drilldowns "

    ''' <summary>
    ''' Returns True when data_provider holds a value and False when it is null. The drilldown tests
    ''' that follow each apply this same test to one other column.
    ''' </summary>
    Public Function IsData_ProviderPopulated(ByVal eddRow As System.Data.DataRow) As Boolean
        If eddRow.IsNull("data_provider") Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Same null test on drilling_subcontractor.
    ''' </summary>
    Public Function IsDrilling_SubcontractorPopulated(ByVal eddRow As System.Data.DataRow) As Boolean
        If eddRow.IsNull("drilling_subcontractor") Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Same null test on engineer_subcontractor.
    ''' </summary>
    Public Function IsEngineer_SubcontractorPopulated(ByVal eddRow As System.Data.DataRow) As Boolean
        If eddRow.IsNull("engineer_subcontractor") Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Same null test on inspect_contractor.
    ''' </summary>
    Public Function IsInspect_ContractorPopulated(ByVal eddRow As System.Data.DataRow) As Boolean
        If eddRow.IsNull("inspect_contractor") Then
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Same null test on estab_company_code.
    ''' </summary>
    Public Function IsEstab_Company_CodePopulated(ByVal eddRow As System.Data.DataRow) As Boolean
        If eddRow.IsNull("estab_company_code") Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Same null test on excav_company_code.
    ''' </summary>
    Public Function IsExcav_Company_CodePopulated(ByVal eddRow As System.Data.DataRow) As Boolean
        If eddRow.IsNull("excav_company_code") Then
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Gives the same answer as Populate_construct_contractor, since both test only whether
    ''' construct_contractor is null.
    ''' </summary>
    Public Function IsConstruct_ContractorPopulated(ByVal eddRow As System.Data.DataRow) As Boolean
        If eddRow.IsNull("construct_contractor") Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Gives the same answer as Populate_rt_company, since both test only whether
    ''' subcontractor_name_code is null.
    ''' </summary>
    Public Function IsSubcontractor_Name_CodePopulated(ByVal eddRow As System.Data.DataRow) As Boolean
        If eddRow.IsNull("subcontractor_name_code") Then
            Return False
        End If
        Return True
    End Function

#End Region

#End Region


End Class

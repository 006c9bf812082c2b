Imports System.Text
Imports System.Xml.Schema

Imports EarthSoft.EDP
Imports EarthSoft.EDP.Checks
Imports EarthSoft.EDP.FileStructures
Imports EarthSoft.Common

''' <summary>
''' Specific format handler for EQ_EDD
''' </summary>
Public Class EQEDDHandler
    Inherits EarthSoft.EDP.EddCustomHandler

#Region " Member Variables "
    Private Connection As EarthSoft.Common.Data.Connection = Nothing
    Private Efd As EddFormatDefinition = Nothing
    ''' <summary>
    ''' Sample type codes that make parent_sample_code mandatory in ERR21. The constructor fills the
    ''' list before any handler can fire. StringCollection.Contains matches exact case, so ERR21
    ''' upper-cases the cell value before the lookup, and every entry here is stored upper case.
    ''' </summary>
    Private sampleTypeCode_for_ERR21 As New System.Collections.Specialized.StringCollection()
    ''' <summary>
    ''' AddDataHandlers assigns the table references below from the format definition. The checks
    ''' read them directly, so none of the checks can run before AddDataHandlers.
    ''' </summary>
    Private LabSample_v1 As DataTable
    Private FieldResults_v1 As DataTable
    Private TestResults_v1 As DataTable
    Private TestResultsQC_v1 As DataTable
    'EDGE tables.
    Private Location_v1 As DataTable
    Private Well_v1 As DataTable
    ''' <summary>
    ''' Typed EddTable rather than DataTable because AddDataHandlers subscribes to its
    ''' BeforeDataLoad and AfterDataLoad events.
    ''' </summary>
    Private FieldSample_v1 As EddTable
    Private WaterLevel_v1 As DataTable
    Private WellConstruction As DataTable
    ''' <summary>
    ''' Relation from TestResults_v1 up to LabSample_v1, fetched by name in AddDataHandlers.
    ''' ERR08_09_10 uses it to find a result's sample row, and ERR20 uses it to find a sample's
    ''' results. Smp_TrsQc is the same for TestResultsQC_v1.
    ''' </summary>
    Private Smp_Trs As EddRelation
    Private Smp_TrsQc As EddRelation
    ''' <summary>
    ''' Parent sample row cached by ERR08_09_10. It is reused while the edited result's
    ''' sys_sample_code matches it, so repeated edits on results of one sample skip the relation
    ''' lookup. The cache is shared by TestResults_v1 and TestResultsQC_v1 and is keyed only by
    ''' sys_sample_code.
    ''' </summary>
    Private sampleRow As DataRow
    ''' <summary>
    ''' Action level codes parsed from the schema's enumeration facets in schema order, each with an
    ''' optional location. EDGE_ERR01 uses the first entry to decide whether levels are matched by
    ''' location.
    ''' </summary>
    Private actionLevelsList As New List(Of ActionLevel)
    ''' <summary>
    ''' Set in AddDataHandlers when the app domain's friendly name starts with EDGE. It gates
    ''' EDGE_ERR01, EDGE_ERR05 and the second branch of ERR04.
    ''' </summary>
    Private IsEdge As Boolean = False
    ''' <summary>
    ''' string_value of the matching st_config row in the package, or empty. When empty, EDGE_ERR01
    ''' falls back to FIELD MEASURE as the analytic method.
    ''' </summary>
    Private Edge_AnalyticMethod As String = String.Empty
    ''' <summary>
    ''' True between FieldSample_v1's BeforeDataLoad and AfterDataLoad. ERR04 uses it to defer
    ''' sample code generation during an EDGE bulk load.
    ''' </summary>
    Private IsLoading As Boolean = False
#End Region

    Private resultChecker As EarthSoft.EDP.Checks.Result

    ''' <summary>
    ''' Fills the ERR21 code list. The table references and event handlers come later, in
    ''' AddDataHandlers.
    ''' </summary>
    Public Sub New()
        sampleTypeCode_for_ERR21.Add("BD")
        sampleTypeCode_for_ERR21.Add("FD")
        sampleTypeCode_for_ERR21.Add("FR")
        sampleTypeCode_for_ERR21.Add("FS")
        sampleTypeCode_for_ERR21.Add("LR")
        sampleTypeCode_for_ERR21.Add("MS")
        sampleTypeCode_for_ERR21.Add("SD")
        sampleTypeCode_for_ERR21.Add("MSD")
        resultChecker = New EarthSoft.EDP.Checks.Result(Me)
    End Sub

    ''' <summary>
    ''' The getter defers to the base class. The setter stores the new error object and then forces
    ''' the baseline-range and missing-value warnings on, so those two stay enabled whatever status
    ''' the incoming object carried.
    ''' </summary>
    Public Overrides Property Err() As EddError
        Get
            Return MyBase.Err
        End Get
        Set(ByVal value As EddError)
            _Err = value

            'By default, set the following warning and error messages
            'as enabled.
            Me._Err.SetStatus(EddErrors.ResultOutOfBaselineRange, EddError.ErrorStatus.Enabled)
            Me._Err.SetStatus(EddErrors.MissingValue, EddError.ErrorStatus.Enabled)

        End Set
    End Property

    ''' <summary>
    ''' Maps this format's error codes to messages. Method names and codes differ: ERR19 raises
    ''' ERR08, ERR21 raises ERR10, ERR22 raises ERR06, ERR23 raises ERR05 and ERR25 raises ERR11.
    ''' Codes not listed, such as ERR65 and ERR66 used below, take the base class text.
    ''' </summary>
    Public Overrides Function ErrorMessage(ByVal err As EddErrors) As String
        Select Case err
            Case EddErrors.ERR01
                Return "Reportable_result cannot be 'Yes' where organic_yn=Y and lab_qualifiers=B."
            Case EddErrors.ERR02
                Return "Reportable_result cannot be 'Yes' where lab_qualifiers=E, G, P, or R."
            Case EddErrors.ERR03
                Return "Measurement_date cannot precede calibration_date."
            Case EddErrors.ERR04
                Return "Sample must have related test/result."
            Case EddErrors.ERR05
                Return "Reporting_detection_limit cannot be null when detect_flag=N and result_type_code=TRG, TIC, or SC."
            Case EddErrors.ERR06
                Return "Result_value is required where detect_flag='Y' and result_type_code='TRG' or 'TIC'"
            Case EddErrors.ERR07
                Return "Cannot be less than the original concentration."
            Case EddErrors.ERR08
                Return "Sys_loc_code is required where sample_type_code=N."
            Case EddErrors.ERR09
                Return "Date cannot precede sample_date."
            Case EddErrors.ERR10
                Return "Parent_sample_code is required where sample_type_code=BD, FD, FR, FS, LR, MS, SD, or MSD."
            Case EddErrors.ERR11
                Return "If analysis_location = FL or LB, then lab_name_code, qc_level, lab_sample_id, lab_matrix_code and dilution_factor are required."
            Case EddErrors.ERR12
                Return "Total decimal digits cannot exceed 10 decimal places."
            ' Raised by EDGE_ERR01 on result_value when a converted result falls outside its
            ' action level warning bounds.
            Case EddErrors.ResultOutOfBaselineRange
                Return "Warning: The result is outside the baseline range for this parameter."
            ' Raised by ERR01 on whichever coordinate column was edited and left empty.
            Case EddErrors.MissingValue
                Return "Warning: field should be populated."
            ' Raised by EDGE_ERR05 on result_value.
            Case EddErrors.ERR15
                Return "Result_value is required unless detect_flag='N', qualifier='<', and quantitation_limit is populated."

            Case Else
                Return MyBase.ErrorMessage(err)
        End Select
    End Function

    ''' <summary>
    ''' Runs once per EDD. It first caches the connection, the definition and the tables, then wires
    ''' per-cell ColumnChanged checks and row-level RowChanged checks. It then fetches the two
    ''' sample relations, parses action levels from the schema and finally detects EDGE. The
    ''' relations are looked up only after the table fields are set, because they are read from
    ''' those tables.
    ''' </summary>
    Public Overrides Sub AddDataHandlers(ByRef Efd As EddFormatDefinition)
        'This method gets called when an EDD is created.
        'The developer registers their event handlers here.
        'ds: EddFormatDefinition (System.Data.DataSet)
        'e: DataColumnChangeEventHandler
        'dr: DataRowChangeEventArgs
        Connection = Efd.Package.Connection
        Me.Efd = Efd
        'Retrieve this format's table
        LabSample_v1 = Efd.Tables("LabSample_v1")
        FieldResults_v1 = Efd.Tables("FieldResults_v1")
        TestResults_v1 = Efd.Tables("TestResults_v1")
        TestResultsQC_v1 = Efd.Tables("TestResultsQC_v1")
        'EDGE tables.
        Location_v1 = Efd.Tables("Location_v1")
        FieldSample_v1 = Efd.Tables("FieldSample_v1")
        Well_v1 = Efd.Tables("Well_v1")
        WaterLevel_v1 = Efd.Tables("WaterLevel_v1")

        ' ColumnChanged fires after the new value is already in the row, so each check reads the
        ' edited value together with the row's other current values.
        AddHandler LabSample_v1.ColumnChanged, AddressOf Me.CheckLabSample_v1

        AddHandler FieldResults_v1.ColumnChanged, AddressOf Me.CheckFieldResults_v1

        AddHandler TestResults_v1.ColumnChanged, AddressOf Me.CheckTestResults_v1

        AddHandler TestResultsQC_v1.ColumnChanged, AddressOf Me.CheckTestResultsQC_v1
        'EDGE tables event handlers.
        AddHandler WaterLevel_v1.ColumnChanged, AddressOf Me.CheckWaterLevel_v1
        AddHandler Location_v1.ColumnChanged, AddressOf Me.CheckLocation_v1
        AddHandler Well_v1.ColumnChanged, AddressOf Me.CheckWell_v1
        AddHandler FieldSample_v1.ColumnChanged, AddressOf Me.CheckFieldSample_v1
        'Global
        AddHandler Efd.Tables("TestBatch_v1").RowChanged, AddressOf Me.CheckTestBatch_v1

        ' ERR20 re-runs only when a LabSample_v1 row itself changes. Adding or removing results
        ' does not by itself refresh a sample's ERR04 flag.
        AddHandler LabSample_v1.RowChanged, AddressOf ERR20
        ' These events bracket a bulk load into FieldSample_v1 so that IsLoading is true while
        ' rows arrive.
        AddHandler FieldSample_v1.BeforeDataLoad, AddressOf BeforeDataLoad
        AddHandler FieldSample_v1.AfterDataLoad, AddressOf AfterDataLoad
        ' The casts give the EddRelation type of the fields. The relation names must match the
        ' schema's foreign keys for ERR08_09_10 and ERR20 to work.
        Smp_Trs = CType(TestResults_v1, EddTable).ParentRelations("FK_TestResults_v1_LabSample_v1")
        Smp_TrsQc = CType(TestResultsQC_v1, EddTable).ParentRelations("FK_TestResultsQC_v1_LabSample_v1")
        ' One Try covers both the action level parsing and the EDGE detection. An exception while
        ' parsing is shown to the user, and the EDGE detection after it is then skipped, leaving
        ' IsEdge False and Edge_AnalyticMethod empty.
        Try
            'If standard EDP action level tables exist, parse them.
            Dim schemaInclude As XmlSchemaInclude
            ' Each include is cast to XmlSchemaInclude. Any other kind of include entry would
            ' throw into the Catch.
            For Each include As XmlSchemaObject In Efd.Schema.Includes
                schemaInclude = CType(include, XmlSchemaInclude)

                ' Only included schemas whose location contains "-enum", compared in lower case,
                ' are searched for action levels.
                If schemaInclude.SchemaLocation.ToLower.Contains("-enum") Then
                    'Action levels enumeration.
                    For Each action_levels As XmlSchemaObject In schemaInclude.Schema.Items
                        ' Only simple types of the included schema are looked at. The content of
                        ' the type named action_levels is taken as a restriction, and its facets
                        ' are walked.
                        If TypeOf action_levels Is XmlSchemaSimpleType AndAlso CType(action_levels, XmlSchemaSimpleType).Name = "action_levels" Then
                            For Each levels As XmlSchemaObject In CType(CType(action_levels, XmlSchemaSimpleType).Content, XmlSchemaSimpleTypeRestriction).Facets
                                ' Only enumeration facets count, and values that trim to empty are
                                ' skipped, so blank codes never reach actionLevelsList.
                                If levels.GetType().Name = "XmlSchemaEnumerationFacet" Then
                                    Dim level As String = CType(levels, XmlSchemaEnumerationFacet).Value.Trim()
                                    If level.Length <> 0 Then
                                        Dim actionLevel As New ActionLevel(level)
                                        Dim location As String = String.Empty

                                        ' The first attribute outside the schema namespace on a
                                        ' facet becomes the location, whatever its name. For
                                        ' example, a facet with value ALPHA and such an attribute
                                        ' MW-1 yields code ALPHA with location MW-1. A facet
                                        ' without one keeps Location Nothing.
                                        If CType(levels, XmlSchemaEnumerationFacet).UnhandledAttributes.Length > 0 Then
                                            location = CType(levels, XmlSchemaEnumerationFacet).UnhandledAttributes(0).Value.Trim()
                                            If location.Length > 0 Then
                                                actionLevel.Location = location
                                            End If
                                        End If
                                        actionLevelsList.Add(actionLevel)
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            Next

            ' EDGE is detected by the host app domain's friendly name, upper-cased and tested as a
            ' prefix.
            If (System.AppDomain.CurrentDomain.FriendlyName.ToUpper.StartsWith("EDGE")) Then
                IsEdge = True
                ' The st_config lookup runs against the package's in-memory tables, not the
                ' database. GetAnalyticMethod queries the database for a similar value separately.
                If Efd.Package.Tables.Contains("st_config") Then
                    Dim rowFilter As String = "config_section='EarthSoft.EDP.Formats' and config_key='EQEDD' and object_type='column' and object_value='analytic_method'"
                    Dim dr() As DataRow = Efd.Package.Tables("st_config").Select(rowFilter)

                    ' Only the first matching row is used, and only if its string_value trims to
                    ' something non-empty.
                    If dr.Length > 0 AndAlso Not dr(0).IsNull("string_value") AndAlso dr(0)("string_value").ToString().Trim().Length > 0 Then
                        Edge_AnalyticMethod = dr(0)("string_value").ToString.Trim()
                    End If
                End If
            End If
        Catch ex As Exception
            Message.Show(ex)
        End Try
    End Sub

    Public Sub BeforeDataLoad(ByVal table As EddTable)
        IsLoading = True
    End Sub

    Public Sub AfterDataLoad(ByVal table As EddTable)
        IsLoading = False
    End Sub

    ''' <summary>
    ''' Dispatches on the lower-cased column name. The sys_loc_code and sample_date branches are
    ''' empty, so edits to those columns run no check in LabSample_v1.
    ''' </summary>
    Private Sub CheckLabSample_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        'This method gets called when a user edits the value of a cell
        'of a custom format.
        Select Case e.Column.ColumnName.ToLower()
            Case "sys_loc_code"

            Case "sample_type_code"
                ERR21(e)
            Case "parent_sample_code"
                ERR21(e)
            Case "sample_date"

        End Select
    End Sub

    ''' <summary>
    ''' ERR04 may write sys_sample_code, which raises ColumnChanged again for that column.
    ''' sys_sample_code has no case here, so the write does not recurse.
    ''' </summary>
    Private Sub CheckFieldSample_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Select Case e.Column.ColumnName.ToLower()
            Case "parent_sample_code"
                ERR21(e)
            Case "sample_date"
                ERR04(e)
            Case "sample_type_code"
                ERR19(e)
                ERR21(e)
            Case "sys_loc_code"
                ERR04(e)
                ERR19(e)
        End Select

    End Sub

    ''' <summary>
    ''' Both EDGE checks return at once unless IsEdge. Every column that feeds the action level
    ''' lookup re-runs the baseline warning, and the columns of the result-required rule re-run
    ''' ERR15.
    ''' </summary>
    Private Sub CheckFieldResults_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        'FORM FIELDS: 
        'faci_fk, task_code, sys_loc_code, res_group_count, 
        'res_num, parent_sample_code, sys_sample_code, analysis_date, 
        'sample_matrix_code, result_group_code, rgc_num, cas_rn, 
        'chemical_name, result_column_num, result_value, result_unit, 
        'detect_flag, qualifier, quantitation_limit, analyst, 
        'data_review_status, validation_level, subsample_amt, 
        'subsample_amt_unit, sampling_company_code

        'Select Case statement.
        Select Case e.Column.ColumnName.ToLower()
            Case "detect_flag", "qualifier", "quantitation_limit"
                EDGE_ERR05(e)
            Case "result_value"
                EDGE_ERR01(e)
                EDGE_ERR05(e)
            Case "sys_loc_code", "cas_rn", "result_unit", "sample_matrix_code"
                EDGE_ERR01(e)
        End Select

    End Sub

    ''' <summary>
    ''' ERR03 computes water_level_elev rather than flagging an error. Writing that column raises
    ''' ColumnChanged again, but it has no case here, so the chain stops after one write.
    ''' </summary>
    Private Sub CheckWaterLevel_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        'FORM FIELDS: 
        'sys_loc_code, historical_reference_elev, water_level_depth

        'Select Case statement.
        Select Case e.Column.ColumnName.ToLower()
            Case "water_level_depth"
                'as soon as this is changed, change water level elev.
                ERR03(e)
            Case "historical_reference_elev"
                ERR03(e)
        End Select

    End Sub

    ''' <summary>
    ''' The three date columns share ERR08_09_10 through Smp_Trs, which raises ERR09 on the edited
    ''' date column. The organic_yn branch is empty. Each error follows both columns of its rule, so
    ''' the flag updates whichever side changes.
    ''' </summary>
    Private Sub CheckTestResults_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        'FORM FIELDS: 
        'faci_fk, task_code, batch_num, test_id, tes_num, sys_sample_code, 
        'lab_anl_method_name, analysis_date, analysis_time, total_or_dissolved, 
        'lab_sample_id, chemical_name, cas_rn, result_type_code, 
        'chemical_purity, trip_leachate_temperature, trip_leachate_ph, 
        'test_type, leachate_date, leachate_time, leachate_method, 
        'prep_method_name, prep_date, prep_time, decontamination_temp, 
        'clean_equipment_code, blank_flag, qualifier, result_value, 
        'result_unit, result_numeric, detect_flag, reportable_result, 
        'calculated, quantitation_limit, detection_limit, reporting_detection_limit, 
        'probable_max_conc, max_potential_conc, validated_yn, validator_qualifiers, 
        'validation_level, lab_result_status, review_level, reviewed_by, 
        'review_addendum, received_date, received_time, analysis_location, 
        'sample_matrix_code, lab_matrix_code, trip_leachate_unit, 
        'decontamination_unit, dilution_factor, percent_moisture, 
        'chemical_unit, concentration_unit, preservative, prep_unit, 
        'qc_level, lab_name_code, subsample_amt, subsample_amt_unit, 
        'sample_prep_cleanup_method_code, lab_anl_method_comment, 
        'lab_sample_comment, other_qualifiers, organic_yn, lot_number, 
        'packet_number, split_factor, instrument_code, lab_contact

        'Select Case statement.
        Select Case e.Column.ColumnName.ToLower()
            Case "reportable_result"
                ERR02(e)
            Case "lab_qualifiers"
                ERR02(e)
            Case "organic_yn"

            Case "analysis_date"
                'If Dates are less than each row in FieldSample, generate a
                'date time error.
                ERR08_09_10(e, e.Column.ColumnName, Smp_Trs)
            Case "prep_date"
                'If dates are less than in Each row in FieldSample, generate error
                ERR08_09_10(e, e.Column.ColumnName, Smp_Trs)
            Case "leachate_date"
                'Method to check the leachate date to date in field sample.
                'Must give it a test results row and a relation name
                ERR08_09_10(e, e.Column.ColumnName, Smp_Trs)
            Case "result_value"
                ERR22(e)
            Case "detect_flag"
                ERR22(e)
                ERR23(e)
            Case "reporting_detection_limit"
                ERR23(e)
            Case "result_type_code"
                ERR22(e)
                ERR23(e)
            ' An edit to any of these six columns makes ERR25 re-evaluate all five required lab
            ' columns together.
            Case "analysis_location", "lab_name_code", "qc_level", "lab_sample_id", _
                 "lab_matrix_code", "dilution_factor"
                ERR25(e)
        End Select

    End Sub

    ''' <summary>
    ''' This mirrors CheckTestResults_v1. The only difference is the Smp_TrsQc relation passed for
    ''' the date checks.
    ''' </summary>
    Private Sub CheckTestResultsQC_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        'Select Case statement.
        Select Case e.Column.ColumnName.ToLower()
            Case "reportable_result"
                ERR02(e)
            Case "lab_qualifiers"
                ERR02(e)
            Case "organic_yn"

            Case "analysis_date"
                'If Dates are less than each row in FieldSample, generate a
                'date time error.
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)
            Case "prep_date"
                'If dates are less than in Each row in FieldSample, generate error
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)
            Case "leachate_date"
                'Method to check the leachate date to date in field sample.
                'Must give it a test results row and a relation name
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)
            Case "result_value"
                ERR22(e)
            Case "detect_flag"
                ERR22(e)
                ERR23(e)
            Case "reporting_detection_limit"
                ERR23(e)
            Case "result_type_code"
                ERR22(e)
                ERR23(e)
            Case "analysis_location", "lab_name_code", "qc_level", "lab_sample_id", _
                 "lab_matrix_code", "dilution_factor"
                ERR25(e)
        End Select

    End Sub

    ''' <summary>
    ''' The datum columns route to ERR27, which places ERR66 on datum_start_date. The coordinate
    ''' columns route to ERR01, which warns only on the column just edited.
    ''' </summary>
    Private Sub CheckLocation_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        'HORIZONTAL DATUM
        'Datum_Start_Date
        'Select Case statement.
        Select Case e.Column.ColumnName.ToLower()
            Case "datum_start_date", "datum_value", "datum_unit", "step_or_linear", _
                "datum_collection_method_code", "datum_desc"
                ERR27(e)

            Case "x_coord", "y_coord", "coord_type_code", "coord_identifier"
                ERR01(e)
        End Select


    End Sub

    ''' <summary>
    ''' Applies the same datum group rule as Location_v1 to well rows.
    ''' </summary>
    Private Sub CheckWell_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        'VERTICAL DATUM
        'Datum_Start_Date
        'Select Case statement.
        Select Case e.Column.ColumnName.ToLower()
            Case "datum_start_date", "datum_value", "datum_unit", "step_or_linear", _
                "datum_collection_method_code", "datum_desc"
                ERR27(e)
        End Select

    End Sub

    ''' <summary>
    ''' Flags ERR65 on a TestBatch_v1 row when no result row in either results table matches its
    ''' key. The key comes from TEST_CRITERIA filled by position from the row's ItemArray, so the
    ''' criteria depend on the column order of TestBatch_v1.
    ''' </summary>
    Private Sub CheckTestBatch_v1(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        'If there are corresponding Test and/or TestQC results where the 
        'following fields are equal, then the Fraction shouln't be NULL.
        'Otherwise it should be.
        If e.Row.RowState = DataRowState.Detached Then Exit Sub

        ' ItemArray becomes the format arguments, so column position decides each placeholder. A
        ' row of S1, M1, D1, T, X, INITIAL gives "sys_sample_code = 'S1' AND lab_anl_method_name =
        ' 'M1' AND analysis_date = 'D1' AND total_or_dissolved = 'T' AND test_type = 'INITIAL'".
        ' The fifth value is never used, null cells format as empty text, and quotes are doubled.
        Dim values As Object() = e.Row.ItemArray
        For i As Integer = 0 To values.Length - 1
            If values(i) IsNot Nothing Then values(i) = values(i).ToString().Replace("'", "''")
        Next
        Dim criteria As String = String.Format(TEST_CRITERIA, values)

        'If we get a string like this one, it means there are TEST_ALTERNATE_KEY_SEPARATORs in
        'the search string and we should bail out here.  Typically, this function is triggered
        'when the value of an ALTERNATE_KEY column is modified.  In Oracle, you can't update
        'the primary key, so the trigger firing is equivalent to the addition of a new ALTERNATE_KEY
        'record - if it were possible to do so.
        If (criteria.IndexOf("#") >= 0) Then Exit Sub

        ' A match in either TestResults_v1 or TestResultsQC_v1 clears ERR65 on the row. With no
        ' match in either table, the error is added.
        If (TestResults_v1.Select(criteria).Length > 0 OrElse _
            TestResultsQC_v1.Select(criteria).Length > 0) Then
            RemoveError(e.Row, EddErrors.ERR65)
        Else
            AddError(e.Row, EddErrors.ERR65)
        End If
    End Sub
#Region " Checks "
    Private Sub ERR01(ByVal e As DataColumnChangeEventArgs)
        ' Adds the MissingValue warning to the edited column when it is null, and clears it
        ' otherwise. The Err setter keeps this warning enabled. Columns not yet edited are never
        ' checked here.
        With e.Row
            If (.IsNull(e.Column.ColumnName)) Then
                AddError(e.Row, e.Column, EddErrors.MissingValue)
            Else
                RemoveError(e.Row, e.Column, EddErrors.MissingValue)
            End If
        End With
    End Sub
    ''' <summary>
    ''' Reportable_result cannot be 'Yes' where lab_qualifiers=E,G,P, or R.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ERR02(ByVal e As DataColumnChangeEventArgs)
        ' The pipe delimiters make the lookup an exact single-code match. "p" upper-cases to "|P|"
        ' and is found, while "PE" becomes "|PE|" and is not. The error always sits on
        ' reportable_result, even when lab_qualifiers was the column edited.
        Dim codes As String = "|E|G|P|R|"
        With e.Row
            If (.Item("lab_qualifiers") IsNot DBNull.Value) Then
                If (codes.IndexOf("|" & .Item("lab_qualifiers").ToUpper() & "|") >= 0) Then
                    'The [reportable_result] value must be set to null.
                    If ((.Item("reportable_result") IsNot DBNull.Value) AndAlso _
                        (.Item("reportable_result").ToUpper() = "YES")) Then
                        AddError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.ERR02)
                        Exit Sub
                    End If
                End If
            End If
            ' Reached when lab_qualifiers is null or not in the list, or reportable_result is not
            ' YES in any case. Any earlier ERR02 is then cleared.
            RemoveError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.ERR02)
        End With
    End Sub
    ''' <summary>
    ''' Calculates water_level_elev from historical_reference_elev and water_level_depth.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ERR03(ByVal e As DataColumnChangeEventArgs)
        ' water_level_elev is historical_reference_elev minus water_level_depth. For example,
        ' 512.4 and 18.9 give 493.5. If either input is blank or fails Double.TryParse under the
        ' current culture, the stored elevation is left as it was, not cleared.
        With e.Row
            Dim top_casing_elev As Double
            Dim water_level_depth As Double
            If (.Item("water_level_depth").ToString.Length > 0 AndAlso _
                .Item("historical_reference_elev").ToString.Length > 0 AndAlso _
                Double.TryParse(.Item("historical_reference_elev").ToString, _
                               top_casing_elev) AndAlso _
                Double.TryParse(.Item("water_level_depth").ToString, _
                                water_level_depth)) Then
                .Item("water_level_elev") = top_casing_elev - water_level_depth
            End If
        End With
    End Sub
    ''' <summary>
    ''' Builds sys_sample_code from sys_loc_code and sample_date.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ERR04(ByVal e As DataColumnChangeEventArgs)
        Dim samp_date As DateTime
        With e.Row
            ' During an EDGE bulk load, field and test data arrive in stages, so code generation
            ' waits until IsLoading is reset.
            If IsLoading AndAlso IsEdge Then
                'deferring this check until field + test data is loaded - fixes EDGE import, mismapped fields names invalid and missing
                Exit Sub
            End If
            ' Generates sys_sample_code only when it is empty and both sys_loc_code and a parsable
            ' sample_date exist, so a code typed by the user is kept. The code is the location, an
            ' underscore and the date as yyyyMMddHHmm, so MW-01 gives MW-01_ followed by twelve
            ' digits for year, month, day, hour and minute.
            If (.Item("sys_sample_code").ToString.Length = 0 AndAlso _
                .Item("sys_loc_code").ToString.Length > 0 AndAlso _
                .Item("sample_date").ToString.Length > 0 AndAlso _
                Date.TryParse(.Item("sample_date").ToString, samp_date)) Then
                .Item("sys_sample_code") = String.Format("{0}_{1}", _
                                    .Item("sys_loc_code"), _
                                    samp_date.ToString("yyyyMMddHHmm"))
            ElseIf IsEdge AndAlso Not .IsNull("sys_sample_code") AndAlso Not .IsNull("sys_loc_code") AndAlso Not .IsNull("sample_date") _
                AndAlso Efd.Tables.Contains("SampleSPM_v1") AndAlso Efd.Tables("SampleSPM_v1").Select(String.Format("sys_sample_code='{0}'", .Item("sys_sample_code").ToString().Replace("'", "''"))).Length = 0 _
                AndAlso Date.TryParse(.Item("sample_date").ToString, samp_date) Then
                .Item("sys_sample_code") = String.Format("{0}_{1}", _
                                    .Item("sys_loc_code"), _
                                    samp_date.ToString("yyyyMMddHHmm"))
            End If
        End With
    End Sub

    ''' <summary>
    ''' Raises ERR09 on the given date column when it precedes the parent sample's sample_date. The
    ''' parent is reached through the relation passed in. The check does nothing when LabSample_v1
    ''' has no rows or no parent is found. Any exception, such as a value CDate cannot convert, ends
    ''' the check and leaves the flag unchanged.
    ''' </summary>
    Private Sub ERR08_09_10(ByVal e As DataColumnChangeEventArgs, ByVal date_field As String, _
                            ByVal relation As EddRelation)
        'If Dates are less than each row in FieldSample, generate a date time error.
        If (LabSample_v1.Rows.Count <= 0) Then Exit Sub

        Dim dr As DataRow = e.Row
        Try

            ' The parent row is looked up again when there is no cached row, it has left its
            ' table, or its sys_sample_code differs from the edited row's.
            If (sampleRow Is Nothing OrElse sampleRow.RowState = DataRowState.Deleted OrElse sampleRow.RowState = DataRowState.Detached OrElse Not sampleRow.Item("sys_sample_code").ToString.Equals(dr.Item("sys_sample_code"))) Then
                sampleRow = relation.GetParentRow(e.Row)
                If sampleRow Is Nothing Then Exit Sub
            End If

            ' Both dates must be present and the result date strictly earlier. A result dated a
            ' day before its sample is flagged, and one at the same instant passes. Clearing
            ' either date removes the error.
            If ((dr.Item(date_field) IsNot DBNull.Value AndAlso _
                 sampleRow.Item("sample_date") IsNot DBNull.Value) AndAlso _
                  DateTime.Compare(CDate(dr.Item(date_field)), CDate(sampleRow.Item("sample_date"))) < 0) Then
                AddError(e.Row, dr.Table.Columns(date_field), EddErrors.ERR09)
            Else
                RemoveError(e.Row, dr.Table.Columns(date_field), EddErrors.ERR09)
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A sample_type_code of N, compared after upper-casing, with a null sys_loc_code puts ERR08 on
    ''' sys_loc_code. It runs on edits to either column, so filling in the location clears the flag.
    ''' </summary>
    Friend Sub ERR19(ByVal e As DataColumnChangeEventArgs)
        'This should be run each time sample_type_code is modified in FieldSample
        With e.Row
            If ((.Item("sample_type_code") IsNot DBNull.Value) AndAlso _
                (Utilities.String.ToUpper(.Item("sample_type_code")) = "N") AndAlso _
                (.Item("sys_loc_code") Is DBNull.Value)) Then
                AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR08)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR08)
            End If
        End With
    End Sub

    ''' <summary>
    ''' A detached row is skipped. While both result tables are empty, no sample is flagged. Once
    ''' any result exists anywhere, a sample needs at least one child in TestResults_v1 or
    ''' TestResultsQC_v1, or it gets ERR04 on the row.
    ''' </summary>
    Public Sub ERR20(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        'Sample must have related test/result.
        If e.Row.RowState = DataRowState.Detached Then Exit Sub

        If (TestResults_v1.Rows.Count + TestResultsQC_v1.Rows.Count = 0) Then
            RemoveError(e.Row, EddErrors.ERR04)
        Else
            If (Smp_Trs.GetChildRows(e.Row).Length > 0 OrElse _
                Smp_TrsQc.GetChildRows(e.Row).Length > 0) Then
                RemoveError(e.Row, EddErrors.ERR04)
            Else
                AddError(e.Row, EddErrors.ERR04)
            End If
        End If
    End Sub

    Friend Sub ERR21(ByVal e As DataColumnChangeEventArgs)
        'If Sample_type_code is listed in SampleTypeCode check box in
        'FieldSample, then parent_sample_code must not be null and must match
        'a row in FieldSample.
        With e.Row
            ' Only the presence of parent_sample_code is tested. "msd" upper-cases to MSD, which
            ' is in the list, so a null parent is flagged. N is not in the list, so it never needs
            ' a parent.
            If (.Item("parent_sample_code") Is DBNull.Value AndAlso _
                (.Item("sample_type_code") IsNot DBNull.Value AndAlso _
                 sampleTypeCode_for_ERR21.Contains(.Item("sample_type_code").ToUpper()))) Then
                AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR10)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR10)
            End If
        End With
    End Sub

    Friend Sub ERR22(ByVal e As DataColumnChangeEventArgs)
        'When detect_flag is 'Y' then result_value must contain a value.

        'detect_flag = 'Y'
        With e.Row
            ' Adds ERR06 on detect_flag only when detect_flag is Y, result_value is null and
            ' result_type_code is TRG or TIC, all compared in upper case. An SC result with
            ' detect_flag Y and no value is not flagged.
            If (Not .IsNull("detect_flag") AndAlso _
                Utilities.String.ToUpper(.Item("detect_flag")) = "Y" AndAlso _
                .IsNull("result_value") AndAlso Not .IsNull("result_type_code") AndAlso _
                (Utilities.String.ToUpper(.Item("result_type_code")) = "TRG" Or _
                 Utilities.String.ToUpper(.Item("result_type_code")) = "TIC")) Then
                AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR06)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR06)
            End If
        End With
    End Sub

    Friend Sub ERR23(ByVal e As DataColumnChangeEventArgs)
        'When detect_flag is 'N' and result_type_code is TRG || TIC || SC,
        'then reporting_detection_limit cannot be null.

        Dim result_type_code As String = String.Empty
        ' ERR05 also sits on detect_flag, next to ERR22's ERR06, and the two codes are added and
        ' removed independently. A null result_type_code stays empty and so never matches TRG, TIC
        ' or SC.
        With e.Row
            If Not .IsNull("result_type_code") Then
                result_type_code = Utilities.String.ToUpper(.Item("result_type_code").ToString())
            End If

            If (Not .IsNull("detect_flag") AndAlso _
                Utilities.String.ToUpper(.Item("detect_flag")) = "N") Then

                Select Case result_type_code
                    Case "TRG", "TIC", "SC"
                        ' For example, detect_flag n, result_type_code tic and a null
                        ' reporting_detection_limit raise ERR05. The same row with any limit
                        ' filled in falls through to the removal.
                        If (.IsNull("reporting_detection_limit")) Then
                            AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR05)
                            Exit Sub
                        End If
                End Select
            End If

            RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR05)
        End With
    End Sub


    Friend Sub ERR25(ByVal e As DataColumnChangeEventArgs)
        ' analysis_location is compared case-sensitively, so only exactly LB or FL makes the five
        ' lab columns required. A null value becomes empty text and falls to the Else branch.
        If ((e.Row.Item("analysis_location").ToString.Equals("LB") OrElse _
            e.Row.Item("analysis_location").ToString.Equals("FL"))) Then
            ' Each required column gets its own ERR11, so filling one clears only that column's
            ' flag.
            If (e.Row.IsNull("lab_name_code")) Then
                AddError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.ERR11)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.ERR11)
            End If

            If (e.Row.IsNull("qc_level")) Then
                AddError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.ERR11)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.ERR11)
            End If

            If (e.Row.IsNull("lab_sample_id")) Then
                AddError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.ERR11)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.ERR11)
            End If

            If (e.Row.IsNull("lab_matrix_code")) Then
                AddError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.ERR11)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.ERR11)
            End If

            If (e.Row.IsNull("dilution_factor")) Then
                AddError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.ERR11)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.ERR11)
            End If
        Else
            ' When the location no longer needs lab data, every ERR11 on the five columns is
            ' cleared at once.
            RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.ERR11)
            RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.ERR11)
            RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.ERR11)
            RemoveError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.ERR11)
            RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.ERR11)
        End If
    End Sub

    Friend Sub ERR27(ByVal e As DataColumnChangeEventArgs)
        'When any field in the datum table grouping exists, datum_start_date is required.
        With e.Row
            ' When all five datum detail columns are null, the empty branch falls through to clear
            ' ERR66. When any one is set and datum_start_date is null, ERR66 is placed on
            ' datum_start_date. Populate_dt_measure_datum likewise imports datum rows only with a
            ' start date.
            If (.Item("datum_value") Is DBNull.Value AndAlso .Item("datum_unit") Is DBNull.Value AndAlso _
                .Item("step_or_linear") Is DBNull.Value AndAlso .Item("datum_collection_method_code") Is DBNull.Value AndAlso _
                .Item("datum_desc") Is DBNull.Value) Then

            ElseIf (.Item("datum_start_date") Is DBNull.Value) Then
                AddError(e.Row, e.Row.Table.Columns("datum_start_date"), EddErrors.ERR66)
                Exit Sub
            End If

            RemoveError(e.Row, e.Row.Table.Columns("datum_start_date"), EddErrors.ERR66)
        End With

    End Sub

#End Region
    'EDGE Handling
    Private Sub EDGE_ERR01(ByVal e As DataColumnChangeEventArgs)
        ' Warns when a field result lies outside the bounds of its action level. It needs IsEdge,
        ' both action level tables in the package, at least one parameter row, parsed action
        ' levels, and non-null cas_rn, result_value, result_unit and sample_matrix_code. It also
        ' needs result_value to parse as a Double. If any of these fails, the warning is cleared.
        If Not IsEdge Then Return
        Dim result_value As Double
        Dim action_level_code As String
        Dim dr() As DataRow
        With e.Row
            Dim filter As String
            Try
                If Efd.Package.Tables.Contains("dt_action_level_parameter") AndAlso _
                    Efd.Package.Tables.Contains("rt_unit_conversion_factor") AndAlso _
                    Efd.Package.Tables("dt_action_level_parameter").Rows.Count <> 0 AndAlso _
                    actionLevelsList.Count <> 0 AndAlso _
                    Not .IsNull("cas_rn") AndAlso Not .IsNull("result_value") AndAlso _
                    Not .IsNull("result_unit") AndAlso Not .IsNull("sample_matrix_code") AndAlso _
                    Double.TryParse(.Item("result_value").ToString, result_value) Then

                    Dim cas_rn As String = .Item("cas_rn").ToString().Trim()
                    Dim unit As String = .Item("result_unit").ToString().Trim()
                    Dim location_code As String = .Item("sys_loc_code").ToString().Trim()
                    Dim location_exists As Boolean = False

                    ' Whether levels are chosen by location depends only on the first parsed
                    ' entry. If it has a location, the row's sys_loc_code must match some entry,
                    ' compared case-insensitively, and the first match wins. Otherwise the first
                    ' code is used for every row.
                    If actionLevelsList(0).Location IsNot Nothing AndAlso actionLevelsList(0).Location.Trim() <> String.Empty Then
                        location_exists = True
                    End If
                    action_level_code = String.Empty

                    If location_exists Then
                        If location_code <> String.Empty Then
                            For Each level As ActionLevel In actionLevelsList
                                If level.Location IsNot Nothing AndAlso level.Location.ToUpper() = location_code.ToUpper() Then
                                    action_level_code = level.Code
                                    Exit For
                                End If
                            Next
                        End If
                    Else
                        'Location doesn't exist for action levels enumeration, thus
                        'get first action level code.
                        action_level_code = actionLevelsList(0).Code
                    End If

                    ' A location-based list with no entry for this row's location, or a row
                    ' without a location, means there is no level to test against, so the warning
                    ' is cleared.
                    If action_level_code = String.Empty Then
                        RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ResultOutOfBaselineRange)
                        Exit Sub
                    Else
                        ' Single quotes in every filter value are doubled for DataTable.Select.
                        ' The configured method replaces FIELD MEASURE only when
                        ' Edge_AnalyticMethod is non-empty.
                        Dim analytic_method As String = If(Edge_AnalyticMethod.Length > 0, Edge_AnalyticMethod.Replace("'", "''"), "FIELD MEASURE")
                        filter = String.Format("param_code='{0}' and action_level_code='{1}' and (warning_level is not null or warning_level_min is not null) and unit is not null and LEN(unit) > 0 and analytic_method='{2}' and fraction='N' and matrix='{3}'", _
                                               cas_rn.Replace("'", "''"), action_level_code.Replace("'", "''"), analytic_method, .Item("sample_matrix_code").ToString().Replace("'", "''"))
                        dr = Efd.Package.Tables("dt_action_level_parameter").Select(filter)

                        ' Only the first parameter row matching the filter is used. Its filter
                        ' requires fraction N, a non-empty unit and at least one warning bound.
                        If dr.Length > 0 Then
                            Dim dr_action_level_parameter As DataRow = dr(0)

                            ' Units are compared case-insensitively. For example, a result of 250
                            ' ug/L against a parameter in mg/L, with a conversion factor of 0.001,
                            ' is tested as 0.25.
                            If unit.ToLower() <> dr_action_level_parameter("unit").ToString().ToLower() Then
                                'do conversion.
                                filter = String.Format("reported_unit='{0}' and target_unit='{1}'", unit.Replace("'", "''"), dr_action_level_parameter("unit").ToString().Replace("'", "''"))
                                Dim rows() As DataRow = Efd.Package.Tables("rt_unit_conversion_factor").Select(filter)

                                ' When no conversion row exists for the unit pair, the warning is
                                ' cleared rather than comparing values in different units.
                                If rows.Length > 0 Then
                                    Dim conversion_factor As Double = Double.Parse(rows(0)("conversion_factor").ToString())
                                    result_value *= conversion_factor
                                Else
                                    RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ResultOutOfBaselineRange)
                                    Exit Sub
                                End If
                            End If

                            ' Bounds are inclusive. With a minimum of 6.5 and a maximum of 8.5,
                            ' 8.5 passes and 9.1 is flagged. With only one bound set, only that
                            ' side is tested.
                            If Not dr_action_level_parameter.IsNull("warning_level") AndAlso _
                                Not dr_action_level_parameter.IsNull("warning_level_min") Then
                                Dim warning_level As Double = Double.Parse(dr_action_level_parameter("warning_level").ToString())
                                Dim warning_level_min As Double = Double.Parse(dr_action_level_parameter("warning_level_min").ToString())

                                If (result_value <= warning_level AndAlso result_value >= warning_level_min) Then
                                    RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ResultOutOfBaselineRange)
                                    Exit Sub
                                End If
                            ElseIf Not dr_action_level_parameter.IsNull("warning_level") Then
                                Dim warning_level As Double = Double.Parse(dr_action_level_parameter("warning_level").ToString())

                                If (result_value <= warning_level) Then
                                    RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ResultOutOfBaselineRange)
                                    Exit Sub
                                End If
                            ElseIf Not dr_action_level_parameter.IsNull("warning_level_min") Then
                                Dim warning_level_min As Double = Double.Parse(dr_action_level_parameter("warning_level_min").ToString())

                                If (result_value >= warning_level_min) Then
                                    RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ResultOutOfBaselineRange)
                                    Exit Sub
                                End If
                            Else
                                RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ResultOutOfBaselineRange)
                                Exit Sub
                            End If
                            ' Reached only when at least one bound exists and the converted result
                            ' lies outside it.
                            AddError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ResultOutOfBaselineRange)
                        Else
                            RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ResultOutOfBaselineRange)
                        End If
                    End If
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ResultOutOfBaselineRange)
                End If
            Catch
                ' Any exception, such as a bound or factor that Double.Parse rejects, clears the
                ' warning instead of flagging.
                RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ResultOutOfBaselineRange)
            End Try
        End With
    End Sub

    Private Sub EDGE_ERR05(ByVal e As DataColumnChangeEventArgs)
        ' Runs only under EDGE. It first clears ERR66 on result_value, then decides ERR15 on that
        ' column.
        With e.Row
            If IsEdge Then
                RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR66)

                ' Passes when result_value is present. With no value it also passes when
                ' quantitation_limit is set, the qualifier is "<" and detect_flag is N, in any
                ' case. A blank result with qualifier "<" and detect_flag Y gets ERR15.
                If (Not .IsNull("result_value") OrElse (.IsNull("result_value") AndAlso Not .IsNull("quantitation_limit") AndAlso .Item("qualifier").ToString().ToUpper() = "<" AndAlso .Item("detect_flag").ToString().ToUpper() = "N")) Then

                    'ensure error is removed.
                    RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR15)
                    Exit Sub
                    'check if we have result_value and detect_flag = >
                ElseIf (Not .IsNull("result_value") OrElse (.IsNull("result_value") AndAlso Not .IsNull("quantitation_limit") AndAlso .Item("qualifier").ToString().ToUpper() = ">" AndAlso .Item("detect_flag").ToString().ToUpper() = ">")) Then

                    RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR15)
                    Exit Sub
                End If

                AddError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR15)
            End If

        End With
    End Sub

#Region "Lookup Code"
    ''' <summary>
    ''' Handles the grid's AfterCellUpdate event.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' if the value of a key field changes, cause testing to examine the record again
    ''' </remarks>
    Public Overrides Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' Routes by the name of the DataTable behind the edited grid cell. Each helper passes edp
        ' a dependent cell whose error flag may have changed, with the flags True, True. For
        ' example, an edit to lab_qualifiers sends reportable_result, where ERR02 places its
        ' error. Every exception is discarded, so a missing cell key skips the refresh without
        ' notice.
        Try
            Select Case CType(e.cell.row.listObject, DataRowView).DataView.Table.TableName
                Case "FieldResults_v1"
                    FieldResults_Refresh(sender, e, edp)
                Case "FieldSample_v1"
                    FieldSample_Refresh(sender, e, edp)
                Case "LabSample_v1"
                    LabSample_Refresh(sender, e, edp)
                Case "Location_v1"
                    Location_Refresh(sender, e, edp)
                Case "TestResults_v1"
                    TestResults_Refresh(sender, e, edp)
                Case "TestResultsQC_v1"
                    TestResultsQC_Refresh(sender, e, edp)
                Case "Well_v1"
                    Well_Refresh(sender, e, edp)
            End Select
        Catch ex As Exception
            'do nothing - we just want to throw away errors here
        End Try

    End Sub

    ''' <summary>
    ''' Both groups send result_value, the column where EDGE_ERR01 and EDGE_ERR05 place their
    ''' errors.
    ''' </summary>
    Private Sub FieldResults_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        Select Case e.Cell.Column.Key.ToLower
            Case "sys_loc_code", "cas_rn", "result_unit", "sample_matrix_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"), True, True)
            Case "detect_flag", "qualifier", "quantitation_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"), True, True)
        End Select
    End Sub

    ''' <summary>
    ''' sample_type_code sends the columns that hold ERR08 and ERR10. sample_date and sys_loc_code
    ''' send sys_sample_code, which ERR04 may have just rewritten.
    ''' </summary>
    Private Sub FieldSample_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            Case "sample_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"), True, True)
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"), True, True)
            Case "sample_date", "sys_loc_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_sample_code"), True, True)
        End Select
    End Sub

    ''' <summary>
    ''' A type change can add or clear ERR10 on parent_sample_code.
    ''' </summary>
    Private Sub LabSample_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            Case "sample_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"), True, True)
        End Select
    End Sub

    ''' <summary>
    ''' Each edited column sends the column where its rule's error sits: reportable_result for
    ''' ERR02, detect_flag for ERR05 and ERR06, and the five lab columns for ERR11.
    ''' </summary>
    Private Sub TestResults_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            Case "lab_qualifiers"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"), True, True)
            Case "result_value"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"), True, True)
            Case "result_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"), True, True)
            Case "reporting_detection_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"), True, True)
            Case "analysis_location"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_name_code"), True, True)
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_level"), True, True)
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_sample_id"), True, True)
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_matrix_code"), True, True)
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("dilution_factor"), True, True)
        End Select
    End Sub

    ''' <summary>
    ''' The same mapping as TestResults_Refresh, for QC results.
    ''' </summary>
    Private Sub TestResultsQC_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            Case "lab_qualifiers"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"), True, True)
            Case "result_value"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"), True, True)
            Case "result_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"), True, True)
            Case "reporting_detection_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"), True, True)
            Case "analysis_location"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_name_code"), True, True)
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_level"), True, True)
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_sample_id"), True, True)
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_matrix_code"), True, True)
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("dilution_factor"), True, True)
        End Select
    End Sub

    ''' <summary>
    ''' A change to any datum detail column can add or clear ERR66 on datum_start_date.
    ''' </summary>
    Private Sub Location_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            Case "datum_value", "datum_unit", "step_or_linear", _
                "datum_collection_method_code", "datum_desc"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_start_date"), True, True)
        End Select

    End Sub

    ''' <summary>
    ''' Applies the same datum_start_date refresh as Location_Refresh to well rows.
    ''' </summary>
    Private Sub Well_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            Case "datum_value", "datum_unit", "step_or_linear", _
                "datum_collection_method_code", "datum_desc"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_start_date"), True, True)
        End Select
    End Sub

#End Region

    ''' <summary>
    ''' Resolves the test_id of an EDD row by matching its alternate key against the target
    ''' dataset's dt_test. The Static locals persist between calls on this instance, so when the key
    ''' equals the previous call's key, the cached id is returned without filtering. A key with no
    ''' match yields -1.
    ''' </summary>
    Public Function GetTestID(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Integer
        Static test_id As Integer
        Static lastKey As TestAlternateKey
        Dim currentKey As TestAlternateKey

        currentKey.sample_id = GetSampleId(eddRow, targetRow)
        ' Field results carry no method, fraction or test type columns. GetAnalyticMethod supplies
        ' the method, and fraction N with test type INITIAL are fixed.
        If eddRow.Table.TableName = "FieldResults_v1" Then

            currentKey.analytic_method = GetAnalyticMethod(eddRow)
            currentKey.analysis_date = If(eddRow.IsNull("result_date"), DateTime.MinValue, eddRow.Item("result_date"))

            currentKey.fraction = "N"
            currentKey.test_type = "INITIAL"

        Else
            currentKey.analytic_method = eddRow.Item("lab_anl_method_name").ToString()
            currentKey.analysis_date = If(eddRow.IsNull("analysis_date"), DateTime.MinValue, eddRow.Item("analysis_date"))

            currentKey.fraction = eddRow.Item("total_or_dissolved").ToString()
            currentKey.test_type = eddRow.Item("test_type").ToString()
        End If

        If (Not lastKey.Equals(currentKey)) Then

            lastKey = currentKey

            Dim filter As StringBuilder = New StringBuilder(255)

            filter.Append("sample_id = '" & currentKey.sample_id & "' AND analytic_method = '" & currentKey.analytic_method.Replace("'", "''") & "' ")

            If Not currentKey.analysis_date.Equals(DateTime.MinValue) Then
                filter.Append(" AND analysis_date = #" & currentKey.analysis_date.ToString("yyyy-MM-dd HH:mm:ss") & "# ")
            End If

            If currentKey.fraction.Length > 0 Then
                filter.Append(" AND fraction = '" & currentKey.fraction.Replace("'", "''") & "' ")
            End If

            If currentKey.test_type.Length > 0 Then
                filter.Append(" AND test_type = '" & currentKey.test_type.Replace("'", "''") & "' ")
            End If

            ' The filter is applied to dt_test's DefaultView, so that view stays filtered for
            ' every other user of it after this call.
            Dim dv As DataView = targetRow.Table.DataSet.Tables("dt_test").DefaultView
            dv.RowFilter = filter.ToString
            If dv.Count > 0 Then
                test_id = dv(0)("test_id")
            Else
                test_id = -1 ' default not found
            End If


        End If

        Return test_id
    End Function

    ''' <summary>
    ''' Import condition for dt_measure_datum: a datum row is written only when datum_start_date is
    ''' present, in line with ERR27's rule.
    ''' </summary>
    Public Function Populate_dt_measure_datum(ByVal eddRow As DataRow) As Boolean
        If (eddRow.IsNull("datum_start_date")) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Import condition for dt_static_props. It is true when any listed column holds a value. Every
    ''' listed column must exist in the EDD row's table, or Item throws.
    ''' </summary>
    Public Function Populate_dt_static_props(ByVal eddRow As DataRow) As Boolean
        If (eddRow.Item("geo_sample_code") IsNot DBNull.Value OrElse _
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
            eddRow.Item("geologic_unit_code") IsNot DBNull.Value) Then Return True
        Return False

    End Function
    ''' <summary>
    ''' Import condition for dt_atterberg. It is true when geo_sample_code or any Atterberg column
    ''' is filled.
    ''' </summary>
    Public Function Populate_dt_atterberg(ByVal eddRow As DataRow) As Boolean
        If (eddRow.Item("geo_sample_code") IsNot DBNull.Value OrElse _
            eddRow.Item("liquid_limit") IsNot DBNull.Value OrElse _
            eddRow.Item("plastic_limit") IsNot DBNull.Value OrElse _
            eddRow.Item("shrinkage_limit") IsNot DBNull.Value OrElse _
            eddRow.Item("flow_index") IsNot DBNull.Value OrElse _
            eddRow.Item("plasticity_index") IsNot DBNull.Value OrElse _
            eddRow.Item("activity") IsNot DBNull.Value) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Fills the target's key before returning liquid_limit. It uses the connection's current
    ''' Sample id when the target has sample_id, and otherwise copies geo_sample_code into
    ''' sys_sample_code.
    ''' </summary>
    Public Function GetLiquidLimit(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        'Note: primary key fields are set in the Populate_dt_atterberg constraint function,
        'which dictates when this function will get called.
        If (targetRow.Table.Columns.Contains("sample_id")) Then
            targetRow("sample_id") = Connection.CurrentId(Connection.Ids.Sample)
        ElseIf (targetRow.Table.Columns.Contains("sys_sample_code")) Then
            targetRow("sys_sample_code") = eddRow("geo_sample_code")
        End If
        Return If(eddRow.IsNull("liquid_limit"), Nothing, eddRow.Item("liquid_limit").ToString)
    End Function

    ''' <summary>
    ''' A coordinate is imported only when x_coord, y_coord and coord_type_code are all present. A
    ''' partly filled coordinate triggers ERR01's warnings on the empty columns and is not imported.
    ''' </summary>
    Public Function Populate_dt_coordinate(ByVal eddRow As DataRow) As Boolean
        If (eddRow.IsNull("x_coord") = False AndAlso _
            eddRow.IsNull("y_coord") = False AndAlso _
            eddRow.IsNull("coord_type_code") = False) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' These import conditions each test a single column for a value.
    ''' </summary>
    Public Function Populate_rt_company(ByVal eddRow As DataRow) As Boolean
        If (Not eddRow.IsNull("subcontractor_name_code")) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Populate_construct_contractor(ByVal eddRow As DataRow) As Boolean
        If (Not eddRow.IsNull("construct_contractor")) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Populate_lab_name_code(ByVal eddRow As DataRow) As Boolean
        If (Not eddRow.IsNull("lab_name_code")) Then
            Return True
        Else
            Return False
        End If
    End Function


    Public Function Populate_dt_well_segment(ByVal eddRow As DataRow) As Boolean
        If Not eddRow.IsNull("depth_to_top_of_screen") Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds a pre-sampling EDD from planned samples for the connection's facility and the given
    ''' task. Only "field" or "lab", in any case, loads sample and test tables, and Facility_v1 is
    ''' loaded in every case. Each table fill is bracketed by InitializeLoad and FinalizeLoad. The
    ''' task code's quotes are doubled, and the facility id is inserted as is.
    ''' </summary>
    Public Overrides Function PopulatePreSamplingEdd(ByVal Efd As EddFormatDefinition, _
                                             ByVal Pkg As EddPackage, ByVal TaskCode As String, _
                                             ByVal FieldOrLab As String) As String
        Dim sql As String
        Dim tbl As EddTable
        ' Put all the record retrieval here
        ' Fill both the tables with the planned samples and tests
        sql = String.Format("select s.sys_sample_code, s.parent_sample_code, s.sample_name, s.matrix_code as sample_matrix_code, s.sample_type_code, " & _
            "s.sample_source, s.sample_date, s.sys_loc_code, s.sampler, s.sampling_company_code, s.task_code, null as ""comment"" from dt_planned_sample s " & _
            "where s.facility_id = {0} and s.task_code = '{1}' ", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))

        'Select Case statement.
        Select Case FieldOrLab.ToLower()
            Case "field"
                tbl = Efd.Tables.Item("FieldSample_v1")
                tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, tbl.TableName, sql)
                tbl.FinalizeLoad()

                ' Builds one row per analyte of each planned test whose method-analyte group type
                ' contains FIELD in any case, ordered by location and then sample. result_date is
                ' prefilled with the planned sample date.
                sql = "select s.facility_id, s.task_code, s.sys_loc_code, s.parent_sample_code, s.sys_sample_code, s.sample_date as result_date, " & _
                    "s.matrix_code as sample_matrix_code, mag.cas_rn, a.chemical_name, s.sampling_company_code " & _
                    "from dt_planned_sample s " & _
                    "inner join dt_planned_test pt on s.facility_id = pt.facility_id and s.sample_id = pt.sample_id " & _
                    "left outer join dt_sample_plan_contract_method spcm on pt.contract_method_id = spcm.contract_method_id " & _
                    "inner join rt_mth_anl_group_member mag on pt.mth_anl_group_code = mag.method_analyte_group_code " & _
                    "inner join rt_mth_anl_group gr on pt.mth_anl_group_code = gr.method_analyte_group_code " & _
                    "inner join rt_analyte a on mag.cas_rn = a.cas_rn " & _
                    "where s.facility_id = {0} and s.task_code = '{1}' and upper(gr.group_type) like '%FIELD%'" & _
                    "order by s.sys_loc_code, s.sys_sample_code"
                sql = String.Format(sql, Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))
                tbl = Efd.Tables.Item("FieldResults_v1")
                tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, tbl.TableName, sql)
                tbl.FinalizeLoad()

                tbl = Efd.Tables.Item("Task_v1")
                tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, tbl.TableName, _
                    String.Format("select * from dt_task where facility_id = {0} and task_code = '{1}'", _
                    Pkg.Connection.FacilityId, TaskCode.Replace("'", "''")))
                tbl.FinalizeLoad()

                'Pull all locations at once.

                tbl = Efd.Tables.Item("Location_v1")
                tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, tbl.TableName, String.Format("select distinct(l.sys_loc_code), l.*, f.coord_type_code, w.top_casing_elev " & _
                    "from vw_location l " & _
                    "inner join dt_well w on l.sys_loc_code = w.sys_loc_code and w.facility_id = l.facility_id " & _
                    "inner join dt_facility f on l.facility_id = f.facility_id " & _
                    "where l.facility_id = {0} and l.sys_loc_code in (select ps.sys_loc_code from dt_planned_sample ps " & _
                    "where ps.facility_id = {0} and ps.task_code = '{1}') order by l.sys_loc_code", _
                    Pkg.Connection.FacilityId, _
                    TaskCode.Replace("'", "''")))
                tbl.FinalizeLoad()

                'Select Well
                tbl = Efd.Tables.Item("Well_v1")
                tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, tbl.TableName, String.Format("select distinct(l.sys_loc_code), w.top_casing_elev " & _
                    "from dt_location l " & _
                    "inner join dt_well w on w.sys_loc_code = l.sys_loc_code and w.facility_id = l.facility_id where l.facility_id = {0} and l.sys_loc_code in (select ps.sys_loc_code from dt_planned_sample ps " & _
                    "where ps.facility_id = {0} and ps.task_code = '{1}') order by l.sys_loc_code", _
                    Pkg.Connection.FacilityId, _
                    TaskCode.Replace("'", "''")))
                tbl.FinalizeLoad()

                'Select Lithology
                tbl = Efd.Tables.Item("Lithology_v1")
                ' Pulls the facility's lithology for every location named in the task's planned samples.
                tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, tbl.TableName, _
                    String.Format("select * from dt_lithology where facility_id = {0} and sys_loc_code in " & _
                                  "(select sys_loc_code from dt_planned_sample where facility_id = {0} and task_code = '{1}')", _
                                  Pkg.Connection.FacilityId, TaskCode.Replace("'", "''")))
                tbl.FinalizeLoad()


            Case "lab"
                tbl = Efd.Tables.Item("LabSample_v1")
                tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, tbl.TableName, sql)
                tbl.FinalizeLoad()

                ' Builds one row per analyte of every planned test. The left join keeps tests with
                ' no contract method, leaving the method, preservative and lab_name_code null.
                ' analysis_location is fixed to LB and analysis_date is prefilled with the sample
                ' date.
                sql = "select s.sys_sample_code, " & _
                      "spcm.analytic_method as lab_anl_method_name, " & _
                      "s.sample_date as analysis_date, s.matrix_code as sample_matrix_code, 'LB' as analysis_location, " & _
                      "spcm.preservative, mag.cas_rn, a.chemical_name, spcm.contractor_code as lab_name_code " & _
                      "from dt_planned_sample s " & _
                      "inner join dt_planned_test pt on s.facility_id = pt.facility_id and s.sample_id = pt.sample_id " & _
                      "left outer join dt_sample_plan_contract_method spcm on pt.contract_method_id = spcm.contract_method_id " & _
                      "inner join rt_mth_anl_group_member mag on pt.mth_anl_group_code = mag.method_analyte_group_code " & _
                      "inner join rt_analyte a on mag.cas_rn = a.cas_rn " & _
                      "where s.facility_id = {0} and s.task_code = '{1}' " & _
                      "order by s.sys_sample_code"
                sql = String.Format(sql, Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))
                tbl = Efd.Tables.Item("TestResults_v1")
                tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, tbl.TableName, sql)
                tbl.FinalizeLoad()

        End Select

        'Select Facility
        tbl = Efd.Tables.Item("Facility_v1")
        tbl.InitializeLoad()
        Pkg.Connection.Fill(Efd, tbl.TableName, String.Format("select facility_code, prp_agency, data_provider, facility_type, program_code, " & _
                                                              "facility_name, address_1, address_2, city, " & _
                                                              "county, state, country, postal_code, coord_type_code, " & _
                                                              "phone_number, alt_phone_number, fax_number, email_address, remark, client, " & _
                                                              "identifier, sys_region_code, project_manager, coord_unit, elev_unit " & _
                                                              "from dt_facility where facility_id = {0}", _
                                                              Pkg.Connection.FacilityId))
        tbl.FinalizeLoad()

        ' Returns a name of task code, underscore, FieldOrLab as passed, then the facility code
        ' and the format name, dot-separated. Task T1 in lab mode for facility F1 gives T1_lab.F1.
        ' followed by the format name.
        Return String.Format("{0}_{1}.{2}.{3}", TaskCode, FieldOrLab, _
            Pkg.Connection.SelectedFacility.Code, Efd.Name)

    End Function

    ''' <summary>
    ''' Copies SIZE into SIZE or EQUIP_SIZE, whichever column the target table has, and does nothing
    ''' if it has neither. It returns remark, or empty text when remark is null.
    ''' </summary>
    Public Function dt_equipment_size(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String

        'Target row is dt_equipment.  dt_equipment.equip_size
        If targetRow.Table.Columns.Contains("SIZE") Then
            targetRow("SIZE") = eddRow.Item("SIZE") 'name of tube size is 'SIZE'
        ElseIf targetRow.Table.Columns.Contains("EQUIP_SIZE") Then
            targetRow("EQUIP_SIZE") = eddRow.Item("SIZE") ' name of equipment size is 'EQUIP_SIZE'
        End If

        If eddRow.IsNull("remark") Then Return String.Empty

        Return eddRow.Item("remark")

    End Function

    ''' <summary>
    ''' Returns result_value unchanged as text and also sets result_numeric when the text parses.
    ''' "12.5" sets 12.5, while "&lt;0.5" or a blank value leaves result_numeric untouched.
    ''' </summary>
    Public Function GetResultValue(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String

        'first get the string value
        Dim ResultValue As String = eddRow.Item("result_value").ToString

        ' assign the numeric value to the target
        Dim resultNumeric As Double
        If Not ResultValue = String.Empty Then
            If Double.TryParse(ResultValue, resultNumeric) Then
                targetRow("result_numeric") = resultNumeric
            End If
        End If

        'return the original string value
        Return ResultValue

    End Function

    ''' <summary>
    ''' Adds an rt_analyte_detail row by position: the cas_rn, three nulls and R. The table's first
    ''' five columns must follow that order, and it returns the same cas_rn. A cas_rn already in
    ''' the table adds no row.
    ''' </summary>
    Public Function Populate_lnapl_analyte_detail(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String

        Dim LnaplAnalyteDetail As DataRowCollection = targetRow.Table.DataSet.Tables("rt_analyte_detail").Rows
        If targetRow.Table.DataSet.Tables("rt_analyte_detail").Select("analyte_cas_rn = '" & eddRow.Item("lnapl_cas_rn").ToString.Replace("'", "''") & "'").Length = 0 Then
            LnaplAnalyteDetail.Add(New Object() {eddRow.Item("lnapl_cas_rn"), DBNull.Value, _
                                                 DBNull.Value, DBNull.Value, "R"})
        End If
        Return eddRow.Item("lnapl_cas_rn")

    End Function
    Public Function Populate_dnapl_analyte_detail(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String

        Dim DnaplAnalyteDetail As DataRowCollection = targetRow.Table.DataSet.Tables("rt_analyte_detail").Rows
        If targetRow.Table.DataSet.Tables("rt_analyte_detail").Select("analyte_cas_rn = '" & eddRow.Item("dnapl_cas_rn").ToString.Replace("'", "''") & "'").Length = 0 Then
            DnaplAnalyteDetail.Add(New Object() {eddRow.Item("dnapl_cas_rn"), DBNull.Value, _
                                                 DBNull.Value, DBNull.Value, "R"})
        End If
        Return eddRow.Item("dnapl_cas_rn")

    End Function
    ''' <summary>
    ''' These import conditions each test one column for a value.
    ''' </summary>
    Public Function PopulateStaticProp(ByVal eddRow As DataRow) As Boolean
        Return (Not eddRow.IsNull("geologic_unit_code"))
    End Function
    Public Function HasTaskCode(ByVal eddRow As DataRow) As Boolean
        Return (Not eddRow.IsNull("task_code"))
    End Function
    Public Function HasChainOfCustody(ByVal eddRow As DataRow) As Boolean
        Return (Not eddRow.IsNull("chain_of_custody"))
    End Function
    Public Function HasSampleDeliveryGroup(ByVal eddRow As DataRow) As Boolean
        Return (Not eddRow.IsNull("sample_delivery_group"))
    End Function
    ''' <summary>
    ''' Returns the analytic method for field tests, read from st_config by this schema's id in
    ''' lower case, or FIELD MEASURE. The result is cached on this instance after the first call and
    ''' never becomes empty, so later changes to st_config are not seen. This is a database lookup,
    ''' separate from the package lookup behind Edge_AnalyticMethod.
    ''' </summary>
    Public Function GetAnalyticMethod(ByVal eddrow As DataRow) As String
        'retrieves the analytic method from st_config table, using the config_section='EarthSoft.EDP.Formats', config_key='file name', object_type='column', object_value='analytic_method', string_value = [value to be returned]
        Static _Edge_AnalyticMethod As String = String.Empty
        If _Edge_AnalyticMethod.Length = 0 Then
            Dim query As String
            ' The existence test is chosen by connection type name: INFORMATION_SCHEMA for
            ' SqlConnection, otherwise user_tables with the upper-case table name.
            If Connection.GetType().Name = "SqlConnection" Then
                query = "select table_name from INFORMATION_SCHEMA.TABLES where TABLE_NAME = 'st_config'"
            Else
                query = "select table_name from user_tables where table_name='ST_CONFIG'"
            End If

            Dim result As Object = Connection.ExecuteScalar(query)
            ' A Nothing result is taken to mean st_config is absent, and FIELD MEASURE is cached
            ' without a second query.
            If result Is Nothing Then
                _Edge_AnalyticMethod = "FIELD MEASURE"
                Return _Edge_AnalyticMethod
            End If

            query = String.Format("select string_value from st_config where lower(config_section)='earthsoft.edp.formats' and lower(config_key)='{0}' and lower(object_type)='column' and lower(object_value)='analytic_method'", Efd.Schema.Id.Replace("'", "''").ToLower())
            result = Connection.ExecuteScalar(query)

            If result IsNot Nothing AndAlso result.ToString().Length > 0 Then
                _Edge_AnalyticMethod = result.ToString()
            Else
                _Edge_AnalyticMethod = "FIELD MEASURE"
            End If
            Return _Edge_AnalyticMethod
        Else
            Return _Edge_AnalyticMethod
        End If
    End Function

    ''' <summary>
    ''' An action level code with an optional location. AddDataHandlers builds these from the
    ''' schema, setting Location only when the facet carries a non-blank attribute.
    ''' </summary>
    Private Class ActionLevel
        Private m_code As String
        Private m_location As String
        Public Sub New(ByVal code As String)
            Me.m_code = code
        End Sub

        Public Sub New(ByVal code As String, ByVal location As String)
            Me.m_code = code
            Me.m_location = location
        End Sub

        Public ReadOnly Property Code() As String
            Get
                Return Me.m_code
            End Get
        End Property

        Public Property Location() As String
            Get
                Return Me.m_location
            End Get
            Set(ByVal value As String)
                Me.m_location = value
            End Set
        End Property

    End Class

#Region "TestID"
    ''' <summary>
    ''' Placeholders are filled from a TestBatch_v1 row's ItemArray by position in
    ''' CheckTestBatch_v1. {4} is skipped, so the fifth column is not part of the match, and
    ''' analysis_date is compared as a quoted literal.
    ''' </summary>
    Const TEST_CRITERIA As String = "sys_sample_code = '{0}' AND " & _
                               "lab_anl_method_name = '{1}' AND " & _
                               "analysis_date = '{2}' AND " & _
                               "total_or_dissolved = '{3}' AND " & _
                               "test_type = '{5}'"
#End Region
End Class

Imports EarthSoft.EDP
Imports EarthSoft.Common

''' <summary>
''' Validation and mapping handler for one EDD format. AddDataHandlers hooks ColumnChanged on
''' FieldSample, Location, LabData and LabReceipt, and each event is routed to the ERRxx checks.
''' Those checks add or remove errors on specific columns. Location edits are converted between grid
''' and latitude/longitude through a shared late-bound GpsToolsNET Position. The public functions
''' take an EDD row and, where given, a target row; they return a mapped value or a yes/no decision
''' used while rows are written into target tables. PopulatePreSamplingEdd fills the EDD tables from
''' planned-sampling data.
''' </summary>
Public Class UK_EQEDDHandler
    Inherits EddCustomHandler
    ''' <summary>
    ''' Filled in the constructor with the same eight sample type codes that ERR21 holds in its
    ''' ERR_LIST string.
    ''' </summary>
    Private sampleTypeCode_for_ERR21 As New Collections.Specialized.StringCollection
    ''' <summary>
    ''' Both are assigned from the format definition in AddDataHandlers, so they stay Nothing until
    ''' that method has run.
    ''' </summary>
    Private FieldSample, LabData As DataTable
    Private Location As EddTable
    Private Well As DataTable
    Private LabReceipt As DataTable
    ''' <summary>
    ''' Format definition kept from AddDataHandlers. IsCommentRow, the database lookups and the
    ''' rt_analyte parent-record helpers use it later.
    ''' </summary>
    Dim _Efd As EarthSoft.EDP.EddFormatDefinition
    Dim sampleRow As DataRow

    ''' <summary>
    ''' Relations from FieldSample to LabReceipt and LabData. CheckSysSampleCode uses them to accept
    ''' a sample code whose parent row exists only in the package.
    ''' </summary>
    Private FldSmp_LabRec As EddRelation
    Private FldSmp_LabDat As EddRelation

    Private resultChecker As EarthSoft.EDP.Checks.Result
    ''' <summary>
    ''' True between Location's BeforeDataLoad and AfterDataLoad. During that time the coordinate
    ''' conversions leave rows alone when both coordinate pairs are already filled.
    ''' </summary>
    Private _isLoading As Boolean = False

    ''' <summary>
    ''' GpsToolsNET is reached only through reflection and late binding. _Position is a single
    ''' converter object: each conversion sets its grid and input properties, then reads the derived
    ''' ones back.
    ''' </summary>
    Private _Assembly As System.Reflection.Assembly
    Private _Position As Object

    ''' <summary>
    ''' Placeholders are filled by position from a row's ItemArray in CheckTestBatch, so the column
    ''' order of that row decides which value lands in which clause.
    ''' </summary>
    Const TEST_CRITERIA As String = _
      "sys_sample_code = '{0}'" & _
      " AND lab_anl_method_name = '{1}'" & _
      " AND analysis_date = '{2}'" & _
      " AND analysis_time = '{3}'" & _
      " AND total_or_dissolved = '{4}'" & _
      " AND test_type = '{6}'"

    ''' <summary>
    ''' Re-entrancy guard. Writing latitude/longitude from grid values raises ColumnChanged on
    ''' Location again, and CheckLocation would then convert back the other way. Setting this to
    ''' False around those writes stops the ping-pong.
    ''' </summary>
    Private _DoConversion As Boolean = True

    ''' <summary>
    ''' Set from the package in AddDataHandlers. While it is Nothing, CheckSysSampleCode clears
    ''' ERR65 and the DB lookups return DBNull.
    ''' </summary>
    Public Connection As EarthSoft.Common.Data.Connection = Nothing

    ''' <summary>
    ''' Any failure to load or license GpsToolsNET is rethrown, so the handler cannot be constructed
    ''' without that library.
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

        Try
            'GpsToolsNET needs to be registered in order to make calls
            'the following code snippet takes care of this
            'call to Assembly.Load("GpsToolsNET")
            _Assembly = System.Reflection.Assembly.Load("GpsToolsNET")
            ' CreateInstance returns Nothing when the type cannot be found in the loaded assembly.
            ' A marker exception is then thrown, and the Catch below turns it into a clearer
            ' message.
            Dim License As Object
            License = _Assembly.CreateInstance("GpsToolsNET.License")
            If License Is Nothing Then
                Throw New Exception("dll not found.")
            End If
            License.LicenseKey = "YOUR-GPSTOOLS-LICENSE-KEY"
            _Position = _Assembly.CreateInstance("GpsToolsNET.Position")
        Catch ex As Exception
            ' The marker is recognised by exact message text, so the two strings must stay
            ' identical. Any other exception is rethrown unchanged.
            If ex.Message = "dll not found." Then
                Throw New Exception("The file GpsToolsNET.dll may not be found.")
            Else
                Throw ex
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Supplies the texts for ERR01 through ERR11. The check methods' names do not match the codes
    ''' they raise: ERR44 raises ERR01, ERR22 raises ERR06 and ERR41 raises ERR11. ERR65, ERR66 and
    ''' any other code fall to the base class text.
    ''' </summary>
    Public Overrides Function ErrorMessage(ByVal err As EarthSoft.EDP.EddErrors) As String
        Select Case err
            Case EddErrors.ERR01
                Return "If detect_flag='N' then reporting_detection_limit is requried. (1)"
            Case EddErrors.ERR02
                Return "Reportable_result cannot be 'Yes' where lab_qualifiers=E, G, P, or R. (2)"
            Case EddErrors.ERR03
                Return "Measurement_date cannot precede calibration_date. (3)"
            Case EddErrors.ERR04
                Return "Sample must have related test/result. (4)"
            Case EddErrors.ERR05
                Return "Reporting_detection_limit cannot be null when detect_flag=N. (5)"
            Case EddErrors.ERR06
                Return "Result_value is required where detect_flag=Y. (6)"
            Case EddErrors.ERR07
                Return "Result_value must be numeric unless cas_rn='ASB' and detect_flag='N'. (7)"
            Case EddErrors.ERR08
                Return "Sys_loc_code is required where sample_type_code=N, MS, or MSD. (8)"
            Case EddErrors.ERR09
                Return "Date cannot precede sample_date. (9)"
            Case EddErrors.ERR10
                Return "Parent_sample_code is required where sample_type_code=BD, FD, FR, FS, LR, MS, SD, or MSD. (10)"
            Case EddErrors.ERR11
                Return "Depth information are required when sample_type = SO. (11)"
            Case Else
                Return MyBase.ErrorMessage(err)
        End Select
    End Function

    ''' <summary>
    ''' Must run before any check fires, because it fills the table fields, Connection and the
    ''' relations those checks read.
    ''' </summary>
    Public Overrides Sub AddDataHandlers(ByRef Efd As EddFormatDefinition)
        _Efd = Efd

        Connection = Efd.package.Connection

        Location = Efd.Tables("Location")
        LabData = Efd.Tables("LabData")
        FieldSample = Efd.Tables("FieldSample")
        LabReceipt = Efd.Tables("LabReceipt")

        ' ColumnChanged fires after the new value is stored, so every check reads the current row
        ' state rather than e.ProposedValue.
        AddHandler FieldSample.ColumnChanged, AddressOf CheckFieldSample
        AddHandler Location.ColumnChanged, AddressOf CheckLocation
        AddHandler LabData.ColumnChanged, AddressOf CheckLabData
        AddHandler LabReceipt.ColumnChanged, AddressOf CheckLabReceipt

        ' Only Location's load events are hooked, because _isLoading is consulted only by the
        ' coordinate conversions.
        AddHandler Location.BeforeDataLoad, AddressOf BeforeDataLoad
        AddHandler Location.AfterDataLoad, AddressOf AfterDataLoad

        ' The relations are looked up by constraint name, so these names must match the ones in
        ' the format definition.
        FldSmp_LabRec = CType(LabReceipt, EddTable).ParentRelations("FK_LabReceipt_FieldSample")
        FldSmp_LabDat = CType(LabData, EddTable).ParentRelations("FK_LabData_FieldSample")

    End Sub

    Private Sub BeforeDataLoad(ByVal table As EddTable)
        _isLoading = True
    End Sub

    Private Sub AfterDataLoad(ByVal table As EddTable)
        _isLoading = False
    End Sub

    ''' <summary>
    ''' Each check reads several columns, so it is re-run whenever any of its inputs changes. For
    ''' example, setting sample_type_code to FD while parent_sample_code is null makes ERR21 add
    ''' ERR10 on parent_sample_code. Filling parent_sample_code later re-runs ERR21 and removes it.
    ''' </summary>
    Private Sub CheckFieldSample(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Select Case e.Column.ColumnName.ToLower
            Case "depth_unit", "start_depth", "end_depth", "sample_matrix_code"
                ERR41(e)
            Case "sent_to_lab_date", "chain_of_custody_identifier"
                ERR42(e)
            Case "sample_type_code"
                ERR01(e)
                ERR21(e)
            Case "parent_sample_code"
                ERR21(e)
            Case "sys_loc_code"
                ERR01(e)
        End Select

    End Sub

    ''' <summary>
    ''' Editing either grid coordinate recomputes latitude/longitude, and editing either of those
    ''' recomputes the grid pair. _DoConversion suppresses the echo caused by the conversion's own
    ''' writes.
    ''' </summary>
    Private Sub CheckLocation(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Select Case e.Column.ColumnName.ToLower
            Case "x_coord", "y_coord"
                If _DoConversion Then PopulateLatLongCoordinates(e)
            Case "latitude", "longitude"
                If _DoConversion Then PopulateWGS84Coordinates(e)
        End Select

    End Sub

    Private Sub CheckLabReceipt(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sys_sample_code"
                CheckSysSampleCode(e, FldSmp_LabRec)
        End Select
    End Sub

    ''' <summary>
    ''' result_value and cas_rn affect only the numeric check in ERR43. detect_flag and
    ''' reporting_detection_limit feed both ERR43 and ERR44.
    ''' </summary>
    Private Sub CheckLabData(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Select Case e.Column.ColumnName.ToLower
            Case "sys_sample_code"
                CheckSysSampleCode(e, FldSmp_LabDat)
            Case "reporting_detection_limit", "detect_flag"
                ERR43(e)
                ERR44(e)
            Case "cas_rn", "result_value"
                ERR43(e)
        End Select

    End Sub

    ''' <summary>
    ''' The row's values are placed into TEST_CRITERIA in column order. If any substituted value
    ''' contains '#', the method stops.
    ''' </summary>
    Private Sub CheckTestBatch(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        Dim criteria As String = String.Format(TEST_CRITERIA, e.Row.ItemArray)

        If criteria.IndexOf("#") >= 0 Then Exit Sub

    End Sub

    ''' <summary>
    ''' sys_loc_code is required unless sample_type_code is TB, compared case-insensitively. A null
    ''' sample_type_code becomes an empty string here, so a row with neither value gets ERR66 on
    ''' sys_loc_code.
    ''' </summary>
    Friend Sub ERR01(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("sys_loc_code") AndAlso .Item("sample_type_code").ToString.ToUpper <> "TB" Then
                AddError(e.Row, .Table.Columns("sys_loc_code"), EddErrors.ERR66)
            Else
                RemoveError(e.Row, .Table.Columns("sys_loc_code"), EddErrors.ERR66)
            End If
        End With
    End Sub

    ''' <summary>
    ''' lab_qualifiers is looked up as a substring of "EGPR". Reportable_result is compared with YES
    ''' after upper-casing. Both calls use late binding on the row values.
    ''' </summary>
    Private Sub ERR02(ByVal e As DataColumnChangeEventArgs)

        Dim qualifiers As String = "EGPR"
        With e.Row
            If .Item("lab_qualifiers") IsNot DBNull.Value Then
                If qualifiers.IndexOf(.Item("lab_qualifiers").ToUpper) >= 0 AndAlso _
                   .Item("reportable_result") IsNot DBNull.Value AndAlso _
                   .Item("reportable_result").ToUpper = "YES" Then
                    AddError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.ERR02)
                    Exit Sub
                End If
            End If

            RemoveError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.ERR02)
        End With
    End Sub

    Private Sub ERR08_09_10(ByVal e As DataColumnChangeEventArgs, _
                            ByVal date_field As String, ByVal relation As EddRelation)
    End Sub

    ''' <summary>
    ''' Flags ERR09 on analysis_date when it is earlier than sample_date. If either value cannot be
    ''' converted to a date, the exception is swallowed and the error state is left as it was.
    ''' </summary>
    Friend Sub ERR08ForHistChem(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            Try
                If .Item("sample_date") IsNot DBNull.Value AndAlso .Item("analysis_date") IsNot DBNull.Value Then
                    If CDate(.Item("analysis_date")) < CDate(.Item("sample_date")) Then
                        AddError(e.Row, .Table.Columns("analysis_date"), EddErrors.ERR09)
                        Exit Sub
                    End If
                End If
                RemoveError(e.Row, .Table.Columns("analysis_date"), EddErrors.ERR09)
            Catch ex As Exception
                'date comparison exception
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Only sample type N makes sys_loc_code required here, reported as ERR08. Any other type, or a
    ''' filled sys_loc_code, clears it.
    ''' </summary>
    Friend Sub ERR19(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If .Item("sample_type_code") IsNot DBNull.Value AndAlso _
               Utilities.String.ToUpper(.Item("sample_type_code")) = "N" AndAlso _
               .Item("sys_loc_code") Is DBNull.Value Then
                AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR08)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR08)
            End If
        End With
    End Sub

    Public Sub ERR20(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)


    End Sub

    ''' <summary>
    ''' The error is raised only when parent_sample_code is null, sample_type_code is not null, and
    ''' the upper-cased type is found in ERR_LIST. For example, type "ms" with no parent adds ERR10;
    ''' type "N" clears it.
    ''' </summary>
    Friend Sub ERR21(ByVal e As DataColumnChangeEventArgs)

        Const ERR_LIST As String = "BD|FD|FR|FS|LR|MS|SD|MSD"
        Dim sampleTypeCode As String

        With e.Row
            sampleTypeCode = Utilities.String.ToUpper(.Item("sample_type_code"))


            If .Item("parent_sample_code") Is DBNull.Value AndAlso .Item("sample_type_code") IsNot DBNull.Value AndAlso _
               ERR_LIST.IndexOf(sampleTypeCode) >= 0 Then
                AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR10)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR10)
            End If
        End With
    End Sub

    ''' <summary>
    ''' A detected (Y) result of type TRG or TIC must have a result_value; otherwise ERR06 is placed
    ''' on detect_flag. Other result types never raise it here.
    ''' </summary>
    Friend Sub ERR22(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If Not .IsNull("detect_flag") AndAlso Utilities.String.ToUpper(.Item("detect_flag")) = "Y" _
            AndAlso .IsNull("result_value") _
            AndAlso Not .IsNull("result_type_code") _
            AndAlso ((Utilities.String.ToUpper(.Item("result_type_code")) = "TRG") _
            Or (Utilities.String.ToUpper(.Item("result_type_code")) = "TIC")) Then
                AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR06)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR06)
            End If
        End With
    End Sub

    ''' <summary>
    ''' A non-detect (N) of type TRG, TIC or SC needs reporting_detection_limit. A null
    ''' result_type_code becomes an empty string and so never raises ERR05.
    ''' </summary>
    Friend Sub ERR23(ByVal e As DataColumnChangeEventArgs)
        Dim resultTypeCode As String = String.Empty
        With e.Row
            If Not .IsNull("result_type_code") Then
                resultTypeCode = Utilities.String.ToUpper(.Item("result_type_code").ToString)
            End If
            If Not .IsNull("detect_flag") AndAlso Utilities.String.ToUpper(.Item("detect_flag")) = "N" Then
                If resultTypeCode = "TRG" OrElse _
                   resultTypeCode = "TIC" OrElse _
                   resultTypeCode = "SC" Then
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
    ''' The comparison with "FI" is exact and case-sensitive. A null or any other analysis_location,
    ''' including "fi", therefore requires all five lab columns. Each missing column gets its own
    ''' ERR66.
    ''' </summary>
    Friend Sub ERR25(ByVal e As DataColumnChangeEventArgs)
        If e.Row.Item("analysis_location") Is DBNull.Value OrElse Not e.Row.Item("analysis_location").ToString.Equals("FI") Then
            'If the Test Location is Not equals to field(FI)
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
            'Remove error
            RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.ERR66)
            RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.ERR66)
            RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.ERR66)
            RemoveError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.ERR66)
            RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.ERR66)
        End If
    End Sub

    ''' <summary>
    ''' Same location rule as ERR25, but applied only to qc_level.
    ''' </summary>
    Friend Sub ERR26(ByVal e As DataColumnChangeEventArgs)
        If e.Row.Item("analysis_location") Is DBNull.Value OrElse Not e.Row.Item("analysis_location").ToString.Equals("FI") Then
            'If the Test Location is Not equals to field(FI)
            If e.Row.IsNull("qc_level") Then
                AddError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.ERR66)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.ERR66)
            End If
        Else
            'Remove error
            RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.ERR66)
        End If
    End Sub

    ''' <summary>
    ''' When any of the five datum columns holds a value, datum_start_date is required. The empty
    ''' first branch covers the case where all five are null; it falls through to the removal below.
    ''' </summary>
    Friend Sub ERR27(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If .Item("datum_value") Is DBNull.Value AndAlso _
               .Item("datum_unit") Is DBNull.Value AndAlso _
               .Item("step_or_linear") Is DBNull.Value AndAlso _
               .Item("datum_collection_method_code") Is DBNull.Value AndAlso _
               .Item("datum_desc") Is DBNull.Value Then

            ElseIf .Item("datum_start_date") Is DBNull.Value Then
                AddError(e.Row, .Table.Columns("datum_start_date"), EddErrors.ERR66)
                Exit Sub
            End If
            RemoveError(e.Row, .Table.Columns("datum_start_date"), EddErrors.ERR66)
        End With
    End Sub

    ''' <summary>
    ''' A bottom-of-screen depth needs a top-of-screen depth. The reverse is not checked.
    ''' </summary>
    Friend Sub ERR28(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If .Item("depth_to_bottom_of_screen") IsNot DBNull.Value AndAlso _
               .Item("depth_to_top_of_screen") Is DBNull.Value Then
                AddError(e.Row, .Table.Columns("depth_to_top_of_screen"), EddErrors.ERR66)
            Else
                RemoveError(e.Row, .Table.Columns("depth_to_top_of_screen"), EddErrors.ERR66)
            End If
        End With
    End Sub

    ''' <summary>
    ''' When sample_matrix_code matches SO, start_depth and end_depth are each required and flagged
    ''' separately with ERR11. A null matrix code gives length 0, which clears both.
    ''' </summary>
    Friend Sub ERR41(ByVal e As DataColumnChangeEventArgs)
        Dim sampleMatrixCode As String
        With e.Row
            sampleMatrixCode = EarthSoft.Common.Utilities.String.ToUpper(.Item("sample_matrix_code"))

            If .IsNull("start_depth") AndAlso sampleMatrixCode.Length > 0 AndAlso _
               "SO".IndexOf(sampleMatrixCode) >= 0 Then

                AddError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors.ERR11)

            Else
                RemoveError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors.ERR11)
            End If

            If .IsNull("end_depth") AndAlso sampleMatrixCode.Length > 0 AndAlso _
               "SO".IndexOf(sampleMatrixCode) >= 0 Then

                AddError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.ERR11)

            Else
                RemoveError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.ERR11)
            End If
        End With
    End Sub

    ''' <summary>
    ''' chain_of_custody_identifier and sent_to_lab_date require each other. Filling only one puts
    ''' ERR66 on the other; filling both or neither clears both.
    ''' </summary>
    Friend Sub ERR42(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If .Item("chain_of_custody_identifier") IsNot DBNull.Value AndAlso .Item("sent_to_lab_date") Is DBNull.Value Then
                AddError(e.Row, .Table.Columns("sent_to_lab_date"), EddErrors.ERR66)
            Else
                RemoveError(e.Row, .Table.Columns("sent_to_lab_date"), EddErrors.ERR66)
            End If

            If .Item("sent_to_lab_date") IsNot DBNull.Value AndAlso .Item("chain_of_custody_identifier") Is DBNull.Value Then
                AddError(e.Row, .Table.Columns("chain_of_custody_identifier"), EddErrors.ERR66)
            Else
                RemoveError(e.Row, .Table.Columns("chain_of_custody_identifier"), EddErrors.ERR66)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Asbestos non-detects are exempt from the numeric rule. A missing detection limit is
    ''' defaulted to 1. That write raises ColumnChanged for reporting_detection_limit, so
    ''' CheckLabData re-enters and runs ERR43 and ERR44 again before this call returns.
    ''' </summary>
    Friend Sub ERR43(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            Dim result As Double
            If .Item("cas_rn").ToString.ToUpper = "ASB" AndAlso _
               .Item("detect_flag").ToString.ToUpper = "N" Then
                'If result are asbestos then the RDL should be 1%.
                If .IsNull("reporting_detection_limit") Then
                    .Item("reporting_detection_limit") = 1
                    RemoveError(e.Row, .Table.Columns("reporting_detection_limit"), EddErrors.ERR01)
                End If

                RemoveError(e.Row, .Table.Columns("result_value"), EddErrors.ERR07)

            ElseIf Not .IsNull("result_value") AndAlso Not Double.TryParse(.Item("result_value").ToString(), result) Then
                AddError(e.Row, .Table.Columns("result_value"), EddErrors.ERR07)
            Else
                RemoveError(e.Row, .Table.Columns("result_value"), EddErrors.ERR07)
            End If
        End With
    End Sub
    ''' <summary>
    ''' A non-detect needs a detection limit. ERR43 may already have defaulted it to 1 for asbestos,
    ''' which clears this error on the re-entrant call.
    ''' </summary>
    Friend Sub ERR44(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If .Item("detect_flag").ToString.ToUpper = "N" AndAlso _
                .IsNull("reporting_detection_limit") Then
                AddError(e.Row, .Table.Columns("reporting_detection_limit"), EddErrors.ERR01)
            Else
                RemoveError(e.Row, .Table.Columns("reporting_detection_limit"), EddErrors.ERR01)
            End If
        End With
    End Sub

    ''' <summary>
    ''' A row counts as a comment when its first column starts with any of the format's comment
    ''' indicators. A null first column is never a comment.
    ''' </summary>
    Private Function IsCommentRow(ByVal row As DataRow) As Boolean
        If row.IsNull(0) Then Return False
        For Each commentText As String In _Efd.CommentIndicator
            If row.Item(0).ToString.StartsWith(commentText) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' During a load where latitude and longitude already came with the data, they are kept and not
    ''' recomputed. Otherwise a non-comment row with both grid values is converted. Any other row,
    ''' including a comment row or one with a grid value missing, has latitude/longitude cleared.
    ''' Exceptions are swallowed.
    ''' </summary>
    Private Sub PopulateLatLongCoordinates(ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            If e.Row.IsNull("latitude") = False AndAlso e.Row.IsNull("longitude") = False Then
                If _isLoading Then Exit Sub
            End If

            If e.Row.IsNull("y_coord") = False AndAlso e.Row.IsNull("x_coord") = False AndAlso Me.IsCommentRow(e.Row) = False Then
                ' The grid is selected before Northing and Easting are assigned, so the converter
                ' reads them in that grid.
                _Position.Grid = 3

                _Position.Northing = e.Row.Item("y_coord")
                _Position.Easting = e.Row.Item("x_coord")

                '_DoConversion = false prevents additional Location calls to PopulateLatLongCoordinates()
                Me._DoConversion = False
                ' Values are compared as strings and written only when they differ, which avoids
                ' raising ColumnChanged for a value that is already there.
                If e.Row.Item("latitude").ToString <> _Position.Latitude.ToString Then
                    e.Row.Item("latitude") = _Position.Latitude
                End If
                If e.Row.Item("longitude").ToString <> _Position.Longitude.ToString Then
                    e.Row.Item("longitude") = _Position.Longitude
                End If
                Me._DoConversion = True
            Else
                Me._DoConversion = False
                e.Row.Item("latitude") = DBNull.Value
                e.Row.Item("longitude") = DBNull.Value
                Me._DoConversion = True
            End If
        Catch ex As Exception
            Me._DoConversion = True
        End Try

    End Sub

    ''' <summary>
    ''' This is the reverse of PopulateLatLongCoordinates, with the same load rule. If either
    ''' latitude or longitude does not parse as a Double, nothing is written. Unlike the forward
    ''' conversion, missing latitude/longitude do not clear the grid values.
    ''' </summary>
    Private Sub PopulateWGS84Coordinates(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim converted As Boolean
        Dim latitude, longitude As Double
        Try
            If e.Row.IsNull("x_coord") = False AndAlso e.Row.IsNull("y_coord") = False Then
                If _isLoading Then Exit Sub
            End If

            If e.Row.IsNull("latitude") = False AndAlso e.Row.IsNull("longitude") = False AndAlso Me.IsCommentRow(e.Row) = False Then
                converted = False
                If Double.TryParse(e.Row.Item("latitude"), latitude) AndAlso Double.TryParse(e.Row.Item("longitude"), longitude) Then
                    converted = True
                End If

                If converted = True Then
                    '_DoConversion = false prevents additional Location calls populateLatLong()
                    _Position.Grid = 3
                    _Position.Latitude = latitude
                    _Position.Longitude = longitude
                    Me._DoConversion = False
                    If e.Row.Item("y_coord").ToString <> _Position.Northing.ToString Then
                        e.Row.Item("y_coord") = _Position.Northing
                    End If
                    If e.Row.Item("x_coord").ToString <> _Position.Easting.ToString Then
                        e.Row.Item("x_coord") = _Position.Easting
                    End If
                    Me._DoConversion = True
                End If

            End If
        Catch ex As Exception
            Me._DoConversion = True
        End Try
    End Sub

    ''' <summary>
    ''' e and edp are late-bound grid objects. After the material description is copied, FieldSample
    ''' edits also go through FieldSample_Refresh. Any failure there, such as a list object that is
    ''' not a DataRowView, is ignored.
    ''' </summary>
    Public Overrides Sub Grid_AfterCellListCloseUp(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        'This code will populate the material_description column on
        'the eddgrid when the user picks a value from
        'the valuelist.
        If e.Cell.Column.Key = "material" AndAlso e.Cell.Column.ValueList.SelectedRow IsNot Nothing Then
            Dim selectedRow As Object = e.Cell.Column.ValueList.SelectedRow
            e.Cell.Row.Cells.Item("material_description").Value = _
                selectedRow.Cells.Item("material_desc").Value
        End If

        Try
            Dim itemTableName As String = CType(e.cell.row.listObject, System.Data.DataRowView).DataView.Table.TableName
            If itemTableName = "FieldSample" Then
                FieldSample_Refresh(sender, e, edp)
            End If
        Catch ex As Exception
            'No handling here 
        End Try
    End Sub

    ''' <summary>
    ''' Routes grid edits to the refresh routine for the edited table. Other tables need no extra
    ''' refresh.
    ''' </summary>
    Public Overrides Sub Grid_AfterCellUpdate(ByVal sender As System.Object, ByVal e As System.Object, ByVal edp As Object)
        Try
            Dim tableName As String = CType(e.cell.row.listObject, System.Data.DataRowView).DataView.Table.TableName
            If tableName = "FieldSample" Then
                FieldSample_Refresh(sender, e, edp)
            ElseIf tableName = "LabData" Then
                LabData_Refresh(sender, e, edp)
            End If
        Catch ex As Exception
            'No handling here
        End Try
    End Sub

    ''' <summary>
    ''' A check fired by one column can change errors on other columns, but the grid repaints only
    ''' the edited cell. These calls ask edp to repaint the sibling cells that the matching check in
    ''' CheckFieldSample may have changed.
    ''' </summary>
    Private Sub FieldSample_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Dim columnName As Object = e.Cell.Column.Key.ToLower
        'This code updates the ErrorProvider icons on the FieldSample grid.
        If columnName = "sample_type_code" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))

            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))

        ElseIf columnName = "sample_matrix_code" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_depth"))

            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("start_depth"))

        ElseIf columnName = "sent_to_lab_date" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("chain_of_custody_identifier"))

        ElseIf columnName = "chain_of_custody_identifier" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sent_to_lab_date"))
        End If

    End Sub

    ''' <summary>
    ''' ERR43 and ERR44 can change errors on reporting_detection_limit and result_value, and ERR43
    ''' may even fill the limit. Both cells are therefore repainted after detect_flag or cas_rn
    ''' edits.
    ''' </summary>
    Private Sub LabData_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Dim columnName As Object = e.Cell.Column.Key.ToLower
        'This code updates the ErrorProvider icon on the LabData grid.
        If columnName = "detect_flag" OrElse columnName = "cas_rn" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))

            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
        End If
    End Sub
    ''' <summary>
    ''' Besides returning the fixed coordinate type, this marks the target row's status_flag as R.
    ''' </summary>
    Public Function CreateRtCoordType(ByVal eddRow As System.Data.DataRow, ByVal targetRow As System.Data.DataRow)
        targetRow.Item("status_flag") = "R"
        Return "LAT LONG"
    End Function

    ''' <summary>
    ''' Decision order: an empty code, or no connection, clears ERR65. Next, a matching dt_sample
    ''' row for the facility clears it. Otherwise, a FieldSample parent row in the package clears
    ''' it. Only when all of these fail is ERR65 added. A database error counts as not found, so the
    ''' package check still applies.
    ''' </summary>
    Friend Sub CheckSysSampleCode(ByVal e As System.Data.DataColumnChangeEventArgs, ByVal relation As EddRelation)
        If Me.Connection Is Nothing OrElse e.Row.IsNull("sys_sample_code") OrElse e.Row("sys_sample_code") = "" Then
            RemoveError(e.Row, e.Column, EddErrors.ERR65)
            Exit Sub
        End If

        Dim exists As Boolean = False
        Dim sysSampleCode As String = e.Row.Item("sys_sample_code").ToString
        Try
            With Me.VerifySysSampleCode
                CType(.Parameters.Item("@sys_sample_code"), System.Data.IDbDataParameter).Value = sysSampleCode
                If .Connection.State <> ConnectionState.Open Then .Connection.Open()
                If CType(.ExecuteScalar, Integer) > 0 Then exists = True
            End With
        Catch
            exists = False
        End Try

        If exists Then
            RemoveError(e.Row, e.Column, EddErrors.ERR65)
        Else
            'Check the parent row.
            Dim parentExists As Boolean = False
            Dim parentRow As System.Data.DataRow = relation.GetParentRow(e.Row)
            If parentRow IsNot Nothing Then parentExists = True
            If parentExists Then
                RemoveError(e.Row, e.Column, EddErrors.ERR65)
            Else
                AddError(e.Row, e.Column, EddErrors.ERR65)
            End If
        End If
    End Sub

    Private ReadOnly Property VerifySysSampleCode() As System.Data.IDbCommand
        Get
            Static _VerifySysSampleCode As System.Data.IDbCommand = Nothing
            If _VerifySysSampleCode Is Nothing Then
                _VerifySysSampleCode = Connection.CreateCommand( _
                    "select count(*) from dt_sample" & _
                    " where facility_id = @facility_id" & _
                    " and sys_sample_code = @sys_sample_code")

                _VerifySysSampleCode.Parameters.Add( _
                    Connection.CreateDataParameter( _
                        "@facility_id", Connection.FacilityId, DbType.Int32))
                _VerifySysSampleCode.Parameters.Add( _
                    Connection.CreateDataParameter( _
                        "@sys_sample_code", DBNull.Value, DbType.String))

                Connection.PrepareTextCommand(_VerifySysSampleCode)
            End If

            Return _VerifySysSampleCode
        End Get
    End Property

    ''' <summary>
    ''' Looks up the sample only in the database. The code's quotes are doubled before it is inlined
    ''' into the SQL. No match, no connection or any exception all give DBNull.
    ''' </summary>
    Public Function GetDbSampleId(ByVal eddRow As System.Data.DataRow, ByVal targetRow As System.Data.DataRow) As Object
        If Me.Connection Is Nothing OrElse eddRow.IsNull("sys_sample_code") Then Return DBNull.Value
        Try
            Dim sys_sample_code As String = eddRow.Item("sys_sample_code").ToString
            Dim facilityId As String = _Efd.package.Connection.SelectedFacility.Id
            Dim sql As String = String.Format("select sample_id from dt_sample where facility_id = {1} and sys_sample_code = '{0}'", sys_sample_code.Replace("'", "''"), facilityId)
            Dim ds As New DataSet
            Me.Connection.Fill(ds, "sampleId", sql)
            If ds.Tables("sampleId").Rows.Count > 0 Then
                Return ds.Tables("sampleId").Rows(0).Item(0)
            Else
                Return DBNull.Value
            End If
        Catch ex As Exception

        End Try
        Return DBNull.Value
    End Function

    ''' <summary>
    ''' Finds or creates the package's dt_sample row for this code. The first call for a code takes
    ''' a new id from the connection and adds a row copying facility_id and ebatch from the target
    ''' row. Later calls for the same code return that same id.
    ''' </summary>
    Public Function GetPkgSampleId(ByVal eddRow As System.Data.DataRow, ByVal targetRow As System.Data.DataRow) As Object
        Dim sys_sample_code As String = eddRow.Item("sys_sample_code").ToString
        Dim sampleTable As DataTable = targetRow.Table.DataSet.Tables("dt_sample")
        Dim rows() As DataRow = sampleTable.Select("sys_sample_code = '" & sys_sample_code.Replace("'", "''") & "'")
        Dim sample_id As Integer = -1

        If rows.Length = 0 Then
            sample_id = CType(targetRow.Table.DataSet, EddPackage).Connection.NewId(EarthSoft.Common.Data.Connection.Ids.SampleId)
            Dim row As DataRow = sampleTable.NewRow
            row.Item("facility_id") = targetRow.Item("facility_id")
            row.Item("ebatch") = targetRow.Item("ebatch")
            row.Item("sample_id") = sample_id
            row.Item("sys_sample_code") = sys_sample_code
            sampleTable.Rows.Add(row)
        Else
            sample_id = rows(0).Item("sample_id")
        End If

        Return sample_id
    End Function

    ''' <summary>
    ''' Prefers a sample already in the package and falls back on the database. Unlike
    ''' GetPkgSampleId, it never creates a row; when neither source has the sample it returns
    ''' DBNull.
    ''' </summary>
    Public Function GetPkgOrDbSampleId(ByVal eddRow As System.Data.DataRow, ByVal targetRow As System.Data.DataRow) As Object
        Dim sys_sample_code As String = eddRow.Item("sys_sample_code").ToString
        Dim sampleTable As DataTable = targetRow.Table.DataSet.Tables("dt_sample")
        Dim rows() As DataRow = sampleTable.Select("sys_sample_code = '" & sys_sample_code.Replace("'", "''") & "'")

        If rows.Length > 0 Then
            'The sample exists in the package.
            Return rows(0).Item("sample_id")
        Else
            If Me.Connection Is Nothing OrElse eddRow.IsNull("sys_sample_code") Then Return DBNull.Value
            Try
                Dim facilityId As String = _Efd.package.Connection.SelectedFacility.Id
                Dim sql As String = String.Format("select sample_id from dt_sample where facility_id = {1} and sys_sample_code = '{0}'", sys_sample_code.Replace("'", "''"), facilityId)
                Dim ds As New DataSet
                Me.Connection.Fill(ds, "sampleId", sql)
                If ds.Tables("sampleId").Rows.Count > 0 Then
                    Return ds.Tables("sampleId").Rows(0).Item(0)
                Else
                    Return DBNull.Value
                End If
            Catch ex As Exception

            End Try
            Return DBNull.Value
        End If
    End Function

    ''' <summary>
    ''' The key of the previous call and its result are kept in Static locals. Consecutive rows for
    ''' the same test therefore return the cached id without filtering dt_test again. FieldResult
    ''' rows use fixed method, fraction and test type values and take result_date as their analysis
    ''' date.
    ''' </summary>
    Public Function GetTestID(ByVal eddRow As System.Data.DataRow, ByVal targetRow As System.Data.DataRow) As Integer
        Static _dbTestId As Integer
        Static _TestKey As TestAlternateKey
        Dim t As TestAlternateKey
        t.sample_id = GetPkgOrDbSampleId(eddRow, targetRow)

        'TestType added to the unit identification
        If eddRow.Table.TableName.ToUpper = "FieldResult".ToUpper Then

            'Fixed value
            t.analytic_method = "FIELD MEASURE"

            'Use result_date in place of analysis date
            t.analysis_date = If(eddRow.IsNull("result_date"), Date.MinValue, eddRow.Item("result_date"))

            'FieldResult table donot have fraction column so...
            t.fraction = "N"

            'FieldResult table donot have test_type column so...
            t.test_type = "INITIAL"

        Else

            t.analytic_method = eddRow.Item("lab_anl_method_name").ToString
            t.analysis_date = If(eddRow.IsNull("analysis_date"), Date.MinValue, eddRow.Item("analysis_date"))
            t.fraction = eddRow.Item("total_or_dissolved").ToString
            t.test_type = eddRow.Item("test_type").ToString

        End If

        ' The filter always includes sample_id and method. The date is added unless it is
        ' Date.MinValue, and fraction and test_type only when they are non-empty. The filter stays
        ' set on dt_test's DefaultView after this returns. When nothing matches, the result is -1.
        If _TestKey.Equals(t) = False Then
            _TestKey = t

            Dim criteria As New System.Text.StringBuilder(255)

            criteria.Append("sample_id = '" & t.sample_id & "' AND " & _
                            "analytic_method = '" & t.analytic_method.Replace("'", "''") & "' ")

            If t.analysis_date.Equals(Date.MinValue) = False Then
                criteria.Append(" AND " & _
                                "analysis_date = #" & t.analysis_date.ToString("yyyy-MM-dd HH:mm:ss") & "# ")
            End If

            If t.fraction.Length > 0 Then
                criteria.Append(" AND " & _
                                "fraction = '" & t.fraction.Replace("'", "''") & "' ")
            End If

            If t.test_type.Length > 0 Then
                criteria.Append(" AND " & _
                                "test_type = '" & t.test_type.Replace("'", "''") & "' ")
            End If

            Dim view As DataView = targetRow.Table.DataSet.Tables("dt_test").DefaultView
            view.RowFilter = criteria.ToString

            If view.Count > 0 Then
                _dbTestId = CInt(view(0).Item("test_id"))
            Else
                _dbTestId = -1
            End If
        End If

        Return _dbTestId

    End Function

    ''' <summary>
    ''' result_numeric is filled only when the value parses as a Double. The raw result_value is
    ''' always returned as the mapped value.
    ''' </summary>
    Public Function GetResultValue(ByVal eddRow As System.Data.DataRow, ByVal targetRow As System.Data.DataRow) As Object
        Dim result As Double
        With eddRow
            If Double.TryParse(.Item("result_value").ToString, result) Then
                targetRow.Item("result_numeric") = .Item("result_value")
            End If
            Return .Item("result_value")
        End With
    End Function

    ''' <summary>
    ''' The table name is matched upper-cased. A name containing LOC qualifies on
    ''' datum_start_date alone, and one containing WEL on start_date alone. Any other row qualifies
    ''' when at least one of the five datum columns is filled.
    ''' </summary>
    Public Function Populate_dt_measure_datum(ByVal eddRow As System.Data.DataRow) As Boolean
        If eddRow.Table.TableName.ToUpper.IndexOf("LOC") >= 0 AndAlso eddRow.IsNull("datum_start_date") = False Then
            Return True
        ElseIf eddRow.Table.TableName.ToUpper.IndexOf("WEL") >= 0 AndAlso eddRow.IsNull("start_date") = False Then
            Return True
        ElseIf eddRow.IsNull("datum_value") = False OrElse _
         eddRow.IsNull("datum_unit") = False OrElse _
         eddRow.IsNull("datum_desc") = False OrElse _
         eddRow.IsNull("step_or_linear") = False OrElse _
         eddRow.IsNull("datum_collection_method_code") = False Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns True when any static-property column, including geo_sample_code, is filled. A row
    ''' with only geo_sample_code therefore still produces a static-properties record.
    ''' </summary>
    Public Function Populate_dt_static_props(ByVal eddRow As System.Data.DataRow) As Boolean
        With eddRow
            If .Item("geo_sample_code") IsNot DBNull.Value OrElse _
               .Item("e") IsNot DBNull.Value OrElse _
               .Item("e_max") IsNot DBNull.Value OrElse _
               .Item("e_min") IsNot DBNull.Value OrElse _
               .Item("n") IsNot DBNull.Value OrElse _
               .Item("specific_gravity") IsNot DBNull.Value OrElse _
               .Item("w") IsNot DBNull.Value OrElse _
               .Item("opt_w") IsNot DBNull.Value OrElse _
               .Item("s") IsNot DBNull.Value OrElse _
               .Item("k") IsNot DBNull.Value OrElse _
               .Item("k_unit") IsNot DBNull.Value OrElse _
               .Item("unit_wt") IsNot DBNull.Value OrElse _
               .Item("sat_unit_wt") IsNot DBNull.Value OrElse _
               .Item("dry_unit_wt") IsNot DBNull.Value OrElse _
               .Item("dry_unit_wt_max") IsNot DBNull.Value OrElse _
               .Item("dry_unit_wt_min") IsNot DBNull.Value OrElse _
               .Item("density_unit") IsNot DBNull.Value OrElse _
               .Item("rel_density") IsNot DBNull.Value OrElse _
               .Item("rel_compaction") IsNot DBNull.Value OrElse _
               .Item("consistency") IsNot DBNull.Value OrElse _
               .Item("organic_carbon") IsNot DBNull.Value OrElse _
               .Item("organic_carbon_unit") IsNot DBNull.Value OrElse _
               .Item("material_type") IsNot DBNull.Value OrElse _
               .Item("geologic_unit_code") IsNot DBNull.Value Then

                Return True
            Else
                Return False
            End If
        End With
    End Function

    ''' <summary>
    ''' Like Populate_dt_static_props, but over the Atterberg limit columns; geo_sample_code alone
    ''' is again enough.
    ''' </summary>
    Public Function Populate_dt_atterberg(ByVal eddRow As System.Data.DataRow) As Boolean
        With eddRow
            If .Item("geo_sample_code") IsNot DBNull.Value OrElse _
               .Item("liquid_limit") IsNot DBNull.Value OrElse _
               .Item("plastic_limit") IsNot DBNull.Value OrElse _
               .Item("shrinkage_limit") IsNot DBNull.Value OrElse _
               .Item("flow_index") IsNot DBNull.Value OrElse _
               .Item("plasticity_index") IsNot DBNull.Value OrElse _
               .Item("activity") IsNot DBNull.Value Then
                Return True
            Else
                Return False
            End If
        End With
    End Function

    Public Function Populate_rt_company(ByVal eddRow As System.Data.DataRow) As Boolean
        Return eddRow.IsNull("subcontractor_name_code") = False
    End Function

    Public Function Populate_construct_contractor(ByVal eddRow As System.Data.DataRow) As Boolean
        Return eddRow.IsNull("construct_contractor") = False
    End Function

    Public Function Populate_lab_name_code(ByVal eddRow As System.Data.DataRow) As Boolean
        Return eddRow.IsNull("lab_name_code") = False
    End Function

    Public Function Populate_dt_well_segment(ByVal eddRow As System.Data.DataRow) As Boolean
        Return eddRow.IsNull("depth_to_top_of_screen") = False
    End Function

    ''' <summary>
    ''' Fills the EDD tables for one task from planned-sampling data, bracketing each Fill with
    ''' InitializeLoad and FinalizeLoad. The sample query is shared by FieldSample and LabSample. A
    ''' FieldOrLab value other than field or lab loads only Facility. The returned name follows
    ''' "{task}_{FieldOrLab}.{facility code}.{format}": task T1, "Field", facility ABC and format UK
    ''' give T1_Field.ABC.UK.
    ''' </summary>
    Public Overrides Function PopulatePreSamplingEdd(ByVal Efd As EarthSoft.EDP.EddFormatDefinition, ByVal Pkg As EarthSoft.EDP.EddPackage, ByVal TaskCode As String, ByVal FieldOrLab As String) As String
        Dim sql As String = String.Format("select s.sys_sample_code, s.sample_name, s.matrix_code as sample_matrix_code, s.sample_type_code, s.sample_source, s.sample_date, s.sys_loc_code, s.sampler, s.sampling_company_code, s.task_code, null as ""comment"" from dt_planned_sample s where s.facility_id = {0} and s.task_code = '{1}' ", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))
        Dim table As EddTable

        Select Case FieldOrLab.ToLower
            Case "field"
                table = Efd.Tables("FieldSample")
                table.InitializeLoad()
                Pkg.Connection.Fill(Efd, table.TableName, sql)
                table.FinalizeLoad()

                ' The inner joins drop planned tests whose method-analyte group has no members.
                ' The outer join keeps tests without a contract method. Each row becomes one
                ' FieldResult per analyte, with sample_date used as result_date.
                sql = "select s.facility_id, s.task_code, s.sys_loc_code, s.sys_sample_code, s.sample_date as result_date, s.matrix_code as sample_matrix_code, mag.cas_rn, a.chemical_name, s.sampling_company_code from dt_planned_sample s inner join dt_planned_test pt on s.facility_id = pt.facility_id and s.sample_id = pt.sample_id left outer join dt_sample_plan_contract_method spcm on pt.contract_method_id = spcm.contract_method_id inner join rt_mth_anl_group_member mag on pt.mth_anl_group_code = mag.method_analyte_group_code inner join rt_analyte a on mag.cas_rn = a.cas_rn where s.facility_id = {0} and s.task_code = '{1}' order by s.sys_loc_code, s.sys_sample_code"
                sql = String.Format(sql, Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))
                table = Efd.Tables("FieldResult")
                table.InitializeLoad()
                Pkg.Connection.Fill(Efd, table.TableName, sql)
                table.FinalizeLoad()

                'Load the Task table
                table = Efd.Tables("Task")
                table.InitializeLoad()
                Pkg.Connection.Fill(Efd, table.TableName, String.Format("select * from dt_task where facility_id = {0} and task_code = '{1}'", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''")))
                table.FinalizeLoad()

                'Load Location tables
                table = Efd.Tables("Location")
                table.InitializeLoad()
                ' Only the facility's locations referenced by the task's planned samples are
                ' loaded. The facility's coord_type_code is added to each row.
                Pkg.Connection.Fill(Efd, table.TableName, String.Format("select l.*, f.coord_type_code from vw_location l inner join dt_facility f on l.facility_id = f.facility_id where l.facility_id = {0} and sys_loc_code in (select sys_loc_code from dt_planned_sample where facility_id = {0} and task_code = '{1}')", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''")))
                table.FinalizeLoad()

                'Load Well Table
                table = Efd.Tables("Well")
                table.InitializeLoad()
                ' Only sys_loc_code is selected, so Well rows carry no construction details.
                Pkg.Connection.Fill(Efd, table.TableName, String.Format("select sys_loc_code from dt_location where facility_id = {0} and sys_loc_code in (select sys_loc_code from dt_planned_sample where facility_id = {0} and task_code = '{1}')", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''")))
                table.FinalizeLoad()

                'Load Lithology table
                table = Efd.Tables("Lithology")
                table.InitializeLoad()
                Pkg.Connection.Fill(Efd, table.TableName, String.Format("select * from dt_lithology where facility_id = {0} and sys_loc_code in (select sys_loc_code from dt_planned_sample where facility_id = {0} and task_code = '{1}')", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''")))
                table.FinalizeLoad()

            Case "lab"
                table = Efd.Tables("LabSample")
                table.InitializeLoad()
                Pkg.Connection.Fill(Efd, table.TableName, sql)
                table.FinalizeLoad()

                ' Every lab row gets analysis_location LB. Because that is not FI, ERR25 will
                ' require the lab columns once it is run on these rows.
                sql = "select s.sys_sample_code, spcm.analytic_method as lab_anl_method_name, s.sample_date as analysis_date, s.matrix_code as sample_matrix_code, 'LB' as analysis_location, spcm.preservative, mag.cas_rn, a.chemical_name, spcm.contractor_code as lab_name_code from dt_planned_sample s inner join dt_planned_test pt on s.facility_id = pt.facility_id and s.sample_id = pt.sample_id left outer join dt_sample_plan_contract_method spcm on pt.contract_method_id = spcm.contract_method_id inner join rt_mth_anl_group_member mag on pt.mth_anl_group_code = mag.method_analyte_group_code inner join rt_analyte a on mag.cas_rn = a.cas_rn where s.facility_id = {0} and s.task_code = '{1}' order by s.sys_sample_code"
                sql = String.Format(sql, Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))
                table = Efd.Tables("TestResults")
                table.InitializeLoad()
                Pkg.Connection.Fill(Efd, table.TableName, sql)
                table.FinalizeLoad()

        End Select

        'Load Facility table for appropriate Facility Code
        table = Efd.Tables("Facility")
        table.InitializeLoad()
        ' Runs for both field and lab, after the branch-specific tables.
        Pkg.Connection.Fill(Efd, table.TableName, String.Format("select facility_code, prp_agency, data_provider, facility_type, program_code, facility_name, address_1, address_2, city, county, state, country, postal_code, coord_type_code, phone_number, alt_phone_number, fax_number, email_address, remark, client, identifier, sys_region_code, project_manager, coord_unit, elev_unit from dt_facility where facility_id = {0}", Pkg.Connection.FacilityId))
        table.FinalizeLoad()

        Return String.Format("{0}_{1}.{2}.{3}", TaskCode, FieldOrLab, Pkg.Connection.SelectedFacility.Code, Efd.Name)
    End Function

    Public Function dt_equipment_size(ByVal eddRow As System.Data.DataRow, ByVal targetRow As System.Data.DataRow) As String
        'Depending on the schema version, the size of the equipment is written
        'into the SIZE or the EQUIP_SIZE column of the target table.
        If targetRow.Table.Columns.Contains("SIZE") Then
            targetRow.Item("SIZE") = eddRow.Item("SIZE")
        ElseIf targetRow.Table.Columns.Contains("EQUIP_SIZE") Then
            targetRow.Item("EQUIP_SIZE") = eddRow.Item("SIZE")
        End If

        ' The remark is the mapped value returned for this column; the size copy above is a side
        ' effect on the target row.
        If eddRow.IsNull("remark") Then
            Return String.Empty
        Else
            Return eddRow.Item("remark")
        End If
    End Function

    'These functions keep the referential integrity between the LNAPL and DNAPL
    'related tables and the analyte details by adding a row to rt_analyte_detail
    'for the analyte of the edd row.
    Public Function Populate_lnapl_analyte_detail(ByVal eddRow As System.Data.DataRow, ByVal targetRow As System.Data.DataRow) As String
        ' The values are positional, so they must follow rt_analyte_detail's column order. A row
        ' is added unless the cas_rn is already there, and the cas_rn is returned as the mapped
        ' value.
        With targetRow.Table.DataSet.Tables("rt_analyte_detail")
            If .Select("analyte_cas_rn = '" & eddRow.Item("lnapl_cas_rn").ToString.Replace("'", "''") & "'").Length = 0 Then
                .Rows.Add(New Object() {eddRow.Item("lnapl_cas_rn"), DBNull.Value, DBNull.Value, DBNull.Value, "R"})
            End If
        End With
        Return eddRow.Item("lnapl_cas_rn")
    End Function

    Public Function Populate_dnapl_analyte_detail(ByVal eddRow As System.Data.DataRow, ByVal targetRow As System.Data.DataRow) As String
        With targetRow.Table.DataSet.Tables("rt_analyte_detail")
            If .Select("analyte_cas_rn = '" & eddRow.Item("dnapl_cas_rn").ToString.Replace("'", "''") & "'").Length = 0 Then
                .Rows.Add(New Object() {eddRow.Item("dnapl_cas_rn"), DBNull.Value, DBNull.Value, DBNull.Value, "R"})
            End If
        End With
        Return eddRow.Item("dnapl_cas_rn")
    End Function


    ''' <summary>
    ''' True when drilling_subcontractor is filled, so the related rows are written only for rows
    ''' that name one.
    ''' </summary>
    Public Function IsDrilling_SubcontractorPopulated(ByVal eddRow As System.Data.DataRow) As Boolean
        If eddRow.IsNull("drilling_subcontractor") = True Then Return False
        Return True
    End Function

    Public Function Populate_dt_coordinate(ByVal eddrow As DataRow) As Boolean
        Return eddrow.IsNull("coord_type_code") = False
    End Function

    ''' <summary>
    ''' Unlike Populate_dt_coordinate, both grid values must also be present.
    ''' </summary>
    Public Function Populate_dt_coordinate_WGS84(ByVal eddrow As DataRow) As Boolean
        If eddrow.IsNull("coord_type_code") = False AndAlso eddrow.IsNull("x_coord") = False AndAlso eddrow.IsNull("y_coord") = False Then
            Return True
        End If
        Return False
    End Function

    Public Function IsConstruct_ContractorPopulated(ByVal eddRow As System.Data.DataRow) As Boolean
        If eddRow.IsNull("construct_contractor") Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Both parts of the chain-of-custody key are needed; with either missing, no record is
    ''' written.
    ''' </summary>
    Public Function PopulateChainOfCustody(ByVal eddRow As DataRow) As Boolean
        If eddRow.IsNull("sent_to_lab_date") OrElse eddRow.IsNull("chain_of_custody_Identifier") Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Built as the sent-to-lab date in dd/MM/yy format, a space, then the identifier. This matches
    ''' the pair that PopulateChainOfCustody requires to be present.
    ''' </summary>
    Public Function GetChainOfCustody(ByVal eddRow As DataRow) As String
        Dim chainOfCustodyDate As Date = Date.Parse(eddRow.Item("sent_to_lab_date"))
        Return String.Format("{0:dd/MM/yy} {1}", _
                             chainOfCustodyDate, _
                             eddRow.Item("chain_of_custody_Identifier"))
    End Function

    Public Function PopulateFieldSample(ByVal eddRow As DataRow) As Boolean
        If eddRow.IsNull("sampling_company_code") Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Returns the value unchanged when IsNumeric accepts it, otherwise Nothing.
    ''' </summary>
    Public Function IsResultNumeric(ByVal eddRow As DataRow) As String
        If IsNumeric(eddRow.Item("result_value")) Then
            Return eddRow.Item("result_value")
        End If
        Return Nothing
    End Function

    Public Function PopulateStaticProp(ByVal eddRow As DataRow) As Boolean
        If eddRow.IsNull("geologic_unit_code") Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Rows.Find needs a primary key on rt_analyte. When the cas_rn is missing from it, a
    ''' placeholder analyte is added with the cas_rn reused as chemical_name and status R, so that
    ''' references to it resolve. The DBNull return means the mapped column itself gets no value.
    ''' </summary>
    Public Function CreateParentRecordLnapl(ByVal eddrow As DataRow)
        With eddrow
            'if the analyte is already in the package rt_analyte table, we
            'don't add redundant records
            If .IsNull("lnapl_cas_rn") = False AndAlso _
               _Efd.package.Tables.Contains("rt_analyte") Then

                If _Efd.package.Tables("rt_analyte").Rows.Find(.Item("lnapl_cas_rn")) Is Nothing Then

                    'The chemical is not currently in the package, so we will add a 
                    'valid analyte to rt_analyte to satisfy the RI constrait.
                    Dim analyteRow As DataRow = _Efd.package.Tables("rt_analyte").NewRow()
                    analyteRow.Item("cas_rn") = .Item("lnapl_cas_rn")
                    analyteRow.Item("chemical_name") = .Item("lnapl_cas_rn")
                    analyteRow.Item("status_flag") = "R"
                    _Efd.package.Tables("rt_analyte").Rows.Add(analyteRow)
                End If
            End If

        End With

        Return DBNull.Value
    End Function

    ''' <summary>
    ''' The DNAPL counterpart of CreateParentRecordLnapl, keyed on dnapl_cas_rn.
    ''' </summary>
    Public Function CreateParentRecordDnapl(ByVal eddrow As DataRow)
        With eddrow
            'if the analyte is already in the package rt_analyte table, we
            'don't add redundant records
            If .IsNull("dnapl_cas_rn") = False AndAlso _
               _Efd.package.Tables.Contains("rt_analyte") Then

                If _Efd.package.Tables("rt_analyte").Rows.Find(.Item("dnapl_cas_rn")) Is Nothing Then

                    'The chemical is not currently in the package, so we will add a 
                    'valid analyte to rt_analyte to satisfy the RI constrait.
                    Dim analyteRow As DataRow = _Efd.package.Tables("rt_analyte").NewRow()
                    analyteRow.Item("cas_rn") = .Item("dnapl_cas_rn")
                    analyteRow.Item("chemical_name") = .Item("dnapl_cas_rn")
                    analyteRow.Item("status_flag") = "R"
                    _Efd.package.Tables("rt_analyte").Rows.Add(analyteRow)
                End If
            End If

        End With

        Return DBNull.Value
    End Function

    ''' <summary>
    ''' A null date returns Date.MinValue. Otherwise the date is written as dd/MM/yy and joined with
    ''' the time text, then reparsed. The result is correct only when the current culture reads
    ''' day/month/year order. A null time leaves a trailing space, which Date.Parse accepts, and
    ''' gives midnight.
    ''' </summary>
    Public Function GetMeasurementDate(ByVal eddRow As DataRow) As Date

        If eddRow.IsNull("measurement_date") Then Return Nothing

        Dim measurementDate As Date = eddRow.Item("measurement_date")

        Dim dates As String = String.Format("{0} {1}", measurementDate.ToString("dd/MM/yy"), _
                                             eddRow.Item("measurement_time"))
        Dim dateTime As Date = Date.Parse(dates)

        Return dateTime
    End Function

    ''' <summary>
    ''' Same date and time merge as GetMeasurementDate, using survey_date and survey_time.
    ''' </summary>
    Public Function GetSurveyDate(ByVal eddRow As DataRow) As Date
        If eddRow.IsNull("survey_date") Then Return Nothing

        Dim surveyDate As Date = eddRow.Item("survey_date")

        Dim dates As String = String.Format("{0} {1}", surveyDate.ToString("dd/MM/yy"), _
                                             eddRow.Item("survey_time"))
        Dim dateTime As Date = Date.Parse(dates)

        Return dateTime
    End Function

    ''' <summary>
    ''' Same date and time merge as GetMeasurementDate, using sample_date and sample_time.
    ''' </summary>
    Public Function GetSampleDate(ByVal eddRow As DataRow) As Date
        If eddRow.IsNull("sample_date") Then Return Nothing

        Dim sampleDate As Date = eddRow.Item("sample_date")

        Dim dates As String = String.Format("{0} {1}", sampleDate.ToString("dd/MM/yy"), _
                                             eddRow.Item("sample_time"))
        Dim dateTime As Date = Date.Parse(dates)

        Return dateTime
    End Function

    ''' <summary>
    ''' Same date and time merge as GetMeasurementDate, using leachate_date and leachate_time.
    ''' </summary>
    Public Function GetLeachateDate(ByVal eddRow As DataRow) As Date
        If eddRow.IsNull("leachate_date") Then Return Nothing

        Dim leachateDate As Date = eddRow.Item("leachate_date")

        Dim dates As String = String.Format("{0} {1}", leachateDate.ToString("dd/MM/yy"), _
                                             eddRow.Item("leachate_time"))
        Dim dateTime As Date = Date.Parse(dates)

        Return dateTime
    End Function

End Class

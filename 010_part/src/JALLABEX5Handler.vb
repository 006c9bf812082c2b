#Region " imports "


Imports System.data
Imports System.text.RegularExpressions
Imports EarthSoft.EDP
Imports EDP = EarthSoft.EDP
Imports System.collections.specialized
Imports System.drawing
Imports System.reflection

Imports RTN = EarthSoft.Common.Utilities.ReturnMessage
Imports EUtilities = EarthSoft.Common.Utilities
Imports ES = EarthSoft.Common.Utilities.String

#End Region 'imports
''' <summary>
''' This is a template for a custom handler; you can use this template to create 
''' handlers for a flat files (SDWA only?).
''' 
''' See the Visual Basic help docs on how to create your event handlers.  This is 
''' a template of the basic handlers that you will need.  You can remove the 
''' methods that aren't valuable to your format.  
''' 
''' Follow the following naming convetions when creating methods:
''' CheckTableName
''' OnTableNameUpdating
''' OnTableNameUpdated
''' TableNameRowChanging
''' TableNameRowChanged
'''  
''' </summary>
Public Partial Class JALLABEX5Handler
    Inherits EarthSoft.EDP.EddCustomHandler

    ''' <summary>
    ''' Returned unchanged by edpSubmit_Url.
    ''' </summary>
    Private m_Url As String = ""
    ''' <summary>
    ''' Sample types that require a parent_sample_code. ERR21 checks membership after upper-casing,
    ''' because StringCollection.Contains compares case-sensitively.
    ''' </summary>
    Dim sampleTypeCode_for_ERR21 As New StringCollection
    Dim JALLABEX5SMP_v2 As data.DataTable
    Dim JALLABEX5TRS_v2 As data.DataTable
    Dim JALLABEX5TRSQC_v2 As data.DataTable
    Dim JALLABEX5LOC_v2 As data.DataTable
    Dim EVRATIA_BasicCHEM_v2 As DataTable
    Dim JALLABEX5EIW_v2 As DataTable
    Dim Files_v2 As data.DataTable
    Dim Smp_Trs As EarthSoft.EDP.EddRelation
    Dim Smp_TrsQc As EarthSoft.EDP.EddRelation
    ''' <summary>
    ''' Cache of the last sample row that ERR08_09_10 looked up. It is reused while consecutive
    ''' result rows share its sys_sample_code, so the parent relation is not searched again for
    ''' every date edit.
    ''' </summary>
    Dim sampleRow As DataRow
    Dim resultChecker As Checks.Result
    ''' <summary>
    ''' Kept by AddDataHandlers so ERR03 can read the format's comment indicator when it skips
    ''' comment rows.
    ''' </summary>
    Dim Efd As EarthSoft.EDP.EddFormatDefinition


    Public Overrides ReadOnly Property edpSubmit_Url() As String
        Get
            Return m_Url
        End Get
    End Property

    ''' <summary>
    ''' Fills the ERR21 type list, creates the result checker and loads the GpsToolsNET assembly by
    ''' name through reflection. Construction fails if the library cannot be loaded.
    ''' </summary>
    Sub New()
        sampleTypeCode_for_ERR21.Add("BD")
        sampleTypeCode_for_ERR21.Add("FD")
        sampleTypeCode_for_ERR21.Add("FR")
        sampleTypeCode_for_ERR21.Add("FS")
        sampleTypeCode_for_ERR21.Add("LR")
        sampleTypeCode_for_ERR21.Add("MS")
        sampleTypeCode_for_ERR21.Add("SD")
        sampleTypeCode_for_ERR21.Add("MSD")

        resultChecker = New Checks.Result(Me)

        Dim License
        Try
            _Assembly = System.Reflection.Assembly.Load("GpsToolsNET")
            ' Late-bound instance. If CreateInstance returns Nothing, the type was not found, and
            ' a marker message is thrown for the Catch block to recognise.
            License = _Assembly.CreateInstance("GpsToolsNET.License")
            If License Is Nothing Then
                Throw New System.Exception("dll not found.")
            End If
            License.LicenseKey = "YOUR-GPSTOOLS-LICENSE-KEY"

            ' The Position instance is kept in _Position for the lifetime of the handler.
            _Position = _Assembly.CreateInstance("GpsToolsNET.Position")

        Catch ex As System.Exception
            ' Only the marker exception is swapped for a message naming the missing file. Every
            ' other failure, such as a load error from Assembly.Load, is rethrown.
            If ex.Message = "dll not found." Then
                Throw New System.Exception("The file GpsToolsNET.dll may not be found.")
            Else
                Throw ex
            End If
        End Try
    End Sub

    Private _Assembly As [Assembly]
    Private _Position As Object
    ''' <summary>
    ''' Filter for CheckJALLABEX5BAT_v2, filled from a batch row's ItemArray by column position.
    ''' Placeholders 0, 1, 2, 3 and 5 are used, so the batch columns at those positions must hold
    ''' sample code, method, analysis date, total/dissolved and test type. The value at position 4
    ''' is never inserted.
    ''' </summary>
    Private Const TEST_CRITERIA As String = "sys_sample_code = '{0}' AND lab_anl_method_name = '{1}' AND analysis_date = '{2}' AND total_or_dissolved = '{3}' AND test_type = '{5}'"
    Private _ButtonClicked As Boolean = False

#Region "error messages"
    ''' <summary>
    ''' Maps each custom error code to the text shown to the user. Codes not listed here fall
    ''' through to the base class.
    ''' </summary>
    Public Overrides Function ErrorMessage(ByVal err As EddErrors) As String
        Select Case err
            Case EddErrors.ERR01
                Return "Reportable_result cannot be 'YES' where organic_yn=Y and lab_qualifiers=B."
            Case EddErrors.ERR02
                Return "Reportable_result cannot be 'YES' where lab_qualifiers=E, G, P, or R."
            Case EddErrors.ERR08
                Return "Measurement_date cannot precede calibration_date."
            Case EddErrors.ERR20
                Return "Sample must have related test/result."
            Case EddErrors.ERR23
                Return "Reporting_detection_limit is required if detect_flag='N' and result_type_code='TRG','TIC', or 'SC'."
            Case EddErrors.ERR22
                Return "Result_value is required where detect_flag='Y' and result_type_code='TRG' or 'TIC'."
            Case EddErrors.ERR09
                Return "Date cannot precede start_Measure_date."
            Case EddErrors.ERR19
                Return "Sys_loc_code is required where sample_type_code=N."
            Case EddErrors.ERR06
                Return "Date cannot precede sample_date."
            Case EddErrors.ERR21
                Return "Parent_sample_code is required where sample_type_code=BD, FD, FR, FS, LR, MS, SD, or MSD."
            Case EddErrors.ERR03
                Return "Facility_code does not match in every row."
            Case EDP.EddErrors.ERR33
                Return "x_coord and y_coord must be within bounds for facility"
            Case EDP.EddErrors.ERR34
                Return "Result value must be >= 0 unless the Cas_rn='ORP' or 'TEMP'."
            Case Else
                Return MyBase.ErrorMessage(err)
        End Select
    End Function
#End Region
#Region "handlers"


    ''' <summary>
    ''' Called once with the loaded format definition. It caches the tables, wires a validator to
    ''' each table's ColumnChanged or RowChanged event and looks up the sample-to-result relations.
    ''' The checks below rely on those fields, so they only work after this runs.
    ''' </summary>
    Public Overrides Sub AddDataHandlers(ByRef Efd As EddFormatDefinition)
        Me.Efd = Efd

        JALLABEX5SMP_v2 = Efd.Tables("JALLABEX5SMP_v2")
        JALLABEX5TRS_v2 = Efd.Tables("JALLABEX5TRS_v2")
        JALLABEX5TRSQC_v2 = Efd.Tables("JALLABEX5TRSQC_v2")
        JALLABEX5LOC_v2 = Efd.Tables("JALLABEX5LOC_v2")
        JALLABEX5EIW_v2 = Efd.Tables("JALLABEX5EIW_v2")
        EVRATIA_BasicCHEM_v2 = Efd.Tables("EVRATIA_BasicCHEM_v2")
        Files_v2 = Efd.Tables("Files_v2")

        AddHandler JALLABEX5SMP_v2.ColumnChanged, New DataColumnChangeEventHandler(AddressOf CheckJALLABEX5SMP_v2)
        AddHandler JALLABEX5TRS_v2.ColumnChanged, New DataColumnChangeEventHandler(AddressOf CheckJALLABEX5TRS_v2)
        AddHandler JALLABEX5TRSQC_v2.ColumnChanged, New DataColumnChangeEventHandler(AddressOf CheckJALLABEX5TRSQC_v2)
        AddHandler JALLABEX5LOC_v2.ColumnChanged, New DataColumnChangeEventHandler(AddressOf CheckJALLABEX5LOC_v2)
        AddHandler JALLABEX5EIW_v2.ColumnChanged, New DataColumnChangeEventHandler(AddressOf CheckJALLABEX5EIW_v2)
        ' Batch rows are checked on RowChanged, not per column, because the test match needs
        ' several columns of the finished row at once.
        AddHandler Efd.Tables("JALLABEX5BAT_v2").RowChanged, New DataRowChangeEventHandler(AddressOf CheckJALLABEX5BAT_v2)

        AddHandler Efd.Tables("EVRATIA_BasicCHEM_v2").ColumnChanged, New DataColumnChangeEventHandler(AddressOf CheckEVRATIA_BasicCHEM_v2)
        AddHandler Efd.Tables("EVRATIA_BasicLOC_v2").ColumnChanged, New DataColumnChangeEventHandler(AddressOf CheckEVRATIA_BasicLOC_v2)
        AddHandler Efd.Tables("JALLABEX5EIW_v2").ColumnChanged, New DataColumnChangeEventHandler(AddressOf CheckJALLABEX5EIW_v2)

        ' The sample-has-result rule is also row-level. A sample row is judged once it is
        ' committed, not column by column.
        AddHandler JALLABEX5SMP_v2.RowChanged, New DataRowChangeEventHandler(AddressOf ERR20)

        ' Relations are looked up by constraint name. ERR08_09_10 uses them to find a result's
        ' sample, and ERR20 uses them to find a sample's results.
        Smp_Trs = CType(JALLABEX5TRS_v2, EddTable).ParentRelations("FK_JALLABEX5TRS_v2_JALLABEX5SMP_v2")
        Smp_TrsQc = CType(JALLABEX5TRSQC_v2, EddTable).ParentRelations("FK_JALLABEX5TRSQC_v2_JALLABEX5SMP_v2")


        ' Only when a connection exists in user security mode, the package's dt_facility table is
        ' cleared and reloaded with every row from the database.
        If Efd.package.Connection IsNot Nothing AndAlso Efd.package.Connection.SecurityMode = EarthSoft.Common.Data.Connection.SecurityModes.user Then
            If Efd.package.Tables.Contains("dt_facility") Then
                Efd.package.Tables("dt_facility").Clear()

                Dim query As String = "select * from dt_facility"

                Efd.package.Connection.Fill(Efd.package, "dt_facility", query)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Each validator dispatches on the lower-cased name of the changed column. A rule runs
    ''' whenever any column it reads changes, so its error stays current whatever order the fields
    ''' are edited in. For example, ERR19 runs for both sys_loc_code and sample_type_code.
    ''' </summary>
    Private Sub CheckJALLABEX5SMP_v2(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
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
    ''' The date columns all run the same sample-date comparison through Smp_Trs. The listed lab
    ''' columns each raise ERR25 for the column that changed.
    ''' </summary>
    Private Sub CheckJALLABEX5TRS_v2(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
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
                ERR34(e)
            Case "detect_flag"
                ERR22(e)
                ERR23(e)
            Case "reporting_detection_limit"
                ERR23(e)
            Case "analysis_location", "lab_name_code", "qc_level" _
            , "lab_sample_id", "lab_matrix_code", "dilution_factor"
                'This NAR statement was added in the SOW and it should be produced 
                'on a column by column basis.
                ERR25(e)
            Case "interpreted_qualifiers", "validator_qualifiers"
                ERR30(e)
            Case "cas_rn"
                ERR34(e)

        End Select
    End Sub

    ''' <summary>
    ''' Same routing as the result table, but dates are compared through the QC relation Smp_TrsQc.
    ''' </summary>
    Private Sub CheckJALLABEX5TRSQC_v2(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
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
                ERR34(e)
            Case "cas_rn"
                ERR34(e)
            Case "detect_flag"
                ERR22(e)
                ERR23(e)
            Case "reporting_detection_limit"
                ERR23(e)
            Case "analysis_location", "lab_name_code", "qc_level" _
            , "lab_sample_id", "lab_matrix_code", "dilution_factor"
                'This NAR statement was added in the SOW and it should be produced 
                'on a column by column basis.
                ERR25(e)
            Case "interpreted_qualifiers", "validator_qualifiers"
                ERR30(e)

        End Select
    End Sub

    ''' <summary>
    ''' Coordinate edits run the bounds check and also refresh the derived latitude/longitude. A
    ''' change of coord_type_code only refreshes the derived values.
    ''' </summary>
    Private Sub CheckJALLABEX5LOC_v2(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "datum_start_date", "datum_value", "datum_unit", "step_or_linear", "datum_collection_method_code", "datum_desc"
                ERR27(e)
            Case "depth_to_bottom_of_screen", "depth_to_top_of_screen"
                ERR28(e)
            Case "coord_type_code"
                PopulateLatLongCoordinates(e)
            Case "x_coord", "y_coord"
                ERR33(e)
                PopulateLatLongCoordinates(e)
            Case "facility_code"
                ERR03(e)
        End Select
    End Sub

    ''' <summary>
    ''' Adds ERR65 to a batch row when no row in either result table matches its sample code,
    ''' method, analysis date, total/dissolved value and test type.
    ''' </summary>
    Private Sub CheckJALLABEX5BAT_v2(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)

        ' A detached row is not part of the table yet, so there is nothing to flag.
        If e.Row.RowState = DataRowState.Detached Then Return

        ' Every value is turned into text and its single quotes are doubled, so a value like
        ' O'Brien becomes O''Brien and stays inside its quoted filter literal.
        Dim values As Object() = e.Row.ItemArray
        Dim escaped(values.Length - 1) As Object
        For i As Integer = 0 To values.Length - 1
            escaped(i) = String.Format("{0}", values(i)).Replace("'", "''")
        Next

        Dim criteria As String = String.Format(TEST_CRITERIA, escaped)
        ' DataTable.Select reads # as a date delimiter. Any value containing # would make the
        ' filter invalid, so the row is left unchecked.
        If criteria.IndexOf("#") >= 0 Then Return

        If JALLABEX5TRS_v2.Select(criteria).Length > 0 OrElse JALLABEX5TRSQC_v2.Select(criteria).Length > 0 Then
            RemoveError(e.Row, EddErrors.ERR65)
        Else
            AddError(e.Row, EddErrors.ERR65)
        End If

    End Sub

    ''' <summary>
    ''' Basic chemistry rows carry sample and result fields in one row, so sample-level rules
    ''' (ERR19, ERR21) and result-level rules run on the same table. The date check compares within
    ''' the row.
    ''' </summary>
    Private Sub CheckEVRATIA_BasicCHEM_v2(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "reportable_result"
                ERR02(e)
            Case "lab_qualifiers"
                ERR02(e)
                ERR30(e)
            Case "analysis_date"
                ERR08ForBasicChem(e)
            Case "sample_date"
                ERR08ForBasicChem(e)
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
                ERR34(e)
            Case "cas_rn"
                ERR34(e)
            Case "detect_flag"
                ERR22(e)
                ERR23(e)
            Case "reporting_detection_limit"
                ERR23(e)
            Case "analysis_location", "qc_level"
                'This NAR statement was added in the SOW and it should be produced 
                'on a column by column basis.
                ERR26(e)
            Case "interpreted_qualifiers", "validator_qualifiers"
                ERR30(e)
        End Select
    End Sub

    Private Sub CheckEVRATIA_BasicLOC_v2(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "depth_to_bottom_of_screen", "depth_to_top_of_screen"
                ERR28(e)
            Case "x_coord", "y_coord"
                ERR33(e)
            Case "facility_code"
                ERR03(e)
        End Select

    End Sub

    ''' <summary>
    ''' A change to either measure date runs ERR31.
    ''' </summary>
    Private Sub CheckJALLABEX5EIW_v2(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "end_measure_date", "start_measure_date"
                ERR31(e)
        End Select
    End Sub
#End Region

    ''' <summary>
    ''' Flags reportable_result when it is YES and lab_qualifiers appears inside "EGPR". For
    ''' example, "g" upper-cases to "G", which is found at index 1, so a YES row is flagged. A
    ''' qualifier "X" gives -1 and clears the error.
    ''' </summary>
    Private Sub ERR02(ByVal e As DataColumnChangeEventArgs)
        Dim codes As String = "EGPR"
        With e.Row
            ' Both nulls are tested before ToUpper, because calling it on DBNull would throw.
            ' Nothing flags a row unless both columns hold values.
            If .Item("lab_qualifiers") IsNot DBNull.Value AndAlso codes.IndexOf(.Item("lab_qualifiers").ToUpper) >= 0 AndAlso .Item("reportable_result") IsNot DBNull.Value AndAlso .Item("reportable_result").ToUpper = "YES" Then
                AddError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.ERR02)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.ERR02)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Checks that this row's facility code matches every other row in the table, ignoring case.
    ''' Blank rows and comment rows in the table are skipped.
    ''' </summary>
    Private Sub ERR03(ByVal e As DataColumnChangeEventArgs)
        Dim allMatch As Boolean
        Dim row As DataRow
        With e.Row
            ' A blank value on the edited row is never flagged, and any earlier error on it is
            ' cleared.
            If .Item(e.Column.ColumnName).ToString().Length > 0 Then
                allMatch = True
                For Each row In e.Row.Table.Rows
                    ' The scan stops at the first mismatch. Only the edited row gets or loses the
                    ' error; other rows keep their previous state until they change. For example,
                    ' ABC against abc matches, but ABC against XYZ flags the edited row.
                    If Not row.Equals(e.Row) AndAlso row(e.Column.ColumnName).ToString().Length > 0 AndAlso Not IsCommentRow(row, Efd.CommentIndicator) AndAlso row(e.Column.ColumnName).ToString().ToLower() <> .Item(e.Column.ColumnName).ToString().ToLower() Then
                        allMatch = False
                        Exit For
                    End If
                Next
                If allMatch Then
                    RemoveError(e.Row, e.Column, EddErrors.ERR03)
                Else
                    AddError(e.Row, e.Column, EddErrors.ERR03)
                End If
            Else
                RemoveError(e.Row, e.Column, EddErrors.ERR03)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Adds ERR06 to the changed date column when it falls before the parent sample's sample_date.
    ''' The parent is found through the given relation.
    ''' </summary>
    Private Sub ERR08_09_10(ByVal e As DataColumnChangeEventArgs, ByVal date_field As String, ByVal relation As EddRelation)
        ' With no sample rows there is no sample_date to compare against, so nothing is checked.
        If JALLABEX5SMP_v2.Rows.Count <= 0 Then Return

        With e.Row
            Try
                ' The cached sampleRow is replaced only when the result's sys_sample_code differs.
                ' An orphan result, one with no parent row, is not checked.
                If sampleRow Is Nothing OrElse Not sampleRow("sys_sample_code").ToString().Equals(.Item("sys_sample_code")) Then
                    sampleRow = relation.GetParentRow(e.Row)
                    If sampleRow Is Nothing Then Return
                End If
                If .Item(date_field) IsNot DBNull.Value AndAlso sampleRow("sample_date") IsNot DBNull.Value AndAlso Date.Compare(CDate(.Item(date_field)), CDate(sampleRow("sample_date"))) < 0 Then
                    AddError(e.Row, .Table.Columns(date_field), EddErrors.ERR06)
                Else
                    RemoveError(e.Row, .Table.Columns(date_field), EddErrors.ERR06)
                End If
            Catch ex As Exception
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Basic chemistry form of the date rule. analysis_date is compared with sample_date in the
    ''' same row, and the error always sits on analysis_date, whichever of the two dates changed.
    ''' </summary>
    Friend Sub ERR08ForBasicChem(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            Try
                If .Item("sample_date") IsNot DBNull.Value AndAlso .Item("analysis_date") IsNot DBNull.Value AndAlso Date.Compare(CDate(.Item("analysis_date")), CDate(.Item("sample_date"))) < 0 Then
                    AddError(e.Row, .Table.Columns("analysis_date"), EddErrors.ERR06)
                Else
                    RemoveError(e.Row, .Table.Columns("analysis_date"), EddErrors.ERR06)
                End If
            Catch ex As Exception
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Flags a missing sys_loc_code when sample_type_code is N, compared without regard to case.
    ''' Any other type, or a null type, clears the error.
    ''' </summary>
    Friend Sub ERR19(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If .Item("sample_type_code") IsNot DBNull.Value AndAlso ES.ToUpper(.Item("sample_type_code")) = "N" AndAlso .Item("sys_loc_code") Is DBNull.Value Then
                AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR19)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR19)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Flags a committed sample row that has no child row in either result table.
    ''' </summary>
    Public Sub ERR20(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Row.RowState = DataRowState.Detached Then Return

        ' While both result tables are empty, every sample is cleared. This keeps a sample file
        ' checked on its own from being flagged for results that have not been loaded yet.
        If JALLABEX5TRS_v2.Rows.Count + JALLABEX5TRSQC_v2.Rows.Count = 0 Then
            RemoveError(e.Row, EddErrors.ERR20)
        ElseIf Smp_Trs.GetChildRows(e.Row).Length > 0 OrElse Smp_TrsQc.GetChildRows(e.Row).Length > 0 Then
            RemoveError(e.Row, EddErrors.ERR20)
        Else
            AddError(e.Row, EddErrors.ERR20)
        End If
    End Sub

    ''' <summary>
    ''' Flags a null parent_sample_code when the upper-cased sample_type_code is in the list filled
    ''' by the constructor. For example, "ms" becomes MS, which is listed, so a row without a parent
    ''' is flagged. A type of N clears the error.
    ''' </summary>
    Friend Sub ERR21(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If .Item("parent_sample_code") Is DBNull.Value AndAlso .Item("sample_type_code") IsNot DBNull.Value AndAlso sampleTypeCode_for_ERR21.Contains(.Item("sample_type_code").ToUpper) Then
                AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR21)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR21)
            End If
        End With
    End Sub

End Class

Imports System.Globalization
Imports System.Text
Imports EarthSoft.Common
Imports EarthSoft.EDP
Imports EarthSoft.EDP.Checks


Public Class HZSTHandler
    Inherits EarthSoft.EDP.EddCustomHandler
    ''' <summary>
    ''' Shared by all instances; GetTestID logs every exception it catches here before it returns
    ''' DBNull.
    ''' </summary>
    Private Shared _Log As log4net.ILog = _
         EarthSoft.Common.log4net.GetLogger(GetType(HZSTHandler))

    ''' <summary>
    ''' Holds the dialog object given to SetupOpenFileDialog after its title and single-file setting
    ''' have been applied.
    ''' </summary>
    Private _OpenDialog As Object
    ''' <summary>
    ''' AddDataHandlers assigns pkg and the table and relation fields. The column and row handlers
    ''' read them, so AddDataHandlers must run before any HZSAMPLE or HZRESULT event is raised.
    ''' </summary>
    Private pkg As EddPackage
    Private HZSAMPLE As EddTable
    Private HZRESULT As EddTable
    Private HZSAMP_HZRES As EddRelation

    ''' <summary>
    ''' BeforeDataLoad sets this back to Nothing at the start of every load of either table.
    ''' </summary>
    Private sampleRow As DataRow

    ''' <summary>
    ''' The constructor fills the ERR39 and DQM21 lists with sample type codes. The ERR21 list gets
    ''' no entries in this class.
    ''' </summary>
    Dim sampleTypeCode_for_ERR21 As New Collections.Specialized.StringCollection
    Dim sampleTypeCode_for_ERR39 As New Collections.Specialized.StringCollection
    Dim sampleTypeCode_for_DQM21 As New Collections.Specialized.StringCollection
    Private customError10Message As String
    ''' <summary>
    ''' Created in the constructor with this handler passed in, so it exists before any table
    ''' handlers are attached.
    ''' </summary>
    Private resultChecker As Result

    ''' <summary>
    ''' The getter reads through MyBase.Err, but the setter writes the _Err field directly.
    ''' </summary>
    Public Overrides Property Err As EddError
        Get
            Return MyBase.Err
        End Get
        Set(value As EddError)
            _Err = value
        End Set
    End Property


    ''' <summary>
    ''' Each handler instance builds its own code lists and its own Result object, so the lists are
    ''' not shared between instances.
    ''' </summary>
    Sub New()
        '***************For CLP check ERR39/***************
        sampleTypeCode_for_ERR39.Add("TB")
        sampleTypeCode_for_ERR39.Add("N")
        sampleTypeCode_for_ERR39.Add("MB")
        sampleTypeCode_for_ERR39.Add("FD")
        sampleTypeCode_for_ERR39.Add("FB")
        sampleTypeCode_for_ERR39.Add("EB")
        sampleTypeCode_for_ERR39.Add("AB")

        '***************For CLP check DQM21
        sampleTypeCode_for_DQM21.Add("N")
        sampleTypeCode_for_DQM21.Add("FD")
        sampleTypeCode_for_DQM21.Add("FR")
        sampleTypeCode_for_DQM21.Add("FS")
        sampleTypeCode_for_DQM21.Add("LR")
        sampleTypeCode_for_DQM21.Add("MS")
        sampleTypeCode_for_DQM21.Add("SD")
        sampleTypeCode_for_DQM21.Add("MSD")

        resultChecker = New Result(Me)
    End Sub

    ''' <summary>
    ''' set event handling for the  tables
    ''' </summary>
    ''' <param name="Efd"></param>
    ''' <remarks></remarks>
    Public Overrides Sub AddDataHandlers(ByRef Efd As EarthSoft.EDP.EddFormatDefinition)
        ' These lookups use the fixed table names HZSAMPLE and HZRESULT. The handlers below also
        ' depend on the column names of those tables.
        HZSAMPLE = CType(Efd.Tables("HZSAMPLE"), EddTable)
        HZRESULT = CType(Efd.Tables("HZRESULT"), EddTable)
        pkg = Efd.package

        ' ColumnChanged fires once for each edited cell. Check_HZSAMPLE and Check_HZRESULT then
        ' pick the single check that the changed column needs.
        AddHandler HZSAMPLE.ColumnChanged, AddressOf Check_HZSAMPLE
        AddHandler HZSAMPLE.BeforeDataLoad, AddressOf BeforeDataLoad
        AddHandler HZRESULT.ColumnChanged, AddressOf Check_HZRESULT
        AddHandler HZRESULT.BeforeDataLoad, AddressOf BeforeDataLoad

        ' ERR1 is attached to RowChanged rather than ColumnChanged, so a sample row is re-checked
        ' after any change to the row, whichever column changed.
        AddHandler HZSAMPLE.RowChanged, AddressOf ERR1 ' call ERR1 function when a row is changed.
        ' ERR1 reads the child results through this relation. ERR3 compares its relation argument
        ' against this field to decide whether an empty HZRESULT table ends the check early.
        HZSAMP_HZRES = HZRESULT.ParentRelations("FK_HZRESULT_HZSAMPLE")

    End Sub
    Private Sub BeforeDataLoad(eddTable As EddTable)
        sampleRow = Nothing
    End Sub

    Public Overrides Function ErrorMessage(err As EddErrors) As String
        ' Only ERR1 to ERR5 have text here; any other code, including ERR66 raised by ERR29, gets
        ' an empty string.
        Select Case err
            Case EddErrors.ERR1
                Return "HZSAMPLE record must have related HZRESULT record."
            Case EddErrors.ERR2
                Return "Either the Latitude/Longitude fields or the State Plane Coordinate fields are mandatory fields."
            Case EddErrors.ERR3
                Return "Analysis Date (DANALYZ) cannot precede Sample Date (SAMPDATE)."
            Case EddErrors.ERR4
                Return "If DEPTH_TOP is not null, DEPTH_BOTM must be greater than DEPTH_TOP."
            Case EddErrors.ERR5
                Return "QUANTLEVEL cannot be null when detect_flag=N."
            Case Else
                Return String.Empty
        End Select
    End Function


    ''' <summary>
    ''' Handles the QC when editing HZSAMPLE table
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Check_HZSAMPLE(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        ' ERR4 runs only when DEPTH_BOTM changes. An edit to DEPTH_TOP in the grid reaches the
        ' depth check through Grid_AfterCellUpdate instead.
        Select Case e.Column.ColumnName
            Case "DEPTH_BOTM"
                ERR4(e)
        End Select
    End Sub


    ''' <summary>
    ''' Handles the QC checks when editing HZRESULT table.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Check_HZRESULT(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        ' Only an edit to DANALYZ triggers the analysis-date check. A later change to SAMPDATE
        ' does not re-run it from this handler.
        Select Case e.Column.ColumnName
            Case "DANALYZ"
                ERR3(e, e.Column.ColumnName, HZSAMP_HZRES)
        End Select

    End Sub

    ''' <summary>
    ''' Compares DANALYZ with SAMPDATE on the same row. An analysis date one day before the sample
    ''' date puts ERR3 on DANALYZ, while equal dates, or a null in either field, clear it.
    ''' </summary>
    Friend Sub ERR3(ByVal e As DataColumnChangeEventArgs, ByVal date_field As String, ByVal relation As EarthSoft.EDP.EddRelation)

        ' With the HZSAMPLE to HZRESULT relation and no HZRESULT rows, the method returns before
        ' adding or removing any error.
        If relation Is HZSAMP_HZRES Then
            If HZRESULT.Rows.Count <= 0 Then Return
        End If

        With e.Row
            ' If CDate cannot convert either value, the exception is swallowed before AddError or
            ' RemoveError runs, so the row keeps whatever ERR3 state it had.
            Try
                If .Item("SAMPDATE") IsNot System.DBNull.Value AndAlso _
                 .Item("DANALYZ") IsNot System.DBNull.Value AndAlso _
                            CDate(.Item("DANALYZ")) < CDate(.Item("SAMPDATE")) Then
                    AddError(e.Row, .Table.Columns.Item("DANALYZ"), EddErrors.ERR3)
                Else
                    RemoveError(e.Row, .Table.Columns.Item("DANALYZ"), EddErrors.ERR3)
                End If
            Catch ex As Exception

            End Try
        End With

    End Sub

    ''' <summary>
    ''' Handles the QC checks when editing HZSAMPLE table
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub ERR1(sender As Object, e As DataRowChangeEventArgs)
        ' When HZRESULT is empty, no sample is flagged, so a load that has only samples shows no
        ' ERR1. Otherwise a sample is flagged only if the relation finds no result rows under it.
        Try
            If HZRESULT.Rows.Count = 0 Then
                RemoveError(e.Row, EddErrors.ERR1)
            ElseIf HZSAMP_HZRES.GetChildRows(e.Row).Length > 0 Then
                RemoveError(e.Row, EddErrors.ERR1)
            Else
                AddError(e.Row, EddErrors.ERR1)
            End If
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' If any of the listed location columns holds a value while coord_sys_desc is null,
    ''' coord_sys_desc gets ERR66. The error is cleared when all the listed columns are null or when
    ''' coord_sys_desc is filled.
    ''' </summary>
    Friend Sub ERR29(ByVal e As System.Data.DataColumnChangeEventArgs)

        With e.Row
            If (Not (.Item("observation_date") Is DBNull.Value) OrElse _
            Not (.Item("x_coord") Is DBNull.Value) OrElse _
            Not (.Item("y_coord") Is DBNull.Value) OrElse _
            Not (.Item("source_scale") Is DBNull.Value) OrElse _
            Not (.Item("subcontractor_name_code") Is DBNull.Value) OrElse _
            Not (.Item("horz_accuracy_value") Is DBNull.Value) OrElse _
            Not (.Item("horz_accuracy_unit") Is DBNull.Value) OrElse _
            Not (.Item("horz_datum_code") Is DBNull.Value) OrElse _
            Not (.Item("horz_collect_method_code") Is DBNull.Value) OrElse _
            Not (.Item("elev_accuracy_value") Is DBNull.Value) OrElse _
            Not (.Item("elev_accuracy_unit") Is DBNull.Value) OrElse _
            Not (.Item("elev_datum_code") Is DBNull.Value) OrElse _
            Not (.Item("elev_collect_method_code") Is DBNull.Value) OrElse _
            Not (.Item("verification_code") Is DBNull.Value) OrElse _
            Not (.Item("reference_point") Is DBNull.Value) OrElse _
            Not (.Item("geometric_type_code") Is DBNull.Value) OrElse _
            Not (.Item("rank") Is DBNull.Value)) AndAlso _
            .Item("coord_sys_desc") Is DBNull.Value _
            Then
                AddError(e.Row, .Table.Columns.Item("coord_sys_desc"), EddErrors.ERR66)
            Else
                RemoveError(e.Row, .Table.Columns.Item("coord_sys_desc"), EddErrors.ERR66)
            End If
        End With

    End Sub

    ''' <summary>
    ''' Both depths are parsed with NumberStyles.Any and a Nothing provider, which means the current
    ''' culture. Text that fails to parse leaves the value at 0. For example, DEPTH_TOP "abc" with
    ''' DEPTH_BOTM 3 gives 3 &lt; 0, which is false, so the error is cleared.
    ''' </summary>
    Friend Sub ERR4(ByVal e As System.Data.DataColumnChangeEventArgs)

        Dim dblDEPTH_BOTM, dblDEPTH_TOP As Double
        Dim myculture As IFormatProvider = Nothing

        With e.Row
            If .Item("DEPTH_BOTM") IsNot System.DBNull.Value Then
                Double.TryParse(.Item("DEPTH_BOTM"), NumberStyles.Any, myculture, dblDEPTH_BOTM)
            End If
            If .Item("DEPTH_TOP") IsNot System.DBNull.Value Then
                Double.TryParse(.Item("DEPTH_TOP"), NumberStyles.Any, myculture, dblDEPTH_TOP)
            End If
            ' The error is raised only when both depths are present and the bottom is strictly
            ' less than the top. Top 5 with bottom 3 is flagged; top 5 with bottom 5 clears the
            ' error.
            If (.Item("DEPTH_TOP") IsNot System.DBNull.Value AndAlso _
                        .Item("DEPTH_BOTM") IsNot System.DBNull.Value) AndAlso _
                            dblDEPTH_BOTM < dblDEPTH_TOP Then
                AddError(e.Row, .Table.Columns.Item("DEPTH_BOTM"), EddErrors.ERR4)
            Else
                RemoveError(e.Row, .Table.Columns.Item("DEPTH_BOTM"), EddErrors.ERR4)
            End If
        End With

    End Sub

    ''' <summary>
    ''' All members are late-bound on Object. After a cas_rn pick from the dropdown, chemical_name
    ''' is copied from the chosen list row into the edited grid row.
    ''' </summary>
    Public Overrides Sub Grid_AfterCellListCloseUp(sender As Object, e As Object, edp As Object)
        If e.Cell.Column.Key = "cas_rn" AndAlso e.Cell.Column.ValueList.SelectedRow IsNot Nothing Then
            Dim selectedRow As Object = e.Cell.Column.ValueList.SelectedRow
            e.Cell.Row.Cells.Item("chemical_name").Value = selectedRow.Cells.Item("chemical_name").Value
        End If
    End Sub

    ''' <summary>
    ''' Because ERR4 is attached only to DEPTH_BOTM changes, a DEPTH_TOP edit makes edp process the
    ''' row's DEPTH_BOTM cell again.
    ''' </summary>
    Public Overrides Sub Grid_AfterCellUpdate(sender As Object, e As Object, edp As Object)
        Select Case e.Cell.Column.Key
            Case "DEPTH_TOP"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("DEPTH_BOTM"))
        End Select
    End Sub

    ''' <summary>
    ''' Inside this class this shared method hides the Visual Basic IsNumeric. It uses
    ''' Double.TryParse with the current culture and default number styles: "12.5" gives True, while
    ''' "N/A" or an empty string gives False.
    ''' </summary>
    Public Shared Function IsNumeric(ByVal sText As String) As Boolean
        Dim number As Double
        If Double.TryParse(sText, number) Then
            Return True
        End If
        Return False
    End Function

#Region "Remapping Functions"

    ''' <summary>
    ''' Without SAMPTIME, SAMPDATE is returned unchanged. Otherwise the short-date text of SAMPDATE
    ''' and the SAMPTIME text are joined with a space and parsed, so both steps depend on the
    ''' current culture's date format.
    ''' </summary>
    Public Function hzGetSampleDate(ByVal eddRow As DataRow)

        With eddRow
            If .IsNull("SAMPTIME") Then Return .Item("SAMPDATE")
            Return DateTime.Parse(String.Format("{0} {1}", CDate(eddRow.Item("SAMPDATE")).ToShortDateString, .Item("SAMPTIME").ToString))
        End With
    End Function

    ''' <summary>
    ''' Builds SRPID-date-SAMPNUM, with the date written as the current culture's short date. For
    ''' example, SRPID "A1" and SAMPNUM "7" give "A1-&lt;short date&gt;-7". hzGetSampleId filters
    ''' dt_sample by exactly this string.
    ''' </summary>
    Public Function hzGetSysSampleCode(ByVal eddRow As DataRow) As String
        With eddRow
            Return String.Format("{0}-{1}-{2}", .Item("SRPID").ToString, _
                                 CDate(.Item("SAMPDATE").ToString).ToShortDateString, _
                                                        .Item("SAMPNUM").ToString)
        End With
    End Function
    'updated on 20120112
    Public Function hzGetParentSampleCode(ByVal eddRow As DataRow)
        ' Uses the same pattern as hzGetSysSampleCode, with EQ_PARENT_SAMPLE_CODE in place of
        ' SAMPNUM. The result therefore equals a parent's own code only when the parent shares
        ' SRPID and SAMPDATE. A null parent code returns DBNull.
        With eddRow
            If .IsNull("EQ_PARENT_SAMPLE_CODE") Then Return DBNull.Value
            Return String.Format("{0}-{1}-{2}", .Item("SRPID").ToString, _
                                 CDate(.Item("SAMPDATE").ToString).ToShortDateString, _
                                                        .Item("EQ_PARENT_SAMPLE_CODE").ToString)
        End With
    End Function

    Public Function hzGetDEPTH_TOP(ByVal eddRow As DataRow)
        ' A depth that does not pass IsNumeric becomes DBNull; a numeric value is returned in its
        ' original, unconverted form.
        If Not IsNumeric(eddRow("DEPTH_TOP").ToString) Then
            Return DBNull.Value
        End If
        Return eddRow("DEPTH_TOP")
    End Function

    Public Function hzGetDEPTH_BOTM(ByVal eddRow As DataRow)
        ' Follows the same rule as hzGetDEPTH_TOP, applied to DEPTH_BOTM.
        If Not IsNumeric(eddRow("DEPTH_BOTM").ToString) Then
            Return DBNull.Value
        End If
        Return eddRow("DEPTH_BOTM")
    End Function


    Public Function hzGetLat(ByVal eddRow As DataRow) As String
        With eddRow
            ' Decimal degrees are degrees + minutes/60 + seconds/3600, written with six decimals.
            ' For example, 40, 30 and 36 give 40.510000.
            Return CDec(.Item("LAT_DEGREE") + _
                         .Item("LAT_MINUTE") / 60 + _
                         .Item("LAT_SECOND") / 3600 _
                         ).ToString("##0.000000")
        End With
    End Function


    Public Function hzGetLong(ByVal eddRow As DataRow) As String
        With eddRow
            ' Uses the same formula for longitude: 105, 15 and 0 give 105.250000.
            Return CDec(.Item("LON_DEGREE") + _
                         .Item("LON_MINUTE") / 60 + _
                         .Item("LON_SECOND") / 3600 _
                         ).ToString("##0.000000")
        End With
    End Function


    ''' <summary>
    ''' new GEMS
    ''' </summary>
    ''' <param name="sourceColumn"></param>
    ''' <param name="eddRow"></param>
    ''' <param name="targetColumn"></param>
    ''' <param name="targetRow"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function RemapCode(sourceColumn As String, eddRow As DataRow, targetColumn As String, targetRow As DataRow) As String
        ' Ignores all four arguments and returns "HZST" for every column it is asked to remap.
        Return "HZST"

    End Function

#End Region


    ''' <summary>
    ''' for remapping in the mapping file
    ''' </summary>
    ''' <param name="eddRow"></param>
    ''' <param name="targetRow"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function hzGetConcentration(ByVal eddRow As DataRow, ByVal targetRow As DataRow)
        ' result_numeric on the target row is written only when CONC parses as a number. The raw
        ' CONC value is always returned, so a non-numeric value still reaches the mapped column.
        Try
            If IsNumeric(eddRow("CONC")) Then
                targetRow("result_numeric") = eddRow("CONC")
            End If
        Catch ex As Exception

        End Try


        Return eddRow("CONC")
    End Function


    ''' <summary>
    ''' Non-numeric or null CONC gives "N", and numeric CONC equal to zero also gives "N". For
    ''' example, "1.2" gives "Y" while "0" and "ND" give "N". Any exception returns Int32.MinValue
    ''' as text.
    ''' </summary>
    Public Function hzGetDetectFlag(ByVal eddRow As DataRow) As String
        Try

            If Not IsNumeric(eddRow("CONC").ToString) Then
                Return "N"
            Else
                If eddRow("CONC") = 0 Then
                    Return "N"
                Else
                    Return "Y"
                End If

            End If
        Catch ex As Exception
            'changed the value type to string
            Return Int32.MinValue.ToString
        End Try


    End Function

    Public Function hzGetMDL(ByVal eddRow As DataRow)
        Try

            ' Null, empty or "N/A" in any letter case becomes DBNull. Any other text, numeric or
            ' not, is passed through unchanged.
            If eddRow.IsNull("MDL") OrElse eddRow("MDL").ToString.Length = 0 _
                OrElse eddRow("MDL").ToString.ToUpper = "N/A" Then
                Return DBNull.Value
            Else
                Return eddRow("MDL")
            End If
        Catch ex As Exception
            Return DBNull.Value
        End Try
    End Function

    ' QUANTLEVEL updated on 2012/01/31
    Public Function hzGetQUANTLEVEL(ByVal eddRow As DataRow)
        Try

            ' Unlike MDL, this value must also pass IsNumeric, so any non-numeric text becomes
            ' DBNull rather than being passed through.
            If eddRow.IsNull("QUANTLEVEL") OrElse eddRow("QUANTLEVEL").ToString.Length = 0 _
                OrElse Not IsNumeric(eddRow("QUANTLEVEL")) Then
                Return DBNull.Value
            Else
                Return eddRow("QUANTLEVEL")
            End If
        Catch ex As Exception
            Return DBNull.Value
        End Try
    End Function


    ''' <summary>
    ''' Returns sample id for a particular sample in "dt_sample" table
    ''' </summary>
    ''' <param name="eddRow"></param>
    ''' <param name="targetRow"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function hzGetSampleId(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Integer
        ' Static locals in an instance method live for the lifetime of this handler instance.
        ' Consecutive result rows with the same sys_sample_code reuse the cached sample_id without
        ' filtering again. A missing sample gives -1 and an exception gives Integer.MinValue.
        Static sample_id As Integer
        Static sIdentifier As String = String.Empty
        Try
            Dim thisDV As DataView
            Dim idf = hzGetSysSampleCode(eddRow)
            If Not sIdentifier.Equals(idf) Then
                sIdentifier = idf
                thisDV = targetRow.Table.DataSet.Tables("dt_sample").DefaultView
                ' Apostrophes are doubled to fit the RowFilter string-literal syntax. The filter
                ' stays set on the DefaultView of dt_sample after the call returns.
                thisDV.RowFilter = "sys_sample_code = '" & sIdentifier.Replace("'", "''") & "'"
                If thisDV.Count > 0 Then
                    sample_id = thisDV(0).Item("sample_id")
                Else
                    sample_id = -1
                End If
            End If
        Catch ex As Exception
            sample_id = Integer.MinValue
        End Try

        Return sample_id
    End Function


    ''' <summary>
    ''' Returns "test_id"  for a current sample from the 'dt_test' table.
    ''' </summary>
    ''' <param name="eddRow"></param>
    ''' <param name="targetRow"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTestID(ByVal eddRow As DataRow, ByVal targetRow As DataRow)
        ' The key combines sample_id, method, analysis date, remapped fraction and the fixed
        ' values "NA" and "INITIAL". dt_test is filtered only when the key differs from the
        ' previous call's key. A match gives its test_id, no match gives -1, and an exception
        ' gives DBNull.
        Static test_id As Integer
        Static lastTestIdentifier As TestAlternateKey
        Dim thisTestKey As TestAlternateKey
        Try
            With thisTestKey
                .sample_id = hzGetSampleId(eddRow, targetRow)
                .analytic_method = eddRow("ANLYS_MTHD").ToString
                If eddRow.IsNull("DANALYZ") Then
                    ' DateTime.MinValue marks a missing DANALYZ, which drops the analysis_date
                    ' clause from the filter below.
                    .analysis_date = DateTime.MinValue
                Else
                    .analysis_date = CDate(eddRow("DANALYZ").ToString)
                End If
                ' The fraction is produced from FILTUNFILT by the base class Remap, so it follows
                ' the same mapping rules as the mapped fraction column.
                .fraction = Remap(eddRow("FILTUNFILT").ToString, "FILTUNFILT", eddRow, "fraction", targetRow)
                .column_number = "NA"
                .test_type = "INITIAL"

                Dim thisDV As DataView

                If Not lastTestIdentifier.Equals(thisTestKey) Then
                    lastTestIdentifier = thisTestKey
                    Dim sb As New Text.StringBuilder(255)

                    sb.Append("sample_id = '" & .sample_id & "' AND analytic_method = '" & .analytic_method.Replace("'", "''") & "' ")


                    If Not .analysis_date.Equals(DateTime.MinValue) Then
                        ' Written with the #...# date-literal syntax of DataView expressions,
                        ' using a fixed yyyy-MM-dd HH:mm:ss layout so the result does not depend
                        ' on culture.
                        sb.Append(" AND analysis_date = #" & .analysis_date.ToString("yyyy-MM-dd HH:mm:ss") & "# ")
                    End If

                    If .fraction.Length > 0 Then sb.Append(" AND fraction = '" & .fraction.Replace("'", "''") & "' ")
                    ' column_number and test_type are always non-empty constants, so these two
                    ' clauses are always part of the filter.
                    If .column_number.Length > 0 Then sb.Append(" AND column_number = '" & .column_number.Replace("'", "''") & "' ")
                    If .test_type.Length > 0 Then sb.Append(" AND test_type = '" & .test_type.Replace("'", "''") & "' ")

                    thisDV = targetRow.Table.DataSet.Tables("dt_test").DefaultView
                    thisDV.RowFilter = sb.ToString
                    If thisDV.Count > 0 Then
                        test_id = thisDV(0).Item("test_id")
                    Else
                        test_id = -1
                    End If
                End If

            End With
        Catch ex As Exception
            _Log.Error(ex.Message, ex)
            Return DBNull.Value
        End Try
        Return test_id
    End Function

#Region "Check SP_X, SP_Y and LAT, LON values(pass to sp or not)"

    Public Function Populate_dt_coordinate(ByVal eddRow As DataRow) As Boolean
        ' Returns True only when both state plane values are present; a single coordinate gives
        ' False.
        If Not eddRow.IsNull("SP_X") AndAlso Not eddRow.IsNull("SP_Y") Then
            Return True
        End If

        Return False

    End Function

    Public Function Populate_dt_coordinate_alt(ByVal eddRow As DataRow) As Boolean
        ' Applies the same rule using LAT_DEGREE and LON_DEGREE; the minutes and seconds columns
        ' are not checked.
        If Not eddRow.IsNull("LAT_DEGREE") AndAlso Not eddRow.IsNull("LON_DEGREE") Then
            Return True
        End If

        Return False

    End Function

    Public Function Populate_dt_well(ByVal eddRow As DataRow) As Boolean
        ' Only the presence of WELL_ELEV decides the result; its value is not examined.
        If Not eddRow.IsNull("WELL_ELEV") Then
            Return True
        End If
        Return False
    End Function
#End Region

    Public Overrides Sub SetupOpenFileDialog(dialog As Object, FormatName As String)
        ' The dialog is late-bound. A FormatName of "HZST" gives the title "Select HZST Data
        ' File", and only one file can be chosen.
        dialog.title = String.Format("Select {0} Data File", FormatName)
        dialog.multiselect = False
        _OpenDialog = dialog
    End Sub


End Class

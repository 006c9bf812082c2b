Imports System.Data.OleDb
Imports EarthSoft.Common
Imports EarthSoft.Common.Collections
Imports EarthSoft.Common.ExceptionTools
Imports EarthSoft.Common.IO
Imports EarthSoft.Common.NETTools
Imports EarthSoft.Common.Utilities
Imports EarthSoft.Common.Windows
Imports EarthSoft.EDP
Imports Infragistics.Win.UltraWinGrid

Partial Public Class JALLABEX5Handler
    Inherits EarthSoft.EDP.EddCustomHandler

#Region "bp Validation functions"
    '	TYPE OF CHECK:	  Must be blank unless Detect Flag = Y and Result Type is TRG and TIC.	
    Friend Sub ERR22(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' A warning is raised only when three things hold together: detect_flag is Y in any case,
        ' result_value is null, and result_type_code is TRG or TIC. Every other combination clears
        ' it. For example, "y", blank, "tic" raises it, while "y", blank, "SC" clears it.
        With e.Row
            If Not .IsNull("detect_flag") AndAlso Utilities.String.ToUpper(.Item("detect_flag")) = "Y" AndAlso .IsNull("result_value") Then
                ' Each side guards its own IsNull, so the non-short-circuit Or is safe even though
                ' both sides are evaluated.
                If (Not .IsNull("result_type_code") AndAlso Utilities.String.ToUpper(.Item("result_type_code")) = "TRG") _
                                   Or (Not .IsNull("result_type_code") AndAlso Utilities.String.ToUpper(.Item("result_type_code")) = "TIC") Then

                    ' The warning goes on the detect_flag column, not on result_value, so it must
                    ' be removed from the same column in every other branch.
                    AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.EDDReviewerWarning)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.EDDReviewerWarning)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.EDDReviewerWarning)
            End If
        End With
    End Sub

    'Check: Must be filled in if Detect Flag = N and Result Type code = TRG, TIC or SC
    Friend Sub ERR23(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' This starts empty, so a null result_type_code never matches the TRG/TIC/SC list and the
        ' requirement is cleared.
        Dim resultType As String = String.Empty
        With e.Row
            If Not .IsNull("result_type_code") Then
                resultType = Utilities.String.ToUpper(.Item("result_type_code").ToString)
            End If
            ' Example: detect_flag "n" and result_type_code "sc" with no reporting_detection_limit
            ' gives a hard EDDError. Detect_flag "Y" always clears it.
            If Not .IsNull("detect_flag") AndAlso Utilities.String.ToUpper(.Item("detect_flag")) = "N" Then

                If resultType = "TRG" OrElse resultType = "TIC" OrElse resultType = "SC" Then
                    If .IsNull("reporting_detection_limit") Then
                        AddError(e.Row, e.Row.Table.Columns("reporting_detection_limit"), EddErrors.EDDError)
                    Else
                        RemoveError(e.Row, e.Row.Table.Columns("reporting_detection_limit"), EddErrors.EDDError)
                    End If
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("reporting_detection_limit"), EddErrors.EDDError)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("reporting_detection_limit"), EddErrors.EDDError)
            End If
        End With
    End Sub
    'check: Parent Sample Code can only exist if a sample has previously been reported with that value on the BasicCHEM table.
    Friend Sub ERR24(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' A null parent_sample_code converts to an empty string here, so null and blank values
        ' both skip the lookup and clear the error.
        If e.Row.Item("parent_sample_code").ToString <> "" Then
            ' Single quotes are doubled for the DataTable filter syntax, so a code such as A'1 is
            ' searched as 'A''1'. The match is on sys_sample_code in the BasicCHEM table, and rows
            ' that have not yet been loaded there count as undefined.
            Dim par() As DataRow = EVRATIA_BasicCHEM_v2.Select("sys_sample_code='" & e.Row.Item("parent_sample_code").ToString.Replace("'", "''") & "'")
            If par.Length = 0 Then
                AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.EDDValueNotDefined)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.EDDValueNotDefined)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.EDDValueNotDefined)
        End If
    End Sub
    'Check:Required if NOT performed by the Field.
    Friend Sub ERR25(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' The comparison with "FI" is exact and case-sensitive, so a null location, "fi" or any
        ' other code makes all five lab fields required.
        If (e.Row.Item("analysis_location") Is DBNull.Value) OrElse (Not e.Row.Item("analysis_location").ToString.Equals("FI")) Then
            If e.Row.IsNull("lab_name_code") Then
                ' Each of the five fields is flagged or cleared on its own, so one missing field
                ' does not affect the state of the others.
                AddError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.EDDLookupViolationError)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.EDDLookupViolationError)
            End If
            If e.Row.IsNull("qc_level") Then
                AddError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.EDDLookupViolationError)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.EDDLookupViolationError)
            End If
            If e.Row.IsNull("lab_sample_id") Then
                AddError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.EDDLookupViolationError)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.EDDLookupViolationError)
            End If
            If e.Row.IsNull("lab_matrix_code") Then
                AddError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.EDDLookupViolationError)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.EDDLookupViolationError)
            End If
            If e.Row.IsNull("dilution_factor") Then
                AddError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.EDDLookupViolationError)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.EDDLookupViolationError)
            End If
        Else
            ' When analysis_location is exactly "FI", all five fields are cleared together,
            ' whatever their values.
            RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.EDDLookupViolationError)
            RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.EDDLookupViolationError)
            RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.EDDLookupViolationError)
            RemoveError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.EDDLookupViolationError)
            RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.EDDLookupViolationError)
        End If
    End Sub
    'Check:Required if NOT performed by the Field.
    Friend Sub ERR26(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' This repeats ERR25's condition for qc_level alone and uses the same error code on the
        ' same column, so the two checks always agree about that flag.
        If (e.Row.Item("analysis_location") Is DBNull.Value) OrElse (Not e.Row.Item("analysis_location").ToString.Equals("FI")) Then
            If e.Row.IsNull("qc_level") Then
                AddError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.EDDLookupViolationError)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.EDDLookupViolationError)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.EDDLookupViolationError)
        End If
    End Sub
    Friend Sub ERR27(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' The start date becomes required as soon as any one of the five datum fields has a value.
        ' If all five are null, it is cleared.
        With e.Row
            'datum_start_data has no default value so it will always error for a new blank record needlessly
            If Not (.Item("datum_value") Is DBNull.Value AndAlso _
            .Item("datum_unit") Is DBNull.Value AndAlso _
            .Item("step_or_linear") Is DBNull.Value AndAlso _
            .Item("datum_collection_method_code") Is DBNull.Value AndAlso _
            .Item("datum_desc") Is DBNull.Value) AndAlso _
            .Item("datum_start_date") Is DBNull.Value Then
                AddError(e.Row, .Table.Columns("datum_start_date"), EddErrors.EDDLookupViolationError)
            Else
                RemoveError(e.Row, .Table.Columns("datum_start_date"), EddErrors.EDDLookupViolationError)
            End If
        End With
    End Sub
    'Data Dictionary DB:  Only Populated if both depth_to_top_of_screen and 
    '              depth_to_bottom_of_screen exist, not applicable to equip_wells or mon_loc 
    Friend Sub ERR28(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            ' Only one direction is enforced: a bottom depth without a top depth flags
            ' depth_to_top_of_screen. A top depth without a bottom depth is accepted.
            If .Item("depth_to_bottom_of_screen") IsNot System.DBNull.Value AndAlso .Item("depth_to_top_of_screen") Is System.DBNull.Value Then
                AddError(e.Row, .Table.Columns("depth_to_top_of_screen"), EddErrors.EDDLookupViolationError)
            Else
                RemoveError(e.Row, .Table.Columns("depth_to_top_of_screen"), EddErrors.EDDLookupViolationError)
            End If
        End With
    End Sub
    ' EimIS: conditional rule 
    ' If lab qualifiers or validator qualifiers exists, required
    Friend Sub ERR30(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            ' Either qualifier column being non-null is enough to make interpreted_qualifiers
            ' required.
            If .Item("lab_qualifiers") IsNot System.DBNull.Value OrElse .Item("validator_qualifiers") IsNot System.DBNull.Value Then
                If .Item("interpreted_qualifiers") Is System.DBNull.Value Then
                    AddError(e.Row, .Table.Columns("interpreted_qualifiers"), EddErrors.EDDLookupViolationError)
                Else
                    RemoveError(e.Row, .Table.Columns("interpreted_qualifiers"), EddErrors.EDDLookupViolationError)
                End If
            Else
                RemoveError(e.Row, .Table.Columns("interpreted_qualifiers"), EddErrors.EDDLookupViolationError)
            End If
        End With
    End Sub

    ' End date must be on or after the start date
    Friend Sub ERR31(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            Try
                ' Equal dates pass because the test is a strict less-than. CDate throws on text it
                ' cannot convert, and that case falls to the Catch below.
                If (.Item("start_measure_date") IsNot System.DBNull.Value AndAlso .Item("end_measure_date") IsNot System.DBNull.Value) AndAlso _
                   CDate(.Item("end_measure_date")) < CDate(.Item("start_measure_date")) Then
                    AddError(e.Row, .Table.Columns("end_measure_date"), EddErrors.EDDInvalidRangeError)
                Else
                    RemoveError(e.Row, .Table.Columns("end_measure_date"), EddErrors.EDDInvalidRangeError)
                End If
            Catch ex As Exception
                ' Unconvertible date text clears the range error, so this check reports only dates
                ' that parse and are out of order.
                RemoveError(e.Row, .Table.Columns("end_measure_date"), EddErrors.EDDInvalidRangeError)
            End Try
        End With
    End Sub
    'If x_min, x_max, y_min or y_max not populated on the facility table, 
    'the x and y_coords should not be validated against the facility table. Error 33 
    'will be removed if previously added to x and y coords. Also, if facility_code on the 
    'DataRow's associated facility is not listed in the facilty table (ie. it doesn't exist), then 
    'we do not error check it (it will be caught on the other side on EDR Manager during 
    'submissions)
    Friend Sub ERR33(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' The connection's selected facility takes priority. The row's own facility_code is used
        ' only when there is no package, connection or selected facility.
        Dim facilityCode As String = String.Empty
        If Efd IsNot Nothing AndAlso Efd.package IsNot Nothing AndAlso Efd.package.Connection IsNot Nothing AndAlso Efd.package.Connection.SelectedFacility IsNot Nothing Then
            facilityCode = Efd.package.Connection.SelectedFacility.Code
        Else
            facilityCode = e.Row.Item("facility_code").ToString
        End If
        ' Quotes are doubled for the filter expression. An unknown facility code, or no package,
        ' leaves no facility row, and the final Else then clears the error.
        Dim facData As DataRow() = Nothing
        If Efd IsNot Nothing AndAlso Efd.package IsNot Nothing Then facData = DirectCast(Efd.package, DataSet).Tables("dt_facility").Select(String.Format("facility_code = '{0}'", facilityCode.Replace("'", "''")))
        ' ProposedValue is the incoming value for the column being changed, which the row does not
        ' hold yet. A null or empty proposal clears the error.
        If facData IsNot Nothing AndAlso facData.Length() > 0 AndAlso (e.ProposedValue IsNot System.DBNull.Value AndAlso Not String.IsNullOrEmpty(e.ProposedValue.ToString())) Then
            Dim drFacilityRow As DataRow = facData(0)
            If Not drFacilityRow.IsNull("x_min") AndAlso Not drFacilityRow.IsNull("x_max") AndAlso Not drFacilityRow.IsNull("y_min") AndAlso Not drFacilityRow.IsNull("y_max") Then

                Dim errorFound As Boolean = False
                Dim coord As Double = 0
                ' The provider is Nothing, so the current culture's number format is used. If
                ' parsing fails, coord stays 0 and is still compared against the bounds.
                Double.TryParse(e.ProposedValue.ToString(), Globalization.NumberStyles.Any, Nothing, coord)
                ' Any column other than x_coord or y_coord leaves errorFound False, so the error
                ' on that column is removed.
                Select Case e.Column.ColumnName.ToLower()
                    Case "x_coord"
                        ' The bounds are inclusive. Example: with x_min 500000 and x_max 510000, a
                        ' proposed x of 499999 is flagged, while 500000 and 510000 pass.
                        errorFound = (coord < drFacilityRow("x_min") OrElse coord > drFacilityRow("x_max"))
                    Case "y_coord"
                        errorFound = (coord < drFacilityRow("y_min") OrElse coord > drFacilityRow("y_max"))
                End Select

                If errorFound Then
                    ' The same code is used in every RemoveError so that adds and removes pair
                    ' up.
                    AddError(e.Row, e.Column, EddErrors.ERR33)
                Else
                    RemoveError(e.Row, e.Column, EddErrors.ERR33)
                End If
            Else
                RemoveError(e.Row, e.Column, EddErrors.ERR33)
            End If
        Else
            RemoveError(e.Row, e.Column, EddErrors.ERR33)
        End If
    End Sub
    ' Don't allow a value less than 0 for result values, unless cas_rn is ORP or TEMP.
    Friend Sub ERR34(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' Wrapping cas_rn in pipes makes IndexOf match whole entries only. For example, "orp"
        ' becomes "|ORP|" and is exempt, while "OR" becomes "|OR|" and is not.
        Dim casRnToken As String = ("|" + Utilities.String.ToUpper(e.Row.Item("Cas_rn")) + "|")
        With e.Row
            Dim dblResultValue As Double
            ' Non-numeric result text and zero are both accepted. Only a value that parses to
            ' below 0 is flagged.
            If .Item("result_value") IsNot System.DBNull.Value AndAlso "|ORP|TEMP|".IndexOf(casRnToken) < 0 AndAlso _
            Double.TryParse(.Item("result_value").ToString, dblResultValue) AndAlso dblResultValue < 0 Then
                AddError(e.Row, .Table.Columns("result_value"), EddErrors.ERR34)
            Else
                RemoveError(e.Row, .Table.Columns("result_value"), EddErrors.ERR34)
            End If
        End With
    End Sub
#End Region

#Region "Data Formatter"
    ''' <summary>
    ''' Derives latitude and longitude from x_coord and y_coord for UTM zones 14 to 17. Any missing
    ''' input or unsupported zone sets both to null, and any exception leaves the row as it stands.
    ''' </summary>
    Private Sub PopulateLatLongCoordinates(ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            With e.Row
                ' If a record row has a Y and X value, then proceed
                If (Not .IsNull("y_coord")) AndAlso (Not .IsNull("x_coord")) AndAlso (Not .IsNull("coord_type_code")) Then
                    ' Get Zone
                    Dim intZone As Integer = 0
                    ' Matching uses the upper-cased whole string, so "Utm Zone 15" maps to 15,
                    ' while "UTM ZONE 15N" or extra spaces give zone 0.
                    Dim strCoordType As String = .Item("coord_type_code").ToString.ToUpper
                    ' coord_type_code is unconstrained, but the samples that may have data in here
                    ' can be UTM zones 14-17, so ensure that the only UTM Zones used are those.
                    If strCoordType = "UTM ZONE 14" Then
                        intZone = 14
                    ElseIf strCoordType = "UTM ZONE 15" Then
                        intZone = 15
                    ElseIf strCoordType = "UTM ZONE 16" Then
                        intZone = 16
                    ElseIf strCoordType = "UTM ZONE 17" Then
                        intZone = 17
                    End If

                    ' Both columns are nulled for an unsupported zone, so stale coordinates from
                    ' an earlier valid zone do not remain.
                    If intZone = 0 Then
                        .Item("latitude") = DBNull.Value
                        .Item("longitude") = DBNull.Value

                        Exit Sub
                    End If

                    ' Fill in PositionLibrary for converting from UTM to GRID
                    _Position.Grid = 33  'utm = 0x21 = 33
                    _Position.Zone = intZone  'Zone = 14, 15, 16 or 17
                    ' Northing comes from y_coord and easting from x_coord. The values are passed
                    ' as stored, through late binding.
                    _Position.Northing = .Item("y_coord")
                    _Position.Easting = .Item("x_coord")
                    ' Convert and populate latitude and longitude
                    .Item("latitude") = _Position.Latitude
                    .Item("longitude") = _Position.Longitude
                Else
                    ' Reached when any of y_coord, x_coord or coord_type_code is null. Both
                    ' outputs are then cleared.
                    .Item("latitude") = DBNull.Value
                    .Item("longitude") = DBNull.Value
                End If
            End With
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "bp Helper Functions"
    ''' <summary>
    ''' Only the first column's text is tested, as a prefix match against each indicator in turn. It
    ''' returns True on the first match, and False for an empty indicator array.
    ''' </summary>
    Public Shared Function IsCommentRow(dr As DataRow, indicators As String()) As Boolean
        For Each indicator As String In indicators
            If dr(0).ToString.StartsWith(indicator) Then
                Return True
            End If
        Next
        Return False
    End Function
#End Region

    ''' <summary>
    ''' The table name is read from the DataRowView behind the edited grid row, through late-bound
    ''' access on e. Names are matched exactly, and tables not listed are ignored.
    ''' </summary>
    Public Overrides Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' Any exception, including a cell whose row is not bound to a DataRowView, is swallowed,
        ' so no refresh happens and nothing is reported.
        Try
            Dim tableName As String = CType(e.cell.row.listObject, DataRowView).DataView.Table.TableName
            If tableName = "EVRATIA_BasicCHEM_v2" Then
                EVRATIA_BasicCHEM_Refresh(sender, e, edp)
            ElseIf tableName = "EVRATIA_BasicLOC_v2" Then
                EVRATIA_BasicLOC_Refresh(sender, e, edp)
            ElseIf tableName = "JALLABEX5EIW_v2" Then
                JALLABEX5EIW_Refresh(sender, e, edp)
            ElseIf tableName = "JALLABEX5TRS_v2" Then
                JALLABEX5TRS_Refresh(sender, e, edp)
            ElseIf tableName = "JALLABEX5TRSQC_v2" Then
                JALLABEX5TRSQC_Refresh(sender, e, edp)
            ElseIf tableName = "JALLABEX5LOC_v2" Then
                JALLABEX5LOC_Refresh(sender, e, edp)
            ElseIf tableName = "JALLABEX5SMP_v2" Then
                JALLABEX5SMP_Refresh(sender, e, edp)
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class

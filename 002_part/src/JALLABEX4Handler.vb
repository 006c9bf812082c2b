#Region " Imports "

Imports EarthSoft.EDP
Imports EarthSoft.Common.Utilities

#End Region

#Region " Class JALLABEX4Handler "

''' <summary>
''' Specifies methods to be overridden for the handling of VELBEVIK EDD's.
''' </summary>
''' <remarks>
''' </remarks>
Public Class JALLABEX4Handler
    Inherits EddCustomHandler

#Region " Class level Variables "

    ''' <summary>
    ''' Location table captured in AddDataHandlers. check_SiteLocation searches it by site_code, so
    ''' a site-location row is flagged when no location row carries the same site_code.
    ''' </summary>
    Private Location As DataTable
    ''' <summary>
    ''' Holds the dialog object last passed to SetupOpenFileDialog. It is kept as a late-bound
    ''' Object, as the dialog arrives.
    ''' </summary>
    Private _OpenDialog As Object
    ''' <summary>
    ''' Package of the format definition, set in AddDataHandlers. CreateFieldSample reads its
    ''' rt_sample_type table at load time, so AddDataHandlers must have run before that call.
    ''' </summary>
    Private pkg As EddPackage
    ''' <summary>
    ''' Sample table. DQM01 exits at once while it holds no rows, so no percent_moisture flag is
    ''' raised or cleared before samples exist.
    ''' </summary>
    Private FSample As DataTable
    ''' <summary>
    ''' Result table. Its handler dispatches result rules, and ERR20 decides on its total row count.
    ''' </summary>
    Private EFW2LabRES As DataTable
    Private EFW2LabTST As DataTable
    Private FieldResults As DataTable
    Private StaticProps As DataTable
    Private WaterTable As DataTable
    ''' <summary>
    ''' Columns of the well construction table, looked up by name when handlers are wired.
    ''' </summary>
    Private materialTypeCode As EddColumn
    Private segmentType As EddColumn
    ''' <summary>
    ''' Parent relation from the test table to the sample table. DQM01 walks it to reach the sample
    ''' that owns a test row.
    ''' </summary>
    Private Sample_Tst As EddRelation
    ''' <summary>
    ''' Parent sample row cached between DQM01 calls. It is reused while its sys_sample_code equals
    ''' that of the edited row and re-fetched through the relation otherwise, so consecutive edits
    ''' on tests of one sample skip the lookup.
    ''' </summary>
    Private sampleRow As DataRow
    'Error List '
    'Error Code #    Error Message    
    '1               Sample_moisture cannot be null when sample matrix = SO and sample type = N   
    Private sampleTypeCode_for_ERR21 As New System.Collections.Specialized.StringCollection
    ''' <summary>
    ''' Sample type codes for which ERR24 demands a sample_date. ERR24 compares upper-cased codes
    ''' against this list, so entries must be upper case.
    ''' </summary>
    Private sampleTypeCode_for_ERR39 As New System.Collections.Specialized.StringCollection
    ''' <summary>
    ''' Sample type codes for which DQM01 demands percent_moisture on soil or sediment samples. The
    ''' entries are upper case for the same reason.
    ''' </summary>
    Private sampleTypeCode_for_DQM21 As New System.Collections.Specialized.StringCollection
    ''' <summary>
    ''' Comma-separated list of sample type codes that need a parent sample, built in
    ''' AddDataHandlers and spliced into the text of error _010. It stays Nothing when the lookup
    ''' table or its needs_parent_sample column is absent.
    ''' </summary>
    Private customError10Message As String

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Fills the two fixed code lists and builds the qualifier checker. The ERR21 list is filled
    ''' later from lookup data in AddDataHandlers.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        sampleTypeCode_for_ERR39.Add("TB")
        sampleTypeCode_for_ERR39.Add("N")
        sampleTypeCode_for_ERR39.Add("MB")
        sampleTypeCode_for_ERR39.Add("FD")
        sampleTypeCode_for_ERR39.Add("FB")
        sampleTypeCode_for_ERR39.Add("EB")
        sampleTypeCode_for_ERR39.Add("AB")

        sampleTypeCode_for_DQM21.Add("N")
        sampleTypeCode_for_DQM21.Add("FD")
        sampleTypeCode_for_DQM21.Add("FR")
        sampleTypeCode_for_DQM21.Add("FS")
        sampleTypeCode_for_DQM21.Add("LR")
        sampleTypeCode_for_DQM21.Add("MS")
        sampleTypeCode_for_DQM21.Add("SD")
        sampleTypeCode_for_DQM21.Add("MSD")

        ' The checker is given this handler, and both qualifier columns route their edits to it.
        resultChecker = New EarthSoft.EDP.Checks.Result(Me)
    End Sub

#End Region

    ''' <summary>
    ''' Shared qualifier checker assigned in the constructor. VerifyQualifiers on it handles
    ''' lab_qualifiers in results and qualifier in field results.
    ''' </summary>
    Dim resultChecker As EarthSoft.EDP.Checks.Result

    ''' <summary>
    ''' Captures the tables used by the checks and subscribes each check router to its table. It
    ''' then loads the parent-required sample types from rt_sample_type. Every handler below reads
    ''' fields set here, so this must run before any cell is edited.
    ''' </summary>
    Public Overloads Overrides Sub AddDataHandlers(ByRef efd As EddFormatDefinition)

        Dim wellconstruct As EddTable = CType(efd.Tables("VELBEVIK_WellConstruction_v1"), EddTable)

        materialTypeCode = wellconstruct.Columns("material_type_code")
        segmentType = wellconstruct.Columns("segment_type")


        ' Each table is cached in a field so the routers and rules can reach it without going back
        ' to the format definition.
        Location = efd.Tables("VELBEVIK_Location_v1")
        EFW2LabRES = efd.Tables("VELBEVIK_RES_v1")
        FSample = efd.Tables("VELBEVIK_FSample_v1")
        EFW2LabTST = efd.Tables("VELBEVIK_TST_v1")
        FieldResults = efd.Tables("VELBEVIK_FieldResults_v1")
        StaticProps = efd.Tables("VELBEVIK_StaticProps_v1")
        WaterTable = efd.Tables("VELBEVIK_WaterTable_v1")
        pkg = efd.Package
        ' ColumnChanged fires after a cell value is committed, so every rule reads the new value
        ' from e.Row. The site-location table uses RowChanged instead, so its check runs once per
        ' row change rather than per column.
        AddHandler Location.ColumnChanged, AddressOf check_Location
        AddHandler efd.Tables("VELBEVIK_SiteLoc_v1").RowChanged, AddressOf check_SiteLocation
        AddHandler EFW2LabRES.ColumnChanged, AddressOf Check_EFW2LabRES
        AddHandler FSample.ColumnChanged, AddressOf Check_FSample
        AddHandler EFW2LabTST.ColumnChanged, AddressOf Check_EFW2LabTST
        AddHandler FieldResults.ColumnChanged, AddressOf Check_FieldResults
        AddHandler StaticProps.ColumnChanged, AddressOf Check_StaticProps
        AddHandler WaterTable.ColumnChanged, AddressOf Check_WaterTable
        ' Relation named FK_TST_FSample, taken from the test table's parent relations and passed
        ' to DQM01 by two routers.
        Sample_Tst = CType(EFW2LabTST, EddTable).ParentRelations("FK_TST_FSample")

        Dim drs() As DataRow

        ' Both guards must pass. Otherwise the ERR21 list stays empty and ERR21 can never flag a
        ' missing parent_sample_code.
        If efd.Package.Tables.Contains("rt_sample_type") Then
            If efd.Package.Tables("rt_sample_type").Columns.Contains("needs_parent_sample") Then

                drs = efd.Package.Tables("rt_sample_type").Select("needs_parent_sample='Y'")
                For Each dr As DataRow In drs
                    ' The code is upper-cased to match ERR21's upper-cased lookup, while the
                    ' message keeps the code as stored.
                    sampleTypeCode_for_ERR21.Add([String].ToUpper(dr.Item("sample_type_code")))
                    customError10Message += dr.Item("sample_type_code").ToString() + ","
                Next
                ' Drops the trailing comma left by the loop, so "FD,MS," becomes "FD,MS". The
                ' guard skips the trim when no rows matched and the string is still Nothing.
                If Not String.IsNullOrEmpty(customError10Message) Then
                    customError10Message = customError10Message.Substring(0, customError10Message.Length - 1)
                End If
            End If
        End If
    End Sub

#Region "ErrorMessage"
    ''' <summary>
    ''' Maps each error code raised here to user text. The number in parentheses is the rule number
    ''' shown to users, and it does not always equal the enum suffix: _004 ends in (20). Codes not
    ''' listed, such as _065 and _066 raised below, fall to Case Else and get an empty string.
    ''' </summary>
    Public Overloads Overrides Function ErrorMessage(ByVal err As EddErrors) As String
        Select Case err
            Case EarthSoft.EDP.EddErrors._001
                Return "Percent_moisture cannot be null when sample matrix = SO or SE and sample type = N, FD, FR, FS, LR, MS, SD or MSD. (1)"
            Case EarthSoft.EDP.EddErrors._002
                Return "Reportable_result cannot be 'Yes' where lab_qualifiers=E, G, P, or R. (2)"
            Case EarthSoft.EDP.EddErrors._003
                Return "Datum_unit cannot be null if datum_value is not null. (3)"
            Case EarthSoft.EDP.EddErrors._004
                Return "Sample must have related test/result. (20)"
            Case EarthSoft.EDP.EddErrors._005
                Return "Quantitation_limit cannot be null when detect_flag=N. (5)"
            Case EarthSoft.EDP.EddErrors._006
                Return "Result_value is required where detect_flag=Y and result_type_code=TRG, TIC and CAS_RN <> R4-6500. (6)"
            Case EarthSoft.EDP.EddErrors._007
                Return "Cannot be less than the original concentration. (7)"
            Case EarthSoft.EDP.EddErrors._008
                Return "Subsample_amount and subsample_amount_unit cannot be null when sample type = N, FD, FR, FS, LR, MS, SD or MSD. (8)"
            Case EarthSoft.EDP.EddErrors._009
                Return "Date cannot precede sample_date. (9)"
            Case EarthSoft.EDP.EddErrors._010
                ' The list comes from AddDataHandlers. With lookup codes FD and MS the text reads
                ' "Parent_sample_code is required where sample_type_code= FD,MS (10)".
                Return "Parent_sample_code is required where sample_type_code= " + customError10Message + " (10)"
            Case EarthSoft.EDP.EddErrors._011
                Return "Sample_date cannot be null when when sample_type_code=TB, N, MB, FD, FB, EB, AB. (11)"
            Case EarthSoft.EDP.EddErrors._012
                Return "Start_depth cannot be null when sample_matrix_code=SO or SE. (12)"
            Case EarthSoft.EDP.EddErrors._013
                Return "If start_depth is not null, end_depth must be greater than start_depth. (13)"
            Case EarthSoft.EDP.EddErrors._014
                Return "Lab_name_code cannot be null when analysis_location=LB or FL. (14)"
            Case EarthSoft.EDP.EddErrors._015
                Return "Lab_sample_id cannot be null when analysis_location=LB. (15)"
            Case EarthSoft.EDP.EddErrors._016
                Return "Result_unit cannot be null when result_value is not null. (16)"
            Case EarthSoft.EDP.EddErrors._017
                Return "Detection_limit_unit cannot be null when reporting_detection_limit is not null. (17)"
            Case EarthSoft.EDP.EddErrors._018
                Return "Depth_unit cannot be null if start_depth is not null. (18)"
            Case EarthSoft.EDP.EddErrors._019
                Return "Sample_time cannot be null when sample_type_code=TB, N, MB, FD, FB, EB, AB. (19)"
            Case EarthSoft.EDP.EddErrors._020
                Return "If analysis_location=LB, sample_delivery_group, sent_to_lab_date, and sample_receipt_date cannot be null. (20)"
            Case EarthSoft.EDP.EddErrors._021
                Return "Sys_loc_code is required where sample_type_code=N. (21)"
            Case EarthSoft.EDP.EddErrors._022
                Return "If surf_elev is populated then elev_unit, elev_datum_code, and elev_collect_method_code is required. (22)"
            Case Else
                Return String.Empty
        End Select
    End Function
#End Region

#Region " Check EFW2LabRES Table "

    ''' <summary>
    ''' Routes a result-table edit by lower-cased column name. A rule runs when any column it reads
    ''' changes, so its flag is set or cleared from whichever side is edited. detect_flag feeds both
    ''' ERR22 and ERR23, which keep separate codes on the same cell.
    ''' </summary>
    Private Sub Check_EFW2LabRES(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "result_value", "cas_rn"
                ERR22(e)
            Case "detect_flag", "result_type_code"
                ERR22(e)
                ERR23(e)
            Case "reporting_detection_limit"
                ERR23(e)
                ERR30(e)
            Case "quantitation_limit"
                ERR23(e)
            Case "detection_limit_unit"
                ERR30(e)
            Case "lab_qualifiers"
                resultChecker.VerifyQualifiers(e)
            Case "test_batch_type"
                ERR31(e)
            Case "test_batch_id"
                ERR32(e)
        End Select
    End Sub

#End Region

#Region " Check FSAMPLE Table "

    ''' <summary>
    ''' Routes sample-table edits. sample_type_code drives three rules because the parent-code, date
    ''' and moisture requirements all depend on the sample type.
    ''' </summary>
    Private Overloads Sub Check_FSample(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sample_type_code"
                ERR21(e)
                ERR24(e)
                DQM01(e, Sample_Tst)
                ERR33(e)
            Case "sample_matrix_code"
                DQM01(e, Sample_Tst)
            Case "parent_sample_code"
                ERR21(e)
            Case "sample_date"
                ERR24(e)
            Case "start_depth"
                ERR25(e)
                ERR26(e)
            Case "end_depth"
                ERR26(e)
            Case "sys_loc_code", "sample_type_code"
                ERR33(e)
        End Select
    End Sub

#End Region

#Region " Check EFW2LabTST "

    ''' <summary>
    ''' Routes test-table edits. percent_moisture re-runs DQM01 against the parent sample, and
    ''' analysis_location and lab_sample_id both feed ERR28.
    ''' </summary>
    Private Overloads Sub Check_EFW2LabTST(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "percent_moisture"
                DQM01(e, Sample_Tst)

            Case "lab_name_code"
            Case "analysis_location"
                ERR28(e)
            Case "lab_sample_id"
                ERR28(e)

        End Select
    End Sub

#End Region

#Region " Check FieldResults "

    ''' <summary>
    ''' Routes field-result edits. Any depth column or the unit re-runs ERR34, and qualifier goes to
    ''' the shared qualifier checker.
    ''' </summary>
    Private Overloads Sub Check_FieldResults(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "depth_unit", "start_depth", "end_depth"
                ERR34(e)
            Case "qualifier"
                resultChecker.VerifyQualifiers(e)
        End Select
    End Sub

#End Region

#Region " Check Location Table "

    ''' <summary>
    ''' Any of the four elevation columns re-runs ERR35, so filling a missing unit clears its flag
    ''' without touching surf_elev.
    ''' </summary>
    Private Sub check_Location(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "surf_elev", "elev_unit", "elev_datum_code", "elev_collect_method_code"
                ERR35(e)
        End Select
    End Sub

    ''' <summary>
    ''' An empty site_code skips the check and leaves any earlier flag in place. Otherwise the row
    ''' gets _065 on site_code while no location row has that code.
    ''' </summary>
    Private Sub check_SiteLocation(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Row.Item("site_code").ToString() <> "" Then
            ' Quotes are doubled for the DataTable.Select literal, so A'1 becomes 'A''1' and the
            ' filter does not break.
            If Location.Select("site_code='" & e.Row.Item("site_code").ToString().Replace("'", "''") & "'").Length = 0 Then
                AddError(e.Row, e.Row.Table.Columns("site_code"), EddErrors._065)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("site_code"), EddErrors._065)
            End If
        End If
    End Sub

#End Region

#Region " Check StaticProps Table "

    ''' <summary>
    ''' Routes static-property edits. Each value column and its unit column re-run the same pairing
    ''' rule.
    ''' </summary>
    Private Overloads Sub Check_StaticProps(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "k", "k_unit"
                ERR38(e)
            Case "sat_unit_wt", "dry_unit_wt", "density_unit"
                ERR39(e)
            Case "organic_carbon", "organic_carbon_unit"
                ERR40(e)
        End Select
    End Sub

#End Region

#Region " Check WaterLevel Table "

    Private Overloads Sub Check_WaterLevel(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
        End Select
    End Sub

#End Region

#Region "Check WaterTable Table"

    ''' <summary>
    ''' Routes water-table edits. Pressure and temperature are each paired with their unit column.
    ''' </summary>
    Private Overloads Sub Check_WaterTable(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "capped_pressure", "capped_pressure_unit"
                ERR36(e)
            Case "temperature", "temperature_unit"
                ERR37(e)

        End Select
    End Sub

#End Region


#Region "ERR20"
    ''' <summary>
    ''' Decides on the result table's total row count alone. With 0 rows the row-level _004 flag is
    ''' added, and with any rows it is removed. Any exception is swallowed and leaves the flag as it
    ''' was.
    ''' </summary>
    Public Sub ERR20(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        Try
            If Me.EFW2LabRES.Rows.Count = 0 Then
                Me.AddError(e.Row, EddErrors._004)
            Else
                Me.RemoveError(e.Row, EddErrors._004)
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region " ERR21 "

    ''' <summary>
    ''' Flags parent_sample_code with _010 when it is DBNull and the upper-cased sample type is in
    ''' the lookup-built list. With FD in the list, type "fd" and no parent, the cell is flagged.
    ''' Both sample_type_code and parent_sample_code edits call this, so either side can clear the
    ''' flag.
    ''' </summary>
    Friend Sub ERR21(ByVal e As DataColumnChangeEventArgs)
        With e.Row

            ' And, not AndAlso, evaluates both sides, so sample_type_code is read even when a
            ' parent code is present.
            If (.Item("parent_sample_code") Is System.DBNull.Value And sampleTypeCode_for_ERR21.Contains([String].ToUpper(.Item("sample_type_code")))) Then
                AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors._010)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors._010)
            End If

        End With
    End Sub

#End Region

#Region " ERR22 "

    ''' <summary>
    ''' Puts _006 on detect_flag when detect_flag is Y, result_type_code is TRG or TIC, cas_rn is
    ''' not R4-6500 and result_value is DBNull. The Exit Sub keeps the flag from being removed again
    ''' below, and every other path clears it. Filling result_value re-runs this through the router
    ''' and clears the flag.
    ''' </summary>
    Friend Sub ERR22(ByVal e As DataColumnChangeEventArgs)
        Dim dr As DataRow
        dr = e.Row

        If (dr.Item("detect_flag") IsNot System.DBNull.Value) AndAlso ([String].ToUpper(dr.Item("detect_flag")) = "Y") Then
            If ([String].ToUpper(dr.Item("result_type_code")) = "TRG") OrElse ([String].ToUpper(dr.Item("result_type_code")) = "TIC") Then
                If ([String].ToUpper(dr.Item("cas_rn")) <> "R4-6500") AndAlso (dr.Item("result_value") Is System.DBNull.Value) Then
                    AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors._006)
                    Exit Sub
                End If
            End If

        End If
        RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors._006)

    End Sub
#End Region

#Region " ERR23 "

    ''' <summary>
    ''' Puts _005 on detect_flag when detect_flag is N, result_type_code is TRG, TIC or SC and
    ''' quantitation_limit is DBNull. It adds or removes only its own code, so an _006 flag on the
    ''' same cell is left alone.
    ''' </summary>
    Friend Sub ERR23(ByVal e As DataColumnChangeEventArgs)
        Dim dr As DataRow
        Dim result_type_code As String
        dr = e.Row
        result_type_code = [String].ToUpper(dr.Item("result_type_code"))
        If ([String].ToUpper(dr.Item("detect_flag")) = "N") AndAlso ((result_type_code = "TRG") OrElse (result_type_code = "TIC") OrElse (result_type_code = "SC")) Then
            If (dr.Item("quantitation_limit") Is System.DBNull.Value) Then
                AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors._005)
                Exit Sub
            End If
        End If

        RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors._005)

    End Sub
#End Region

#Region " ERR24 "

    ''' <summary>
    ''' Puts _011 on sample_date when the date is DBNull and the upper-cased sample type is in the
    ''' constructor's list. A type of "eb" with no date is flagged because "EB" is listed.
    ''' </summary>
    Friend Sub ERR24(ByVal e As DataColumnChangeEventArgs)
        With e.Row

            If (.Item("sample_date") Is System.DBNull.Value) AndAlso (sampleTypeCode_for_ERR39.Contains([String].ToUpper(.Item("sample_type_code")))) Then
                AddError(e.Row, .Table.Columns("sample_date"), EddErrors._011)
            Else
                RemoveError(e.Row, .Table.Columns("sample_date"), EddErrors._011)
            End If

        End With
    End Sub
#End Region

#Region " ERR25 "

    ''' <summary>
    ''' Puts _012 on start_depth when the upper-cased matrix is SO or SE and start_depth is DBNull.
    ''' Any other matrix clears the flag.
    ''' </summary>
    Friend Sub ERR25(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If (([String].ToUpper(.Item("sample_matrix_code")) = "SO") Or ([String].ToUpper(.Item("sample_matrix_code")) = "SE")) And (.Item("start_depth") Is System.DBNull.Value) Then
                AddError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors._012)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors._012)
            End If
        End With
    End Sub

#End Region

#Region " ERR26 "

    ''' <summary>
    ''' Both depths are parsed to Double, and text that TryParse cannot read counts as 0. The flag
    ''' goes on end_depth when start is present and end is missing, or when both are present and end
    ''' &lt; start. Start 5 with end 3 is flagged, start 5 with end 5 passes, and an empty start
    ''' always clears.
    ''' </summary>
    Friend Sub ERR26(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            Dim end_depth As Double
            Dim provider As System.IFormatProvider
            Dim start_depth As Double
            If .Item("end_depth") IsNot System.DBNull.Value Then
                Double.TryParse(.Item("end_depth"), System.Globalization.NumberStyles.Any, provider, end_depth)
            End If
            If .Item("start_depth") IsNot System.DBNull.Value Then
                Double.TryParse(.Item("start_depth"), System.Globalization.NumberStyles.Any, provider, start_depth)
            End If

            If ((.Item("end_depth") Is System.DBNull.Value) AndAlso (.Item("start_depth") IsNot System.DBNull.Value)) OrElse ((.Item("start_depth") IsNot System.DBNull.Value) AndAlso (.Item("end_depth") IsNot System.DBNull.Value) AndAlso (end_depth < start_depth)) Then
                AddError(e.Row, .Table.Columns("end_depth"), EddErrors._013)
            Else
                RemoveError(e.Row, .Table.Columns("end_depth"), EddErrors._013)
            End If

        End With
    End Sub

#End Region

#Region " ERR28 "

    ''' <summary>
    ''' Puts _015 on lab_sample_id when the upper-cased analysis_location is LB and lab_sample_id is
    ''' DBNull.
    ''' </summary>
    Friend Sub ERR28(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If ([String].ToUpper(.Item("analysis_location")) = "LB") AndAlso (.Item("lab_sample_id") Is System.DBNull.Value) Then
                AddError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors._015)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors._015)
            End If
        End With
    End Sub

#End Region

#Region " ERR30 "

    ''' <summary>
    ''' Puts _017 on detection_limit_unit when reporting_detection_limit holds a value but the unit
    ''' is DBNull. Clearing the limit or filling the unit removes it.
    ''' </summary>
    Friend Sub ERR30(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If (.Item("reporting_detection_limit") IsNot System.DBNull.Value) AndAlso (.Item("detection_limit_unit") Is System.DBNull.Value) Then
                AddError(e.Row, e.Row.Table.Columns("detection_limit_unit"), EddErrors._017)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("detection_limit_unit"), EddErrors._017)
            End If
        End With
    End Sub

#End Region

#Region " ERR31 "

    ''' <summary>
    ''' Paired with ERR32: a batch type without a batch id puts _066 on test_batch_id. Together the
    ''' two require both fields or neither, with the flag placed on the empty one.
    ''' </summary>
    Friend Sub ERR31(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If (.Item("test_batch_type") IsNot System.DBNull.Value) AndAlso (.Item("test_batch_id") Is System.DBNull.Value) Then
                AddError(e.Row, e.Row.Table.Columns("test_batch_id"), EddErrors._066)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("test_batch_id"), EddErrors._066)
            End If
        End With
    End Sub

#End Region

#Region " ERR32 "

    ''' <summary>
    ''' Mirror of ERR31: a batch id without a batch type puts _066 on test_batch_type.
    ''' </summary>
    Friend Sub ERR32(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If (.Item("test_batch_id") IsNot System.DBNull.Value) AndAlso (.Item("test_batch_type") Is System.DBNull.Value) Then
                AddError(e.Row, e.Row.Table.Columns("test_batch_type"), EddErrors._066)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("test_batch_type"), EddErrors._066)
            End If
        End With
    End Sub

#End Region

#Region " ERR33 "

    ''' <summary>
    ''' Puts _021 on sys_loc_code when sample_type_code is present, upper-cases to N, and
    ''' sys_loc_code is DBNull. The DBNull test comes first so ToUpper never sees a null type.
    ''' </summary>
    Friend Sub ERR33(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If (.Item("sample_type_code") IsNot System.DBNull.Value) AndAlso ([String].ToUpper(.Item("sample_type_code")) = "N") AndAlso (.Item("sys_loc_code") Is System.DBNull.Value) Then
                AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors._021)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors._021)
            End If
        End With
    End Sub

#End Region

#Region " ERR34 "

    ''' <summary>
    ''' Either depth being present requires depth_unit. With both depths empty the _066 flag on
    ''' depth_unit is removed whatever the unit holds.
    ''' </summary>
    Friend Sub ERR34(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If (.Item("start_depth") IsNot System.DBNull.Value) OrElse (.Item("end_depth") IsNot System.DBNull.Value) Then
                If (.Item("depth_unit") Is System.DBNull.Value) Then
                    AddError(e.Row, .Table.Columns("depth_unit"), EddErrors._066)
                Else
                    RemoveError(e.Row, .Table.Columns("depth_unit"), EddErrors._066)
                End If
            Else
                RemoveError(e.Row, .Table.Columns("depth_unit"), EddErrors._066)
            End If
        End With
    End Sub

#End Region

#Region "ERR35"
    ''' <summary>
    ''' A present surf_elev checks the three companion columns separately, so each empty one is
    ''' flagged on its own cell. An empty surf_elev removes all three flags.
    ''' </summary>
    Friend Sub ERR35(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If (.Item("surf_elev") IsNot System.DBNull.Value) Then
                If (.Item("elev_unit") Is System.DBNull.Value) Then
                    AddError(e.Row, .Table.Columns("elev_unit"), EddErrors._022)
                Else
                    RemoveError(e.Row, .Table.Columns("elev_unit"), EddErrors._022)
                End If
                If (.Item("elev_datum_code") Is System.DBNull.Value) Then
                    AddError(e.Row, .Table.Columns("elev_datum_code"), EddErrors._022)
                Else
                    RemoveError(e.Row, .Table.Columns("elev_datum_code"), EddErrors._022)
                End If
                If (.Item("elev_collect_method_code") Is System.DBNull.Value) Then
                    AddError(e.Row, .Table.Columns("elev_collect_method_code"), EddErrors._022)
                Else
                    RemoveError(e.Row, .Table.Columns("elev_collect_method_code"), EddErrors._022)
                End If

            Else
                RemoveError(e.Row, .Table.Columns("elev_unit"), EddErrors._022)
                RemoveError(e.Row, .Table.Columns("elev_datum_code"), EddErrors._022)
                RemoveError(e.Row, .Table.Columns("elev_collect_method_code"), EddErrors._022)

            End If
        End With

    End Sub
#End Region

#Region "ERR36"
    ''' <summary>
    ''' Puts _066 on capped_pressure_unit when a pressure is given without a unit.
    ''' </summary>
    Friend Sub ERR36(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If (.Item("capped_pressure") IsNot System.DBNull.Value) AndAlso (.Item("capped_pressure_unit") Is System.DBNull.Value) Then
                AddError(e.Row, .Table.Columns("capped_pressure_unit"), EddErrors._066)
            Else
                RemoveError(e.Row, .Table.Columns("capped_pressure_unit"), EddErrors._066)
            End If
        End With

    End Sub
#End Region

#Region "ERR37"
    ''' <summary>
    ''' Puts _066 on temperature_unit when a temperature is given without a unit.
    ''' </summary>
    Friend Sub ERR37(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If (.Item("temperature") IsNot System.DBNull.Value) AndAlso (.Item("temperature_unit") Is System.DBNull.Value) Then
                AddError(e.Row, .Table.Columns("temperature_unit"), EddErrors._066)
            Else
                RemoveError(e.Row, .Table.Columns("temperature_unit"), EddErrors._066)
            End If
        End With

    End Sub
#End Region

#Region " ERR38 "

    ''' <summary>
    ''' The router matches lower-cased names, but this reads "K" and "K_unit". DataColumnCollection
    ''' name lookup falls back to a case-insensitive match, so this works as long as no two columns
    ''' differ only by case.
    ''' </summary>
    Friend Sub ERR38(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If (.Item("K") IsNot System.DBNull.Value) AndAlso (.Item("K_unit") Is System.DBNull.Value) Then
                AddError(e.Row, .Table.Columns("K_unit"), EddErrors._066)
            Else
                RemoveError(e.Row, .Table.Columns("K_unit"), EddErrors._066)
            End If
        End With

    End Sub
#End Region

#Region " ERR39 "

    ''' <summary>
    ''' Either unit weight requires density_unit, and with both weights empty the flag is removed.
    ''' </summary>
    Friend Sub ERR39(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If (.Item("sat_unit_wt") IsNot System.DBNull.Value) OrElse (.Item("dry_unit_wt") IsNot System.DBNull.Value) Then
                If (.Item("density_unit") Is System.DBNull.Value) Then
                    AddError(e.Row, .Table.Columns("density_unit"), EddErrors._066)
                Else
                    RemoveError(e.Row, .Table.Columns("density_unit"), EddErrors._066)
                End If
            Else
                RemoveError(e.Row, .Table.Columns("density_unit"), EddErrors._066)
            End If
        End With

    End Sub
#End Region

#Region " ERR40 "

    ''' <summary>
    ''' Puts _066 on organic_carbon_unit when organic_carbon is given without a unit.
    ''' </summary>
    Friend Sub ERR40(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If (.Item("organic_carbon") IsNot System.DBNull.Value) AndAlso (.Item("organic_carbon_unit") Is System.DBNull.Value) Then
                AddError(e.Row, .Table.Columns("organic_carbon_unit"), EddErrors._066)
            Else
                RemoveError(e.Row, .Table.Columns("organic_carbon_unit"), EddErrors._066)
            End If
        End With
    End Sub

#End Region

#Region " DQM01 "

    ''' <summary>
    ''' Rule 1 on the test row; a sample row runs it on each of its test rows. The parent sample is
    ''' taken from the cached sampleRow while it is still in its table and its sys_sample_code
    ''' matches, otherwise from the relation. With no parent the method exits and leaves flags
    ''' untouched. A parent with matrix "so" and type FD plus an empty percent_moisture gets flagged.
    ''' </summary>
    Private Sub DQM01(ByVal e As DataColumnChangeEventArgs, ByVal relation As EddRelation)
        If FSample.Rows.Count <= 0 Then Exit Sub
        If e.Row.Table Is FSample Then
            For Each tst As DataRow In relation.GetChildRows(e.Row)
                DQM01(New DataColumnChangeEventArgs(tst, tst.Table.Columns("percent_moisture"), tst("percent_moisture")), relation)
            Next
            Exit Sub
        End If
        With e.Row
            Try
                ' String.Equals(Object) is true only when the edited row's value is a String with
                ' the same text, so a DBNull code forces a fresh parent lookup.
                If (sampleRow Is Nothing OrElse sampleRow.RowState = DataRowState.Deleted OrElse sampleRow.RowState = DataRowState.Detached OrElse Not sampleRow.Item("sys_sample_code").ToString.Equals(.Item("sys_sample_code"))) Then
                    sampleRow = relation.GetParentRow(e.Row)
                    If (sampleRow Is Nothing) Then Exit Sub
                End If
                If (.Item("percent_moisture") Is System.DBNull.Value) AndAlso (([String].ToUpper(sampleRow.Item("sample_matrix_code")) = "SO") OrElse ([String].ToUpper(sampleRow.Item("sample_matrix_code")) = "SE")) AndAlso sampleTypeCode_for_DQM21.Contains([String].ToUpper(sampleRow.Item("sample_type_code"))) Then
                    AddError(e.Row, e.Row.Table.Columns("percent_moisture"), EddErrors._001)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("percent_moisture"), EddErrors._001)
                End If
            Catch ex As Exception
                sampleRow = Nothing
            End Try
        End With

    End Sub


#End Region

#Region " BeforeCellListDropDown "

    Public Overloads Overrides Sub Grid_BeforeCellListDropDown(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
    End Sub

#End Region

#Region " AfterCellListCloseUp "

    ''' <summary>
    ''' When the cas_rn dropdown closes on a chosen row, chemical_name from that list row is copied
    ''' into the grid row so the name matches the selected number. Members are late-bound through
    ''' Object.
    ''' </summary>
    Public Overloads Overrides Sub Grid_AfterCellListCloseUp(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        If (e.Cell.Column.Key = "cas_rn") AndAlso (Not e.Cell.Column.ValueList.SelectedRow Is Nothing) Then
            e.Cell.Row.Cells.Item("chemical_name").Value = e.Cell.Column.ValueList.SelectedRow.Cells.Item("chemical_name").Value
        End If
    End Sub

#End Region

#Region "Grid_AfterCellUpdate"

    ''' <summary>
    ''' After a cell edit, the host is asked to re-run its update for dependent cells so their flags
    ''' refresh. For example, editing result_value refreshes detect_flag, which carries ERR22's
    ''' flag. Any exception ends the remaining refreshes for that edit without surfacing.
    ''' </summary>
    Public Overloads Overrides Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Try
            Select Case e.Cell.Column.Key.ToLower
                Case "qc_original_conc"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_spike_measured"))

                Case "qc_dup_original_conc"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_dup_spike_measured"))

                Case "sample_type_code"
                    ' These three cells carry the ERR24, ERR21 and ERR33 flags, all of which
                    ' depend on sample_type_code.
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_date"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))

                    If e.Cell.Row.Band.Key.ToUpper = "VELBEVIK_FSAMPLE_V1" Then
                        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))

                    End If
                    If e.Cell.Row.Band.Key.ToUpper = "VELBEVIK_TST_V1" Then
                        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("subsample_amount"))
                    End If

                Case "sample_date"
                Case "result_value"
                    ' detect_flag holds ERR22's flag, which depends on result_value.
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_unit"))


                Case "cas_rn"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))

                Case "reporting_detection_limit"
                    ' detect_flag holds ERR23's flag, and detection_limit_unit holds ERR30's flag,
                    ' both keyed on this limit.
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))


                Case "start_depth"
                    ' end_depth holds ERR26's flag and depth_unit holds ERR34's flag, and both
                    ' compare against start_depth.
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_depth"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))

                Case "end_depth"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))

                Case "analysis_location"
                    ' lab_sample_id holds ERR28's flag, which is keyed on analysis_location.
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_name_code"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_sample_id"))

                Case "sample_matrix_code"
                    If e.Cell.Row.Band.Key.ToUpper = "VELBEVIK_FSAMPLE_V1" Then
                        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("start_depth"))
                    End If

                    If e.Cell.Row.Band.Key.ToUpper = "VELBEVIK_TST_V1" Then
                        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("percent_moisture"))
                    End If
                Case "subsample_amount"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("subsample_amount_unit"))
                Case "sys_loc_code"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_type_code"))
                Case "surf_elev"
                    ' The three companion cells carry ERR35's flags, so they must be refreshed
                    ' when surf_elev appears or is cleared.
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("elev_unit"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("elev_datum_code"))
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("elev_collect_method_code"))
                Case "k"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("K_unit"))
                Case "sat_unit_wt", "dry_unit_wt"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("density_unit"))
                Case "organic_carbon"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("organic_carbon_unit"))
                Case "temperature"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("temperature_unit"))
                Case "capped_pressure"
                    edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("capped_pressure_unit"))

            End Select
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region " Create Field Samples "

    ''' <summary>
    ''' Looks up the row's sample_type_code in rt_sample_type. It returns True when the first match
    ''' has sample_type_class FQ or NF, and False for an unknown code or any other class.
    ''' </summary>
    Public Function CreateFieldSample(ByVal eddRow As System.Data.DataRow) As Boolean
        'Get the parent datarow from rt_sample_type based on sample_type_code from the current eddRow
        Dim foundRows() As DataRow
        ' Quotes are doubled so a code containing an apostrophe stays a single filter literal.
        foundRows = pkg.Tables("rt_sample_type").Select("sample_type_code = '" & eddRow.Item("sample_type_code").ToString().Replace("'", "''") & "'")

        'If Lookup table has no corresponding sample_type_code, then return False
        If foundRows.Length = 0 Then
            Return False
        End If

        'When the value for sample_type_class is FQ or NF, then return True
        If foundRows(0).Item("sample_type_class") = "FQ" Or foundRows(0).Item("sample_type_class") = "NF" Then
            Return True
        End If

        Return False
    End Function


    ''' <summary>
    ''' Joins task_code, sample_name and result_date as 14 digits: month, day, four-digit year,
    ''' 24-hour hour, minute, second. T1 and MW01 give "T1MW01" followed by those digits.
    ''' FindSampleId uses the result as sys_sample_code.
    ''' </summary>
    Public Function CreateFieldSampleCode(ByVal eddRow As System.Data.DataRow, ByVal targetRow As System.Data.DataRow) As Object

        Try
            'Use the patter for field qc sample as follows.
            Return String.Format("{0}{1}{2:MMddyyyyHHmmss}", eddRow.Item("task_code"), eddRow.Item("sample_name"), CType(eddRow.Item("result_date"), Date))
        Catch ex As Exception
            ' On failure, such as a blank result_date, there is no sample code.
            Return DBNull.Value
        End Try
    End Function

    'When the value for sample_type_code is LQ, then return True
    Public Function CreateLabSample(ByVal eddRow As System.Data.DataRow) As Boolean
        ' Compared as stored, without the upper-casing the validation rules use.
        If eddRow.Item("sample_type_code") = "LQ" Then
            Return True
        End If
        Return False
    End Function

#End Region

#Region " Create Test record Surrogate Key "
    ''' <summary>
    ''' Creates the test surrogate_key based on the Summary schema for the dt_test table which defines the key as an int32.
    ''' </summary>
    ''' <param name="eddRow">Indicates the current row with a parent row.</param>
    ''' <param name="targetRow">Indicates the specific row from the database table for which an insert is about to be done.</param>
    ''' <returns>The test surrogate key, or -1 on error.</returns>
    ''' <remarks>Access nextId property from the Columns property of the dt_test table within the DataSet property.</remarks>
    Public Function CreateTestSurrogateKey(ByVal eddRow As System.Data.DataRow, ByVal targetRow As System.Data.DataRow) As Integer
        ' Hands out test keys from a counter kept in the "next" extended property of
        ' dt_test.test_surrogate_key, shared by every call on that DataSet.
        Try
            'Get the next test_surrogate_key from extended properties
            Dim ep As PropertyCollection = targetRow.Table.DataSet.Tables("dt_test").Columns("test_surrogate_key").ExtendedProperties
            Dim nextId As Integer = CType(ep("next"), Integer)

            'Adjust the table's nextId property based on the current table name (other tables are parent tables of dt_test).
            'We need to increment nextId only after we process the last test record.
            Select Case targetRow.Table.TableName.ToLower
                Case "dt_test"
                    ep("next") = nextId + 1
                Case "dt_test_batch_assign", "dt_result"
                    nextId = nextId - 1
            End Select

            ep = Nothing
            Return nextId
        Catch ex As Exception
            ' Any failure, such as a missing table or property, yields -1 instead of a key.
            Return -1
        End Try
    End Function

#End Region

#Region " Find Sample Id "
    ''' <summary>
    ''' Static locals keep the last sample code and id between calls on this instance. Rows in a run
    ''' that share a code pay one lookup. An unmatched code caches -1 until the code changes.
    ''' </summary>
    Public Function FindSampleId(ByVal eddrow As System.Data.DataRow, ByVal targetRow As System.Data.DataRow) As Integer
        Static _currentSampleId As Integer
        Static _currentSampleCode As String = String.Empty

        If Not TypeOf _currentSampleCode Is String Then
            Return -1
        End If

        'Re-acquire parent if different to what we already have.
        Dim sampleCode As String = CreateFieldSampleCode(eddrow, targetRow).ToString
        If Not _currentSampleCode.Equals(sampleCode) Then
            _currentSampleCode = sampleCode
            ' The filter is set on dt_sample's DefaultView, the view other code on that table also
            ' sees. The first matching row supplies sample_id.
            Dim parents As DataView = targetRow.Table.DataSet.Tables("dt_sample").DefaultView
            parents.RowFilter = "sys_sample_code = '" & _currentSampleCode.Replace("'", "''") & "'"
            If parents.Count > 0 Then
                _currentSampleId = parents(0).Item("sample_id")
            Else
                _currentSampleId = -1
            End If
        End If
        Return _currentSampleId
    End Function

#End Region

#Region " Find Test Id "
    ''' <summary>
    ''' Builds a test key from the sample id, result_date and fixed field-measure values. It filters
    ''' dt_test only when the key differs from the previous call's, otherwise it returns the cached
    ''' test_id. Unmatched keys give -1.
    ''' </summary>
    Public Function FindTestId(ByVal eddRow As System.Data.DataRow, ByVal targetRow As System.Data.DataRow) As Integer
        Static _ParentTestKey As TestAlternateKey
        Static _CurrentTestID As Integer

        Dim key As New TestAlternateKey
        key.sample_id = FindSampleId(eddRow, targetRow)
        key.analytic_method = "FIELD MEASURE"
        ' CDate parses the text form of result_date under the current culture. An empty value
        ' cannot convert, and the exception is not caught here.
        key.analysis_date = CDate(eddRow.Item("result_date").ToString)
        key.fraction = "N"
        key.test_type = "NA"
        key.column_number = "NA"

        'Only find the parent if the key is different
        If Not _ParentTestKey.Equals(key) Then
            _ParentTestKey = key

            Dim filterString As New Text.StringBuilder(255)
            ' sample_id is compared as a quoted literal inside the RowFilter expression.
            filterString.Append("sample_id = '" & key.sample_id & "' AND analytic_method = '" & key.analytic_method.Replace("'", "''") & "' ")

            'Analysis Date (It is important to add time to the date.)
            If Not key.analysis_date.Equals(Date.MinValue) Then
                ' The date is written as a # literal that includes hours, minutes and seconds, so
                ' only a test at the same instant matches, not just the same day.
                filterString.Append(" AND analysis_date = #" & key.analysis_date.ToString("yyyy-MM-dd HH:mm:ss") & "# ")
            End If

            'Fraction
            If key.fraction.Length > 0 Then
                filterString.Append(" AND fraction = '" & key.fraction.Replace("'", "''") & "' ")
            End If

            'Column Number
            If key.column_number.Length > 0 Then
                filterString.Append(" AND column_number = '" & key.column_number.Replace("'", "''") & "' ")
            End If

            'Test Type
            If key.test_type.Length > 0 Then
                filterString.Append(" AND test_type = '" & key.test_type.Replace("'", "''") & "' ")
            End If

            Dim parents As DataView = targetRow.Table.DataSet.Tables("dt_test").DefaultView
            parents.RowFilter = filterString.ToString
            If parents.Count > 0 Then
                _CurrentTestID = parents(0).Item("test_id")
            Else
                _CurrentTestID = -1
            End If
        End If
        Return _CurrentTestID
    End Function

#End Region

#Region " Populate_dt_coordinate "

    ''' <summary>
    ''' True when coord_type_code holds a value, so a row without a coordinate type yields False.
    ''' </summary>
    Public Function Populate_dt_coordinate(ByVal eddrow As System.Data.DataRow) As Boolean
        Return (Not eddrow.IsNull("coord_type_code"))
    End Function

#End Region

#Region "Populate_dt_data_provider"
    ''' <summary>
    ''' Like the other presence checks below, it returns False only when the named column is DBNull,
    ''' so an empty string still counts as populated.
    ''' </summary>
    Public Function IsData_ProviderPopulated(ByVal eddRow As System.Data.DataRow) As Boolean
        If eddRow.IsNull("data_provider") Then Return False
        Return True
    End Function
#End Region

#Region "Populate_dt_drilling_subcontractor"
    ''' <summary>
    ''' Presence check on drilling_subcontractor.
    ''' </summary>
    Public Function IsDrilling_SubcontractorPopulated(ByVal eddRow As System.Data.DataRow) As Boolean
        If eddRow.IsNull("drilling_subcontractor") Then Return False
        Return True
    End Function
#End Region

#Region "Populate_dt_engineer_subcontractor"
    ''' <summary>
    ''' Presence check on engineer_subcontractor.
    ''' </summary>
    Public Function IsEngineer_SubcontractorPopulated(ByVal eddRow As System.Data.DataRow) As Boolean
        If eddRow.IsNull("engineer_subcontractor") Then Return False
        Return True
    End Function
#End Region

#Region "Populate_dt_inspect_contractor"
    ''' <summary>
    ''' Presence check on inspect_contractor.
    ''' </summary>
    Public Function IsInspect_ContractorPopulated(ByVal eddRow As System.Data.DataRow) As Boolean
        If eddRow.IsNull("inspect_contractor") Then Return False
        Return True
    End Function
#End Region

#Region "Populate_dt_estab_company_code"
    ''' <summary>
    ''' Presence check on estab_company_code.
    ''' </summary>
    Public Function IsEstab_Company_CodePopulated(ByVal eddRow As System.Data.DataRow) As Boolean
        If eddRow.IsNull("estab_company_code") Then Return False
        Return True
    End Function
#End Region

#Region "Populate_dt_excav_company_code"
    ''' <summary>
    ''' Presence check on excav_company_code.
    ''' </summary>
    Public Function IsExcav_Company_CodePopulated(ByVal eddRow As System.Data.DataRow) As Boolean
        If eddRow.IsNull("excav_company_code") Then Return False
        Return True
    End Function
#End Region

#Region "Populate_dt_construct_contractor"
    ''' <summary>
    ''' Presence check on construct_contractor.
    ''' </summary>
    Public Function IsConstruct_ContractorPopulated(ByVal eddRow As System.Data.DataRow) As Boolean
        If eddRow.IsNull("construct_contractor") Then Return False
        Return True
    End Function
#End Region

#Region "Populate_dt_SUBCONTRACTOR_NM_CODE"
    ''' <summary>
    ''' Presence check on subcontractor_name_code.
    ''' </summary>
    Public Function IsSubcontractor_Name_CodePopulated(ByVal eddRow As System.Data.DataRow) As Boolean
        If eddRow.IsNull("subcontractor_name_code") Then Return False
        Return True
    End Function
#End Region

#Region "Populate dt_analyte_detail's analyte_cas_rn based on lnapl_cas_rn"
    ''' <summary>
    ''' Adds a row to rt_analyte_detail with the LNAPL CAS number first, three nulls and "R" last.
    ''' The values map by position, so the table's column order must match. A number already in the
    ''' table adds no row.
    ''' </summary>
    Public Function Populate_lnapl_analyte_detail(ByVal eddRow As System.Data.DataRow, ByVal targetRow As System.Data.DataRow) As String
        Dim rowCollection As DataRowCollection = targetRow.Table.DataSet.Tables("rt_analyte_detail").Rows
        If targetRow.Table.DataSet.Tables("rt_analyte_detail").Select("analyte_cas_rn = '" & eddRow.Item("lnapl_cas_rn").ToString.Replace("'", "''") & "'").Length = 0 Then
            rowCollection.Add(New Object() {eddRow.Item("lnapl_cas_rn"), DBNull.Value, DBNull.Value, DBNull.Value, "R"})
        End If

        'Return lnapl_cas_rn value which will be assigned to lnapl_analyte_cas_rn of the table results.
        Return eddRow.Item("lnapl_cas_rn")
    End Function

#End Region

#Region "Populate dt_analyte_detail's analyte_cas_rn based on dnapl_cas_rn"
    ''' <summary>
    ''' Same as the LNAPL version, using dnapl_cas_rn.
    ''' </summary>
    Public Function Populate_dnapl_analyte_detail(ByVal eddRow As System.Data.DataRow, ByVal targetRow As System.Data.DataRow) As String
        Dim rowCollection As DataRowCollection = targetRow.Table.DataSet.Tables("rt_analyte_detail").Rows
        If targetRow.Table.DataSet.Tables("rt_analyte_detail").Select("analyte_cas_rn = '" & eddRow.Item("dnapl_cas_rn").ToString.Replace("'", "''") & "'").Length = 0 Then
            rowCollection.Add(New Object() {eddRow.Item("dnapl_cas_rn"), DBNull.Value, DBNull.Value, DBNull.Value, "R"})
        End If
        'Return dnapl_cas_rn value which will be assagined to dnapl_analyte_cas_rn of the table results.
        Return eddRow.Item("dnapl_cas_rn")
    End Function

#End Region

#Region "HaveSiteTaskCode for dt_result"
    ''' <summary>
    ''' False only when site_task_code is DBNull.
    ''' </summary>
    Public Function HasSiteTaskCode(ByVal eddRow As System.Data.DataRow) As Boolean

        If eddRow.IsNull("site_task_code") Then Return False
        Return True
    End Function

#End Region

#Region " Setup File Open Dialog "

    ''' <summary>
    ''' Sets the title and single-file mode through late binding: FormatName "X" gives "Select X
    ''' Data File". The dialog is then kept in _OpenDialog.
    ''' </summary>
    Public Overrides Sub SetupOpenFileDialog(ByVal dialog As Object, ByVal FormatName As String)
        With dialog
            .title = String.Format("Select {0} Data File", FormatName)
            .multiselect = False
        End With
        'Keep the 'SetupOpenFileDialog object for later use.
        _OpenDialog = dialog

    End Sub
#End Region

End Class

#End Region

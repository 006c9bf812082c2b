Option Explicit On

Imports System.IO
Imports System.Globalization

Imports EarthSoft.EDP
Imports EarthSoft.Common
Imports EarthSoft.Common.Forms

''' <summary>
''' Validates groundwater EDF deliverables and maps them into the target sample, test, result and QC
''' tables. AddDataHandlers wires column and row change events to the EDF and ERR checks, which add
''' or clear error markers on individual cells. Grid_AfterCellUpdate then re-runs updates on
''' dependent cells so that errors placed on other columns refresh in the grid. Open loads EDFCL
''' before every other table, because EDF01 and the lab sample codes search EDFCL rows. During
''' mapping, cached lookups resolve sample and test IDs in dt_sample and dt_test, and _TestIds
''' carries the test IDs issued for EDFTEST rows over to the EDFRES rows mapped later.
''' </summary>
Public Class GeotrackerEDFHandler
    Inherits EddCustomHandler
    '
    ' assembly used to read zipped files
    '
    Private _Assembly As System.Reflection.Assembly

    'test ids of result records, by result key
    Private _TestIds As New System.Collections.Hashtable
    ''' <summary>
    ''' Assigned in AddDataHandlers and not read by any method in this class.
    ''' </summary>
    Private _Efd As EddFormatDefinition

    ''' <summary>
    ''' Cached in AddDataHandlers and searched by EDF01, CreateLabSysSampleCode and
    ''' GetResultAndLimits. Those lookups fail until AddDataHandlers has run.
    ''' </summary>
    Private _EDFCL As DataTable
    ''' <summary>
    ''' Searched by LABQCID in GetTestSysSampleCode and GetEXPECTED for QC reference IDs and
    ''' expected values.
    ''' </summary>
    Private _EDFQC As DataTable
    ''' <summary>
    ''' Used in place of _EDFCL when lab sample codes are built for EDFFlat rows.
    ''' </summary>
    Private _CLFlat As DataTable

    ''' <summary>
    ''' Loads SharpZipLib by name at construction. If the load fails, _Assembly stays Nothing and
    ''' LoadZipFile later returns False without opening anything.
    ''' </summary>
    Public Sub New()
        Try
            'lazy load of assembly reference
            _Assembly = System.Reflection.Assembly.Load("ICSharpCode.SharpZipLib")
        Catch ex As Exception
            ' The message box appears only when the exception text matches this exact not-found
            ' wording. Any other load failure passes silently and only turns off zip loading.
            If ex.Message = "Could not load file or assembly 'ICSharpCode.SharpZipLib' or one of its dependencies. The system cannot find the file specified." Then
                'if missing show error
                CustomMsgBox.Show("The file ICSharpCode.SharpZipLib.dll could not be found. Zipped EDDs cannot be loaded.", "Geotracker", CustomMsgBoxButtons.OK, CustomMsgBoxIcons.Error)
            End If
        End Try
    End Sub

    '
    ' Add data handlers to appropriate tables after EDF is loaded
    '
    Public Overrides Sub AddDataHandlers(ByRef Efd As EarthSoft.EDP.EddFormatDefinition)
        ' Keeps references to the lookup tables for the mapping methods, then attaches validators.
        ' EDFTEST also gets a RowChanged handler, because EDF01 judges the whole row rather than a
        ' single column.
        _Efd = Efd
        _EDFCL = Efd.Tables("EDFCL")
        _EDFQC = Efd.Tables("EDFQC")
        _CLFlat = Efd.Tables("CLFlat")
        AddHandler Efd.Tables("EDFSAMP").ColumnChanged, AddressOf CheckEDFSAMP
        AddHandler Efd.Tables("EDFTEST").ColumnChanged, AddressOf CheckEDFTEST
        AddHandler Efd.Tables("EDFTEST").RowChanged, AddressOf EDF01
        AddHandler Efd.Tables("EDFRES").ColumnChanged, AddressOf CheckEDFRES
        AddHandler _EDFCL.ColumnChanged, AddressOf CheckEDFCL
        AddHandler Efd.Tables("EDFFlat").ColumnChanged, AddressOf CheckEDFFlat
        AddHandler _CLFlat.ColumnChanged, AddressOf CheckCLFlat
    End Sub

    ''' <summary>
    ''' Supplies the text for the plug-in's own error codes and defers every other code to the base
    ''' handler.
    ''' </summary>
    Public Overrides Function ErrorMessage(ByVal Err As EarthSoft.EDP.EddErrors) As String
        Select Case Err
            Case EddErrors.EDF01
                Return "If SAMPID is null, a matching record based on MATRIX, LABCODE, and ANMCODE must exist in EDFCL."
            Case EddErrors.ERR04
                Return "If QCCODE='CS' then LOGCODE, LOGDATE, LOGTIME and SAMPID are required."
            Case EddErrors.ERR05
                Return "LOGDATE must be earlier than or equal to ANADATE."
            Case EddErrors.ERR06
                Return "LOGDATE must be earlier than or equal to EXTDATE."
            Case EddErrors.ERR07
                Return "LOGDATE must be earlier than or equal to RECDATE."
            Case EddErrors.ERR08
                Return "LOGDATE must be earlier than or equal to REP_DATE."
            Case Else
                Return MyBase.ErrorMessage(Err)
        End Select
    End Function
#Region "CheckField Validations"
    ''' <summary>
    ''' EDFSAMP rows are checked only for the LOGDATE format.
    ''' </summary>
    Private Sub CheckEDFSAMP(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToUpper
            Case "LOGDATE"
                EDF02(e)
        End Select
    End Sub
    ''' <summary>
    ''' Date columns get a format check, and the four later dates are also compared with LOGDATE.
    ''' LOGDATE takes part in all three rules, because it is both a dated field and one of the
    ''' fields that QCCODE 'CS' requires.
    ''' </summary>
    Private Sub CheckEDFTEST(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToUpper
            Case "ANADATE", "EXTDATE", "RECDATE", "REP_DATE"
                EDF02(e)
                ERR05(e)
            Case "CLREVDATE"
                EDF02(e)
            Case "LOGCODE", "LOGTIME", "QCCODE"
                ERR04(e)
            Case "LOGDATE"
                EDF02(e)
                ERR04(e)
                ERR05(e)
            Case "SAMPID"
                ERR04(e)
        End Select
    End Sub
    ''' <summary>
    ''' EDFRES only checks the format of its date columns; order and required-field rules are not
    ''' applied to it.
    ''' </summary>
    Private Sub CheckEDFRES(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToUpper
            Case "LOGDATE", "ANADATE", "EXTDATE", "RECDATE", "REP_DATE", "CLREVDATE"
                EDF02(e)
        End Select
    End Sub
    ''' <summary>
    ''' EDFCL only checks the format of its date columns.
    ''' </summary>
    Private Sub CheckEDFCL(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToUpper
            Case "LOGDATE", "ANADATE", "EXTDATE", "RECDATE", "REP_DATE", "CLREVDATE"
                EDF02(e)
        End Select
    End Sub
    ''' <summary>
    ''' Same dispatch as CheckEDFTEST, so flat-file rows obey the same date, order and CS rules as
    ''' EDFTEST rows.
    ''' </summary>
    Private Sub CheckEDFFlat(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToUpper
            Case "ANADATE", "EXTDATE", "RECDATE", "REP_DATE"
                EDF02(e)
                ERR05(e)
            Case "CLREVDATE"
                EDF02(e)
            Case "LOGDATE"
                EDF02(e)
                ERR04(e)
                ERR05(e)
            Case "LOGTIME", "LOGCODE", "SAMPID", "QCCODE"
                ERR04(e)
        End Select
    End Sub
    ''' <summary>
    ''' CLFlat only checks the CLREVDATE format.
    ''' </summary>
    Private Sub CheckCLFlat(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToUpper
            Case "CLREVDATE"
                EDF02(e)
        End Select
    End Sub
#Region "EDF Specification Validations"
    ''' <summary>
    ''' Runs on every row change in EDFTEST. A row with no SAMPID (null or zero-length) is a
    ''' lab-only record and needs a control-limit row in EDFCL with the same MATRIX, lab and
    ''' ANMCODE. That is why EDFCL has to be loaded before EDFTEST.
    ''' </summary>
    Private Sub EDF01(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)

        ' A row that has a SAMPID always has its EDF01 error cleared, whatever EDFCL holds.
        If (e.Row.IsNull("SAMPID") OrElse e.Row.Item("SAMPID").ToString.Length = 0) Then
            Dim filter As String = Get_EDFCL_Criteria(e.Row)
            Dim rows = _EDFCL.Select(filter)
            If rows.Length = 0 Then
                AddError(e.Row, EddErrors.EDF01)
            Else
                RemoveError(e.Row, EddErrors.EDF01)
            End If

        Else
            RemoveError(e.Row, EddErrors.EDF01)
        End If

    End Sub
    'Description: Check Date Format 
    Private Sub EDF02(ByVal e As System.Data.DataColumnChangeEventArgs)

        ' Null and empty values are left to required-field rules. The early return leaves any
        ' existing EDF02 marker as it is.
        If Not (e.ProposedValue Is DBNull.Value) Then

            If e.ProposedValue.ToString.Equals(String.Empty) Then Return

            Dim sDateVal As String = e.ProposedValue

            Dim target As DateTime
            Dim styles As DateTimeStyles = DateTimeStyles.None

            ' Exact yyyyMMdd parsing: the value needs eight digits forming a real calendar date. A
            ' month of 13, as in 20241301, fails, and so do separators and two-digit years.
            If DateTime.TryParseExact(sDateVal, "yyyyMMdd", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat, styles, target) Then


                RemoveError(e.Row, e.Column, EddErrors.EDF02)


            Else

                AddError(e.Row, e.Column, EddErrors.EDF02)

            End If

        End If


    End Sub

    'Description: Check PRESCODE Format - Single Values
    Private Sub EDF03(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' Applies only when PRESCODE holds a comma-separated list. Each item is then validated on
        ' its own against the changed column's rules.
        If e.Row("PRESCODE").ToString.IndexOf(",") < 0 Then Return

        Try
            Dim iCol As EddColumn = DirectCast(e.Column, EddColumn)
            Dim sSplit() As String = e.Row("PRESCODE").ToString.Split(","c)
            For Each s As String In sSplit
                iCol.Validate(s, _Err)
            Next

        Catch ex As Exception

        End Try

    End Sub
    'Description: Check that LOGCODE, LOGDATE, LOGTIME and SAMPID required if QCCODE = 'CS'
    Private Sub ERR04(ByVal e As System.Data.DataColumnChangeEventArgs)

        ' Re-evaluated whenever QCCODE or any of the four required fields changes. Only DBNull
        ' counts as missing; an empty string passes.
        With e.Row
            ' The match ignores case, so 'cs' also triggers the requirement.
            If .Item("QCCODE").ToString.ToUpper = "CS" Then
                If .IsNull("LOGCODE") Then AddError(e.Row, e.Row.Table.Columns("LOGCODE"), EddErrors.ERR04) _
                    Else RemoveError(e.Row, e.Row.Table.Columns("LOGCODE"), EddErrors.ERR04)
                If .IsNull("LOGDATE") Then AddError(e.Row, e.Row.Table.Columns("LOGDATE"), EddErrors.ERR04) _
                    Else RemoveError(e.Row, e.Row.Table.Columns("LOGDATE"), EddErrors.ERR04)
                If .IsNull("LOGTIME") Then AddError(e.Row, e.Row.Table.Columns("LOGTIME"), EddErrors.ERR04) _
                    Else RemoveError(e.Row, e.Row.Table.Columns("LOGTIME"), EddErrors.ERR04)
                If .IsNull("SAMPID") Then AddError(e.Row, e.Row.Table.Columns("SAMPID"), EddErrors.ERR04) _
                    Else RemoveError(e.Row, e.Row.Table.Columns("SAMPID"), EddErrors.ERR04)
            Else
                ' For any other QCCODE, all four markers are cleared, so changing a row away from
                ' CS removes errors set earlier.
                RemoveError(e.Row, e.Row.Table.Columns("LOGCODE"), EddErrors.ERR04)
                RemoveError(e.Row, e.Row.Table.Columns("LOGDATE"), EddErrors.ERR04)
                RemoveError(e.Row, e.Row.Table.Columns("LOGTIME"), EddErrors.ERR04)
                RemoveError(e.Row, e.Row.Table.Columns("SAMPID"), EddErrors.ERR04)
            End If
        End With

    End Sub
    'Description: LOGDATE must be earlier than or equal to ANADATE, EXTDATE, RECDATE and REP_DATE.
    Private Sub ERR05(ByVal e As System.Data.DataColumnChangeEventArgs)

        ' LOGDATE is the reference date. The edited column decides which comparisons run, and
        ' editing LOGDATE itself re-checks all four later dates.
        With e.Row

            Dim ResultDate As DateTime

            If Not .IsNull("LOGDATE") _
                AndAlso DateTime.TryParseExact(.Item("LOGDATE").ToString, "yyyyMMdd", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat, DateTimeStyles.None, ResultDate) Then

                Select Case e.Column.ColumnName.ToUpper
                    Case "ANADATE" : Check_ANADATE(e, ResultDate)
                    Case "EXTDATE" : Check_EXTDATE(e, ResultDate)
                    Case "LOGDATE" : Check_ANADATE(e, ResultDate) : Check_EXTDATE(e, ResultDate) : Check_RECDATE(e, ResultDate) : Check_REP_DATE(e, ResultDate)
                    Case "RECDATE" : Check_RECDATE(e, ResultDate)
                    Case "REP_DATE" : Check_REP_DATE(e, ResultDate)
                End Select
            Else
                ' With no parseable LOGDATE there is nothing to compare, so all four order errors
                ' are cleared. A bad LOGDATE format is reported by EDF02 instead.
                RemoveError(e.Row, e.Row.Table.Columns("ANADATE"), EddErrors.ERR05)
                RemoveError(e.Row, e.Row.Table.Columns("EXTDATE"), EddErrors.ERR06)
                RemoveError(e.Row, e.Row.Table.Columns("RECDATE"), EddErrors.ERR07)
                RemoveError(e.Row, e.Row.Table.Columns("REP_DATE"), EddErrors.ERR08)
            End If

        End With


    End Sub
    ''' <summary>
    ''' Flags ANADATE only when both dates parse and LOGDATE is strictly later. Equal dates pass,
    ''' and so does an ANADATE one day after LOGDATE. A missing or malformed ANADATE clears the
    ''' error.
    ''' </summary>
    Private Sub Check_ANADATE(ByVal e As System.Data.DataColumnChangeEventArgs, ByVal logDate As DateTime)

        With e.Row

            Dim AnaDate As DateTime

            If Not .IsNull("ANADATE") AndAlso DateTime.TryParseExact(.Item("ANADATE").ToString, "yyyyMMdd", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat, DateTimeStyles.None, AnaDate) AndAlso logDate.CompareTo(AnaDate) > 0 Then

                AddError(e.Row, e.Row.Table.Columns("ANADATE"), EddErrors.ERR05)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("ANADATE"), EddErrors.ERR05)
            End If


        End With

    End Sub
    ''' <summary>
    ''' Same rule as Check_ANADATE, applied to EXTDATE with error ERR06.
    ''' </summary>
    Private Sub Check_EXTDATE(ByVal e As System.Data.DataColumnChangeEventArgs, ByVal logDate As DateTime)

        With e.Row

            Dim ExtDate As DateTime
            If Not .IsNull("EXTDATE") AndAlso DateTime.TryParseExact(.Item("EXTDATE").ToString, "yyyyMMdd", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat, DateTimeStyles.None, ExtDate) AndAlso logDate.CompareTo(ExtDate) > 0 Then

                AddError(e.Row, e.Row.Table.Columns("EXTDATE"), EddErrors.ERR06)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("EXTDATE"), EddErrors.ERR06)
            End If


        End With

    End Sub
    ''' <summary>
    ''' Same rule as Check_ANADATE, applied to RECDATE with error ERR07.
    ''' </summary>
    Private Sub Check_RECDATE(ByVal e As System.Data.DataColumnChangeEventArgs, ByVal logDate As DateTime)

        With e.Row

            Dim RecDate As DateTime
            If Not .IsNull("RECDATE") AndAlso DateTime.TryParseExact(.Item("RECDATE").ToString, "yyyyMMdd", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat, DateTimeStyles.None, RecDate) AndAlso logDate.CompareTo(RecDate) > 0 Then

                AddError(e.Row, e.Row.Table.Columns("RECDATE"), EddErrors.ERR07)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("RECDATE"), EddErrors.ERR07)
            End If


        End With

    End Sub
    ''' <summary>
    ''' Same rule as Check_ANADATE, applied to REP_DATE with error ERR08.
    ''' </summary>
    Private Sub Check_REP_DATE(ByVal e As System.Data.DataColumnChangeEventArgs, ByVal logDate As DateTime)

        With e.Row

            Dim ReportDate As DateTime
            If Not .IsNull("REP_DATE") AndAlso DateTime.TryParseExact(.Item("REP_DATE").ToString, "yyyyMMdd", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat, DateTimeStyles.None, ReportDate) AndAlso logDate.CompareTo(ReportDate) > 0 Then

                AddError(e.Row, e.Row.Table.Columns("REP_DATE"), EddErrors.ERR08)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("REP_DATE"), EddErrors.ERR08)
            End If


        End With

    End Sub
#End Region
#End Region

#Region "Cascading Grid Code Lookups"

    ''' <summary>
    ''' The grid objects are late-bound. The table behind the edited row picks the refresh routine,
    ''' and any exception here is swallowed so a grid edit never fails on it.
    ''' </summary>
    Public Overrides Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Try
            Dim TableName As String = CType(e.cell.row.listObject, DataRowView).DataView.Table.TableName

            Select Case TableName
                Case "EDFFlat" : EDFFlat_Refresh(sender, e, edp)
                Case "EDFTEST" : EDFTEST_Refresh(sender, e, edp)
            End Select
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The validators mark errors on columns other than the one edited. Re-running the update on
    ''' those cells lets the grid show changed ERR05–ERR08 markers after a LOGDATE edit, and changed
    ''' ERR04 markers after a QCCODE edit.
    ''' </summary>
    Private Sub EDFFlat_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key.ToString.ToUpper
            Case "LOGDATE"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("ANADATE"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("EXTDATE"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("RECDATE"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("REP_DATE"))

            Case "QCCODE"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("LOGCODE"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("LOGDATE"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("LOGTIME"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("SAMPID"))
        End Select

    End Sub

    ''' <summary>
    ''' Same cell refresh as EDFFlat_Refresh, for the EDFTEST grid.
    ''' </summary>
    Private Sub EDFTEST_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key.ToString.ToUpper
            Case "LOGDATE"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("ANADATE"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("EXTDATE"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("RECDATE"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("REP_DATE"))

            Case "QCCODE"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("LOGCODE"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("LOGDATE"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("LOGTIME"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("SAMPID"))
        End Select

    End Sub

#End Region

#Region "Sample Code Methods"

#Region "Sample Codes"

    ''' <summary>
    ''' Concatenates SAMPID, LOGDATE and LOGTIME with no separator. SAMPID "MW-1" with LOGTIME
    ''' "0930" gives "MW-1", then the eight LOGDATE digits, then "0930".
    ''' </summary>
    Public Function CreateFieldSysSampleCode(ByVal eddRow As DataRow) As String
        Return String.Format("{0}{1}{2}", eddRow("SAMPID"), eddRow("LOGDATE"), eddRow("LOGTIME"))
    End Function

    ''' <summary>
    ''' Lab code: EXTDATE, MATRIX, QCCODE, ANMCODE and LABSAMPID run together. The CLCODE of the
    ''' first matching control-limit row is appended for EDFTEST and EDFFLAT rows; rows of other
    ''' tables get no suffix.
    ''' </summary>
    Public Function CreateLabSysSampleCode(ByVal eddRow As DataRow) As String
        Dim sysSampleCode As String = String.Format("{0}{1}{2}{3}{4}", eddRow("EXTDATE"), eddRow("MATRIX"), eddRow("QCCODE"), eddRow("ANMCODE"), eddRow("LABSAMPID"))
        Dim rows() As DataRow
        Select Case eddRow.Table.TableName.ToUpper
            Case "EDFTEST"
                rows = _EDFCL.Select(Get_EDFCL_Criteria(eddRow))
                If (rows.Length > 0) Then
                    sysSampleCode = String.Format("{0}{1}", sysSampleCode, rows(0)("CLCODE"))
                End If
            Case "EDFFLAT"
                rows = _CLFlat.Select(Get_EDFCL_Criteria(eddRow))
                If (rows.Length > 0) Then
                    sysSampleCode = String.Format("{0}{1}", sysSampleCode, rows(0)("CLCODE"))
                End If
        End Select
        Return sysSampleCode
    End Function

    ''' <summary>
    ''' Field and lab samples are told apart only by whether SAMPID is non-blank.
    ''' </summary>
    Public Function CreateSysSampleCode(ByVal eddrow As System.Data.DataRow) As String
        If Not eddrow.IsNull("SAMPID") AndAlso eddrow("SAMPID").ToString.Length > 0 Then
            Return CreateFieldSysSampleCode(eddrow)
        Else
            Return CreateLabSysSampleCode(eddrow)
        End If
    End Function

#End Region

#Region "Sample Code Caching"

    ''' <summary>
    ''' Static locals keep the last code and its sample_id, so consecutive rows of the same sample
    ''' skip the dt_sample search. A code not found in dt_sample yields -1. EDFTEST rows also record
    ''' their test_id for later result rows and may add a lab sample row.
    ''' </summary>
    Public Function GetSampleId(ByVal eddRow As System.Data.DataRow, ByVal targetRow As System.Data.DataRow) As Int32
        Static newSampleCode As String = String.Empty
        Static newSampleId As Int32

        Dim sysSampleCode As String

        If eddRow.Table.TableName.ToUpper = "EDFTEST" Then
            ' Has to run before the sample lookup. The EDFRES rows of this test get their test_id
            ' in _TestIds here, and GetTestSurrogateKey reads it later.
            SaveTestId(eddRow, CInt(targetRow("test_id")))
            sysSampleCode = GetTestSysSampleCode(eddRow, targetRow)
        ElseIf Not eddRow.IsNull("SAMPID") AndAlso eddRow("SAMPID").ToString.Length > 0 Then
            sysSampleCode = CreateFieldSysSampleCode(eddRow)
        Else
            sysSampleCode = CreateLabSysSampleCode(eddRow)
        End If

        If Not newSampleCode.Equals(sysSampleCode) Then
            newSampleCode = sysSampleCode
            ' Filters the shared DefaultView of dt_sample. Doubling single quotes keeps a code
            ' containing an apostrophe from breaking the filter expression.
            Dim view As DataView = targetRow.Table.DataSet.Tables("dt_sample").DefaultView
            view.RowFilter = "sys_sample_code = '" & newSampleCode.Replace("'", "''") & "'"
            If view.Count > 0 Then
                newSampleId = CType(view(0)("sample_id"), Int32)
            Else
                newSampleId = -1
            End If

        End If

        Return newSampleId

    End Function

    ''' <summary>
    ''' Field-sample-only variant of GetSampleId with its own static cache. Interleaved calls to the
    ''' two methods do not overwrite each other's last code, though both reset the same dt_sample
    ''' DefaultView filter.
    ''' </summary>
    Public Function GetFieldSampleID(ByVal eddrow As System.Data.DataRow, ByVal targetRow As System.Data.DataRow) As Int32
        Static newFieldSampleCode As String = String.Empty
        Static newFieldSampleId As Int32

        Dim sysSampleCode As String = CreateFieldSysSampleCode(eddrow)

        If Not newFieldSampleCode.Equals(sysSampleCode) Then
            newFieldSampleCode = sysSampleCode
            Dim view As DataView = targetRow.Table.DataSet.Tables("dt_sample").DefaultView
            view.RowFilter = "sys_sample_code = '" & newFieldSampleCode.Replace("'", "''") & "'"
            If view.Count > 0 Then
                newFieldSampleId = CType(view(0)("sample_id"), Int32)
            Else
                newFieldSampleId = -1
            End If

        End If

        Return newFieldSampleId

    End Function

#End Region

#Region "Test Codes and Tests"

    ''' <summary>
    ''' Returns the sample code for an EDFTEST row. For a lab row (no SAMPID) it also adds a
    ''' dt_sample row whose parent code comes from the EDFQC reference ID, when one can be found.
    ''' </summary>
    Public Function GetTestSysSampleCode(ByVal eddrow As DataRow, ByVal targetRow As DataRow) As String
        Dim createLabSysSampleCode As Boolean
        Dim ChildSysSampleCode As String
        If Not eddrow.IsNull("SAMPID") AndAlso eddrow("SAMPID").ToString.Length > 0 Then
            createLabSysSampleCode = False
            ChildSysSampleCode = CreateFieldSysSampleCode(eddrow)
        Else
            createLabSysSampleCode = True
            ChildSysSampleCode = Me.CreateLabSysSampleCode(eddrow)
        End If

        If createLabSysSampleCode Then
            ' The lab sample is looked up in EDFQC by LABQCID. LABREFID then names the sample that
            ' this QC sample derives from.
            Dim labsampid As String = eddrow("LABSAMPID")
            Dim selectStatement As String = String.Format("LABQCID='{0}'", labsampid)
            Dim rows As DataRow() = _EDFQC.Select(selectStatement)

            Dim referenceID As Object = If(rows.Length > 0, rows(0)("LABREFID"), DBNull.Value)
            Dim parentSysSampleCode As String = Nothing
            If Not referenceID Is DBNull.Value AndAlso referenceID.ToString.Length > 0 Then
                selectStatement = String.Format("LABSAMPID='{0}'", referenceID)

                ' The parent is searched first among rows of the same EDD table, and its code is
                ' built the same way as the child's.
                Dim labsampidrows As DataRow() = eddrow.Table.Select(selectStatement)
                If (labsampidrows.Length > 0) Then
                    If Not labsampidrows(0).IsNull("SAMPID") AndAlso labsampidrows(0)("SAMPID").ToString.Length > 0 Then
                        parentSysSampleCode = CreateFieldSysSampleCode(labsampidrows(0))
                    Else
                        parentSysSampleCode = Me.CreateLabSysSampleCode(labsampidrows(0))
                    End If
                Else
                    ' Otherwise the parent is taken from rows already mapped into the target
                    ' table, matched by lab_sample_id, and its code is read from dt_sample by
                    ' sample_id.
                    labsampidrows = targetRow.Table.Select(String.Format("lab_sample_id = '{0}'", referenceID))
                    If labsampidrows.Length > 0 Then
                        parentSysSampleCode = CStr(targetRow.Table.DataSet.Tables("dt_sample").Select("sample_id=" & labsampidrows(0)("sample_id"))(0)("sys_sample_code"))
                    End If
                End If
            End If

            ' The new sample row uses the QCCODE as its sample type and shares facility_id and
            ' sample_id with the target test row.
            Dim newSampleRow As DataRow = targetRow.Table.DataSet.Tables("dt_sample").NewRow()
            newSampleRow("sys_sample_code") = ChildSysSampleCode
            newSampleRow("sample_type_code") = eddrow("QCCODE")
            If Not parentSysSampleCode Is Nothing Then
                newSampleRow("parent_sample_code") = parentSysSampleCode
            End If
            newSampleRow("facility_id") = targetRow("facility_id")
            newSampleRow("sample_id") = targetRow("sample_id")
            newSampleRow("matrix_code") = eddrow("MATRIX")

            ' Any exception from adding the row is swallowed, so mapping carries on with the
            ' returned code either way.
            Try
                targetRow.Table.DataSet.Tables("dt_sample").Rows.Add(newSampleRow)
            Catch
            End Try

        End If

        Return ChildSysSampleCode
    End Function

    ''' <summary>
    ''' Builds a test key from sample, method, analysis date, fraction and run number, and returns
    ''' the matching dt_test test_id, or -1. Statics hold the last key and result, so repeated keys
    ''' skip the search.
    ''' </summary>
    Public Function FindTestID(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Int32
        Static newTestAlternateKey As TestAlternateKey
        Static newTestId As Int32

        Dim testKey As TestAlternateKey

        ' -- make the test alternative key
        With testKey
            .sample_id = GetSampleId(eddRow, targetRow)
            .analytic_method = eddRow("ANMCODE").ToString
            .analysis_date = GetANADATE(eddRow)
            .fraction = GetTotalOrDissolved(eddRow)
            .test_type = eddRow("RUN_NUMBER").ToString
        End With

        If Not newTestAlternateKey.Equals(testKey) Then

            newTestAlternateKey = testKey

            Dim filter As New System.Text.StringBuilder(255)
            filter.Append("sample_id = '" & testKey.sample_id & "' " & _
                "AND analytic_method = '" & testKey.analytic_method.Replace("'", "''") & "' ")
            ' GetANADATE returns DateTime's default value, equal to Date.MinValue, when ANADATE is
            ' missing or malformed. In that case the date is left out of the filter and any
            ' analysis date matches.
            If Not testKey.analysis_date.Equals(Date.MinValue) Then
                filter.Append(" AND analysis_date = #" & testKey.analysis_date.ToString("yyyy-MM-dd HH:mm:ss") & "# ")
            End If
            ' Empty fraction or run number is left out of the filter instead of requiring an empty
            ' column value.
            If testKey.fraction.Length > 0 Then
                filter.Append(" AND fraction = '" & testKey.fraction.Replace("'", "''") & "' ")
            End If
            If testKey.test_type.Length > 0 Then
                filter.Append(" AND test_type = '" & testKey.test_type.Replace("'", "''") & "' ")
            End If
            Dim view As DataView = targetRow.Table.DataSet.Tables("dt_test").DefaultView
            view.RowFilter = filter.ToString

            If view.Count > 0 Then
                newTestId = CType(view(0)("test_id"), Int32)
            Else
                newTestId = -1
            End If

        End If

        Return newTestId

    End Function

#End Region

#End Region

#Region "Mapping Methods"

#Region "General Mappings"

    ''' <summary>
    ''' Depth unit is "FT" when either DTFPROD or DTW holds a value, and null otherwise.
    ''' </summary>
    Public Function DepthUnit(ByVal eddRow As DataRow) As Object
        If Not eddRow.IsNull("DTFPROD") OrElse Not eddRow.IsNull("DTW") Then Return "FT"
        Return DBNull.Value
    End Function

    ''' <summary>
    ''' Sets depth_unit on the target row as a side effect. It is cleared first, so a row with no
    ''' screen depth is left unitless.
    ''' </summary>
    Public Function ScreenEndDepth(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Object
        targetRow("depth_unit") = DBNull.Value
        If eddRow.IsNull("SCRE_DEPTH") OrElse eddRow.IsNull("SCREEN_LENGTH") Then Return System.DBNull.Value
        targetRow("depth_unit") = "FT"
        Return CDbl(eddRow("SCRE_DEPTH")) + CDbl(eddRow("SCREEN_LENGTH"))
    End Function

    ''' <summary>
    ''' Joins the parsed LOGDATE and the HH:mm form of LOGTIME, for example LOGTIME "0930" becomes
    ''' 09:30. A LOGTIME that is not four characters gives midnight. Parse failures return
    ''' DateTime.MinValue.
    ''' </summary>
    Public Function GetSampleDate(ByVal eddRow As DataRow) As DateTime
        Try
            Return DateTime.Parse(String.Format("{0} {1}", GetLOGDATE(eddRow).ToString("yyyy-MM-dd"), GetLOGTIME(eddRow)))
        Catch ex As Exception
            Return DateTime.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Codes shorter than 20 characters are returned unchanged. Longer ones keep their first 12
    ''' characters plus today's yyyyMMdd, so a 25-character code becomes 12 + 8 = 20 characters.
    ''' </summary>
    Public Function GetSurveyorCode(ByVal eddRow As DataRow) As String
        Dim code As String = Nothing
        Select Case eddRow.Table.TableName
            Case "GEO_XY" : code = eddRow("XY_SURVEY_ORG").ToString

            Case "GEO_Z" : code = eddRow("ELEV_SURVEY_ORG").ToString

        End Select

        If code.Length < 20 Then Return code

        Return code.Substring(0, 12) & DateTime.Now.ToString("yyyyMMdd")
    End Function

    ''' <summary>
    ''' Returns False for every row.
    ''' </summary>
    Public Function Never(ByVal eddRow As DataRow) As Boolean
        Return False
    End Function
#End Region

    ''' <summary>
    ''' Hands out test surrogate keys from the "next" extended property on
    ''' dt_test.test_surrogate_key. With next = 5, a dt_test row gets 5 and next becomes 6. A
    ''' following dt_test_batch_assign row gets 6 − 1 = 5, which ties it to the test just created.
    ''' </summary>
    Public Function CreateTestSurrogateKey(ByVal eddRow As System.Data.DataRow, ByVal targetRow As System.Data.DataRow) As Integer

        Dim nextTestSurrogateKey As Integer
        Try
            Dim props As PropertyCollection = targetRow.Table.DataSet.Tables("dt_test").Columns("test_surrogate_key").ExtendedProperties
            nextTestSurrogateKey = CInt(props("next"))
            Select Case targetRow.Table.TableName.ToLower
                Case "dt_test"
                    props("next") = nextTestSurrogateKey + 1
                    ' The new key is recorded against every EDFRES row of this test, so results
                    ' mapped later can find it.
                    SaveTestId(eddRow, nextTestSurrogateKey)
                Case "dt_test_batch_assign"
                    nextTestSurrogateKey -= 1
            End Select

        Catch ex As Exception
            ' A missing table, column or "next" property ends up here and yields -1.
            Return -1
        End Try

        Return nextTestSurrogateKey

    End Function
    'Description: save TestID of result records
    Private Sub SaveTestId(ByVal eddRow As DataRow, ByVal TestId As Integer)

        ' Selects the EDFRES rows sharing this test's MATRIX, LABCODE, LABSAMPID, QCCODE, ANMCODE,
        ' EXMCODE, ANADATE and RUN_NUMBER. The values are quoted into the filter as they stand.
        Dim selectStatement As String = String.Format("{0}='{1}' AND {2}='{3}' AND {4}='{5}' AND {6}='{7}' AND {8}='{9}' AND {10}='{11}' AND {12}='{13}' AND {14}='{15}'", _
                                                "MATRIX", eddRow("MATRIX"), "LABCODE", eddRow("LABCODE"), "LABSAMPID", eddRow("LABSAMPID"), _
                                                "QCCODE", eddRow("QCCODE"), "ANMCODE", eddRow("ANMCODE"), "EXMCODE", eddRow("EXMCODE"), _
                                                "ANADATE", eddRow("ANADATE"), "RUN_NUMBER", eddRow("RUN_NUMBER"))

        Dim Rows As DataRow() = eddRow.Table.DataSet.Tables("EDFRES").Select(selectStatement)
        Dim key As String
        For Each EdfRow As DataRow In Rows
            With EdfRow
                ' The key adds PARLABEL and PARVAL to the eight test fields. GetTestSurrogateKey
                ' builds the key the same way, so the two must stay in step.
                key = String.Format("{0}{1}{2}{3}{4}{5}{6}{7}{8}{9}", .Item("MATRIX"), .Item("LABCODE"), .Item("LABSAMPID"), _
                                     .Item("QCCODE"), .Item("ANMCODE"), .Item("EXMCODE"), .Item("ANADATE"), .Item("RUN_NUMBER"), _
                                     .Item("PARLABEL"), .Item("PARVAL"))

                ' A repeated key is overwritten, so the most recently saved test id wins.
                If _TestIds.ContainsKey(key) Then
                    _TestIds.Item(key) = TestId
                Else
                    _TestIds.Add(key, TestId)
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' Builds the EDFCL match on MATRIX, lab and ANMCODE. SUB equal to "NA" in any case means no
    ''' subcontract lab, so LABCODE is used. Otherwise the SUB lab is used, for example SUB "NA"
    ''' with LABCODE "L1" gives LABCODE='L1'.
    ''' </summary>
    Private Function Get_EDFCL_Criteria(ByVal eddRow As DataRow) As String
        Dim SUB_Lab As String = String.Empty
        If eddRow("SUB").ToString.ToUpper.Equals("NA") Then
            SUB_Lab = eddRow("LABCODE").ToString
        Else
            SUB_Lab = eddRow("SUB").ToString
        End If

        Return String.Format("MATRIX='{0}' AND LABCODE='{1}' AND ANMCODE='{2}'", eddRow("MATRIX"), SUB_Lab, eddRow("ANMCODE"))

    End Function

#Region "Lookup Methods"

    ''' <summary>
    ''' Maps BASIS to a fraction code: "N" gives "T", "F" or "L" gives "D", and anything else,
    ''' including null, gives "N". The result also feeds the test key in FindTestID.
    ''' </summary>
    Public Function GetTotalOrDissolved(ByVal eddrow As DataRow) As String
        Select Case eddrow("BASIS").ToString
            Case "N" : Return "T"
            Case "F", "L" : Return "D"
            Case Else : Return "N"
        End Select
    End Function

    ''' <summary>
    ''' Maps BASIS to a moisture basis: "D" gives "Dry", "G" or "W" gives "Wet", and anything else
    ''' gives "NA".
    ''' </summary>
    Public Function GetBasis(ByVal eddrow As DataRow) As String
        Select Case eddrow("BASIS").ToString
            Case "D" : Return "Dry"
            Case "G", "W" : Return "Wet"
            Case Else : Return "NA"
        End Select
    End Function

    ''' <summary>
    ''' Parse failures, including null, are swallowed and return DateTime's default value.
    ''' </summary>
    Public Function GetREP_DATE(ByVal eddRow As DataRow) As DateTime
        'set default value 
        Dim sdate As DateTime
        Dim provider As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture

        Try
            sdate = Date.ParseExact(CStr(eddRow("REP_DATE")), "yyyyMMdd", provider.DateTimeFormat)
        Catch ex As Exception
        End Try


        Return sdate
    End Function

#End Region

    ''' <summary>
    ''' Rebuilds the SaveTestId key from a result row to find its test id. It returns -1 when the
    ''' key was never saved or the dt_test row is gone. As a side effect it writes column number and
    ''' dilution factor onto the found dt_test row.
    ''' </summary>
    Public Function GetTestSurrogateKey(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Integer
        Dim selectStatement As String
        Dim newTestId As Integer = -1
        Dim key As String
        Try
            With eddRow
                key = String.Format("{0}{1}{2}{3}{4}{5}{6}{7}{8}{9}", .Item("MATRIX"), .Item("LABCODE"), .Item("LABSAMPID"), _
                                     .Item("QCCODE"), .Item("ANMCODE"), .Item("EXMCODE"), .Item("ANADATE"), .Item("RUN_NUMBER"), _
                                     .Item("PARLABEL"), .Item("PARVAL"))
            End With
            If _TestIds.Contains(key) Then
                newTestId = CInt(_TestIds.Item(key))
            Else
                Return -1
            End If

        Catch ex As Exception
            Return -1
        End Try

        '' assign data from EDFTEST
        selectStatement = String.Format("test_id='{0}'", newTestId)
        Dim rows As DataRow()
        rows = targetRow.Table.DataSet.Tables("dt_test").Select(selectStatement)

        If rows.Length = 0 Then Return -1

        ' Only "1C" and "2C" are kept as column numbers; any other PVCCODE is stored as "NA".
        Select Case eddRow("PVCCODE").ToString
            Case "1C" : rows(0)("column_number") = "1C"
            Case "2C" : rows(0)("column_number") = "2C"
            Case Else : rows(0)("column_number") = "NA"
        End Select

        rows(0)("dilution_factor") = eddRow("DILFAC")

        Return newTestId

    End Function
    ''' <summary>
    ''' "Yes" only when PVCCODE is exactly "PR"; every other value gives "No".
    ''' </summary>
    Public Function GetReportableResult(ByVal eddrow As DataRow) As String
        Dim ReportableResult As String = "No"
        '(PVCCODE) PR = yes
        If eddrow("PVCCODE").ToString = "PR" Then ReportableResult = "Yes"
        Return ReportableResult
    End Function

    ''' <summary>
    ''' Maps PARVQ to a result type, with "TRG" for anything that is not IN, SU or TI.
    ''' </summary>
    Public Function GetResultType(ByVal eddrow As DataRow) As String
        Select Case eddrow("PARVQ").ToString
            Case "IN" : Return "IS"
            Case "SU" : Return "SUR"
            Case "TI" : Return "TIC"
            Case Else : Return "TRG"
        End Select
    End Function

    ''' <summary>
    ''' ND rows count as detected only when PARVAL is above zero: ND with 0.5 gives "Y", and ND with
    ''' 0 gives "N".
    ''' </summary>
    Public Function GetDetectFlag(ByVal eddrow As DataRow) As String
        Select Case eddrow("PARVQ").ToString
            Case "=", ">", "IN", "SU", "TI" : Return "Y"
            Case "ND" : If CDbl(eddrow("PARVAL")) > 0 Then Return "Y" Else Return "N"
            Case Else : Return "N"
        End Select
    End Function
    ''' <summary>
    ''' True when the QC row holds a value in any of its qc_* columns.
    ''' </summary>
    Private Function HasQc(ByVal qcRow As DataRow) As Boolean
        For Each column As DataColumn In qcRow.Table.Columns
            If column.ColumnName.StartsWith("qc_") AndAlso Not qcRow.IsNull(column) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Fills a new dt_result_qc row from the result's QCCODE and PARVQ, sets the result value for
    ''' some codes, and attaches the EDFCL control limits. The QC row is added only when HasQc
    ''' accepts it.
    ''' </summary>
    Public Function GetResultAndLimits(ByVal eddrow As DataRow, ByVal targetRow As DataRow) As String

        'set value of EDFRES to dt_result_qc
        Dim qcRow As DataRow = targetRow.Table.DataSet.Tables("dt_result_qc").NewRow
        'qc_spike_recovery  

        qcRow("qc_spike_recovery") = DBNull.Value
        ' A surrogate result (PARVQ SU) stores PARVAL as the spike recovery, and the QCCODE
        ' branches are skipped.
        If eddrow("PARVQ").ToString.ToUpper = "SU" Then
            qcRow("qc_spike_recovery") = eddrow("PARVAL")
        Else
            ' The branch depends only on the first two characters of QCCODE. Duplicate spikes,
            ' spikes, plain results and reference samples each fill different fields, with the
            ' expected value taken from EDFQC.
            Select Case eddrow("QCCODE").ToString.Substring(0, 2)
                Case "BD", "KD", "RM", "SD"
                    qcRow("qc_dup_spike_measured") = eddrow("PARVAL")
                    qcRow("qc_dup_spike_added") = GetEXPECTED(eddrow)
                Case "BS", "MS", "SU"
                    qcRow("qc_spike_measured") = eddrow("PARVAL")
                    qcRow("qc_spike_added") = GetEXPECTED(eddrow)
                Case "CS", "DU"
                    SetResultValue(targetRow, eddrow("PARVAL"))
                Case "LB", "LR", "RS"
                    ' set the result value on the result row
                    SetResultValue(targetRow, eddrow("PARVAL"))
                    ' now here we are assigning the qc_original_conc value
                    qcRow("qc_original_conc") = GetEXPECTED(eddrow)
                ' NC rows set no QC or result values.
                Case "NC"
                Case Else
                    ' Any unlisted QCCODE stops the mapping of this row with an exception naming
                    ' the code.
                    Throw New Exception(String.Format("There is no mapping defined for the QCCODE '{0}'.", eddrow("QCCODE")))
            End Select
        End If

        Dim lower As String = Nothing
        Dim upper As String = Nothing
        Dim precision As String = "NONE"


        ' Control-limit rows must match method, extraction, matrix, lab, revision date and
        ' parameter.
        Dim selectStatement As String = String.Format("{0}='{1}' AND {2}='{3}' AND {4}='{5}' AND {6}='{7}' AND {8}='{9}' AND {10}='{11}'", _
                                                       "ANMCODE", eddrow("ANMCODE"), "EXMCODE", eddrow("EXMCODE"), "MATRIX", eddrow("MATRIX"), _
                                                       "LABCODE", eddrow("LABCODE"), "CLREVDATE", eddrow("CLREVDATE"), "PARLABEL", eddrow("PARLABEL"))

        Dim rows As DataRow() = _EDFCL.Select(selectStatement)

        For Each row As DataRow In rows
            ' The last character of CLCODE sets the kind. Rows ending in A give the accuracy
            ' limits, lower and upper; rows ending in P give the precision limit from UPPERCL. If
            ' several rows match, the last one of each kind wins.
            Dim CLCode As String = row("CLCODE").ToString.Substring(row("CLCODE").length - 1, 1).ToUpper
            If CLCode = "A" Then
                lower = row("LOWERCL").ToString
                upper = row("UPPERCL").ToString
            ElseIf CLCode = "P" Then
                precision = row("UPPERCL").ToString
            End If
        Next

        ' set the lower and upper control limits for this QC result.
        qcRow("qc_spike_lcl") = lower
        ' Both limits stay Nothing when no A-type row matched.
        qcRow("qc_spike_ucl") = upper

        ' set the precision from the P limits
        targetRow("custom_field_3") = "Precision (upper) = " & precision

        ' Parent keys are copied only for rows that will be added, so a rejected qcRow is simply
        ' dropped.
        If HasQc(qcRow) Then
            ' set up parent keys
            qcRow("facility_id") = targetRow("facility_id")
            qcRow("test_id") = targetRow("test_id")
            qcRow("cas_rn") = targetRow("cas_rn")
            qcRow("ebatch") = targetRow("ebatch")
            ' add to table
            targetRow.Table.DataSet.Tables("dt_result_qc").Rows.Add(qcRow)
        End If

        ' Returns the target row's own result_value, not the PARVAL copied by SetResultValue.
        Return CStr(targetRow("result_value"))
    End Function
    ''' <summary>
    ''' Writes the same value to both numeric and text result columns.
    ''' </summary>
    Private Sub SetResultValue(ByVal resultRow As DataRow, ByVal resultValue As Object)
        resultRow("result_numeric") = resultValue
        resultRow("result_text") = resultValue
    End Sub
    'Description: return EXPECTED from EDFQC
    Private Function GetEXPECTED(ByVal eddRow As DataRow) As String
        ' The QC row is matched by LABQCID equal to this row's LABSAMPID and by the same
        ' parameter. An empty string is returned when there is no match.
        Dim selectStatement As String
        selectStatement = String.Format("{0}='{1}' AND {2}='{3}'", "LABQCID", eddRow("LABSAMPID"), "PARLABEL", eddRow("PARLABEL"))
        Dim rows As DataRow() = _EDFQC.Select(selectStatement)
        If rows IsNot Nothing AndAlso rows.Length > 0 Then
            Return CStr(rows(0)("EXPECTED"))
        End If
        Return ""
    End Function
    ''' <summary>
    ''' True when EFF_DATE holds a value.
    ''' </summary>
    Public Function MeasureDatum(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("EFF_DATE")
    End Function

    ''' <summary>
    ''' Null or malformed LOGDATE returns DateTime's default value, which GetSampleDate passes
    ''' through.
    ''' </summary>
    Public Function GetLOGDATE(ByVal eddRow As DataRow) As DateTime
        'set default value 
        Dim sdate As DateTime
        Dim provider As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture

        Try
            sdate = Date.ParseExact(CStr(eddRow("LOGDATE")), "yyyyMMdd", provider.DateTimeFormat)
        Catch ex As Exception
        End Try


        Return sdate
    End Function

    ''' <summary>
    ''' Null or malformed ANADATE returns DateTime's default value, which FindTestID treats as no
    ''' date.
    ''' </summary>
    Public Function GetANADATE(ByVal eddRow As DataRow) As DateTime
        'set default value 
        Dim sdate As DateTime
        Dim provider As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture

        Try
            sdate = Date.ParseExact(CStr(eddRow("ANADATE")), "yyyyMMdd", provider.DateTimeFormat)
        Catch ex As Exception
        End Try


        Return sdate
    End Function

    ''' <summary>
    ''' Parse failures return DateTime's default value.
    ''' </summary>
    Public Function GetXY_SURVEY_DATE(ByVal eddRow As DataRow) As DateTime
        'set default value 
        Dim sdate As DateTime
        Dim provider As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture
        Try
            sdate = Date.ParseExact(CStr(eddRow("XY_SURVEY_DATE")), "yyyyMMdd", provider.DateTimeFormat)
        Catch ex As Exception
        End Try

        Return sdate
    End Function

    ''' <summary>
    ''' Parse failures return DateTime's default value.
    ''' </summary>
    Public Function GetELEV_SURVEY_DATE(ByVal eddRow As DataRow) As DateTime
        'set default value 
        Dim sdate As DateTime
        Dim provider As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture

        Try
            sdate = Date.ParseExact(CStr(eddRow("ELEV_SURVEY_DATE")), "yyyyMMdd", provider.DateTimeFormat)
        Catch ex As Exception
        End Try

        Return sdate
    End Function

    ''' <summary>
    ''' Parse failures return DateTime's default value.
    ''' </summary>
    Public Function GetEFF_DATE(ByVal eddRow As DataRow) As DateTime
        'set default value 
        Dim sdate As DateTime
        Dim provider As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture

        Try
            sdate = Date.ParseExact(CStr(eddRow("EFF_DATE")), "yyyyMMdd", provider.DateTimeFormat)
        Catch ex As Exception
        End Try

        Return sdate
    End Function

    ''' <summary>
    ''' Parse failures return DateTime's default value.
    ''' </summary>
    Public Function GetGW_MEAS_DATE(ByVal eddRow As DataRow) As DateTime
        'set default value 
        Dim sdate As DateTime
        Dim provider As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture

        Try
            sdate = Date.ParseExact(CStr(eddRow("GW_MEAS_DATE")), "yyyyMMdd", provider.DateTimeFormat)
        Catch ex As Exception
        End Try

        Return sdate
    End Function

    ''' <summary>
    ''' Parse failures return DateTime's default value.
    ''' </summary>
    Public Function GetEXTDATE(ByVal eddRow As DataRow) As DateTime
        'set default value 
        Dim sdate As DateTime
        Dim provider As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture

        Try
            sdate = Date.ParseExact(CStr(eddRow("EXTDATE")), "yyyyMMdd", provider.DateTimeFormat)
        Catch ex As Exception
        End Try

        Return sdate
    End Function

    ''' <summary>
    ''' Reads RECDATE and COCNUM from the first EDFTEST row with the same SAMPID. Chain of custody
    ''' is written to the target row as a side effect.
    ''' </summary>
    Public Function GetRECDATE(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As DateTime
        'set default value 
        Dim sdate As DateTime
        Dim provider As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture
        Dim selectStatement As String
        selectStatement = String.Format("SAMPID='{0}'", eddRow("SAMPID"))

        Dim rows As DataRow() = eddRow.Table.DataSet.Tables("EDFTEST").Select(selectStatement)
        If rows.Length = 0 Then Return sdate

        '' assign data from EDFTEST
        targetRow("chain_of_custody") = rows(0)("COCNUM")

        Try
            sdate = Date.ParseExact(CStr(rows(0)("RECDATE")), "yyyyMMdd", provider.DateTimeFormat)
        Catch ex As Exception
        End Try
        Return sdate
    End Function

    ''' <summary>
    ''' True when COCNUM holds a value.
    ''' </summary>
    Public Function HasCocNum(ByVal eddrow As DataRow) As Boolean
        Return Not eddrow.IsNull("COCNUM")
    End Function

    ''' <summary>
    ''' True when COC_ID holds a value.
    ''' </summary>
    Public Function HasCocId(ByVal eddrow As DataRow) As Boolean
        Return Not eddrow.IsNull("COC_ID")
    End Function

    ''' <summary>
    ''' Converts HHmm into HH:mm, for example "1405" becomes "14:05". Any value not exactly four
    ''' characters long gives an empty string.
    ''' </summary>
    Public Function GetLOGTIME(ByVal eddRow As DataRow) As String
        Dim LOGTIME As String = eddRow("LOGTIME")
        If (LOGTIME.Length <> 4) Then Return String.Empty
        Return String.Format("{0}:{1}", LOGTIME.Substring(0, 2), LOGTIME.Substring(2, 2))
    End Function

    ''' <summary>
    ''' Same test as HasCocNum.
    ''' </summary>
    Public Function HasCOC(ByVal eddrow As DataRow) As Boolean
        Return Not eddrow.IsNull("COCNUM")
    End Function
#End Region

    ''' <summary>
    ''' Leaves the file dialog unchanged.
    ''' </summary>
    Public Overrides Sub SetupOpenFileDialog(ByVal dialog As Object, ByVal FormatName As String)
    End Sub

    ''' <summary>
    ''' Only the folder of the chosen file is used, and every file in it is a candidate. The loader
    ''' for each file is picked by fixed-width detection first, then by extension, with plain text
    ''' as the fallback. Any loader returning False stops the whole open.
    ''' </summary>
    Public Overrides Function Open(ByVal filename As String, ByRef Efd As EddFormatDefinition, Optional ByVal ActiveTable As String = "") As Boolean
        Try

            ' The selected file only tells us the folder; all files in that folder are
            ' loaded, the EDFCL file first and then the files of the other tables.

            ''Note: Framework only allows single file selection for edd.
            Dim folder As New System.IO.DirectoryInfo(System.IO.Path.GetDirectoryName(filename))
            Dim edt As EddTable = Nothing

            ''get all files here.
            For Each aFile As FileInfo In folder.GetFiles()
                ' File names match tables by case-insensitive substring, so "site_EDFCL.txt" feeds
                ' EDFCL.
                If aFile.Name.ToUpper.IndexOf("EDFCL") >= 0 Then

                    If EarthSoft.EDP.IO.FixedFile.IsFixedFile(aFile.FullName, Efd.Tables("EDFCL")) Then
                        If Not EarthSoft.EDP.IO.FixedFile.LoadFile(aFile.FullName, Efd.Tables("EDFCL")) Then
                            Return False
                        End If

                    ElseIf aFile.Name.ToLower.EndsWith("xls") OrElse aFile.Name.ToLower.EndsWith("xlsx") Then
                        If Not LoadExcelFile(aFile.FullName, Efd) Then
                            Return False
                        End If

                    ElseIf aFile.Name.ToLower.EndsWith("zip") OrElse aFile.Name.ToLower.EndsWith("edd") Then
                        If Not LoadZipFile(aFile.FullName, Efd) Then
                            Return False
                        End If

                    ElseIf aFile.Name.ToLower.EndsWith("xml") Then
                        If Not LoadXmlFile(aFile.FullName, Efd) Then
                            Return False
                        End If

                    ElseIf aFile.Name.ToLower.EndsWith("mdb") OrElse aFile.Name.ToLower.EndsWith("accdb") Then
                        If Not LoadDatabase(aFile.FullName, Efd) Then
                            Return False
                        End If

                    ElseIf Not EarthSoft.EDP.IO.TextFile.LoadFile(aFile.FullName, Efd.Tables("EDFCL")) Then
                        Return False

                    End If
                End If
            Next

            ' Each remaining table claims every file whose name contains the table name. The
            ' Excel, zip and database loaders read all tables from a file and skip tables that
            ' already have rows, so a workbook matched more than once does not load twice.
            For Each edt In Efd.Tables
                If edt.TableName.ToUpper <> "EDFCL" Then

                    For Each aFile As FileInfo In folder.GetFiles()

                        If aFile.Name.ToUpper.IndexOf(edt.TableName.ToUpper) >= 0 Then

                            If EarthSoft.EDP.IO.FixedFile.IsFixedFile(aFile.FullName, edt) Then
                                If Not EarthSoft.EDP.IO.FixedFile.LoadFile(aFile.FullName, edt) Then
                                    Return False
                                End If

                            ElseIf aFile.Name.ToLower.EndsWith("xls") OrElse aFile.Name.ToLower.EndsWith("xlsx") Then
                                If Not LoadExcelFile(aFile.FullName, Efd) Then
                                    Return False
                                End If

                            ElseIf aFile.Name.ToLower.EndsWith("zip") OrElse aFile.Name.ToLower.EndsWith("edd") Then
                                If Not LoadZipFile(aFile.FullName, Efd) Then
                                    Return False
                                End If

                            ElseIf aFile.Name.ToLower.EndsWith("xml") Then
                                If Not LoadXmlFile(aFile.FullName, Efd) Then
                                    Return False
                                End If

                            ElseIf aFile.Name.ToLower.EndsWith("mdb") OrElse aFile.Name.ToLower.EndsWith("accdb") Then
                                If Not LoadDatabase(aFile.FullName, Efd) Then
                                    Return False
                                End If

                            ElseIf Not EarthSoft.EDP.IO.TextFile.LoadFile(aFile.FullName, edt) Then
                                Return False

                            End If

                        End If
                    Next

                End If
            Next

            Return True

        Catch ex As Exception
            ' Errors are shown to the user and the open reports failure.
            EarthSoft.Common.Message.Show(ex)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Copies each worksheet into the EDD table of the same name, positionally through ItemArray,
    ''' and drops blank rows. Tables that already hold rows are skipped, and EDFCL goes first.
    ''' </summary>
    Private Function LoadExcelFile(ByVal fileName As String, ByRef Efd As EddFormatDefinition) As Boolean
        Dim result As Boolean = True

        Try

            '' open on location and get data
            Dim dataSet As DataSet = LoadExcelFileOledb(fileName)

            '' first do EDFCL and load it into our own EDD format
            Dim efdTable As EddTable
            efdTable = Efd.Tables("EDFCL")
            If efdTable.Rows.Count <= 0 Then
                efdTable.InitializeLoad()
                If dataSet.Tables.Contains("EDFCL") Then
                    For Each dr As DataRow In dataSet.Tables("EDFCL").Rows
                        If Not IsEmptyrow(dr) Then efdTable.Rows.Add(dr.ItemArray)
                    Next
                End If
            End If

            '' then loop through the rest of the tables and
            '' load that data into our EDD format
            For Each efdTable In Efd.Tables
                If efdTable.TableName = "EDFCL" Then Continue For
                If efdTable.Rows.Count > 0 Then Continue For
                If Not dataSet.Tables.Contains(efdTable.TableName) Then Continue For

                efdTable.InitializeLoad()
                For Each dr As DataRow In dataSet.Tables(efdTable.TableName).Rows
                    If Not IsEmptyrow(dr) Then efdTable.Rows.Add(dr.ItemArray)
                Next
            Next

        Catch ex As Exception
            EarthSoft.Common.Message.Show(ex)
            result = False
        Finally
            ' FinalizeLoad runs on every table, even after an error, so no table is left mid-load.
            For Each t As EddTable In Efd.Tables
                t.FinalizeLoad()
            Next t
        End Try


        Return result
    End Function

    ''' <summary>
    ''' Reads every worksheet into a DataTable named after the sheet. An error is passed on to the
    ''' caller, so no partial set of sheets is returned.
    ''' </summary>
    Private Function LoadExcelFileOledb(ByVal fileName As String) As DataSet

        Dim Cn As New System.Data.OleDb.OleDbConnection
        Dim Da As New System.Data.OleDb.OleDbDataAdapter
        Dim myTable As DataTable

        Dim dataSet As New System.Data.DataSet
        Dim sql As New System.Text.StringBuilder
        Dim Schema As DataTable
        Dim Row As DataRow
        Dim i As Integer
        Dim tableName As String

        Try
            ' Jet Excel 8.0 with HDR=NO names the columns F1…Fn. IMEX=1 reads mixed-type columns
            ' as text.
            Cn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;" _
                & "Data Source=" & fileName & ";" _
                & "Extended Properties=""Excel 8.0;HDR=NO;IMEX=1"""
            Cn.Open()

            Schema = Cn.GetOleDbSchemaTable(System.Data.OleDb.OleDbSchemaGuid.Tables, _
                                            New Object() {Nothing, Nothing, Nothing, "TABLE"})
            For Each Row In Schema.Rows
                ' Worksheets are listed with a trailing "$", or with "$'" when the name is quoted.
                ' Other schema entries, such as named ranges, are skipped.
                If (Row.Item("TABLE_NAME").ToString.EndsWith("$") OrElse Row.Item("TABLE_NAME").ToString.EndsWith("$'")) Then
                    myTable = New DataTable

                    Dim tableSchema As DataTable = Cn.GetOleDbSchemaTable(System.Data.OleDb.OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, Row("TABLE_NAME").ToString, Nothing})
                    For i = 1 To tableSchema.Rows.Count
                        ' Turns zero-length cells into NULL, so blank cells behave like empty
                        ' values in IsEmptyrow and in the validators.
                        sql.AppendFormat("IIF(LEN(F{0})=0,NULL,F{0}),", i)
                    Next i
                    sql.Remove(sql.Length - 1, 1)
                    Da.SelectCommand = New System.Data.OleDb.OleDbCommand("SELECT " & sql.ToString & " FROM [" & Row.Item("TABLE_NAME").ToString & "] ", Cn)
                    Da.Fill(myTable)

                    ' "EDFTEST$" becomes "EDFTEST", matching the EDD table name.
                    tableName = Row.Item("TABLE_NAME").ToString.TrimEnd().TrimEnd("'"c)
                    myTable.TableName = tableName.TrimEnd("$"c)

                    dataSet.Tables.Add(myTable)
                    ' Clears the column list so the next sheet starts empty.
                    sql.Remove(0, sql.Length)
                End If
            Next

        Catch ex As Exception
            Throw
        Finally
            Cn.Close()
            Cn.Dispose()
        End Try

        Return dataSet

    End Function

    ''' <summary>
    ''' DBNull converts to an empty string, so a row whose values are all null counts as empty.
    ''' </summary>
    Public Shared Function IsEmptyrow(ByVal row As DataRow) As Boolean
        Dim column As DataColumn

        For Each column In row.Table.Columns
            If row(column.ColumnName).ToString <> "" Then
                Return False
            End If
        Next

        Return True
    End Function

    ''
    ''note, unzip file returns temp files and it is our responsibility to delete them. Delete is called
    '' in the load.
    ''
    Public Function LoadZipFile(ByVal zipFilename As String, ByVal efd As EddFormatDefinition) As Boolean

        ' No SharpZipLib means zip and edd files cannot be read.
        If _Assembly Is Nothing Then
            Return (False)
        End If

        Dim filesToDelete As New List(Of String)

        Dim stream As System.IO.Stream = Nothing
        Dim zipFile As Object = Nothing
        Try
            stream = New System.IO.FileStream(zipFilename, FileMode.Open, FileAccess.Read, FileShare.Read)

            Dim zipClass As Type = _Assembly.GetType("ICSharpCode.SharpZipLib.Zip.ZipFile")
            zipFile = Activator.CreateInstance(zipClass, New Object() {stream})

            Dim entryClass As Type = _Assembly.GetType("ICSharpCode.SharpZipLib.Zip.ZipEntry")
            Dim zipEntry As Object = Activator.CreateInstance(entryClass, New Object() {String.Empty})

            Dim callerMode As EddFormatDefinition.EddLoadModes = efd.LoadMode
            ' MergeLoad lets each inner loader add to the tables instead of replacing earlier
            ' parts. The caller's mode is restored before the result is returned.
            efd.LoadMode = EddFormatDefinition.EddLoadModes.MergeLoad
            Dim result As Boolean = True

            ' load the EDFCL first
            For Each zipEntry In CType(zipFile, IEnumerable)
                ' Only the first pass, while EDFCL is still empty, unpacks an EDFCL entry. The
                ' names are compared in upper case.
                If efd.Tables("EDFCL").Rows.Count = 0 AndAlso zipEntry.name.ToString.ToUpper.Contains("EDFCL") Then
                    Dim EDFCLFile As String = Unzip(zipFile, zipEntry)
                    filesToDelete.Add(EDFCLFile)
                    If EarthSoft.EDP.IO.FixedFile.IsFixedFile(EDFCLFile, efd.Tables("EDFCL")) Then
                        If Not EarthSoft.EDP.IO.FixedFile.LoadFile(EDFCLFile, efd.Tables("EDFCL")) Then efd.LoadMode = callerMode : Return False
                    Else
                        Select Case System.IO.Path.GetExtension(zipEntry.Name).ToLower
                            Case ".xls", ".xlsx" : result = result And LoadExcelFile(EDFCLFile, efd)
                            Case ".mdb", ".accdb" : result = result And LoadDatabase(EDFCLFile, efd)
                            Case ".xml" : result = result And LoadXmlFile(EDFCLFile, efd)
                            ' Text loads here ignore the return value, so only the Excel, database
                            ' and XML results affect the outcome.
                            Case Else : EarthSoft.EDP.IO.TextFile.LoadFile(EDFCLFile, efd.Tables("EDFCL"))
                        End Select
                    End If
                End If
            Next
            ' now we have to go through the rest of the tables.
            For Each efdTable As EddTable In efd.Tables
                ' Only tables still empty are filled from the archive, and EDFCL is excluded.
                If Not efdTable.TableName.ToUpper.Contains("EDFCL") And efdTable.Rows.Count = 0 Then

                    For Each zipEntry In CType(zipFile, IEnumerable)
                        ' This match is case-sensitive, unlike the EDFCL pass, so entry names must
                        ' use the table name's exact case.
                        If zipEntry.name.ToString.Contains(efdTable.TableName) Then
                            'naming will match the zip parts
                            Dim tableFile As String
                            tableFile = Unzip(zipFile, zipEntry)


                            filesToDelete.Add(tableFile)
                            'naming will match the EDF parts
                            If EarthSoft.EDP.IO.FixedFile.IsFixedFile(tableFile, efdTable) Then
                                If Not EarthSoft.EDP.IO.FixedFile.LoadFile(tableFile, efdTable) Then efd.LoadMode = callerMode : Return False
                            Else
                                Select Case System.IO.Path.GetExtension(zipEntry.Name).ToLower
                                    Case ".xls", ".xlsx" : result = result And LoadExcelFile(tableFile, efd)
                                    Case ".mdb", ".accdb" : result = result And LoadDatabase(tableFile, efd)
                                    Case ".xml" : result = result And LoadXmlFile(tableFile, efd)
                                    Case Else : EarthSoft.EDP.IO.TextFile.LoadFile(tableFile, efdTable)
                                End Select
                                'none fixed files with naming that matches the EDF parts
                                ' Note...will be overwritten by secondary files as expected (like EDFTEST, EDFTEST2)
                            End If
                        End If
                    Next

                End If
            Next
            efd.LoadMode = callerMode
            Return result

        Catch ex As Exception
            EarthSoft.Common.Message.Show(ex)
        Finally
            ' The zip and stream are closed and a garbage collection runs before the temporary
            ' files are deleted. Delete failures are ignored.
            If zipFile IsNot Nothing Then zipFile.Close()
            If stream IsNot Nothing Then stream.Close()
            System.GC.Collect()
            For Each f As String In filesToDelete
                Try
                    If System.IO.File.Exists(f) Then System.IO.File.Delete(f)
                Catch ex2 As Exception
                End Try
            Next
        End Try

        Return False

    End Function

    ''' <summary>
    ''' The temp file takes the entry's file name, without its folders, as its extension, so the
    ''' entry's own extension still drives the loader choice and the file stays in the temp folder.
    ''' The entry is copied in chunks of up to 1024 bytes until Read returns 0.
    ''' </summary>
    Public Shared Function Unzip(ByVal zipFile As Object, ByVal zipEntry As Object) As String
        '' Create new temp file for each zip entry. Temp files will be deleted later.
        Dim tempFilename As String = System.IO.Path.GetTempFileName
        Dim unzippedFilename As String = System.IO.Path.ChangeExtension(tempFilename, System.IO.Path.GetFileName(CStr(zipEntry.Name)))
        System.IO.File.Delete(tempFilename)

        Dim inputStream As System.IO.Stream = zipFile.GetInputStream(zipEntry)
        Dim outputStream As New BinaryWriter(System.IO.File.OpenWrite(unzippedFilename))

        Dim i As Integer = 0

        Dim buffer(1024) As Byte

        Do
            i = inputStream.Read(buffer, 0, 1024)

            If i = 0 Then
                Exit Do
            Else
                outputStream.Write(buffer, 0, i)
            End If
        Loop

        inputStream.Close()
        outputStream.Close()

        Return unzippedFilename
    End Function

    ''' <summary>
    ''' Reads the whole XML file into a DataSet. Rows are copied into the EDD tables by column name,
    ''' with EDFCL copied first; columns absent from the XML keep their defaults. Errors are shown
    ''' and True is returned in every case.
    ''' </summary>
    Public Shared Function LoadXmlFile(ByVal fileName As String, ByVal efd As EddFormatDefinition) As Boolean

        Dim row As DataRow
        Dim efdTable As EddTable
        Dim dataSet As New DataSet
        Dim dataTable As New DataTable
        Dim newRow As DataRow

        Try

            ' Every table is prepared and tagged with this file name, even tables the XML does not
            ' contain.
            For Each efdTable In efd.Tables
                efdTable.InitializeLoad()
                efdTable.Filename = fileName
            Next

            Dim xmlFile As New FileInfo(fileName)
            If xmlFile.Exists Then
                dataSet.ReadXml(fileName)
            Else
                ' A missing file counts as loaded with nothing in it.
                Return True
            End If

            If dataSet.Tables.Contains("EDFCL") Then
                dataTable = dataSet.Tables("EDFCL")
                efdTable = efd.GetTable(dataTable.TableName)
                If efdTable IsNot Nothing Then
                    For Each row In dataTable.Rows
                        newRow = efdTable.NewRow()
                        For Each column As DataColumn In efdTable.Columns
                            If dataTable.Columns.Contains(column.ColumnName) Then
                                newRow(column) = row(column.ColumnName)
                            End If
                        Next
                        efdTable.Rows.Add(newRow)
                    Next
                End If
            End If
            For Each dataTable In dataSet.Tables
                If dataTable.TableName <> "EDFCL" Then
                    efdTable = efd.GetTable(dataTable.TableName)
                    If efdTable IsNot Nothing Then
                        For Each row In dataTable.Rows
                            newRow = efdTable.NewRow()
                            For Each column As DataColumn In efdTable.Columns
                                If dataTable.Columns.Contains(column.ColumnName) Then
                                    newRow(column) = row(column.ColumnName)
                                End If
                            Next
                            efdTable.Rows.Add(newRow)
                        Next
                    End If
                End If
            Next

        Catch ex As EarthSoft.EDP.CancelLoadException
            ' nothing to do on a cancel load request

        Catch ex As Exception
            EarthSoft.Common.Message.Show(ex)
        Finally
            For Each efdTable In efd.Tables
                efdTable.FinalizeLoad()
            Next
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Opens the Access file and fills each empty EDD table from the source table of the same name,
    ''' with EDFCL loaded first. Any LoadTables failure stops the load and returns False.
    ''' </summary>
    Public Shared Function LoadDatabase(ByVal fileName As String, ByVal efd As EddFormatDefinition) As Boolean

        Using cn As New System.Data.OleDb.OleDbConnection

            cn.ConnectionString = EarthSoft.EDP.IO.MdbFile.GetOleDbConnectionString(fileName)
            cn.Open()

            Dim schema As DataTable = cn.GetOleDbSchemaTable(System.Data.OleDb.OleDbSchemaGuid.Tables, _
                New Object() {Nothing, Nothing, Nothing, "TABLE"})

            ' be sure to load the EDFCL first
            If efd.GetTable("EDFCL").Rows.Count <= 0 Then
                If Not LoadTables(cn, efd.GetTable("EDFCL"), schema) Then Return (False)
            End If

            For Each tableDefinition As DataTable In efd.Tables
                If tableDefinition.TableName <> "EDFCL" Then
                    If tableDefinition.Rows.Count <= 0 Then
                        If Not LoadTables(cn, efd.GetTable(tableDefinition.TableName), schema) Then
                            Return (False)
                        End If
                    End If
                End If
            Next

        End Using
        Return True
    End Function

    ''' <summary>
    ''' Builds a SELECT that lists the EDD columns in order, so that ItemArray adds rows
    ''' positionally.
    ''' </summary>
    Public Shared Function LoadTables(ByVal cn As System.Data.OleDb.OleDbConnection, ByVal edt As EddTable, ByVal tableDef As DataTable) As Boolean
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim da As New System.Data.OleDb.OleDbDataAdapter

        Try
            edt.InitializeLoad()
            edt.Filename = cn.DataSource
            Dim sql As String
            Dim select_clause As New System.Text.StringBuilder
            Dim schema As DataTable = cn.GetOleDbSchemaTable(System.Data.OleDb.OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, edt.TableName, Nothing})
            Dim column As DataColumn

            For Each column In edt.Columns
                If TypeOf (column) Is EddColumn Then
                    If schema.Select("COLUMN_NAME='" & column.ColumnName & "'").Length > 0 Then
                        ' Source columns are cast to text, and null or zero-length values become
                        ' NULL.
                        select_clause.AppendFormat(" IIF(LEN([{0}])=0 OR ISNULL([{0}]),NULL,CSTR([{0}])) AS [{0}],", column.ColumnName)
                    Else
                        ' Columns missing from the source are filled with NULL, which keeps the
                        ' positions aligned.
                        select_clause.AppendFormat(" NULL AS [{0}],", column.ColumnName)
                    End If
                End If
            Next column

            select_clause.Remove(select_clause.Length - 1, 1)

            Dim dt As DataTable
            ' A table absent from the database is skipped and still counts as success.
            If tableDef.Select("TABLE_NAME='" & edt.TableName & "'").Length > 0 Then
                dt = New DataTable(edt.TableName)
                sql = "SELECT" & select_clause.ToString & " FROM [" & edt.TableName & "]"

                With cmd
                    .CommandText = sql
                    .Connection = cn
                End With

                da.SelectCommand = cmd

                da.Fill(dt)

                For Each dr As DataRow In dt.Rows
                    If Not IsEmptyrow(dr) Then edt.Rows.Add(dr.ItemArray)
                Next

            End If

        Catch ex As EarthSoft.EDP.CancelLoadException
            ' nothing to do on a cancel load request

        Catch ex As Exception
            EarthSoft.Common.Message.Show(ex)
            ' Errors are shown and reported as failure. A cancel request instead falls through and
            ' returns True.
            Return False
        Finally
            edt.FinalizeLoad()
        End Try


        Return True
    End Function

End Class

' Stand-in for the EDD processor's host API (namespace EarthSoft.EDP), which cannot be had here.
' It holds only the members that the handlers call, doing the work their callers show: the format
' read from its .xsd, tables that raise the load events, errors kept per cell and per row, lookups,
' relations that match on their key columns, the result checks and the file loaders.
Imports System.IO
Imports System.Xml
Imports System.Xml.Schema

Namespace EarthSoft.EDP

    ''' <summary>
    ''' Files reach a table through EddCustomHandler.Open: ActiveTable, or else the table whose name
    ''' is the longest found in the upper-cased file name, read as fixed-width when
    ''' FixedFile.IsFixedFile accepts the file and as delimited otherwise. Both readers end in
    ''' TextFile.Load, which calls InitializeLoad (clearing rows and kept errors and raising Cleared
    ''' unless LoadMode is MergeLoad, then raising BeforeDataLoad), adds rows through AddRow so the
    ''' change handlers run, and raises AfterDataLoad in a Finally block; a CancelLoadException only
    ''' stops the row loop. Checks keep codes through AddError, which skips codes that EddError
    ''' disables, rows whose first cell starts with a comment indicator, and pairs already kept.
    ''' </summary>
    Public Enum EddErrors
        ERR1 = 1
        ERR2
        ERR3
        ERR4
        ERR5
        ERR6
        ERR7
        ERR8
        ERR9
        ERR01 = 1
        ERR02
        ERR03
        ERR04
        ERR05
        ERR06
        ERR07
        ERR08
        ERR09
        ERR10 = 10
        ERR11
        ERR12
        ERR13
        ERR14
        ERR15
        ERR16
        ERR17
        ERR18
        ERR19
        ERR20
        ERR21
        ERR22
        ERR23
        ERR24
        ERR25
        ERR26
        ERR27
        ERR28
        ERR29
        ERR30
        ERR31
        ERR32
        ERR33
        ERR34
        ERR35
        ERR36
        ERR37
        ERR38
        ERR39
        ERR40
        ERR41
        ERR42
        ERR43
        ERR44
        ERR45
        ERR46
        ERR47
        ERR48
        ERR65 = 65
        ERR66
        ERR69 = 69
        ERR74 = 74
        _001 = 101
        _002
        _003
        _004
        _005
        _006
        _007
        _008
        _009
        _010
        _011
        _012
        _013
        _014
        _015
        _016
        _017
        _018
        _019
        _020
        _021
        _022
        _065 = 165
        _066
        ERR09_or_ERR10 = 1009
        ERR12_or_ERR13 = 1012
        ERR37_or_ERR38 = 1037
        CustomError1 = 2001
        CustomError2
        CustomError3
        CustomError4
        CustomError5
        CustomError6
        CustomError7
        CustomError8
        CustomError9
        CustomError10
        CustomError11
        CustomError12
        CustomError13
        EDF01 = 3001
        EDF02
        EDDError = 4001
        EDDInvalidRangeError
        EDDLookupViolationError
        EDDReviewerWarning
        EDDValueNotDefined
        MissingValue
        ResultOutOfBaselineRange
        QA_V09_CollectDtGte = 5001
        QA_V20_ResultReqd
        QA_V22_AnalysisDtGte
        QA_V23_SdgFormat
        QC_V01_PercentMoisRequired
        QC_V02_DetectFlagRequiredTic
        QC_V03_DatumUnitRequired
        QC_V05_ReportDetecLimitValueRequired
        QC_V06_SampleResultType
        QC_V07_SampleDiluteFactorGtEqual1
        QC_V10_ParentSampleCodeRequired
        QC_V11_SampleDateRequired
        QC_V12_StartDepthRequired
        QC_V13_EndDepthGtStartDepth
        QC_V14_LabNameCodeRequired
        QC_V15_LabSampleIdRequired
        QC_V16_ResultUnitRequired
        QC_V17_DetectLimitUnitRequired
        QC_V18_DepthUnitRequired
        QC_V19_SampleTimeRequired
        QC_VXX_DataRequired
        QL_V20_SampleLocCodeCheck
        QL_V21_SpikeVerify
        QL_V24_DupResultLcl
        QV_V08_SubsampleAmountExists
    End Enum

    ''' <summary>The host's switch board of error codes: a disabled code is not raised.</summary>
    Public Class EddError
        Public Enum ErrorStatus
            Enabled
            Disabled
        End Enum

        Private ReadOnly _Status As New Dictionary(Of EddErrors, ErrorStatus)

        Public Sub SetStatus(ByVal code As EddErrors, ByVal status As ErrorStatus)
            _Status(code) = status
        End Sub

        Public Function GetStatus(ByVal code As EddErrors) As ErrorStatus
            Dim status As ErrorStatus = ErrorStatus.Enabled
            _Status.TryGetValue(code, status)
            Return status
        End Function
    End Class

    Public Class CancelLoadException
        Inherits Exception
    End Class

    Public Structure TestAlternateKey
        Public sample_id As Integer
        Public analytic_method As String
        Public analysis_date As Date
        Public fraction As String
        Public column_number As String
        Public test_type As String
    End Structure

    ''' <summary>The package: reference and target tables, and the database connection (Nothing without one).</summary>
    Public Class EddPackage
        Inherits DataSet
        Public Connection As EarthSoft.Common.Data.Connection
    End Class

    ''' <summary>A column's lookup: a view of a package table sorted on its key column.</summary>
    Public Class EddLookup
        Inherits DataView

        Public Sub New(ByVal table As DataTable, ByVal keyColumn As String)
            MyBase.New(table, "", keyColumn, DataViewRowState.CurrentRows)
        End Sub
    End Class

    Public Class EddColumn
        Inherits DataColumn

        Private _Lookup As EddLookup

        Public Sub New(ByVal name As String, ByVal type As Type)
            MyBase.New(name, type)
        End Sub

        ''' <summary>The package table named by the format's "lookup" property, keyed on "lookupkey" (else this column's name).</summary>
        Public Property Lookup As EddLookup
            Get
                If _Lookup Is Nothing AndAlso ExtendedProperties.Contains("lookup") Then
                    Dim efd As EddFormatDefinition = TryCast(Table.DataSet, EddFormatDefinition)
                    Dim name As String = ExtendedProperties("lookup")
                    If efd IsNot Nothing AndAlso efd.package IsNot Nothing AndAlso efd.package.Tables.Contains(name) Then
                        Dim key As String = If(ExtendedProperties.Contains("lookupkey"), ExtendedProperties("lookupkey"), ColumnName)
                        _Lookup = New EddLookup(efd.package.Tables(name), key)
                    End If
                End If
                Return _Lookup
            End Get
            Set(ByVal value As EddLookup)
                _Lookup = value
            End Set
        End Property

        ''' <summary>True when the value converts to the column's type and, where there is a lookup, is one of its keys.</summary>
        Public Function Validate(ByVal value As Object, ByVal err As EddError) As Boolean
            If value Is Nothing OrElse IsDBNull(value) OrElse value.ToString.Length = 0 Then Return True
            Try
                Convert.ChangeType(value, DataType, Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                Return False
            End Try
            Return Lookup Is Nothing OrElse Lookup.Find(value) >= 0
        End Function
    End Class

    ''' <summary>A relation that finds parent and child rows by the values of its key columns, so rows of another table that share the key work too.</summary>
    Public Class EddRelation
        Inherits DataRelation

        Public Sub New(ByVal name As String, ByVal parentColumns As DataColumn(), ByVal childColumns As DataColumn())
            MyBase.New(name, parentColumns, childColumns, False)
        End Sub

        Private Shared Function Matching(ByVal table As DataTable, ByVal keys As DataColumn(), ByVal row As DataRow, ByVal rowKeys As DataColumn()) As DataRow()
            Dim found As New List(Of DataRow)
            For Each candidate As DataRow In table.Rows
                If candidate.RowState = DataRowState.Deleted Then Continue For
                Dim same As Boolean = True
                For i As Integer = 0 To keys.Length - 1
                    Dim value As Object = row(rowKeys(i).ColumnName)
                    If IsDBNull(value) OrElse Not value.Equals(candidate(keys(i))) Then same = False : Exit For
                Next
                If same Then found.Add(candidate)
            Next
            Return found.ToArray
        End Function

        Public Function GetParentRow(ByVal row As DataRow) As DataRow
            Dim rows As DataRow() = Matching(ParentTable, ParentColumns, row, ChildColumns)
            Return If(rows.Length > 0, rows(0), Nothing)
        End Function

        Public Function GetChildRows(ByVal row As DataRow) As DataRow()
            Return Matching(ChildTable, ChildColumns, row, ParentColumns)
        End Function
    End Class

    Public Class EddTable
        Inherits DataTable

        Public Event BeforeDataLoad(ByVal eddTable As EddTable)
        Public Event AfterDataLoad(ByVal eddTable As EddTable)
        Public Event Cleared(ByVal eddTable As EddTable)

        Public Filename As String = ""
        ''' <summary>Error codes per row; the column is Nothing for a code on the whole row.</summary>
        Public ReadOnly Errors As New Dictionary(Of DataRow, List(Of KeyValuePair(Of DataColumn, EddErrors)))

        Public Sub New()
        End Sub

        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub

        Protected Overrides Function CreateInstance() As DataTable
            Return New EddTable
        End Function

        Public Sub InitializeLoad()
            Dim efd As EddFormatDefinition = TryCast(DataSet, EddFormatDefinition)
            If efd Is Nothing OrElse efd.LoadMode <> EddFormatDefinition.EddLoadModes.MergeLoad Then
                Clear()
                Errors.Clear()
                RaiseEvent Cleared(Me)
            End If
            RaiseEvent BeforeDataLoad(Me)
        End Sub

        Public Sub FinalizeLoad()
            RaiseEvent AfterDataLoad(Me)
        End Sub

        ''' <summary>Runs every check again: ColumnChanged for each cell, then RowChanged for each row.</summary>
        Public Sub Refresh()
            For Each row As DataRow In Rows.Cast(Of DataRow).ToArray
                For Each column As DataColumn In Columns
                    OnColumnChanged(New DataColumnChangeEventArgs(row, column, row(column)))
                Next
                OnRowChanged(New DataRowChangeEventArgs(row, DataRowAction.Change))
            Next
        End Sub

        ''' <summary>Adds a row cell by cell in the format's column order, so each cell raises ColumnChanged and the row RowChanged.</summary>
        Public Function AddRow(ByVal values As IList(Of String), ByVal columns As IList(Of DataColumn)) As DataRow
            Dim row As DataRow = NewRow()
            For Each i As Integer In Enumerable.Range(0, Math.Min(values.Count, columns.Count)).Where(Function(n) columns(n) IsNot Nothing).OrderBy(Function(n) columns(n).Ordinal)
                If values(i).Trim.Length > 0 Then row(columns(i)) = values(i).Trim
            Next
            Rows.Add(row)
            Return row
        End Function
    End Class

    Public Class EddFormatDefinition
        Inherits DataSet

        Public Enum EddLoadModes
            ReplaceLoad
            MergeLoad
        End Enum

        Public LoadMode As EddLoadModes = EddLoadModes.ReplaceLoad
        Public package As EddPackage
        Public Schema As XmlSchema
        Public EddFilename As String = ""
        Public CustomHandler As EddCustomHandler
        Private _CommentIndicator As String() = New String() {"#"}

        ''' <summary>Reads the format: its tables and columns, the columns' properties (lookup, width), its relations and the handler it names.</summary>
        Public Sub New(ByVal xsdFile As String)
            Dim schemas As New XmlSchemaSet
            Schema = schemas.Add(Nothing, New Uri(Path.GetFullPath(xsdFile)).AbsoluteUri)
            schemas.Compile()
            Dim plain As New DataSet
            plain.ReadXmlSchema(xsdFile)
            DataSetName = plain.DataSetName
            For Each key As Object In plain.ExtendedProperties.Keys
                ExtendedProperties(key) = plain.ExtendedProperties(key)
            Next
            For Each source As DataTable In plain.Tables
                Dim table As New EddTable(source.TableName)
                For Each col As DataColumn In source.Columns
                    Dim column As New EddColumn(col.ColumnName, col.DataType)
                    For Each key As Object In col.ExtendedProperties.Keys
                        column.ExtendedProperties(key) = col.ExtendedProperties(key)
                    Next
                    table.Columns.Add(column)
                Next
                Tables.Add(table)
            Next
            For Each relation As DataRelation In plain.Relations
                Relations.Add(New EddRelation(relation.RelationName,
                    relation.ParentColumns.Select(Function(c) Tables(c.Table.TableName).Columns(c.ColumnName)).ToArray,
                    relation.ChildColumns.Select(Function(c) Tables(c.Table.TableName).Columns(c.ColumnName)).ToArray))
            Next
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Schema.Id
            End Get
        End Property

        ''' <summary>The handler's comment indicator where it sets one, else the format's.</summary>
        Public Property CommentIndicator As String()
            Get
                If CustomHandler IsNot Nothing AndAlso CustomHandler.CommentIndicator IsNot Nothing Then Return CustomHandler.CommentIndicator
                Return _CommentIndicator
            End Get
            Set(ByVal value As String())
                _CommentIndicator = value
            End Set
        End Property

        Public Function GetTable(ByVal name As String) As EddTable
            Return Tables(name)
        End Function

        Public Function SignAndSave(ByVal filename As String, ByVal user As String, ByVal hashedPassword As String) As Boolean
            Using stream As New FileStream(filename, FileMode.Create)
                Return SignAndSave(stream, user, hashedPassword)
            End Using
        End Function

        ''' <summary>Writes the EDD as a zip: one comma-delimited file a table, and a signature entry with the user, the hashed password and a SHA-256 of the files.</summary>
        Public Function SignAndSave(ByVal stream As Stream, ByVal user As String, ByVal hashedPassword As String) As Boolean
            Using zip As New Compression.ZipArchive(stream, Compression.ZipArchiveMode.Create, True),
                  sha As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create()
                For Each table As DataTable In Tables
                    If table.Rows.Count = 0 Then Continue For
                    Dim content As New System.Text.StringBuilder(String.Join(",", table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)) & vbCrLf)
                    For Each row As DataRow In table.Rows
                        content.Append(String.Join(",", row.ItemArray.Select(Function(v) """" & v.ToString.Replace("""", """""") & """")) & vbCrLf)
                    Next
                    Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(content.ToString)
                    sha.TransformBlock(bytes, 0, bytes.Length, Nothing, 0)
                    Using entry As Stream = zip.CreateEntry(String.Format("{0}.{1}.txt", Schema.Id, table.TableName)).Open()
                        entry.Write(bytes, 0, bytes.Length)
                    End Using
                Next
                sha.TransformFinalBlock(New Byte() {}, 0, 0)
                Using writer As New StreamWriter(zip.CreateEntry("signature.txt").Open())
                    writer.WriteLine("user=" & user)
                    writer.WriteLine("password=" & hashedPassword)
                    writer.WriteLine("sha256=" & BitConverter.ToString(sha.Hash).Replace("-", ""))
                    writer.WriteLine("signed=" & DateTime.Now.ToString("s"))
                End Using
            End Using
            Return True
        End Function
    End Class

    ''' <summary>The base of the format handlers: the host calls these members.</summary>
    Public Class EddCustomHandler
        Protected _Err As EddError
        Public CommentIndicator As String()
        Public edpSubmit As Object = New EarthSoft.enterprise.earthsoft.com.edpSubmit()

        Public Overridable Property Err As EddError
            Get
                Return _Err
            End Get
            Set(ByVal value As EddError)
                _Err = value
            End Set
        End Property

        Public Overridable ReadOnly Property edpSubmit_Url As String
            Get
                Return ""
            End Get
        End Property

        Public Overridable Sub AddDataHandlers(ByRef Efd As EddFormatDefinition)
        End Sub

        Public Overridable Function ErrorMessage(ByVal err As EddErrors) As String
            Select Case err
                Case EddErrors.ERR65 : Return "The related record cannot be found. (65)"
                Case EddErrors.ERR66 : Return "A required value is missing. (66)"
                Case EddErrors.MissingValue : Return "A required value is missing."
                Case EddErrors.EDDLookupViolationError : Return "The value is not in the valid value list."
                Case EddErrors.EDDInvalidRangeError : Return "The value is outside the valid range."
                Case Else : Return String.Format("Check {0} failed.", err)
            End Select
        End Function

        Public Overridable Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        End Sub

        Public Overridable Sub Grid_AfterCellListCloseUp(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        End Sub

        Public Overridable Sub Grid_BeforeCellListDropDown(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        End Sub

        Public Overridable Sub Grid_ClickCellButton(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        End Sub

        Public Overridable Sub SetupOpenFileDialog(ByVal dialog As Object, ByVal FormatName As String)
        End Sub

        ''' <summary>Loads one delimited or fixed-width file into ActiveTable, else into the table whose name the file name holds.</summary>
        Public Overridable Function Open(ByVal filename As String, ByRef Efd As EddFormatDefinition, Optional ByVal ActiveTable As String = "") As Boolean
            Dim table As EddTable = Nothing
            If ActiveTable.Length > 0 Then
                table = Efd.Tables(ActiveTable)
            Else
                Dim file As String = Path.GetFileNameWithoutExtension(filename).ToUpper
                For Each candidate As EddTable In Efd.Tables
                    If file.Contains(candidate.TableName.ToUpper) AndAlso (table Is Nothing OrElse candidate.TableName.Length > table.TableName.Length) Then table = candidate
                Next
            End If
            If table Is Nothing Then Return False
            Efd.EddFilename = filename
            If IO.FixedFile.IsFixedFile(filename, table) Then Return IO.FixedFile.LoadFile(filename, table)
            Return IO.TextFile.LoadFile(filename, table)
        End Function

        Public Overridable Function PopulatePreSamplingEdd(ByVal Efd As EddFormatDefinition, ByVal Pkg As EddPackage, ByVal TaskCode As String, ByVal FieldOrLab As String) As String
            Return String.Empty
        End Function

        ''' <summary>The remap code under which Remap looks values up in the package's rt_remap.</summary>
        Public Overridable Function RemapCode(ByVal sourceColumn As String, ByVal eddRow As DataRow, ByVal targetColumn As String, ByVal targetRow As DataRow) As String
            Return String.Empty
        End Function

        ''' <summary>The internal value that the package's rt_remap gives for this value under RemapCode, else the value itself.</summary>
        Public Function Remap(ByVal value As String, ByVal sourceColumn As String, ByVal eddRow As DataRow, ByVal targetColumn As String, ByVal targetRow As DataRow) As String
            Dim remaps As DataTable = targetRow.Table.DataSet.Tables("rt_remap")
            If remaps Is Nothing Then Return value
            Dim code As String = RemapCode(sourceColumn, eddRow, targetColumn, targetRow)
            For Each row As DataRow In remaps.Rows
                If row("remap_code").ToString = code AndAlso row("column_name").ToString = targetColumn AndAlso row("external_value").ToString = value Then Return row("internal_value").ToString
            Next
            Return value
        End Function

        ''' <summary>The sample_id of the row's sys_sample_code in the target's dt_sample, else -1.</summary>
        Public Function GetSampleId(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Integer
            Dim rows As DataRow() = targetRow.Table.DataSet.Tables("dt_sample").Select("sys_sample_code = '" & eddRow("sys_sample_code").ToString.Replace("'", "''") & "'")
            Return If(rows.Length > 0, CInt(rows(0)("sample_id")), -1)
        End Function

        ''' <summary>Keeps the code on the cell (on the row where column is Nothing), unless the code is disabled or the row is a comment.</summary>
        Public Sub AddError(ByVal row As DataRow, ByVal column As DataColumn, ByVal code As EddErrors)
            If _Err IsNot Nothing AndAlso _Err.GetStatus(code) = EddError.ErrorStatus.Disabled Then Return
            Dim efd As EddFormatDefinition = TryCast(row.Table.DataSet, EddFormatDefinition)
            If efd IsNot Nothing AndAlso efd.CommentIndicator.Any(Function(c) row(0).ToString.StartsWith(c)) Then Return
            Dim errors As Dictionary(Of DataRow, List(Of KeyValuePair(Of DataColumn, EddErrors))) = CType(row.Table, EddTable).Errors
            If Not errors.ContainsKey(row) Then errors(row) = New List(Of KeyValuePair(Of DataColumn, EddErrors))
            Dim item As New KeyValuePair(Of DataColumn, EddErrors)(column, code)
            If Not errors(row).Contains(item) Then errors(row).Add(item)
        End Sub

        Public Sub AddError(ByVal row As DataRow, ByVal code As EddErrors)
            AddError(row, Nothing, code)
        End Sub

        Public Sub RemoveError(ByVal row As DataRow, ByVal column As DataColumn, ByVal code As EddErrors)
            Dim errors As Dictionary(Of DataRow, List(Of KeyValuePair(Of DataColumn, EddErrors))) = CType(row.Table, EddTable).Errors
            If errors.ContainsKey(row) Then errors(row).Remove(New KeyValuePair(Of DataColumn, EddErrors)(column, code))
        End Sub

        Public Sub RemoveError(ByVal row As DataRow, ByVal code As EddErrors)
            RemoveError(row, Nothing, code)
        End Sub
    End Class

End Namespace

Namespace EarthSoft.EDP.Checks

    ''' <summary>Result checks that several formats share.</summary>
    Public Class Result
        Private ReadOnly _Handler As EddCustomHandler

        Public Sub New(ByVal handler As EddCustomHandler)
            _Handler = handler
        End Sub

        ''' <summary>Each qualifier in the cell (letters, or codes split by commas, spaces or semicolons) must be in the column's lookup.</summary>
        Public Sub VerifyQualifiers(ByVal e As DataColumnChangeEventArgs)
            Dim column As EddColumn = TryCast(e.Column, EddColumn)
            Dim lookup As EddLookup = If(column Is Nothing, Nothing, column.Lookup)
            Dim valid As Boolean = True
            If lookup IsNot Nothing Then
                For Each code As String In e.Row(e.Column).ToString.Split(New Char() {","c, " "c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                    If lookup.Find(code) < 0 AndAlso code.Any(Function(c) lookup.Find(c.ToString) < 0) Then valid = False
                Next
            End If
            If valid Then
                _Handler.RemoveError(e.Row, e.Column, EddErrors.EDDLookupViolationError)
            Else
                _Handler.AddError(e.Row, e.Column, EddErrors.EDDLookupViolationError)
            End If
        End Sub

        Public Sub qc_spike_measured_NotLessThan_qc_original_conc(ByVal e As DataColumnChangeEventArgs)
            NotLessThan(e.Row, "qc_spike_measured", "qc_original_conc")
        End Sub

        Public Sub qc_dup_spike_measured_NotLessThan_qc_dup_original_conc(ByVal e As DataColumnChangeEventArgs)
            NotLessThan(e.Row, "qc_dup_spike_measured", "qc_dup_original_conc")
        End Sub

        Private Sub NotLessThan(ByVal row As DataRow, ByVal measured As String, ByVal original As String)
            Dim m, o As Double
            If Double.TryParse(row(measured).ToString, m) AndAlso Double.TryParse(row(original).ToString, o) AndAlso m < o Then
                _Handler.AddError(row, row.Table.Columns(measured), EddErrors.EDDInvalidRangeError)
            Else
                _Handler.RemoveError(row, row.Table.Columns(measured), EddErrors.EDDInvalidRangeError)
            End If
        End Sub
    End Class

End Namespace

Namespace EarthSoft.EDP.IO

    ''' <summary>Delimited EDD files: comma, or tab where the first line holds one; a first line of column names maps the columns, else they go by position.</summary>
    Public Class TextFile
        Public Shared Function LoadFile(ByVal filename As String, ByVal table As EddTable) As Boolean
            Dim lines As String() = NonBlankLines(filename)
            Dim delimiter As Char = If(lines.Length > 0 AndAlso lines(0).Contains(vbTab), ControlChars.Tab, ","c)
            Dim columns As IList(Of DataColumn) = table.Columns.Cast(Of DataColumn).ToList
            If lines.Length > 0 AndAlso Split(lines(0), delimiter).All(Function(h) table.Columns.Contains(h.Trim)) Then
                columns = Split(lines(0), delimiter).Select(Function(h) table.Columns(h.Trim)).ToList
                lines = lines.Skip(1).ToArray
            End If
            Return Load(filename, table, lines.Select(Function(l) Split(l, delimiter)), columns)
        End Function

        ''' <summary>The file's lines that are not blank.</summary>
        Friend Shared Function NonBlankLines(ByVal filename As String) As String()
            Return System.IO.File.ReadAllLines(filename).Where(Function(l) l.Trim.Length > 0).ToArray
        End Function

        ''' <summary>Loads the rows into the table between its load events; a CancelLoadException ends the load.</summary>
        Friend Shared Function Load(ByVal filename As String, ByVal table As EddTable, ByVal rows As IEnumerable(Of List(Of String)), ByVal columns As IList(Of DataColumn)) As Boolean
            table.Filename = filename
            table.InitializeLoad()
            Try
                For Each values As List(Of String) In rows
                    table.AddRow(values, columns)
                Next
            Catch ex As CancelLoadException
            Finally
                table.FinalizeLoad()
            End Try
            Return True
        End Function

        ''' <summary>Splits a line on the delimiter; a field in double quotes may hold it.</summary>
        Friend Shared Function Split(ByVal line As String, ByVal delimiter As Char) As List(Of String)
            Dim fields As New List(Of String)
            Dim field As New Text.StringBuilder
            Dim quoted As Boolean = False
            For i As Integer = 0 To line.Length - 1
                Dim c As Char = line(i)
                If c = """"c Then
                    If quoted AndAlso i + 1 < line.Length AndAlso line(i + 1) = """"c Then field.Append(c) : i += 1 Else quoted = Not quoted
                ElseIf c = delimiter AndAlso Not quoted Then
                    fields.Add(field.ToString) : field.Clear()
                Else
                    field.Append(c)
                End If
            Next
            fields.Add(field.ToString)
            Return fields
        End Function
    End Class

    ''' <summary>Fixed-width EDD files: each column of the format has a "width" property; a file is fixed when every line is that long and has no comma or tab.</summary>
    Public Class FixedFile
        Private Shared Function Widths(ByVal table As EddTable) As Integer()
            Return table.Columns.Cast(Of DataColumn).Select(Function(c) If(c.ExtendedProperties.Contains("width"), CInt(c.ExtendedProperties("width")), 0)).ToArray
        End Function

        Public Shared Function IsFixedFile(ByVal filename As String, ByVal table As EddTable) As Boolean
            Dim w As Integer() = Widths(table)
            If w.Contains(0) Then Return False
            Dim lines As String() = TextFile.NonBlankLines(filename)
            Return lines.Length > 0 AndAlso lines.All(Function(l) l.TrimEnd.Length <= w.Sum AndAlso l.Length > w.Sum - w.Last AndAlso Not l.Contains(",") AndAlso Not l.Contains(vbTab))
        End Function

        Public Shared Function LoadFile(ByVal filename As String, ByVal table As EddTable) As Boolean
            Dim w As Integer() = Widths(table)
            Dim starts As Integer() = Enumerable.Range(0, w.Length).Select(Function(i) w.Take(i).Sum).ToArray
            Dim rows = TextFile.NonBlankLines(filename).Select(Function(line) starts.Select(Function(start, i) If(start < line.Length, line.Substring(start, Math.Min(w(i), line.Length - start)), "")).ToList)
            Return TextFile.Load(filename, table, rows, table.Columns.Cast(Of DataColumn).ToList)
        End Function
    End Class

    Public Class MdbFile
        Public Shared Function GetOleDbConnectionString(ByVal filename As String) As String
            Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & filename
        End Function
    End Class

End Namespace

Namespace EarthSoft.enterprise.earthsoft.com

    ''' <summary>The host's submission service, a sign-in service that is not rebuilt here: it accepts no user.</summary>
    Public Class edpSubmit
        Public Function authenticateUser(ByVal user As String, ByVal password As String) As String
            Return Nothing
        End Function

        Public Sub sendBytes(ByVal sessionId As String, ByVal offset As Integer, ByVal count As Integer, ByVal buffer As Byte())
            Throw New InvalidOperationException("No submission service is here.")
        End Sub

        Public Sub sendBytesFinal(ByVal sessionId As String, ByVal filename As String, ByVal checksum As String)
            Throw New InvalidOperationException("No submission service is here.")
        End Sub
    End Class

End Namespace

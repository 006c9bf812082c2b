' The example that plays the host: it reads a format, creates the handler the format names, loads
' EDD files through it and prints the errors; each option hands the user's input to the handler's
' own code and prints what comes back.
Imports System.IO
Imports System.Reflection
Imports EarthSoft.EDP
Imports Infragistics.Win.UltraWinGrid

Public Class Host
    Public ReadOnly Efd As EddFormatDefinition
    Public ReadOnly Handler As EddCustomHandler

    ''' <summary>Reads the format and the package (a DataSet XML file, or none), connects where EDD_CONNECTION is set, and sets up the handler.</summary>
    Public Sub New(ByVal xsdFile As String, Optional ByVal packageFile As String = "")
        Efd = New EddFormatDefinition(xsdFile)
        Efd.package = New EddPackage
        If packageFile.Length > 0 Then Efd.package.ReadXml(packageFile, XmlReadMode.ReadSchema)
        Dim connection As String = Environment.GetEnvironmentVariable("EDD_CONNECTION")
        If Not String.IsNullOrEmpty(connection) Then
            Efd.package.Connection = New EarthSoft.Common.Data.Connection(connection, Environment.GetEnvironmentVariable("EDD_FACILITY"))
        End If
        Handler = Activator.CreateInstance(Type.GetType(Efd.ExtendedProperties("handler"), True))
        Efd.CustomHandler = Handler
        Handler.Err = New EddError
        Handler.AddDataHandlers(Efd)
    End Sub

    ''' <summary>
    ''' Loads each file through the handler's Open (the files of a folder in the order of the format's
    ''' tables that their names hold), then refreshes each table once.
    ''' </summary>
    Public Sub Load(ByVal ParamArray paths As String())
        Dim order As Func(Of String, Integer) = Function(file) Efd.Tables.Cast(Of DataTable).TakeWhile(Function(t) Not Path.GetFileName(file).ToUpper.Contains(t.TableName.ToUpper)).Count
        For Each item As String In paths
            For Each file As String In If(Directory.Exists(item), Directory.GetFiles(item).OrderBy(order).ThenBy(Function(f) f), {item})
                Handler.Open(file, Efd)
            Next
        Next
        For Each table As EddTable In Efd.Tables
            table.Refresh()
        Next
    End Sub

    ''' <summary>Every error: table, row, column (or the whole row), code and the handler's text.</summary>
    Public Function Errors() As List(Of String)
        Dim lines As New List(Of String)
        For Each table As EddTable In Efd.Tables
            For i As Integer = 0 To table.Rows.Count - 1
                If Not table.Errors.ContainsKey(table.Rows(i)) Then Continue For
                For Each item As KeyValuePair(Of DataColumn, EddErrors) In table.Errors(table.Rows(i))
                    lines.Add(String.Format("{0} row {1} {2} {3}: {4}", table.TableName, i + 1,
                        If(item.Key Is Nothing, "(row)", item.Key.ColumnName), item.Value, Handler.ErrorMessage(item.Value)))
                Next
            Next
        Next
        Return lines
    End Function

    Private Function Cell(ByVal grid As UltraGrid, ByVal row As Integer, ByVal column As String) As UltraGridCell
        Return grid.Row(Efd.Tables(grid.Name).Rows(row - 1)).Cells(column)
    End Function

    ''' <summary>A grid edit: the cell's value is set, then the handler's Grid_AfterCellUpdate.</summary>
    Public Sub Edit(ByVal table As String, ByVal row As Integer, ByVal column As String, ByVal value As String)
        Dim grid As New UltraGrid(Efd.Tables(table))
        Dim target As UltraGridCell = Cell(grid, row, column)
        Rechecked.Clear()
        target.Value = If(value.Length > 0, value, Nothing)
        Handler.Grid_AfterCellUpdate(grid, New CellEventArgs(target), Me)
    End Sub

    ''' <summary>A pick from the column's drop-down list: the lookup row whose key is value.</summary>
    Public Sub Pick(ByVal table As String, ByVal row As Integer, ByVal column As String, ByVal value As String)
        Dim grid As New UltraGrid(Efd.Tables(table))
        Dim target As UltraGridCell = Cell(grid, row, column)
        Dim lookup As EddLookup = CType(Efd.Tables(table).Columns(column), EddColumn).Lookup
        Dim found As Integer = lookup.Find(value)
        If found < 0 Then Throw New ArgumentException(value & " is not in the list of " & column)
        Rechecked.Clear()
        target.Column.ValueList = New UltraDropDown With {.SelectedRow = New UltraGrid(lookup.Table).Row(lookup(found).Row)}
        target.Value = value
        Handler.Grid_AfterCellListCloseUp(grid, New CellEventArgs(target), Me)
        Handler.Grid_AfterCellUpdate(grid, New CellEventArgs(target), Me)
    End Sub

    ''' <summary>A click on the cell's button.</summary>
    Public Sub Button(ByVal table As String, ByVal row As Integer, ByVal column As String)
        Dim grid As New UltraGrid(Efd.Tables(table))
        Rechecked.Clear()
        Handler.Grid_ClickCellButton(grid, New CellEventArgs(Cell(grid, row, column)), Me)
    End Sub

    ''' <summary>The cells that the handler had re-checked since the last grid action.</summary>
    Public ReadOnly Rechecked As New List(Of String)

    ''' <summary>The grid's re-check of a cell: its value is committed again, which raises ColumnChanged.</summary>
    Public Sub AfterCellUpdate(ByVal sender As Object, ByVal cell As UltraGridCell, ByVal ParamArray more As Object())
        Rechecked.Add(cell.Column.Key)
        cell.Value = cell.Value
    End Sub

    ''' <summary>A row's filled cells, as the grid shows them.</summary>
    Public Shared Function Filled(ByVal row As DataRow) As String
        Return String.Join(" ", row.Table.Columns.Cast(Of DataColumn).Where(Function(c) Not row.IsNull(c)).Select(Function(c) c.ColumnName & "=" & row(c).ToString))
    End Function

    ''' <summary>
    ''' Calls the handler's public function on each row of the table, with a new row of the target
    ''' table when it takes two. A target given as TABLE.COLUMN is mapped as the host maps: the
    ''' result goes into that column and the row is added to its table.
    ''' </summary>
    Public Function Map(ByVal table As String, ByVal functionName As String, Optional ByVal target As String = "") As List(Of String)
        Dim method As MethodInfo = Handler.GetType.GetMethod(functionName)
        Dim targetColumn As String = If(target.Contains("."), target.Substring(target.IndexOf(".") + 1), "")
        If targetColumn.Length > 0 Then target = target.Substring(0, target.IndexOf("."))
        Dim lines As New List(Of String)
        For Each row As DataRow In Efd.Tables(table).Rows
            Dim targetRow As DataRow = If(target.Length > 0, Efd.package.Tables(target).NewRow, Nothing)
            Dim args As Object() = If(method.GetParameters.Length = 2, {row, targetRow}, {row})
            Dim result As Object
            Try
                result = method.Invoke(Handler, args)
                If targetColumn.Length > 0 Then
                    targetRow(targetColumn) = If(result, DBNull.Value)
                    targetRow.Table.Rows.Add(targetRow)
                End If
            Catch ex As TargetInvocationException
                result = "threw " & ex.InnerException.Message
            End Try
            Dim written As String = If(targetRow Is Nothing, "", Filled(targetRow))
            lines.Add(String.Format("{0} => {1}{2}", functionName, If(result Is Nothing, "Nothing", result.ToString), If(written.Length > 0, "  [" & written & "]", "")))
        Next
        Return lines
    End Function

    ''' <summary>The pre-sampling EDD: its name, then every filled table.</summary>
    Public Function PreSample(ByVal task As String, ByVal fieldOrLab As String) As List(Of String)
        Dim lines As New List(Of String) From {Handler.PopulatePreSamplingEdd(Efd, Efd.package, task, fieldOrLab)}
        For Each table As DataTable In Efd.Tables
            For Each row As DataRow In table.Rows
                lines.Add(table.TableName & ": " & String.Join(",", row.ItemArray))
            Next
        Next
        Return lines
    End Function
End Class

Module EddRun
    Function Main(ByVal args As String()) As Integer
        If args.Length = 0 Then
            Console.WriteLine("usage: EddRun FORMAT.xsd [--package FILE] [--edit|--pick TABLE ROW COLUMN VALUE] [--button TABLE ROW COLUMN] [--map TABLE FUNCTION [TARGET]] [--choose] [--presample TASK field|lab] [--sign] [--edge] FILE|FOLDER...")
            Return 2
        End If
        If args.Contains("--edge") AndAlso Not AppDomain.CurrentDomain.FriendlyName.StartsWith("EDGE") Then
            Return AppDomain.CreateDomain("EDGE").ExecuteAssembly(Assembly.GetExecutingAssembly.Location, args)
        End If
        Dim options As New List(Of String())
        Dim files As New List(Of String)
        Dim packageFile As String = ""
        Dim i As Integer = 1
        While i < args.Length
            Dim count As Integer = 0
            Select Case args(i)
                Case "--package" : packageFile = args(i + 1) : count = 1
                Case "--edit", "--pick" : count = 4
                Case "--button" : count = 3
                Case "--map" : count = If(i + 3 < args.Length AndAlso Not args(i + 3).StartsWith("--") AndAlso Not File.Exists(args(i + 3)) AndAlso Not Directory.Exists(args(i + 3)), 3, 2)
                Case "--presample" : count = 2
                Case "--choose", "--sign", "--edge"
                Case Else : files.Add(args(i))
            End Select
            If args(i).StartsWith("--") AndAlso args(i) <> "--package" Then options.Add(args.Skip(i).Take(count + 1).ToArray)
            i += count + 1
        End While

        Dim host As New Host(args(0), packageFile)
        If options.Any(Function(o) o(0) = "--choose") Then
            Dim dialog As New Windows.Forms.OpenFileDialog
            host.Handler.SetupOpenFileDialog(dialog, host.Efd.Name)
            If dialog.ShowDialog() = Windows.Forms.DialogResult.OK Then files.AddRange(dialog.FileNames)
        End If
        host.Load(files.ToArray)
        host.Errors.ForEach(AddressOf Console.WriteLine)
        For Each o As String() In options
            If o(0) = "--choose" OrElse o(0) = "--edge" Then Continue For
            Console.WriteLine("== " & String.Join(" ", o))
            Select Case o(0)
                Case "--edit" : host.Edit(o(1), CInt(o(2)), o(3), o(4))
                Case "--pick" : host.Pick(o(1), CInt(o(2)), o(3), o(4))
                Case "--button" : host.Button(o(1), CInt(o(2)), o(3))
                Case "--map" : host.Map(o(1), o(2), If(o.Length > 3, o(3), "")).ForEach(AddressOf Console.WriteLine)
                Case "--presample" : host.PreSample(o(1), o(2)).ForEach(AddressOf Console.WriteLine)
                Case "--sign" : CType(Activator.CreateInstance(Type.GetType(host.Efd.ExtendedProperties("signdialog"), True), host.Efd), Windows.Forms.Form).ShowDialog()
            End Select
            If {"--edit", "--pick", "--button"}.Contains(o(0)) Then
                Console.WriteLine("{0} row {1}: {2}", o(1), o(2), Host.Filled(host.Efd.Tables(o(1)).Rows(CInt(o(2)) - 1)))
                Console.WriteLine("re-checked: " & String.Join(", ", host.Rechecked))
                host.Errors.ForEach(AddressOf Console.WriteLine)
            End If
        Next
        Return 0
    End Function
End Module

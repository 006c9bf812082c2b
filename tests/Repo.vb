<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Paths in the checkout, found from the test assembly's folder, and hosts loaded from them.</summary>
Public Class Repo
    Public Shared Function Path(ByVal relative As String) As String
        Dim folder As New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not IO.File.Exists(IO.Path.Combine(folder.FullName, "EddHandlers.sln"))
            folder = folder.Parent
        End While
        Return IO.Path.Combine(folder.FullName, relative)
    End Function

    ''' <summary>The example host on a format, with a package file ("" for none), after loading the files.</summary>
    Public Shared Function Loaded(ByVal format As String, ByVal package As String, ByVal ParamArray files As String()) As Host
        Dim host As New Host(Path(format), If(package.Length > 0, Path(package), ""))
        host.Load(files.Select(AddressOf Path).ToArray)
        Return host
    End Function

    ''' <summary>The cell (or "(row)") and code of each error on one row of a table.</summary>
    Public Shared Function Codes(ByVal host As Host, ByVal table As String, ByVal row As Integer) As String()
        Return host.Errors.Where(Function(e) e.StartsWith(table & " row " & row & " ")).Select(Function(e) e.Split(" "c)(3) & " " & e.Split(" "c)(4).TrimEnd(":"c)).ToArray
    End Function

    ''' <summary>The title and multi-select setting that the handler's SetupOpenFileDialog leaves on a dialog.</summary>
    Public Shared Function DialogSetup(ByVal host As Host, ByVal formatName As String) As String
        Using dialog As New Windows.Forms.OpenFileDialog With {.Multiselect = True, .Title = "EDD"}
            host.Handler.SetupOpenFileDialog(dialog, formatName)
            Return dialog.Title & "|" & dialog.Multiselect
        End Using
    End Function
End Class

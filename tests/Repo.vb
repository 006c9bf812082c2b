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
End Class

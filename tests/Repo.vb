''' <summary>Paths in the checkout, found from the test assembly's folder.</summary>
Public Class Repo
    Public Shared Function Path(ByVal relative As String) As String
        Dim folder As New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not IO.File.Exists(IO.Path.Combine(folder.FullName, "EddHandlers.sln"))
            folder = folder.Parent
        End While
        Return IO.Path.Combine(folder.FullName, relative)
    End Function
End Class

''' <summary>
''' Base of the JALSALIA chemistry and geology handlers; each constructor names its EDD type.
''' </summary>
Public Class JALSALIAHandler
    Inherits EarthSoft.EDP.EddCustomHandler

    Public Property EddType As String

    Public Sub New()
        MyBase.New()
    End Sub

End Class

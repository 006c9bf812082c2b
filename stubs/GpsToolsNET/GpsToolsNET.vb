' Stand-in for the licensed GpsToolsNET library, which cannot be had here, nor a key for it. Every
' licence key is refused, so every Position is unlicensed and refuses to convert: reading a
' coordinate throws. Setting LicenseKey itself does not throw, so the handlers still construct.
Namespace GpsToolsNET

    Public Class License
        Public WriteOnly Property LicenseKey As String
            Set(ByVal value As String)
            End Set
        End Property
    End Class

    ''' <summary>A position in a grid (UTM, state plane...) and in latitude/longitude.</summary>
    Public Class Position
        Public Grid As Integer
        Public Zone As Integer

        Private Shared Function Refused() As Double
            Throw New InvalidOperationException("GpsToolsNET is not licensed: no licence key was accepted.")
        End Function

        Public Property Northing As Double
            Get
                Return Refused()
            End Get
            Set(ByVal value As Double)
            End Set
        End Property

        Public Property Easting As Double
            Get
                Return Refused()
            End Get
            Set(ByVal value As Double)
            End Set
        End Property

        Public Property Latitude As Double
            Get
                Return Refused()
            End Get
            Set(ByVal value As Double)
            End Set
        End Property

        Public Property Longitude As Double
            Get
                Return Refused()
            End Get
            Set(ByVal value As Double)
            End Set
        End Property
    End Class

End Namespace

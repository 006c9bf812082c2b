Namespace JALLABEX_Library

    ''' <summary>
    ''' Names of the EDD columns that the handler and the sign dialog share.
    ''' </summary>
    Public Class JALLABEX5Constants
        ''' <summary>The facility code column of the LOC tables.</summary>
        Public Const FacilityCodeName As String = "facility_code"
    End Class

    ''' <summary>
    ''' The package's facility table and its key and display columns, in lower case as the sign
    ''' dialog compares them.
    ''' </summary>
    Public Module FacilityTable
        Public Const facilitytableName As String = "dt_facility"
        Public Const facilitytableKeyField As String = "facility_code"
        Public Const facilitytableDisplayField As String = "facility_name"
    End Module

End Namespace

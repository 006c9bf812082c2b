Imports System
Imports System.Data
Imports EarthSoft.EDP

''' <summary>
''' Handles geology deliverable rows by mapping each material type name to its code in the
''' rt_mat_type table.
''' </summary>
Public Class JALSALIAGeologyHandler
    Inherits JALSALIAHandler

    Public Sub New()
	MyBase.New()
	EddType = "Geology"
    End Sub

    Function LookupMaterialType(ByVal eddrow As DataRow, ByVal targetRow As DataRow) As Object
	If eddrow("material_type") Is DBNull.Value Then Return DBNull.Value
	Dim lookupValue As Object
	Try
	    Dim rows As DataRow()
	    ' Doubling single quotes keeps a name containing an apostrophe from breaking the Select
	    ' filter string.
	    rows = targetRow.Table.DataSet.Tables("rt_mat_type").Select("material_type_name = '" & Replace(CStr(eddrow("material_type")), "'", "''") & "'")
	    ' With no match, rows is empty and this throws; the empty Catch swallows it, so Nothing is
	    ' returned.
	    lookupValue = rows(0).Item("material_type")
	Catch ex As Exception
	End Try
	Return lookupValue
    End Function

End Class

Option Strict Off
Option Explicit On

Imports EarthSoft.EDP
Imports EarthSoft.EDP.Client
Imports EarthSoft.Common.Exceptions
Imports EarthSoft.EDP.Client.DataManager
Imports Infragistics.Win
Imports Infragistics.Win.UltraWinGrid
Imports System
Imports System.Windows.Forms
Imports System.Xml.Xsl
Imports Microsoft.VisualBasic
Imports JALLABEX_Library

Partial Public Class JALLABEX5Handler
    Inherits EarthSoft.EDP.EddCustomHandler

    ''' <summary>
    ''' Four handlers share one pattern: each reads the edited cell from e, lowercases its column
    ''' key and, when it matches a trigger column, calls edp.AfterCellUpdate with the same sender
    ''' and a sibling cell from the same row, so the host re-runs its per-cell handling on that
    ''' sibling. All three parameters are late-bound Object under Option Strict Off, so Cell, Row,
    ''' Cells and AfterCellUpdate resolve only at runtime. Edits to other columns do nothing.
    ''' </summary>
    Private Sub EVRATIA_BasicLOC_Refresh(ByVal sender As Object, _
                    ByVal e As Object, _
                    ByVal edp As Object)

        ' The key is lowercased before comparing to lowercase literals, so
        ' DEPTH_TO_BOTTOM_OF_SCREEN also matches.
        If e.Cell.Column.Key.ToLower = "depth_to_bottom_of_screen" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_to_top_of_screen"))
        End If

    End Sub

    Private Sub JALLABEX5EIW_Refresh(ByVal sender As Object, _
                    ByVal e As Object, _
                    ByVal edp As Object)

        If e.Cell.Column.Key.ToLower = "start_measure_date" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_measure_date"))
        End If

    End Sub

    Private Sub JALLABEX5LOC_Refresh(ByVal sender As Object, _
                    ByVal e As Object, _
                    ByVal edp As Object)

        Dim columnKey As Object = e.Cell.Column.Key.ToLower

        ' All five datum columns lead to the same datum_start_date re-check, and ElseIf lets a key
        ' trigger at most one branch.
        If columnKey = "datum_value" OrElse _
            columnKey = "datum_unit" OrElse _
            columnKey = "step_or_linear" OrElse _
            columnKey = "datum_collection_method_code" OrElse _
            columnKey = "datum_desc" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_start_date"))
        ElseIf columnKey = "depth_to_bottom_of_screen" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_to_top_of_screen"))
        End If

    End Sub

    Private Sub JALLABEX5SMP_Refresh(ByVal sender As Object, _
                    ByVal e As Object, _
                    ByVal edp As Object)

        If e.Cell.Column.Key.ToLower = "sample_type_code" Then
            ' One edit re-checks two cells, sys_loc_code first and then parent_sample_code.
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
        End If

    End Sub

End Class

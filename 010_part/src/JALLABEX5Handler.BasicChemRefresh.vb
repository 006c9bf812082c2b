Imports EarthSoft.EDP.EQL
Imports EarthSoft.EDP
Imports EarthSoft.Common

Imports System.Drawing
Imports System.Windows.Forms

Imports Infragistics.Win
Imports Infragistics.Win.UltraWinGrid

Partial Public Class JALLABEX5Handler
    Inherits EarthSoft.EDP.EddCustomHandler

#Region " Basic CHEM Methods "

    ''' <summary>
    ''' Re-runs the checks on dependent cells in the same row when one cell changes, by handing each
    ''' related cell to edp.AfterCellUpdate along with the original sender. The edited column's key
    ''' picks the case, and a single edit can re-check one or two cells. The sender, e and edp
    ''' parameters are typed as Object, so e.Cell and edp.AfterCellUpdate are resolved late, at run
    ''' time. Edits to columns that no case names do nothing.
    ''' </summary>
    Private Sub EVRATIA_BasicCHEM_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' The key is lower-cased before matching, so every Case label must be written in lower
        ' case or it will never match.
        Select Case e.Cell.Column.Key.ToLower
            Case "analysis_location"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_level"))
            Case "detect_flag"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
            Case "cas_rn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
            ' Two separate calls, so reportable_result is re-checked first and
            ' interpreted_qualifiers second, both from the same qualifier edit.
            Case "lab_qualifiers"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
            ' The two cells are re-checked in this order: detect_flag is handled before
            ' reporting_detection_limit.
            Case "result_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))

            ' A new result_value re-checks only detect_flag, not the detection limit that a
            ' result_type_code edit also reaches.
            Case "result_value"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))

            Case "sample_date"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("analysis_date"))
            ' One sample_type_code edit re-checks both sys_loc_code and parent_sample_code, in
            ' that order.
            Case "sample_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
            ' Both validator_qualifiers and lab_qualifiers lead back to interpreted_qualifiers.
            Case "validator_qualifiers"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))

        End Select

    End Sub


#End Region

End Class

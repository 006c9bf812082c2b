Imports EarthSoft.EDP
Imports EarthSoft.Common

Partial Public Class JALLABEX5Handler
    Inherits EddCustomHandler

    ''' <summary>
    ''' Passes the cells in the edited row that depend on the edited column to edp.AfterCellUpdate,
    ''' with the same sender; e and edp are late-bound, and editing an unlisted column rechecks
    ''' nothing.
    ''' </summary>
    Private Sub JALLABEX5TRSQC_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' Lowercasing makes the match ignore case, so "Analysis_Location" still takes the first
        ' case; dependent cells are fetched by these exact keys.
        Select Case e.Cell.Column.Key.ToLower()
            Case "analysis_location"
                ' Five lab fields are rechecked in this order, one call each.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_name_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_level"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_sample_id"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_matrix_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("dilution_factor"))
            Case "cas_rn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
            Case "detect_flag"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
            Case "lab_qualifiers"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
            Case "result_type_code"
                ' The detect flag is rechecked before the detection limit, which the detect_flag
                ' case also rechecks.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))

            Case "result_value"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
            Case "validator_qualifiers"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
        End Select
    End Sub 'JALLABEX5TRSQC_Refresh
End Class

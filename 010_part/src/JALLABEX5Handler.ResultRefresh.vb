Imports EarthSoft.EDP
Imports EarthSoft.EDP.UI.UltraWinEDP
Imports EarthSoft.Common.CommonClasses
Imports EarthSoft.Common.ExtensionMethods
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Win

Partial Public Class JALLABEX5Handler
    Inherits EddCustomHandler


    ''' <summary>
    ''' Re-runs after-update checks on cells that depend on the edited column, passing each
    ''' dependent cell of the same row, with the original sender, to edp.AfterCellUpdate; columns
    ''' not listed trigger nothing. Because e and edp are typed Object, these member calls are
    ''' late-bound and resolved at run time.
    ''' </summary>
    Private Sub JALLABEX5TRS_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        ' The key is lowercased before matching, so case labels must be written in lowercase.
        Select Case e.Cell.Column.Key.ToLower
            Case "analysis_location"

                ' A changed location rechecks these five lab cells one after another, in this
                ' order.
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

                ' Lab qualifier edits refresh two cells, while validator qualifier edits refresh
                ' only interpreted_qualifiers.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))


                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))

            Case "result_type_code"

                ' The detect flag is rechecked before the detection limit.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))


            Case "result_value"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))

            Case "validator_qualifiers"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))

        End Select

    End Sub

End Class

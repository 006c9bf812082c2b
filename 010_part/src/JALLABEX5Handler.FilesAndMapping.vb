Imports EarthSoft.EDP
Imports EarthSoft.Common
Imports System.IO
Imports System.Text
Imports System.Windows.Forms


Partial Public Class JALLABEX5Handler
    Inherits EddCustomHandler

#Region "File Fields"
    ''' <summary>
    ''' Both e and edp are typed Object, so e.Cell and the row cells below are reached through late
    ''' binding at run time. A cancelled dialog returns before the flag or the cell changes.
    ''' </summary>
    Public Overrides Sub Grid_ClickCellButton(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Dim fd As New OpenFileDialog
        With fd
            .Title = "Select File"
            ' Entries come in description/pattern pairs separated by "|", and the first pair, All
            ' Files, is the one selected by default.
            .Filter = "All Files (*.*)|*.*|PDF Files (*.pdf)|*.pdf|Image Files (*.jpg; *jpeg; *.bmp; *.png; *.gif)|*.jpg; *.jpeg; *.bmp; *.png; *.gif"
            If .ShowDialog = System.Windows.Forms.DialogResult.Cancel Then Exit Sub
        End With
        _ButtonClicked = True
        ' Only the name part goes in the cell, for example "C:\docs\report.pdf" becomes
        ' "report.pdf". The full path is still passed on so the file can be read.
        e.Cell.Value = Path.GetFileName(fd.FileName)
        PopulateFileFields(e, fd.FileName)
    End Sub

    ''' <summary>
    ''' Fills the file_type, file_date and content cells on the same grid row as the clicked cell. A
    ''' path that no longer exists, or a file that cannot be read, clears all three to DBNull.
    ''' </summary>
    Private Sub PopulateFileFields(ByVal e As Object, ByVal filename As String)
        If _ButtonClicked Then
            With e.cell.row.cells
                If File.Exists(filename) Then
                    '-----------------------------------
                    'File_Type
                    Dim ec As EarthSoft.EDP.EddColumn = Files_v2.Columns("file_type")
                    ' With no lookup the raw extension is stored, and it includes the dot, as in
                    ' ".pdf".
                    If ec.Lookup Is Nothing Then
                        .Item("file_type").value = Path.GetExtension(filename)
                    Else
                        ' FindRows matches the extension against the lookup view's sort key, and
                        ' the first match supplies the file_type code. If nothing matches, the raw
                        ' extension is used as the fallback.
                        Dim r() As System.Data.DataRowView = DirectCast(ec.Lookup, DataView).FindRows(Path.GetExtension(filename))
                        If r.Length > 0 Then
                            .Item("file_type").value = r(0).Item("file_type")
                        Else
                            .Item("file_type").value = Path.GetExtension(filename)
                        End If
                    End If
                    '-----------------------------------
                    'File_Date
                    .Item("file_date").value = File.GetCreationTime(filename)
                    '-----------------------------------
                    'File_Content
                    Dim fs As FileStream = Nothing
                    Try
                        fs = New FileStream(filename, FileMode.Open, FileAccess.Read)
                        ' The buffer is sized to the whole file, so a zero-length file gives an
                        ' empty array and an empty Base64 string.
                        Dim bBuffer(CInt(fs.Length) - 1) As Byte
                        fs.Read(bBuffer, 0, fs.Length)
                        ' Base64 turns the binary content into text, with each 3 bytes becoming 4
                        ' characters, so a 300-byte file is stored as 400 characters.
                        .Item("content").value = Convert.ToBase64String(bBuffer)
                    Catch Ex As Exception
                        ' A file that cannot be opened or read is cleared as a bad path is.
                        .Item("file_type").value = DBNull.Value
                        .Item("file_date").value = DBNull.Value
                        .Item("content").value = DBNull.Value
                        EarthSoft.Common.Message.Show(Ex)

                    Finally
                        ' Runs whether or not the read succeeds, so the file handle is always
                        ' released.
                        If fs IsNot Nothing Then fs.Close()
                    End Try
                    '-----------------------------------
                Else
                    ' Clearing these cells stops values from an earlier file staying on the row
                    ' after a bad path.
                    .Item("file_type").value = DBNull.Value
                    .Item("file_date").value = DBNull.Value
                    .Item("content").value = DBNull.Value
                End If
            End With
            _ButtonClicked = False
        End If
    End Sub
#End Region ' File Fields

#Region "Populate Overrides"
    ''' <summary>
    ''' Finds the test_id in dt_test for the row's alternate key (sample, method, analysis date,
    ''' fraction, test type). The last key and its result are kept in Static locals across calls, so
    ''' consecutive rows with the same key reuse the cached id without filtering again. Returns -1
    ''' when no test matches.
    ''' </summary>
    Public Function GetTestID(ByVal eddRow As System.Data.DataRow, ByVal targetRow As System.Data.DataRow) As Integer
        Static test_id_save As Int32
        Static tak_save As TestAlternateKey
        Dim tak As TestAlternateKey
        tak.sample_id = GetSampleId(eddRow, targetRow)
        tak.analytic_method = eddRow("lab_anl_method_name").ToString
        ' The analysis_date value must convert to a Date through its string form.
        tak.analysis_date = CDate(eddRow("analysis_date").ToString)
        tak.fraction = eddRow("total_or_dissolved").ToString
        tak.test_type = eddRow("test_type").ToString
        If Not tak_save.Equals(tak) Then
            tak_save = tak
            Dim filter As New Text.StringBuilder(255)
            ' Single quotes are doubled so that values stay inside RowFilter string literals, for
            ' example O'Brien becomes 'O''Brien'.
            filter.Append("sample_id = '" & tak.sample_id & "' AND analytic_method = '" & tak.analytic_method.Replace("'", "''") & "' ")
            ' Date.MinValue is treated as no date, so the date condition is left out and any
            ' analysis date matches.
            If Not tak.analysis_date.Equals(Date.MinValue) Then
                ' RowFilter date literals are enclosed in # and written here as yyyy-MM-dd
                ' HH:mm:ss, so the match is exact to the second.
                filter.Append(" AND analysis_date = #" & tak.analysis_date.ToString("yyyy-MM-dd HH:mm:ss") & "# ")
            End If
            ' An empty fraction or test_type leaves that condition out, so a blank field matches
            ' any value.
            If tak.fraction.Length > 0 Then
                filter.Append(" AND fraction = '" & tak.fraction.Replace("'", "''") & "' ")
            End If
            If tak.test_type.Length > 0 Then
                filter.Append(" AND test_type = '" & tak.test_type.Replace("'", "''") & "' ")
            End If
            ' The filter is set on the table's shared DefaultView and is still in place after this
            ' returns.
            Dim dv As DataView = targetRow.Table.DataSet.Tables("dt_test").DefaultView
            dv.RowFilter = filter.ToString
            If dv.Count > 0 Then
                ' When several tests match, the first row in the view wins.
                test_id_save = dv.Item(0).Item("test_id")
            Else
                test_id_save = -1
            End If
        End If
        Return test_id_save
    End Function

    ''' <summary>
    ''' Returns True when any datum field is present. AndAlso binds tighter than OrElse, so
    ''' datum_start_date counts only on tables whose name contains "LOC", while the other fields
    ''' count on any table.
    ''' </summary>
    Public Function Populate_dt_measure_datum(ByVal eddRow As System.Data.DataRow) As Boolean
        If (eddRow.Table.TableName.IndexOf("LOC") >= 0 AndAlso _
            eddRow.IsNull("datum_start_date") = False) OrElse _
            eddRow.IsNull("datum_value") = False OrElse _
            eddRow.IsNull("datum_unit") = False OrElse _
            eddRow.IsNull("datum_desc") = False OrElse _
            eddRow.IsNull("step_or_linear") = False OrElse _
            eddRow.IsNull("datum_collection_method_code") = False Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' A single non-null geotechnical field is enough. geo_sample_code alone also makes
    ''' Populate_dt_atterberg return True, so such a row fills both tables.
    ''' </summary>
    Public Function Populate_dt_static_props(ByVal eddRow As System.Data.DataRow) As Boolean
        If eddRow("geo_sample_code") IsNot DBNull.Value OrElse _
            eddRow("e") IsNot DBNull.Value OrElse _
            eddRow("e_max") IsNot DBNull.Value OrElse _
            eddRow("e_min") IsNot DBNull.Value OrElse _
            eddRow("n") IsNot DBNull.Value OrElse _
            eddRow("specific_gravity") IsNot DBNull.Value OrElse _
            eddRow("w") IsNot DBNull.Value OrElse _
            eddRow("opt_w") IsNot DBNull.Value OrElse _
            eddRow("s") IsNot DBNull.Value OrElse _
            eddRow("k") IsNot DBNull.Value OrElse _
            eddRow("k_unit") IsNot DBNull.Value OrElse _
            eddRow("unit_wt") IsNot DBNull.Value OrElse _
            eddRow("sat_unit_wt") IsNot DBNull.Value OrElse _
            eddRow("dry_unit_wt") IsNot DBNull.Value OrElse _
            eddRow("dry_unit_wt_max") IsNot DBNull.Value OrElse _
            eddRow("dry_unit_wt_min") IsNot DBNull.Value OrElse _
            eddRow("density_unit") IsNot DBNull.Value OrElse _
            eddRow("rel_density") IsNot DBNull.Value OrElse _
            eddRow("rel_compaction") IsNot DBNull.Value OrElse _
            eddRow("consistency") IsNot DBNull.Value OrElse _
            eddRow("organic_carbon") IsNot DBNull.Value OrElse _
            eddRow("organic_carbon_unit") IsNot DBNull.Value OrElse _
            eddRow("material_type") IsNot DBNull.Value OrElse _
            eddRow("geologic_unit_code") IsNot DBNull.Value Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' True when the sample code or any Atterberg limit value is present.
    ''' </summary>
    Public Function Populate_dt_atterberg(ByVal eddRow As System.Data.DataRow) As Boolean
        If eddRow("geo_sample_code") IsNot DBNull.Value OrElse _
            eddRow("liquid_limit") IsNot DBNull.Value OrElse _
            eddRow("plastic_limit") IsNot DBNull.Value OrElse _
            eddRow("shrinkage_limit") IsNot DBNull.Value OrElse _
            eddRow("flow_index") IsNot DBNull.Value OrElse _
            eddRow("plasticity_index") IsNot DBNull.Value OrElse _
            eddRow("activity") IsNot DBNull.Value Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Chooses the company column from the table name, compared in upper case, and keeps only the
    ''' first 20 characters. For example, a 25-character name returns its first 20. Null or shorter
    ''' values are returned unchanged.
    ''' </summary>
    Public Function HandleSubcontractorLongNames(ByVal eddRow As System.Data.DataRow) As Object
        Dim column_name As String
        Select Case eddRow.Table.TableName.ToUpper
            Case "JALLABEX5LOC_V2"
                column_name = "subcontractor_name_code"
            Case "JALLABEX5TRS_V2", "JALLABEX5TRSQC_V2"
                column_name = "lab_name_code"
            Case "JALLABEX5WEL_V2"
                column_name = "construct_contractor"
        End Select
        If eddRow.Item(column_name) IsNot DBNull.Value Then
            ' Length is resolved through late binding on the field value.
            If eddRow(column_name).length > 20 Then
                Return CStr(eddRow(column_name)).Substring(0, 20)
            End If
        End If
        Return eddRow(column_name)
    End Function

    ''' <summary>
    ''' True when any location or accuracy field is present. subcontractor_name_code is included
    ''' here, so a company name alone also creates a coordinate row.
    ''' </summary>
    Public Function Populate_dt_coordinate(ByVal eddRow As System.Data.DataRow) As Boolean
        If eddRow.IsNull("observation_date") = False OrElse _
            eddRow.IsNull("longitude") = False OrElse _
            eddRow.IsNull("latitude") = False OrElse _
            eddRow.IsNull("source_scale") = False OrElse _
            eddRow.IsNull("subcontractor_name_code") = False OrElse _
            eddRow.IsNull("horz_accuracy_value") = False OrElse _
            eddRow.IsNull("horz_accuracy_unit") = False OrElse _
            eddRow.IsNull("horz_datum_code") = False OrElse _
            eddRow.IsNull("horz_collect_method_code") = False OrElse _
            eddRow.IsNull("elev_accuracy_value") = False OrElse _
            eddRow.IsNull("elev_accuracy_unit") = False OrElse _
            eddRow.IsNull("elev_datum_code") = False OrElse _
            eddRow.IsNull("elev_collect_method_code") = False OrElse _
            eddRow.IsNull("verification_code") = False OrElse _
            eddRow.IsNull("reference_point") = False OrElse _
            eddRow.IsNull("geometric_type_code") = False OrElse _
            eddRow.IsNull("rank") = False Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Uses the same column that HandleSubcontractorLongNames shortens for the LOC table.
    ''' </summary>
    Public Function Populate_rt_company(ByVal eddRow As System.Data.DataRow) As Boolean
        Return (eddRow.IsNull("subcontractor_name_code") = False)
    End Function

    Public Function Populate_construct_contractor(ByVal eddRow As System.Data.DataRow) As Boolean
        Return (eddRow.IsNull("construct_contractor") = False)
    End Function

    Public Function Populate_lab_name_code(ByVal eddRow As System.Data.DataRow) As Boolean
        Return (eddRow.IsNull("lab_name_code") = False)
    End Function

    ''' <summary>
    ''' Only the top-of-screen depth decides whether a well segment row is created.
    ''' </summary>
    Public Function Populate_dt_well_segment(ByVal eddRow As System.Data.DataRow) As Boolean
        Return (eddRow.IsNull("depth_to_top_of_screen") = False)
    End Function

    ''' <summary>
    ''' Any one of the three well fields is enough to create a well row.
    ''' </summary>
    Public Function Populate_dt_well(ByVal eddRow As System.Data.DataRow) As Boolean
        Return ((eddRow.IsNull("alternate_well_ID") = False) OrElse
                (eddRow.IsNull("top_casing_elev") = False) OrElse
                (eddRow.IsNull("depth_to_bottom_of_well") = False))
    End Function

    ''' <summary>
    ''' This check and the two after it each test a single column for a value.
    ''' </summary>
    Public Function HasTaskCode(ByVal eddrow As System.Data.DataRow) As Boolean
        Return eddrow.IsNull("task_code") = False
    End Function

    Public Function HasChainOfCustody(ByVal eddrow As System.Data.DataRow) As Boolean
        Return eddrow.IsNull("chain_of_custody") = False
    End Function

    Public Function HasSampleDeliveryGroup(ByVal eddrow As System.Data.DataRow) As Boolean
        Return eddrow.IsNull("sample_delivery_group") = False
    End Function

    ''' <summary>
    ''' Returns True only when a "file_id" group type exists neither in the downloaded st_group_type
    ''' table nor in the database. With no connection, or if any step throws, the result stays
    ''' False.
    ''' </summary>
    Function Populate_st_group_type(ByVal eddRow As System.Data.DataRow, ByVal targetRow As System.Data.DataRow) As Boolean
        Dim populate As Boolean = False
        If Efd.package.Connection IsNot Nothing Then
            Try
                Dim rows() As DataRow
                Dim gt_dt As DataTable = targetRow.Table.DataSet.Tables("st_group_type")
                'look for rows in just downloaded st_group_type table first
                rows = gt_dt.Select(String.Format("group_type = '{0}'", "file_id"))
                If rows.Length = 0 Then
                    'did not find it in data set table, check st_group_type
                    Dim ds As DataSet
                    ' The database row must have both group_type and group_type_desc equal to
                    ' "file_id"; a row with another description does not count as found.
                    Dim gt_sql As String = String.Format("select group_type from st_group_type where group_type = '{0}' and group_type_desc = '{0}'", "file_id")
                    ds = New DataSet
                    ' Results are loaded into a new table named "group_type" in a fresh DataSet.
                    Efd.package.Connection.Fill(ds, "group_type", gt_sql)
                    If ds.Tables("group_type").Rows.Count = 0 Then
                        'did not find it in either place, so populate the table
                        populate = True
                    Else
                        'found it, so don't populate the table
                        populate = False
                    End If
                Else
                    'found it in returned data from this file, so don't populate the table
                    populate = False
                End If
            Catch ex As Exception

            End Try
        End If
        Return populate
    End Function

    Function GetFileName(ByVal eddRow As System.Data.DataRow) As String
        ' Directories are stripped from the stored path, and a DBNull value becomes an empty
        ' string.
        Return System.IO.Path.GetFileName(eddRow("file_name").ToString)
    End Function
    Function GetFileDate(ByVal eddRow As System.Data.DataRow) As Date
        Dim filedate As Date = CDate(eddRow("file_date"))
        ' Drops seconds and fractions of a second, so 14:37:52.6 becomes 14:37:00.
        filedate = New Date(filedate.Year, filedate.Month, filedate.Day, filedate.Hour, filedate.Minute, 0)
        Return filedate
    End Function
    ''' <summary>
    ''' Builds the group code from the EDD file name cut at its first dot, or from "Ebatch " and the
    ''' ebatch value when there is no file name, then appends "*" and facility_id when present. For
    ''' example, "lab.batch1.txt" with facility 47 gives "lab*47".
    ''' </summary>
    Function GetGroupCode(ByVal eddRow As System.Data.DataRow, ByVal targetRow As System.Data.DataRow) As String
        Dim code As String = ""
        If Efd.EddFilename <> "" Then
            code = System.IO.Path.GetFileName(Efd.EddFilename)
            code = code.Split(".")(0)
        Else
            code = "Ebatch " & targetRow.Item("ebatch").ToString
        End If
        'don't forget facility ID
        If Not targetRow.IsNull("facility_id") Then
            code = code & "*" & targetRow.Item("facility_id")
        End If
        Return code
    End Function
    ''' <summary>
    ''' Uses the same base as GetGroupCode but never adds the facility suffix, so the two codes are
    ''' equal whenever facility_id is null.
    ''' </summary>
    Function GetEddIdentifier(ByVal eddRow As System.Data.DataRow, ByVal targetRow As System.Data.DataRow) As String
        Dim code As String = ""
        If Efd.EddFilename <> "" Then
            code = System.IO.Path.GetFileName(Efd.EddFilename)
            code = code.Split(".")(0)
        Else
            code = "Ebatch " & targetRow.Item("ebatch").ToString
        End If
        Return code
    End Function
#End Region ' Populate Overrides

End Class

' Drives the 010 handler with its package file: per-section validation, facility bounds on
' coordinates, attaching a file from a cell button, mapping methods, and the sign dialog whose
' type is named by the dataset's "signdialog" extended property. WithDatabase loads against a
' TestDatabase whose facility F10 carries coordinate bounds. Find searches control trees, and
' Answering uses a timer to answer dialogs that open while a button click blocks the test thread.
' Some tests change process-wide state (environment variables, the current directory,
' Console.Error) and restore part of it in Finally blocks.
Imports Xunit

''' <summary>010 JALLABEX5Handler and its SignSubmit dialog on the example EDD of 010.</summary>
Public Class Part010Tests
    Private Shared Function Loaded() As Host
        Return Repo.Loaded("010_part/src/JALLABEX5.xsd", "010_part/example/package.xml", "010_part/example")
    End Function

    ''' <summary>The example loaded with a database of its own whose facility F10 has bounds.</summary>
    Private Shared Function WithDatabase() As Host
        ' Arguments are the facility code followed by name/value pairs: x from 400000 to 600000, y
        ' from 3000000 to 4500000. Loaded runs inside the Using block, and the facility table it
        ' reads still holds x_max 600000 after the block ends, as
        ' FacilitiesComeFromTheDatabaseInUserMode shows.
        Using New TestDatabase("F10", "x_min", 400000, "x_max", 600000, "y_min", 3000000, "y_max", 4500000)
            Return Loaded()
        End Using
    End Function

    ''' <summary>
    ''' Depth-first, pre-order search in Controls order. It returns the first control of type T that
    ''' passes the predicate, or Nothing when none does.
    ''' </summary>
    Private Shared Function Find(Of T As Windows.Forms.Control)(ByVal parent As Windows.Forms.Control, ByVal predicate As Func(Of T, Boolean)) As T
        For Each child As Windows.Forms.Control In parent.Controls
            ' A parent is tested before its children, so a matching container wins over matching
            ' descendants.
            If TypeOf child Is T AndAlso predicate(CType(child, T)) Then Return CType(child, T)
            Dim found As T = Find(child, predicate)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ''' <summary>Answers each dialog that opens over the given form: the named button is clicked, after the file name (when given) is typed.</summary>
    Private Shared Function Answering(ByVal form As Windows.Forms.Form, ByVal button As String, Optional ByVal fileName As String = Nothing) As Windows.Forms.Timer
        ' A WinForms timer ticks on the UI thread, so it still fires inside the modal loop that a
        ' blocking PerformClick or ShowDialog runs. It checks every 200 ms.
        Dim timer As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   ' ToArray copies OpenForms before the loop, because clicking a
                                   ' button can close a dialog and change the collection. The
                                   ' owner form is skipped, so only dialogs are answered. On every
                                   ' tick, every other open form gets the same answer.
                                   For Each dialog As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).Where(Function(f) f IsNot form).ToArray
                                       ' The file name goes into the first editable
                                       ' (DropDown-style) combo box, and only when a file name was
                                       ' given.
                                       Dim names As Windows.Forms.ComboBox = Find(Of Windows.Forms.ComboBox)(dialog, Function(c) c.DropDownStyle = Windows.Forms.ComboBoxStyle.DropDown)
                                       If fileName IsNot Nothing AndAlso names IsNot Nothing Then names.Text = fileName
                                       ' The "&" mnemonic marker is stripped before comparing. A
                                       ' "Yes" answer also clicks a button labelled Save, so one
                                       ' call covers both kinds of prompt.
                                       Find(Of Windows.Forms.Button)(dialog, Function(b) b.Text.Replace("&", "") = button OrElse (button = "Yes" AndAlso b.Text = "Save")).PerformClick()
                                   Next
                               End Sub
        timer.Start()
        ' The caller owns the timer and disposes it with Using, which stops the answering once the
        ' blocking call returns.
        Return timer
    End Function

    <Fact>
    Public Sub ValidatesEverySectionAsTheEddLoads()
        ' The database bounds are what produce x_coord ERR33 on location row 2 and y_coord ERR33
        ' on the basic location row 1 below.
        Dim host As Host = WithDatabase()
        Assert.Equal({"sys_loc_code ERR19"}, Repo.Codes(host, "JALLABEX5SMP_v2", 1))
        Assert.Equal({"parent_sample_code ERR21"}, Repo.Codes(host, "JALLABEX5SMP_v2", 2))
        Assert.Equal({"(row) ERR20"}, Repo.Codes(host, "JALLABEX5SMP_v2", 3))
        Assert.Equal({"analysis_date ERR06", "detect_flag EDDReviewerWarning", "reportable_result ERR02", "interpreted_qualifiers EDDLookupViolationError", "qc_level EDDLookupViolationError"}, Repo.Codes(host, "JALLABEX5TRS_v2", 1))
        Assert.Equal({"result_value ERR34", "reporting_detection_limit EDDError"}, Repo.Codes(host, "JALLABEX5TRS_v2", 2))
        ' TRSQC row 1 starts with no codes. EachSectionRechecksItsDependentCells shows that an
        ' edit can add one.
        Assert.Empty(Repo.Codes(host, "JALLABEX5TRSQC_v2", 1))
        Assert.Equal({"(row) ERR65"}, Repo.Codes(host, "JALLABEX5BAT_v2", 2))
        Assert.Equal({"datum_start_date EDDLookupViolationError", "depth_to_top_of_screen EDDLookupViolationError", "facility_code ERR03"}, Repo.Codes(host, "JALLABEX5LOC_v2", 1))
        Assert.Equal({"x_coord ERR33", "facility_code ERR03"}, Repo.Codes(host, "JALLABEX5LOC_v2", 2))
        Assert.Equal({"end_measure_date EDDInvalidRangeError"}, Repo.Codes(host, "JALLABEX5EIW_v2", 1))
        Assert.Equal({"sys_loc_code ERR19", "analysis_date ERR06", "reportable_result ERR02", "interpreted_qualifiers EDDLookupViolationError", "qc_level EDDLookupViolationError"}, Repo.Codes(host, "EVRATIA_BasicCHEM_v2", 1))
        Assert.Equal({"parent_sample_code EDDValueNotDefined", "reporting_detection_limit EDDError"}, Repo.Codes(host, "EVRATIA_BasicCHEM_v2", 2))
        Assert.Equal({"depth_to_top_of_screen EDDLookupViolationError", "y_coord ERR33"}, Repo.Codes(host, "EVRATIA_BasicLOC_v2", 1))
        Assert.Contains("JALLABEX5LOC_v2 row 2 x_coord ERR33: x_coord and y_coord must be within bounds for facility", host.Errors)
    End Sub

    <Fact>
    Public Sub FacilitiesComeFromTheDatabaseInUserMode()
        ' The variable is saved, cleared for the first load and restored in Finally even when the
        ' assertion fails. With it cleared the facilities are F10 and F20; with the test database
        ' only F10 is read, with x_max as a Double.
        Dim server As String = Environment.GetEnvironmentVariable("EDD_CONNECTION")
        Environment.SetEnvironmentVariable("EDD_CONNECTION", Nothing)
        Try
            Assert.Equal({"F10", "F20"}, Loaded.Efd.package.Tables("dt_facility").Rows.Cast(Of DataRow).Select(Function(r) r("facility_code").ToString))
        Finally
            Environment.SetEnvironmentVariable("EDD_CONNECTION", server)
        End Try
        Dim facilities As DataTable = WithDatabase.Efd.package.Tables("dt_facility")
        Assert.Equal({"F10"}, facilities.Rows.Cast(Of DataRow).Select(Function(r) r("facility_code").ToString))
        Assert.Equal(600000.0, facilities.Rows(0)("x_max"))
    End Sub

    <Fact>
    Public Sub CoordinateConversionStopsAtTheLicence()
        Dim host As Host = Loaded()
        ' Row 1 in Edit is Rows(0) here, so the edits below act on this same location.
        Dim location As DataRow = host.Efd.Tables("JALLABEX5LOC_v2").Rows(0)
        location("latitude") = 36.1
        location("longitude") = -97.5
        ' Changing x_coord alone leaves the latitude that was set directly at 36.1.
        host.Edit("JALLABEX5LOC_v2", 1, "x_coord", "500100")
        Assert.Equal(36.1, location("latitude"))
        ' Setting coord_type_code to STATE PLANE clears both latitude and longitude.
        host.Edit("JALLABEX5LOC_v2", 1, "coord_type_code", "STATE PLANE")
        Assert.True(location.IsNull("latitude") AndAlso location.IsNull("longitude"))
        ' With the package removed, an x_coord of 1 on row 2 raises no ERR33.
        host.Efd.package = Nothing
        host.Edit("JALLABEX5LOC_v2", 2, "x_coord", "1")
        Assert.DoesNotContain("x_coord ERR33", Repo.Codes(host, "JALLABEX5LOC_v2", 2))
    End Sub

    <Fact>
    Public Sub EachSectionRechecksItsDependentCells()
        Dim host As Host = Loaded()
        ' Each entry holds a section, a 1-based row, a column, a new value and the comma-joined
        ' columns expected in Rechecked after that edit.
        Dim edits As String()() = {
            New String() {"JALLABEX5TRS_v2", "1", "analysis_location", "FI", "lab_name_code,qc_level,lab_sample_id,lab_matrix_code,dilution_factor"},
            New String() {"JALLABEX5TRSQC_v2", "1", "cas_rn", "71-43-2", "result_value"},
            New String() {"JALLABEX5LOC_v2", "1", "datum_value", "3", "datum_start_date"},
            New String() {"JALLABEX5EIW_v2", "1", "start_measure_date", "2012-01-08", "end_measure_date"},
            New String() {"EVRATIA_BasicLOC_v2", "1", "depth_to_bottom_of_screen", "6", "depth_to_top_of_screen"},
            New String() {"JALLABEX5SMP_v2", "2", "sample_type_code", "N", "sys_loc_code,parent_sample_code"},
            New String() {"EVRATIA_BasicCHEM_v2", "1", "lab_qualifiers", "J", "reportable_result,interpreted_qualifiers"}}
        For Each edit As String() In edits
            host.Edit(edit(0), CInt(edit(1)), edit(2), edit(3))
            ' Comparing after every edit shows that Rechecked holds only the latest edit's
            ' columns.
            Assert.Equal(edit(4), String.Join(",", host.Rechecked))
        Next
        ' The start_measure_date edit clears the end_measure_date range error, and the cas_rn edit
        ' adds result_value ERR34 to a row that started with no codes.
        Assert.Empty(Repo.Codes(host, "JALLABEX5EIW_v2", 1))
        Assert.Equal({"result_value ERR34"}, Repo.Codes(host, "JALLABEX5TRSQC_v2", 1))
        host.Edit("EVRATIA_BasicCHEM_v2", 2, "parent_sample_code", "")
        ' Clearing parent_sample_code replaces EDDValueNotDefined with ERR21, which is listed
        ' after the reporting_detection_limit code that was already there.
        Assert.Equal({"reporting_detection_limit EDDError", "parent_sample_code ERR21"}, Repo.Codes(host, "EVRATIA_BasicCHEM_v2", 2))
    End Sub

    <Fact>
    Public Sub AttachesAFileFromTheCellButton()
        Dim host As Host = Loaded()
        ' A GUID in the temp file name keeps runs from clashing.
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "report" & Guid.NewGuid.ToString("N") & ".pdf")
        IO.File.WriteAllText(file, "%PDF-1.4")
        ' Answering clicks Open and types the full path into any dialog that opens over the owner
        ' while the cell button blocks. Leaving the Using block disposes the timer first and then
        ' the owner.
        Using owner As New Windows.Forms.Form, timer As Windows.Forms.Timer = Answering(owner, "Open", file)
            host.Button("Files_v2", 1, "file_name")
        End Using
        Dim row As DataRow = host.Efd.Tables("Files_v2").Rows(0)
        ' The row keeps only the file name, an upper-case type taken from the extension, the
        ' file's creation time, and the bytes as Base64 text.
        Assert.Equal(IO.Path.GetFileName(file), row("file_name"))
        Assert.Equal("PDF", row("file_type"))
        Assert.Equal(IO.File.GetCreationTime(file), row("file_date"))
        Assert.Equal("%PDF-1.4", Text.Encoding.ASCII.GetString(Convert.FromBase64String(row("content").ToString)))
    End Sub

    <Fact>
    Public Sub MapsTestsFilesAndConditions()
        Dim host As Host = Loaded()
        ' Element 2 of each split line is the test id, with -1 on the first results row.
        Assert.Equal({"-1", "21"}, host.Map("JALLABEX5TRS_v2", "GetTestID", "dt_result").Select(Function(l) l.Split(" "c)(2)))
        Assert.Equal({"True", "False", "False"}, host.Map("JALLABEX5LOC_v2", "Populate_dt_measure_datum").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"True", "False", "False"}, host.Map("JALLABEX5LOC_v2", "Populate_dt_well").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"True", "False", "False"}, host.Map("JALLABEX5SMP_v2", "HasSampleDeliveryGroup").Select(Function(l) l.Split(" "c).Last))
        Assert.Equal({"True", "False", "False"}, host.Map("JALLABEX5SMP_v2", "Populate_dt_static_props").Select(Function(l) l.Split(" "c).Last))
        ' Long names are cut to 20 characters: "A very long laborato" and "Well Construction Co"
        ' are both 20 characters long.
        Assert.Equal("HandleSubcontractorLongNames => A very long laborato", host.Map("JALLABEX5TRS_v2", "HandleSubcontractorLongNames")(1))
        Assert.Equal({"HandleSubcontractorLongNames => Well Construction Co"}, host.Map("JALLABEX5WEL_v2", "HandleSubcontractorLongNames"))
        Assert.Equal({"Populate_construct_contractor => True"}, host.Map("JALLABEX5WEL_v2", "Populate_construct_contractor"))
        Assert.Equal({"GetFileName => lab report.pdf"}, host.Map("Files_v2", "GetFileName"))
        Assert.Equal({"GetFileDate => 01/15/2012 10:31:00"}, host.Map("Files_v2", "GetFileDate"))
        ' Some mapped lines end with the key values of the target row in brackets, here ebatch=42.
        Assert.Equal({"GetGroupCode => Files_v2  [ebatch=42]"}, host.Map("Files_v2", "GetGroupCode", "dt_result"))
        Assert.Equal({"GetEddIdentifier => Files_v2  [ebatch=42]"}, host.Map("Files_v2", "GetEddIdentifier", "dt_result"))
    End Sub

    <Fact>
    Public Sub GroupTypeIsPopulatedOnceForTheDatabase()
        ' Map rereads the database on each call: the condition is True until a st_group_type row
        ' for file_id is inserted, then False.
        Using db As New TestDatabase("F10")
            Dim host As Host = Loaded()
            Assert.Equal({"Populate_st_group_type => True"}, host.Map("Files_v2", "Populate_st_group_type", "st_group_type"))
            db.Insert("st_group_type", "group_type", "file_id", "group_type_desc", "file_id")
            Assert.Equal({"Populate_st_group_type => False"}, host.Map("Files_v2", "Populate_st_group_type", "st_group_type"))
        End Using
    End Sub

    <Fact>
    Public Sub SignsAndSavesTheEdd()
        Dim host As Host = WithDatabase()
        ' A fresh temp folder serves as both the config home and the current directory, so files
        ' the dialog writes land where the test can find them. The current directory is not reset
        ' afterwards.
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "sign" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", folder)
        Environment.CurrentDirectory = folder
        Dim messages As New IO.StringWriter
        Dim standardError As IO.TextWriter = Console.Error
        ' The dialog's messages are read from Console.Error, so it is swapped for a StringWriter
        ' and restored in Finally.
        Console.SetError(messages)
        Try
            ' The dialog type is resolved by name, throwing if it is missing, and built by
            ' reflection with the dataset as its constructor argument.
            Using form As Windows.Forms.Form = CType(Activator.CreateInstance(Type.GetType(host.Efd.ExtendedProperties("signdialog").ToString, True), host.Efd), Windows.Forms.Form)
                form.Show()
                ' The first combo box is the facility list. It holds only F10 because WithDatabase
                ' loaded a single facility.
                Dim facility As Windows.Forms.ComboBox = Find(Of Windows.Forms.ComboBox)(form, Function(c) True)
                Assert.Equal("F10", facility.Text)
                Assert.Equal(1, facility.Items.Count)
                Dim save As Windows.Forms.Button = Find(Of Windows.Forms.Button)(form, Function(b) b.Name = "btnSave")
                Assert.False(Find(Of Windows.Forms.Button)(form, Function(b) b.Name = "btnSubmit").Visible)
                ' With no user name, Save only writes "Invalid User name". No timer is running
                ' here, so this click must not open a modal dialog.
                save.PerformClick()
                Find(Of Windows.Forms.TextBox)(form, Function(t) t.Name = "txtUser").Text = "tester"
                ' With a user but no password, Save writes "Invalid Password".
                save.PerformClick()
                Find(Of Windows.Forms.TextBox)(form, Function(t) t.Name = "txtPassword").Text = "secret"
                Find(Of Windows.Forms.CheckBox)(form, Function(c) c.Name = "chkSavePassword").Checked = True
                ' Answering No to the prompt must leave no signed file in the folder.
                Using timer As Windows.Forms.Timer = Answering(form, "No")
                    save.PerformClick()
                End Using
                Assert.Empty(IO.Directory.GetFiles(folder, "*.JALLABEX5*"))
                ' Answering Yes, which also matches a Save button, signs the EDD and writes "EDD
                ' Signed and Saved".
                Using timer As Windows.Forms.Timer = Answering(form, "Yes")
                    save.PerformClick()
                End Using
            End Using
            ' Exactly three messages, in this order, prove that the No answer wrote no message.
            Assert.Equal({"Invalid User name", "Invalid Password", "EDD Signed and Saved"}, messages.ToString.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries))
            ' Single requires exactly one saved file whose name carries the facility code F10.
            Dim signed As String = IO.Directory.GetFiles(folder, "*.F10.JALLABEX5*").Single
            ' The saved file is a zip holding signature.txt with the user and the hashed password,
            ' plus one text entry per section.
            Using zip As IO.Compression.ZipArchive = IO.Compression.ZipFile.OpenRead(signed), reader As New IO.StreamReader(zip.GetEntry("signature.txt").Open())
                Dim signature As String = reader.ReadToEnd
                Assert.Contains("user=tester", signature)
                Assert.Contains("password=" & EarthSoft.Common.Utilities.String.HashPassword("secret"), signature)
                Assert.Contains(zip.Entries, Function(e) e.Name = "JALLABEX5.JALLABEX5LOC_v2.txt")
            End Using
            ' A second dialog reads back the user and the hashed password saved by the first,
            ' because chkSavePassword was checked.
            Using again As Windows.Forms.Form = CType(Activator.CreateInstance(Type.GetType(host.Efd.ExtendedProperties("signdialog").ToString, True), host.Efd), Windows.Forms.Form)
                again.Show()
                Assert.Equal("tester", Find(Of Windows.Forms.TextBox)(again, Function(t) t.Name = "txtUser").Text)
                Assert.Equal(EarthSoft.Common.Utilities.String.HashPassword("secret"), Find(Of Windows.Forms.TextBox)(again, Function(t) t.Name = "txtPassword").Text)
            End Using
        Finally
            ' Config home and error writer are restored even when an assertion fails.
            Console.SetError(standardError)
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Nothing)
        End Try
    End Sub
End Class

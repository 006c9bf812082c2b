Imports Infragistics.Win.UltraWinGrid
Imports EarthSoft.EDP
Imports EarthSoft.Common
Imports System.IO

''' <summary>
''' Dialog that validates the entered credentials and facility, optionally remembers them per
''' format, and then signs the deliverable through m_EFD, either to a chosen file or to a memory
''' buffer that is streamed to the server.
''' </summary>
Public Class SignSubmit

    ''' <summary>
    ''' Format definition passed to the constructor; its Schema.Id keys the remembered settings and
    ''' names the output; its package supplies the facility table and its own tables the locations read in Load.
    ''' </summary>
    Public m_EFD As EddFormatDefinition

    Public Sub New(ByVal efd As EarthSoft.EDP.EddFormatDefinition)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        AddHandler Me.HelpRequested, AddressOf EarthSoft.Common.Help.HelpRequested
        m_EFD = efd

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private resource As System.Resources.ResourceManager = EarthSoft.Common.Resources.GetResourceManager()
    ''' <summary>
    ''' UserName and Pwd hold the trimmed entries from the latest click; HashedPwd is the value that
    ''' is remembered and handed to SignAndSave.
    ''' </summary>
    Private UserName As String = String.Empty
    Private Pwd As String = String.Empty
    Private HashedPwd As String = String.Empty

    Private Enum SignSubmitType
        Save
        Submit
    End Enum

    Private Sub btnSubmit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSubmit.Click
        SignSubmitEdd(SignSubmitType.Submit)
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        SignSubmitEdd(SignSubmitType.Save)
    End Sub

    ''' <summary>
    ''' Shared path for both buttons: it checks user, password and facility in that order, stops at
    ''' the first empty one and focuses it, then settles HashedPwd, updates the remembered settings
    ''' and branches on type. Any exception ends as a message, and the Finally resets the cursor and
    ''' status line on every exit, including the early Exit Sub paths.
    ''' </summary>
    Private Sub SignSubmitEdd(ByVal type As SignSubmitType)
        Dim saveDialog As New SaveFileDialog
        Dim currentUser As CurrentUser = CurrentUser.GetCurrentUser()
        Dim eddName As String = m_EFD.Schema.Id
        Try
            Cursor.Current = Cursors.WaitCursor
            UserName = txtUser.Text.Trim()
            Pwd = txtPassword.Text.Trim()
            If UserName.Length = 0 Then
                Message.Show("Invalid User name")
                txtUser.Focus()
                Exit Sub
            End If
            If Pwd.Length = 0 Then
                Message.Show("Invalid Password")
                txtPassword.Focus()
                Exit Sub
            End If
            ' The prompt reuses the combo's tooltip text, so it matches the hover help.
            If cbxFacility.Text.Length = 0 Then
                'If no facility was checked.
                Message.Show(toolTip.GetToolTip(cbxFacility))
                cbxFacility.Focus()
                Exit Sub
            End If

            ' A Tag of Nothing means the password was typed in this session and is plain text, so
            ' it is hashed. A non-Nothing Tag is set by Load and cleared by any keypress; it means
            ' the box still holds the stored hash, which must not be hashed a second time.
            If txtPassword.Tag Is Nothing Then
                HashedPwd = Utilities.String.HashPassword(Pwd)
            Else
                HashedPwd = Pwd
            End If
            ' Remembering writes per-format keys built from Schema.Id, so schema "ABC" gives
            ' "ABC_SignedEDDUser". Unchecking writes only the flag "False", and Load ignores the
            ' older user and hash while that flag is not "True".
            If chkSavePassword.Checked Then
                currentUser.SetValue(eddName & "_SignedEDDUser", UserName)
                If chkSavePassword.Checked Then
                    currentUser.SetValue(eddName & "_SignedEDDPassword", HashedPwd)
                End If
                currentUser.SetValue(eddName & "_SignedEDDSaveChecked", "True")
            Else
                currentUser.SetValue(eddName & "_SignedEDDSaveChecked", "False")
            End If


            Select Case type
                Case SignSubmitType.Submit
                    ' The server file name joins the date as yyyyMMdd, the facility text and the
                    ' schema id with dots, so facility "F01" and schema "ABC" give
                    ' "<yyyyMMdd>.F01.ABC.zip".
                    Dim targetfile As String = String.Format("{0:yyyyMMdd}.{1}.{2}.zip", DateTime.Now, cbxFacility.Text, m_EFD.Schema.Id)
                    Dim edpSubmit As EarthSoft.enterprise.earthsoft.com.edpSubmit = m_EFD.CustomHandler.edpSubmit

                    statusText.Text = "Authenticating ..."
                    ' The work runs on the UI thread, so DoEvents lets the new status text paint
                    ' before the blocking call.
                    Application.DoEvents()
                    ' An empty or Nothing session id counts as rejected credentials; a valid one
                    ' ties the byte upload and the final call together.
                    Dim sessionId As String = edpSubmit.authenticateUser(UserName, Pwd)
                    If String.IsNullOrEmpty(sessionId) Then
                        Message.Show("Your Username and Password were not accepted by the server.  Please try again.")
                        statusText.Text = String.Empty
                        Exit Sub
                    End If

                    statusText.Text = "Packaging EDD ..."
                    Application.DoEvents()
                    Dim ms As New MemoryStream
                    ' The package is signed into memory rather than to disk, and False aborts
                    ' before anything is sent.
                    If m_EFD.SignAndSave(ms, UserName, HashedPwd) = False Then
                        Message.Show("Unable to zip EDD.  Please try again.")
                        statusText.Text = String.Empty
                        Exit Sub
                    End If

                    statusText.Text = "Sending EDD ..."
                    Application.DoEvents()
                    Dim sendBuffer As Byte() = ms.ToArray
                    ' The whole buffer goes in one call from offset 0; sendBytesFinal then names
                    ' the file and passes a checksum built from the same stream.
                    edpSubmit.sendBytes(sessionId, 0, sendBuffer.Length, sendBuffer)
                    Dim chksum As New Utilities.Checksum(ms)
                    ' Only the final call is caught here, so its failure gets a transmission
                    ' message; earlier errors fall through to the outer Catch.
                    Try
                        edpSubmit.sendBytesFinal(sessionId, targetfile, chksum.ToString)
                    Catch oEx As Exception
                        Message.Show("A failure occurred while transmitting the EDD, please try again." & Environment.NewLine & oEx.Message)
                        statusText.Text = String.Empty
                        Exit Sub
                    End Try
                    edpSubmit = Nothing
                    statusText.Text = "Complete."
                    Message.Show(String.Format("Your EDD ({0}) has been successfully submitted.  Please check your email for further information.", targetfile))
                    ' The dialog closes only on success, so after any failure it stays open with
                    ' its entries for a retry.
                    Me.Close()
                Case SignSubmitType.Save
                    Dim msgBoxResult As Forms.CustomMsgBoxButtons
                    msgBoxResult = Forms.CustomMsgBox.Show("Are you sure this is the correct facility?", "EVRATIA Sign And Submit", _
                                                            Forms.CustomMsgBoxButtons.YesNo, _
                                                            Forms.CustomMsgBoxButtons.No, _
                                                            Forms.CustomMsgBoxIcons.Question, _
                                                            Forms.CustomMsgBoxDefaultButton.Button1)
                    ' Answering No returns before any file is written and leaves the dialog open,
                    ' so the facility can be changed.
                    If msgBoxResult = Forms.CustomMsgBoxButtons.No Then
                        Exit Sub ' exit the handler; allows the user to change the combobox.
                    End If
                    With saveDialog
                        .InitialDirectory = Settings.GetLocalWorkingFolder()
                        .AddExtension = True
                        .Title = "Save Data File As"
                        .Filter = "Zipped EDD (*.zip)|*.zip|EDD (*.edd)|*.edd"
                        .DefaultExt = ".zip"
                        ' The suggested name is the submit name without an extension; AddExtension
                        ' and DefaultExt append .zip when the user types none.
                        .FileName = String.Format("{0:yyyyMMdd}.{1}.{2}", DateTime.Now, cbxFacility.Text, m_EFD.Schema.Id)

                        ' Cancel blanks the file name, so the length check below skips signing.
                        If .ShowDialog() = Windows.Forms.DialogResult.Cancel Then
                            .FileName = String.Empty
                        End If
                    End With
                    If saveDialog.FileName.Length > 0 Then
                        ' When SignAndSave returns False, the dialog stays open and no message is
                        ' shown.
                        If m_EFD.SignAndSave(saveDialog.FileName, UserName, HashedPwd) Then
                            Message.Show("EDD Signed and Saved")
                            Me.Close()
                        End If
                    End If
            End Select
        Catch ex As Exception
            Message.Show(ex.Message)
        Finally
            saveDialog.Dispose()
            Cursor.Current = Cursors.Default
            statusText.Text = ""
        End Try
    End Sub

    ''' <summary>
    ''' Restores remembered entries only when the flag is "True" and a stored hash is present, and
    ''' it loads the user name only together with that hash. It then binds the facility list and
    ''' preselects a facility code.
    ''' </summary>
    Private Sub Sign_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim currentUser As CurrentUser = CurrentUser.GetCurrentUser()
        Dim eddName As String = m_EFD.Schema.Id
        If currentUser.GetValue(eddName & "_SignedEDDSaveChecked", String.Empty) = "True" Then
            txtPassword.Text = currentUser.GetValue(eddName & "_SignedEDDPassword", String.Empty)
            If txtPassword.Text.Length > 0 Then
                txtUser.Text = currentUser.GetValue(eddName & "_SignedEDDUser", String.Empty)
                ' Marks the box as holding a stored hash, so SignSubmitEdd passes it on unchanged.
                txtPassword.Tag = True
                chkSavePassword.Checked = True
            Else
                chkSavePassword.Checked = False
            End If
        End If

        ' fill the facility combobox
        Dim col As UltraGridColumn
        ' The combo is bound only when the package has this table. It is sorted ascending by the
        ' display field, and only the key and display columns stay visible, with column keys
        ' compared in lower case.
        If m_EFD.package.Tables.Contains(facilitytableName) Then
            cbxFacility.DataSource = m_EFD.package.Tables(facilitytableName)
            cbxFacility.ValueMember = facilitytableKeyField
            cbxFacility.DisplayLayout.Bands(0).SortedColumns.Add(facilitytableDisplayField, False)
            Dim enumer As ColumnEnumerator = cbxFacility.DisplayLayout.Bands(0).Columns.GetEnumerator
            While enumer.MoveNext
                col = enumer.Current
                If col.Key.ToLower = facilitytableKeyField OrElse
                  col.Key.ToLower = facilitytableDisplayField Then
                    col.Hidden = False
                Else
                    col.Hidden = True
                End If
            End While
        End If

        ' default the combobox to LOC_CODE from the jallabex5loc_v2 table, if it exists.
        Dim loctable As EddTable = m_EFD.Tables("JALLABEX5LOC_v2")
        Dim basiclocTable As EddTable = m_EFD.Tables("EVRATIA_BasicLOC_v2")
        Dim bLocFound As Boolean = False
        ' The text is cleared first, so it stays empty when neither table yields a usable row.
        cbxFacility.Text = String.Empty
        ' The first row that is not a comment and has a non-blank facility code wins. The basic
        ' location table is read only when this table yields none.
        For Each dr As DataRow In loctable.Rows
            If Not JALLABEX5Handler.IsCommentRow(dr, m_EFD.CommentIndicator) AndAlso _
              dr.Item(JALLABEX5Constants.FacilityCodeName).ToString.Trim.Length > 0 Then
                cbxFacility.Text = dr.Item(JALLABEX5Constants.FacilityCodeName).ToString.Trim
                bLocFound = True
                Exit For
            End If
        Next
        If Not bLocFound Then
            For Each dr As DataRow In basiclocTable.Rows
                If Not JALLABEX5Handler.IsCommentRow(dr, m_EFD.CommentIndicator) AndAlso _
                  dr.Item(JALLABEX5Constants.FacilityCodeName).ToString.Trim.Length > 0 Then
                    cbxFacility.Text = dr.Item(JALLABEX5Constants.FacilityCodeName).ToString.Trim
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Any keypress means the box now holds typed text, so the stored-hash marker is dropped and
    ''' the entry will be hashed.
    ''' </summary>
    Private Sub txtPassword_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPassword.KeyPress
        txtPassword.Tag = Nothing
    End Sub

    Private Sub cbxFacility_InitializeLayout(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.InitializeLayoutEventArgs) Handles cbxFacility.InitializeLayout
        ' Column widths are fitted to the visible rows each time the layout initialises, such as
        ' after Load sets DataSource.
        cbxFacility.DisplayLayout.Bands(0).PerformAutoResizeColumns(False, Infragistics.Win.UltraWinGrid.PerformAutoSizeType.VisibleRows)
    End Sub

End Class

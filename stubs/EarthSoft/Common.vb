' Stand-in for the EDD processor's common library (namespace EarthSoft.Common), which cannot be had
' here: only the members that the handlers and the sign dialog call. Message and the log4net
' loggers write to standard error (the host's message line); CustomMsgBox asks in a WinForms box;
' Data.Connection runs the code's SQL unchanged on the stand-in database (MariaDB in sql_mode
' ORACLE) through MySqlConnector.
Imports System.IO
Imports System.Windows.Forms

Namespace EarthSoft.Common

    Public Class Message
        Public Enum Type
            Information
            Warning
            [Error]
        End Enum

        Public Shared Sub Show(ByVal text As String)
            Console.Error.WriteLine(text)
        End Sub

        Public Shared Sub Show(ByVal ex As Exception)
            Console.Error.WriteLine(ex.Message)
        End Sub

        Public Shared Sub Show(ByVal text As String, ByVal kind As Type, ByVal caption As String, ByVal buttons As MessageBoxButtons, ByVal defaultButton As MessageBoxDefaultButton)
            Console.Error.WriteLine("{0}: {1}", kind, text)
        End Sub
    End Class

    ''' <summary>The host's loggers, configured once to write to standard error as Message does.</summary>
    Public Class log4net
        Shared Sub New()
            Dim appender As New Global.log4net.Appender.ConsoleAppender With {.Target = "Console.Error", .Layout = New Global.log4net.Layout.PatternLayout("%level %logger: %message%newline")}
            appender.ActivateOptions()
            Global.log4net.Config.BasicConfigurator.Configure(appender)
        End Sub

        Public Shared Function GetLogger(ByVal type As System.Type) As Global.log4net.ILog
            Return Global.log4net.LogManager.GetLogger(type)
        End Function
    End Class

    Public Class Help
        Public Shared Sub HelpRequested(ByVal sender As Object, ByVal hlpevent As HelpEventArgs)
            Message.Show("No help is installed.")
            hlpevent.Handled = True
        End Sub
    End Class

    Public Class Resources
        Public Shared Function GetResourceManager() As System.Resources.ResourceManager
            Return New System.Resources.ResourceManager(GetType(Resources))
        End Function
    End Class

    Public Class Settings
        Public Shared Function GetLocalWorkingFolder() As String
            Return Environment.CurrentDirectory
        End Function
    End Class

    ''' <summary>The user's remembered settings, kept as key=value lines in the user's application data folder.</summary>
    Public Class CurrentUser
        Private ReadOnly _File As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "EarthSoft", "user.settings")

        Public Shared Function GetCurrentUser() As CurrentUser
            Return New CurrentUser
        End Function

        Private Function Values() As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)
            If File.Exists(_File) Then
                For Each line As String In File.ReadAllLines(_File)
                    Dim i As Integer = line.IndexOf("="c)
                    If i > 0 Then result(line.Substring(0, i)) = line.Substring(i + 1)
                Next
            End If
            Return result
        End Function

        Public Function GetValue(ByVal key As String, ByVal defaultValue As String) As String
            Dim result As String = defaultValue
            Values.TryGetValue(key, result)
            Return result
        End Function

        Public Sub SetValue(ByVal key As String, ByVal value As String)
            Dim all As Dictionary(Of String, String) = Values()
            all(key) = value
            Directory.CreateDirectory(Path.GetDirectoryName(_File))
            File.WriteAllLines(_File, all.Select(Function(p) p.Key & "=" & p.Value))
        End Sub
    End Class

End Namespace

Namespace EarthSoft.Common.Utilities

    Public Class [String]
        ''' <summary>Upper-case text of any value; DBNull and Nothing give "".</summary>
        Public Shared Function ToUpper(ByVal value As Object) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return ""
            Return value.ToString.ToUpper
        End Function

        ''' <summary>SHA-256 of the password, in hexadecimal.</summary>
        Public Shared Function HashPassword(ByVal password As String) As String
            Using sha As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create()
                Return BitConverter.ToString(sha.ComputeHash(Text.Encoding.UTF8.GetBytes(password))).Replace("-", "")
            End Using
        End Function
    End Class

    ''' <summary>MD5 of a stream's whole content, in hexadecimal.</summary>
    Public Class Checksum
        Private ReadOnly _Value As String

        Public Sub New(ByVal stream As Stream)
            stream.Position = 0
            Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
                _Value = BitConverter.ToString(md5.ComputeHash(stream)).Replace("-", "")
            End Using
        End Sub

        Public Overrides Function ToString() As String
            Return _Value
        End Function
    End Class

End Namespace

Namespace EarthSoft.Common.Forms

    Public Enum CustomMsgBoxButtons
        OK
        Cancel
        Yes
        No
        YesNo
        OKCancel
    End Enum

    Public Enum CustomMsgBoxIcons
        None
        Information
        Question
        Warning
        [Error]
    End Enum

    Public Enum CustomMsgBoxDefaultButton
        Button1
        Button2
    End Enum

    ''' <summary>Asks in a WinForms message box and answers with the button pressed.</summary>
    Public Class CustomMsgBox
        Public Shared Function Show(ByVal text As String, ByVal caption As String, ByVal buttons As CustomMsgBoxButtons, ByVal icon As CustomMsgBoxIcons) As CustomMsgBoxButtons
            Return Show(text, caption, buttons, CustomMsgBoxButtons.Cancel, icon, CustomMsgBoxDefaultButton.Button1)
        End Function

        Public Shared Function Show(ByVal text As String, ByVal caption As String, ByVal buttons As CustomMsgBoxButtons, ByVal cancelButton As CustomMsgBoxButtons, ByVal icon As CustomMsgBoxIcons, ByVal defaultButton As CustomMsgBoxDefaultButton) As CustomMsgBoxButtons
            Dim boxButtons As MessageBoxButtons = If(buttons = CustomMsgBoxButtons.YesNo, MessageBoxButtons.YesNo, If(buttons = CustomMsgBoxButtons.OKCancel, MessageBoxButtons.OKCancel, MessageBoxButtons.OK))
            Dim boxIcon As MessageBoxIcon = {MessageBoxIcon.None, MessageBoxIcon.Information, MessageBoxIcon.Question, MessageBoxIcon.Warning, MessageBoxIcon.Error}(icon)
            Select Case MessageBox.Show(text, caption, boxButtons, boxIcon, If(defaultButton = CustomMsgBoxDefaultButton.Button2, MessageBoxDefaultButton.Button2, MessageBoxDefaultButton.Button1))
                Case DialogResult.Yes : Return CustomMsgBoxButtons.Yes
                Case DialogResult.No : Return CustomMsgBoxButtons.No
                Case DialogResult.Cancel : Return CustomMsgBoxButtons.Cancel
                Case Else : Return CustomMsgBoxButtons.OK
            End Select
        End Function
    End Class

End Namespace

Namespace EarthSoft.Common.Data

    ''' <summary>The host's database connection, on the stand-in MariaDB through MySqlConnector, with the selected facility.</summary>
    Public Class Connection
        Public Enum SecurityModes
            database
            user
        End Enum

        Public Enum Ids
            Sample
            SampleId
        End Enum

        Public Class Facility
            Public Id As Integer
            Public Code As String
        End Class

        Private ReadOnly _ConnectionString As String
        Private ReadOnly _Issued As New Dictionary(Of Ids, Integer)
        Public SecurityMode As SecurityModes = SecurityModes.user
        Public SelectedFacility As Facility

        ''' <summary>Connects and selects the facility whose facility_code is given.</summary>
        Public Sub New(ByVal connectionString As String, ByVal facilityCode As String)
            _ConnectionString = connectionString
            Dim command As IDbCommand = CreateCommand("select facility_id from dt_facility where facility_code = @code")
            command.Parameters.Add(CreateDataParameter("@code", facilityCode, DbType.String))
            Using command.Connection
                command.Connection.Open()
                Dim id As Object = command.ExecuteScalar()
                If id IsNot Nothing Then SelectedFacility = New Facility With {.Id = CInt(id), .Code = facilityCode}
            End Using
        End Sub

        Public ReadOnly Property FacilityId As Integer
            Get
                Return If(SelectedFacility Is Nothing, -1, SelectedFacility.Id)
            End Get
        End Property

        ''' <summary>A connection that sets its session to sql_mode ORACLE whenever it opens.</summary>
        Private Function NewConnection() As MySqlConnector.MySqlConnection
            Dim cn As New MySqlConnector.MySqlConnection(_ConnectionString)
            AddHandler cn.StateChange, Sub(sender, e)
                                           If e.CurrentState = ConnectionState.Open Then
                                               Using mode As New MySqlConnector.MySqlCommand("SET SESSION sql_mode = 'ORACLE'", cn)
                                                   mode.ExecuteNonQuery()
                                               End Using
                                           End If
                                       End Sub
            Return cn
        End Function

        Private Function Open() As MySqlConnector.MySqlConnection
            Dim cn As MySqlConnector.MySqlConnection = NewConnection()
            cn.Open()
            Return cn
        End Function

        ''' <summary>Fills the DataSet's table of that name (columns it lacks are left out), or a new one.</summary>
        Public Sub Fill(ByVal ds As DataSet, ByVal tableName As String, ByVal sql As String)
            Using cn As MySqlConnector.MySqlConnection = Open(), adapter As New MySqlConnector.MySqlDataAdapter(sql, cn)
                adapter.MissingSchemaAction = If(ds.Tables.Contains(tableName), MissingSchemaAction.Ignore, MissingSchemaAction.Add)
                adapter.Fill(ds, tableName)
            End Using
        End Sub

        Public Function ExecuteScalar(ByVal sql As String) As Object
            Using cn As MySqlConnector.MySqlConnection = Open(), command As New MySqlConnector.MySqlCommand(sql, cn)
                Return command.ExecuteScalar()
            End Using
        End Function

        ''' <summary>A command on a connection of its own, opened in sql_mode ORACLE.</summary>
        Public Function CreateCommand(ByVal sql As String) As IDbCommand
            Return New MySqlConnector.MySqlCommand(sql, NewConnection())
        End Function

        Public Function CreateDataParameter(ByVal name As String, ByVal value As Object, ByVal type As DbType) As IDbDataParameter
            Return New MySqlConnector.MySqlParameter(name, value) With {.DbType = type}
        End Function

        Public Sub PrepareTextCommand(ByVal command As IDbCommand)
            command.CommandType = CommandType.Text
        End Sub

        ''' <summary>A new id: one past the largest in the database and past every id this connection gave.</summary>
        Public Function NewId(ByVal id As Ids) As Integer
            Dim largest As Object = ExecuteScalar("select max(sample_id) from dt_sample")
            Dim value As Integer = If(IsDBNull(largest), 0, CInt(largest))
            If _Issued.ContainsKey(id) Then value = Math.Max(value, _Issued(id))
            _Issued(id) = value + 1
            Return value + 1
        End Function

        Public Function CurrentId(ByVal id As Ids) As Integer
            Return If(_Issued.ContainsKey(id), _Issued(id), NewId(id))
        End Function
    End Class

End Namespace

''' <summary>
''' Validates and derives geotechnical EDD data as an EQuIS custom handler. AddDataHandlers runs
''' first: it loads the existing location codes, caches the EDD tables in fields and hooks
''' column-change handlers. Those handlers call the ERR checks, which add or remove a custom error
''' on the edited row each time a trigger column changes. The public Create, Find, Populate,
''' Calculate and Score functions take an EDD row and return derived values: location and sample
''' codes, SPT N values, grain-size fractions, D-values, permeability and a data-content rating.
''' They read the tables cached by AddDataHandlers, so they need it to have run, and
''' GetCurrentLocation only returns what CreateLocation last stored. Nearly every lookup matches
''' rows on the pair si_report_bh_no and si_report_no.
''' </summary>
Public Class PELBETRAHandler
    Inherits EarthSoft.EDP.EddCustomHandler

#Region "variables and scope"
    ''' <summary>
    ''' Set in AddDataHandlers; CreateLocation uses its connection to draw new location numbers from
    ''' the database sequence.
    ''' </summary>
    Dim pkg As EarthSoft.EDP.EddPackage = Nothing
    ''' <summary>
    ''' Last location code produced by CreateLocation and handed back by GetCurrentLocation; stays
    ''' empty until CreateLocation has run once.
    ''' </summary>
    Dim currentSysLocCode As String = ""
    ''' <summary>
    ''' Snapshot of existing location rows, with code, report number and borehole number, read from
    ''' the database once in AddDataHandlers; nothing in this class adds rows to it afterwards.
    ''' </summary>
    Dim dt_location As DataTable

    'tables described in XDS connected to EDD table
    Dim eddLocation As DataTable
    Dim eddChemistry As DataTable
    Dim eddLithology As DataTable
    Dim eddPSD As DataTable
    Dim eddSPT As DataTable
    Dim eddUCS As DataTable
    Dim eddCore As DataTable
    ''' <summary>
    ''' The DCPT and DCPT_TEST tables get no change handler; only the probe scores used by
    ''' CalculateContentRating read them.
    ''' </summary>
    Dim eddDCPT As DataTable
    Dim eddDCPT_Test As DataTable

    Private resultChecker As New EarthSoft.EDP.Checks.Result(Me)
#End Region

    ''' <summary>
    ''' Must run before any other member is used, because every lookup below reads the tables cached
    ''' here. After this runs, each column edit on a location, lithology, SPT, core, chemistry, PSD
    ''' or UCS row calls the matching Check handler.
    ''' </summary>
    Public Overrides Sub AddDataHandlers(ByRef Efd As EarthSoft.EDP.EddFormatDefinition)
        Dim sql_string As String = "select sys_loc_code, si_report_no, si_report_bh_no from dt_location"
        Dim dt_DS As New DataSet
        pkg = Efd.package
        ' The fill happens before the handlers are attached, so CreateLocation can reuse the codes
        ' of holes already stored in the database.
        pkg.Connection.Fill(dt_DS, "DT_LOCATION", sql_string)

        dt_location = dt_DS.Tables("DT_LOCATION")

        eddLocation = Efd.Tables("LOCATION")
        eddChemistry = Efd.Tables("CHEMISTRY")
        eddLithology = Efd.Tables("LITHOLOGY")
        eddPSD = Efd.Tables("PSD")
        eddSPT = Efd.Tables("SPT")
        eddUCS = Efd.Tables("UCS")
        eddCore = Efd.Tables("CORE")
        eddDCPT = Efd.Tables("DCPT")
        eddDCPT_Test = Efd.Tables("DCPT_TEST")

        AddHandler eddLocation.ColumnChanged, New DataColumnChangeEventHandler(AddressOf CheckLocation)
        AddHandler eddLithology.ColumnChanged, New DataColumnChangeEventHandler(AddressOf CheckLithology)
        AddHandler eddSPT.ColumnChanged, New DataColumnChangeEventHandler(AddressOf CheckSPT)
        AddHandler eddCore.ColumnChanged, New DataColumnChangeEventHandler(AddressOf CheckCore)
        AddHandler eddChemistry.ColumnChanged, New DataColumnChangeEventHandler(AddressOf CheckChemistry)
        AddHandler eddPSD.ColumnChanged, New DataColumnChangeEventHandler(AddressOf CheckPSD)
        AddHandler eddUCS.ColumnChanged, New DataColumnChangeEventHandler(AddressOf CheckUCS)

    End Sub

#Region "Location"
    ''' <summary>
    ''' Reuses the sys_loc_code of an existing location with the same report and borehole numbers,
    ''' otherwise takes the next value of BOREHOLE_SEQUENCE. Either way the number is stored for
    ''' GetCurrentLocation and returned as a string. Example: if report R1 borehole BH2 already has
    ''' code 1234, the result is "1234". An unknown pair gets a fresh sequence number on every call,
    ''' because the new number is never added to dt_location.
    ''' </summary>
    Public Function CreateLocation(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim sys_loc_code As Integer
        Dim hole_id As String = eddRow("si_report_bh_no")
        Dim report_id As String = eddRow("si_report_no")
        Dim sel As String
        Dim seq_string As String
        Dim holes() As DataRow
        sel = "si_report_bh_no = '" & hole_id & "' AND si_report_no = '" & report_id & "'"
        holes = dt_location.Select(sel)

        If holes.Length > 0 Then
            sys_loc_code = holes(0)("sys_loc_code")
        Else
            seq_string = "SELECT BOREHOLE_SEQUENCE.NextVal FROM DUAL"
            ' The scalar returned by the query is converted implicitly to the Integer variable.
            sys_loc_code = pkg.Connection.ExecuteScalar(seq_string)
        End If

        currentSysLocCode = sys_loc_code

        Return sys_loc_code
    End Function

    ''' <summary>
    ''' Ignores both rows and returns whatever CreateLocation last stored, so it is only right when
    ''' called after CreateLocation for the same record.
    ''' </summary>
    Public Function GetCurrentLocation(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Return currentSysLocCode
    End Function

    ''' <summary>
    ''' Searches the dt_location table of the target row's DataSet, not the snapshot in the field,
    ''' so it sees locations the import has placed there. At least one row must match; when several
    ''' match, the first wins.
    ''' </summary>
    Public Function FindSysLocCode(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim sys_loc_code As String
        Dim hole_id As String = eddRow("si_report_bh_no")
        Dim report_id As String = eddRow("si_report_no")
        Dim sel As String
        Dim drows() As DataRow
        sel = "si_report_bh_no = '" & hole_id & "' AND si_report_no = '" & report_id & "'"
        drows = targetRow.Table.DataSet.Tables("dt_location").Select(sel)
        sys_loc_code = drows(0)("sys_loc_code")
        Return sys_loc_code
    End Function

#End Region

#Region " Sample Code Creation "

    ''' <summary>
    ''' Builds &lt;location&gt;_&lt;START_DEPTH&gt;&lt;SAMPLE_METHOD&gt;; for example location 1234,
    ''' depth 2.5 and method B give "1234_2.5B". The depth is inserted as stored, so "2.50" and
    ''' "2.5" produce different codes.
    ''' </summary>
    Public Function CreateSysSampleCode(ByVal eddRow As DataRow, ByVal targetRow As DataRow)
        Return String.Format("{0}_{1}{2}", _
                FindSysLocCode(eddRow, targetRow), _
                eddRow("START_DEPTH"), _
                eddRow("SAMPLE_METHOD"))
    End Function

    ''' <summary>
    ''' Same pattern with the fixed suffix SPT, e.g. "1234_2.5SPT"; the UCS and PSD builders below
    ''' use the suffixes C and D in the same way.
    ''' </summary>
    Public Function CreateSPTSampleCode(ByVal eddRow As DataRow, ByVal targetRow As DataRow)
        Return String.Format("{0}_{1}SPT", _
                FindSysLocCode(eddRow, targetRow), _
                eddRow("START_DEPTH"))
    End Function

    Public Function CreateUCSSampleCode(ByVal eddRow As DataRow, ByVal targetRow As DataRow)
        Return String.Format("{0}_{1}C", _
                FindSysLocCode(eddRow, targetRow), _
                eddRow("START_DEPTH"))
    End Function

    Public Function CreatePSDSampleCode(ByVal eddRow As DataRow, ByVal targetRow As DataRow)
        Return String.Format("{0}_{1}D", _
                FindSysLocCode(eddRow, targetRow), _
                eddRow("START_DEPTH"))
    End Function

    ''' <summary>
    ''' Rebuilds the code exactly as CreateSysSampleCode does and returns the sample_id of the
    ''' dt_sample row in the target DataSet with that code, or -1 when there is none.
    ''' </summary>
    Public Function FindSampleId(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Integer
        Static sys_sample_code As String = String.Empty
        ' Uses static variable trick to cache value
        ' for multiple  calls with same value
        Static res As Integer
        Dim newCode As String
        Dim sel As String
        Dim sample() As DataRow
        newCode = String.Format("{0}_{1}{2}", _
                FindSysLocCode(eddRow, targetRow), _
                eddRow("START_DEPTH"), _
                eddRow("SAMPLE_METHOD"))
        If Not sys_sample_code.Equals(newCode) Then
            '  In this case, we need to do lookup.
            sys_sample_code = newCode
            sel = "sys_sample_code = '" & sys_sample_code & "'"
            sample = targetRow.Table.DataSet.Tables("dt_sample").Select(sel)
            If sample.Length > 0 Then
                res = sample(0)("sample_id")
            Else
                ' if the Sample doesn't exist, return -1
                res = -1
            End If
        End If

        Return res
    End Function

    ''' <summary>
    ''' Same lookup as FindSampleId but with the suffix D, matching CreatePSDSampleCode; its static
    ''' cache is separate from the one in FindSampleId.
    ''' </summary>
    Public Function FindPSDSampleId(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Integer
        Static sys_sample_code As String = String.Empty
        ' Uses static variable trick to cache value
        ' for multiple  calls with same value
        Static res As Integer
        Dim newCode As String
        Dim sel As String
        Dim sample() As DataRow
        newCode = String.Format("{0}_{1}{2}", _
                FindSysLocCode(eddRow, targetRow), _
                eddRow("START_DEPTH"), _
                "D")
        If Not sys_sample_code.Equals(newCode) Then
            '  In this case, we need to do lookup.
            sys_sample_code = newCode
            sel = "sys_sample_code = '" & sys_sample_code & "'"
            sample = targetRow.Table.DataSet.Tables("dt_sample").Select(sel)
            If sample.Length > 0 Then
                res = sample(0)("sample_id")
            Else
                ' if the Sample doesn't exist, return -1
                res = -1
            End If
        End If

        Return res
    End Function
#End Region

#Region " Location Calculations "
    ''' <summary>
    ''' Returns HOLE_GL minus HOLE_GWL as text; a value that fails to parse counts as 0. For example
    ''' 25.4 and 3.1 give about 22.3.
    ''' </summary>
    Public Function Populate_water_elev(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim groundLevel_dbl As Double
        Dim waterLevel_dbl As Double
        Double.TryParse(eddRow("HOLE_GL").ToString, groundLevel_dbl)
        Double.TryParse(eddRow("HOLE_GWL").ToString, waterLevel_dbl)
        Return groundLevel_dbl - waterLevel_dbl
    End Function
#End Region

#Region " Sample Calculations "
    ''' <summary>
    ''' Compares SAMPLE_METHOD case-insensitively: C gives RO, W gives WG, and any other value gives
    ''' SO.
    ''' </summary>
    Public Function Populate_Matrix_Code(ByVal eddRow As DataRow) As String
        Select Case eddRow("SAMPLE_METHOD").toUpper
            Case "C"
                Return "RO"
            Case "W"
                Return "WG"
            Case Else
                Return "SO"
        End Select
    End Function
    ''' <summary>
    ''' Returns False only when all five coordinate fields are null; any one of them present gives
    ''' True.
    ''' </summary>
    Public Function Populate_dt_coordinate(ByVal eddRow As DataRow) As Boolean
        If eddRow.IsNull("observation_date") = True Then
            If eddRow.IsNull("alt_x_coord") Then
                If eddRow.IsNull("alt_y_coord") Then
                    If eddRow.IsNull("elev_accuracy_value") Then
                        If eddRow.IsNull("elev_collect_method_code") Then
                            Return False
                        End If
                    End If
                End If
            End If
        End If

        Return True
    End Function
#End Region

#Region " DataRow Conditionals "

    ''' <summary>
    ''' True when the text of the N field has non-zero length; the REP version below runs the same
    ''' test, and the INC and PEN versions test their own fields the same way.
    ''' </summary>
    Public Function conditional_dt_sample_parameter_ISPT_MAIN(ByVal eddRow As DataRow) As Boolean
        '[RC] N, INC1/PEN1 ... N [=] N calculation, does not apply to RC
        Dim x As Boolean = False
        If Not eddRow("N").ToString.length = 0 Then
            x = True
        End If
        Return x
    End Function
    Public Function conditional_dt_sample_parameter_ISPT_REP(ByVal eddRow As DataRow) As Boolean
        '[RC] N, INC1/PEN1...  N [=] N calculation, does not apply to RC
        Dim x As Boolean = False
        If Not eddRow("N").ToString.length = 0 Then
            x = True
        End If
        Return x
    End Function
    Public Function conditional_dt_sample_parameter_ISPT_INC1(ByVal eddRow As DataRow) As Boolean
        '[SPT] INC1
        Dim x As Boolean = False
        If Not eddRow("INC1").ToString.length = 0 Then
            x = True
        End If
        Return x
    End Function
    Public Function conditional_dt_sample_parameter_ISPT_PEN1(ByVal eddRow As DataRow) As Boolean
        '[SPT] PEN1
        Dim x As Boolean = False
        If Not eddRow("PEN1").ToString.length = 0 Then
            x = True
        End If
        Return x
    End Function
    Public Function conditional_dt_sample_parameter_ISPT_INC3(ByVal eddRow As DataRow) As Boolean
        '[SPT] INC3 
        Dim x As Boolean = False
        If Not eddRow("INC3").ToString.length = 0 Then
            x = True
        End If
        Return x
    End Function
    Public Function conditional_dt_sample_parameter_ISPT_PEN3(ByVal eddRow As DataRow) As Boolean
        '[SPT] PEN3
        Dim x As Boolean = False
        If Not eddRow("PEN3").ToString.length = 0 Then
            x = True
        End If
        Return x
    End Function
    Public Function conditional_dt_sample_parameter_ISPT_INC4(ByVal eddRow As DataRow) As Boolean
        '[SPT] INC4
        Dim x As Boolean = False
        If Not eddRow("INC4").ToString.length = 0 Then
            x = True
        End If
        Return x
    End Function
    Public Function conditional_dt_sample_parameter_ISPT_PEN4(ByVal eddRow As DataRow) As Boolean
        '[SPT] PEN4
        Dim x As Boolean = False
        If Not eddRow("PEN4").ToString.length = 0 Then
            x = True
        End If
        Return x
    End Function

    ''' <summary>
    ''' Builds a legend from material_type followed by the number of EDD lithology rows for the same
    ''' hole with that material type; with no match the suffix is 1. Example: three CL rows in one
    ''' hole give "CL3".
    ''' </summary>
    Public Function PopulateLegend(ByVal eddRow As DataRow) As String
        Dim legend As String
        Dim hole_id As String = eddRow("si_report_bh_no")
        Dim report_id As String = eddRow("si_report_no")
        Dim mtl As String
        Dim sel As String
        Dim lithoList() As DataRow
        Dim cnt As Integer

        mtl = eddRow("material_type")
        sel = "si_report_bh_no = '" & hole_id & "' AND si_report_no = '" & report_id & "' AND material_type = '" & mtl & "'"
        legend = mtl & "1"
        lithoList = eddLithology.Select(sel)
        cnt = lithoList.Length

        If cnt > 0 Then
            legend = mtl & lithoList.Length.ToString
        End If

        Return legend
    End Function

    ''' <summary>
    ''' Works out the penetration the blow count applies to. If N is present the full 300 is used.
    ''' Otherwise, if INC3 is over 150, PEN3 is used. Otherwise, if INC3 or INC4 is present and both
    ''' PEN3 and PEN4 parse, their sum is used. In every other case the result is 0. Example: no N,
    ''' INC3 30, PEN3 100, PEN4 75 gives 175.
    ''' </summary>
    Public Function CalculateMPEN(ByVal eddRow As DataRow) As Integer
        Dim inc3_int As Integer
        Dim pen3_int As Integer
        Dim pen4_int As Integer
        Dim mpen As Integer
        If eddRow("N") IsNot DBNull.Value Then
            mpen = 300
        ElseIf eddRow("inc3") IsNot DBNull.Value AndAlso Integer.TryParse(eddRow("inc3").ToString, inc3_int) AndAlso Integer.TryParse(eddRow("pen3").ToString, pen3_int) AndAlso inc3_int > 150 Then
            'inc3>150 = MPEN ......pen3
            mpen = pen3_int
        ElseIf (eddRow("inc3") IsNot DBNull.Value Or eddRow("inc4") IsNot DBNull.Value) AndAlso Integer.TryParse(eddRow("pen3").ToString, pen3_int) AndAlso Integer.TryParse(eddRow("pen4").ToString, pen4_int) Then
            'INC3 or INC4 <= 150 = MPEN ......pen3+pen4
            mpen = pen3_int + pen4_int
        End If
        Return mpen
    End Function

    ''' <summary>
    ''' Gives the blow count to pair with CalculateMPEN. N is used when no INC or PEN field is
    ''' filled. Otherwise INC3 is used when it is over 150. Otherwise INC3 plus INC4 is used when
    ''' both parse. In every other case the result is 0. Example: INC3 12 and INC4 8 give 20. The
    ''' value is held in an Integer even though the function returns Double.
    ''' </summary>
    Public Function CalculateMain(ByVal eddRow As DataRow) As Double
        Dim inc3_int As Integer
        Dim inc4_int As Integer
        Dim main As Integer
        If eddRow("N") IsNot DBNull.Value AndAlso eddRow("inc1") Is DBNull.Value AndAlso eddRow("inc3") Is DBNull.Value AndAlso eddRow("inc4") Is DBNull.Value AndAlso eddRow("pen1") Is DBNull.Value AndAlso eddRow("pen3") Is DBNull.Value AndAlso eddRow("pen4") Is DBNull.Value Then
            main = eddRow("N")
        ElseIf eddRow("inc3") IsNot DBNull.Value AndAlso Integer.TryParse(eddRow("inc3").ToString, inc3_int) AndAlso inc3_int > 150 Then
            'inc3>150 = main ......N
            main = inc3_int
        ElseIf (eddRow("inc3") IsNot DBNull.Value Or eddRow("inc4") IsNot DBNull.Value) AndAlso Integer.TryParse(eddRow("inc3").ToString, inc3_int) AndAlso Integer.TryParse(eddRow("inc4").ToString, inc4_int) Then
            main = inc3_int + inc4_int
        End If
        Return main
    End Function

    ''' <summary>
    ''' Scales the blows to a count over 300 and caps it at 50. There are three cases: INC1/PEN1
    ''' only, a full drive (MPEN 300) and a partial drive. When none applies, nothing is assigned
    ''' and the function returns 0.
    ''' </summary>
    Public Function CalculateSPTN(ByVal eddRow As DataRow) As Integer
        Dim hole_id As String = eddRow("si_report_bh_no")
        Dim report_id As String = eddRow("si_report_no")
        Dim n_dbl As Double = 0
        Dim MPEN As Integer = CalculateMPEN(eddRow)
        Dim main As Integer = CalculateMain(eddRow)
        With eddRow
            Dim inc1_dbl As Double
            Dim pen1_dbl As Double
            ' Example: INC1 10 and PEN1 150 give 10/150*300 = 20. A PEN1 of 0 makes the quotient
            ' infinite, and that is capped at 50.
            If eddRow("inc1") IsNot DBNull.Value AndAlso eddRow("pen1") IsNot DBNull.Value AndAlso eddRow("inc3") Is DBNull.Value AndAlso eddRow("inc4") Is DBNull.Value AndAlso Double.TryParse(.Item("INC1").ToString, inc1_dbl) AndAlso Double.TryParse(.Item("pen1").ToString, pen1_dbl) Then
                'main -> N = [main / inc1]*300
                n_dbl = inc1_dbl / pen1_dbl * 300
                If n_dbl <= 50 Then
                    CalculateSPTN = CInt(n_dbl)
                Else
                    CalculateSPTN = 50
                End If
            ElseIf MPEN = 300 Then
                If main < 50 Then
                    'main<50 = N
                    CalculateSPTN = If(.IsNull("N"), main, .Item("N"))
                ElseIf main = 50 Then
                    '..... N = 50
                    CalculateSPTN = 50
                Else
                    '..... N = 50
                    CalculateSPTN = 50
                End If
            ElseIf MPEN < 300 And MPEN > 0 Then
                'number = [main /MPEN]*300
                n_dbl = main / MPEN * 300
                If n_dbl <= 50 Then
                    CalculateSPTN = CInt(n_dbl)
                Else
                    CalculateSPTN = 50
                End If
            End If
        End With
    End Function

    ''' <summary>
    ''' Follows the same three cases as CalculateSPTN but returns report text. Scaled values are
    ''' shown in brackets, an exact N (the summed blows when N is blank) is shown as is, exactly 50
    ''' gives "50" and anything higher gives "&gt;50". When no case applies the result stays "nope".
    ''' </summary>
    Public Function CalculateReportN(ByVal eddRow As DataRow) As String
        Dim hole_id As String = eddRow("si_report_bh_no")
        Dim report_id As String = eddRow("si_report_no")
        Dim number As Integer = 0
        Dim MPEN As Integer = CalculateMPEN(eddRow)
        Dim main As Integer = CalculateMain(eddRow)
        Dim ReportN As String = "nope"
        With eddRow
            Dim inc1_dbl As Double
            Dim pen1_dbl As Double
            If eddRow("inc1") IsNot DBNull.Value AndAlso eddRow("pen1") IsNot DBNull.Value AndAlso eddRow("inc3") Is DBNull.Value AndAlso eddRow("inc4") Is DBNull.Value AndAlso Double.TryParse(.Item("INC1").ToString, inc1_dbl) AndAlso Double.TryParse(.Item("pen1").ToString, pen1_dbl) Then
                'main -> N = [main / inc1]*300
                Dim n_dbl As Double = (inc1_dbl / pen1_dbl) * 300
                If n_dbl <= 50 Then
                    number = n_dbl
                    ReportN = "(" & number & ")"
                Else
                    ReportN = ">50"
                End If
            ElseIf MPEN = 300 Then
                If main < 50 Then
                    'main<50 = N
                    ReportN = If(.IsNull("N"), main, .Item("N")).ToString
                ElseIf main = 50 Then
                    '..... N = 50
                    ReportN = "50"
                Else
                    '..... N = 50
                    ReportN = ">50"
                End If
            ElseIf MPEN < 300 And MPEN > 0 Then
                'number = [main /MPEN]*300
                number = (main / MPEN) * 300
                If number <= 50 Then
                    ReportN = "(" & number & ")"
                Else
                    ReportN = ">50"
                End If
            End If
        End With

        Return ReportN
    End Function

    ''' <summary>
    ''' Each D wrapper returns the diameter at which percent finer reaches its percentage, through
    ''' CalculateDiameter; the result is "" when the PSD curve never brackets that value.
    ''' </summary>
    Public Function CalculateD5(ByVal eddRow As DataRow) As String
        Return CalculateDiameter(eddRow, 5)
    End Function

    Public Function CalculateD10(ByVal eddRow As DataRow) As String
        Return CalculateDiameter(eddRow, 10)
    End Function

    Public Function CalculateD15(ByVal eddRow As DataRow) As String
        Return CalculateDiameter(eddRow, 15)
    End Function

    Public Function CalculateD20(ByVal eddRow As DataRow) As String
        Return CalculateDiameter(eddRow, 20)
    End Function

    Public Function CalculateD30(ByVal eddRow As DataRow) As String
        Return CalculateDiameter(eddRow, 30)
    End Function

    Public Function CalculateD50(ByVal eddRow As DataRow) As String
        Return CalculateDiameter(eddRow, 50)
    End Function

    Public Function CalculateD60(ByVal eddRow As DataRow) As String
        Return CalculateDiameter(eddRow, 60)
    End Function

    Public Function CalculateD80(ByVal eddRow As DataRow) As String
        Return CalculateDiameter(eddRow, 80)
    End Function

    Public Function CalculateD85(ByVal eddRow As DataRow) As String
        Return CalculateDiameter(eddRow, 85)
    End Function

    ''' <summary>
    ''' Percent finer at 0.002, extrapolated back from the first sieve when that sieve lies between
    ''' 0.002 and 0.004. Anything not above zero, including the -1 CalculatePercentSize returns for
    ''' no data, becomes "".
    ''' </summary>
    Public Function CalculatePercentClay(ByVal eddRow As DataRow) As String
        Dim percentClay As Double
        Dim clayBoundry As Double = 0.002
        Dim siltBoundry As Double = 0.004
        percentClay = CalculatePercentSize(eddRow, clayBoundry, siltBoundry)
        If percentClay > 0 Then
            Return percentClay
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Percent finer at 0.06 minus the clay percentage; a blank clay value parses to 0. The
    ''' extrapolation boundary of 0 means the sieves must straddle 0.06. Example: 30 finer at 0.06
    ''' with 10 clay gives 20.
    ''' </summary>
    Public Function CalculatePercentSilt(ByVal eddRow As DataRow) As String
        Dim percentClay As Double
        Dim percentSilt As Double
        Dim siltBoundry As Double = 0.06
        Dim sandBoundry As Double = 0
        Double.TryParse(CalculatePercentClay(eddRow), percentClay)
        percentSilt = CalculatePercentSize(eddRow, siltBoundry, sandBoundry) - percentClay
        If percentSilt > 0 Then
            Return percentSilt
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Percent finer at 0.06, extrapolating from a first sieve up to 0.1; zero counts as valid,
    ''' while -1 from missing data becomes "".
    ''' </summary>
    Public Function CalculatePercentFines(ByVal eddRow As DataRow) As String
        Dim percentFines As Double
        Dim finesBoundry As Double = 0.06
        Dim sandBoundry As Double = 0.1
        percentFines = CalculatePercentSize(eddRow, finesBoundry, sandBoundry)
        If percentFines >= 0 Then
            Return percentFines
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Percent finer at 2 minus fines. The 0.1 extrapolation boundary lies below 2, so only
    ''' interpolation can apply. Example: 70 finer at 2 with 25 fines gives 45. With no data, -1
    ''' minus fines is negative, so the result is "".
    ''' </summary>
    Public Function CalculatePercentSand(ByVal eddRow As DataRow) As String
        Dim percentSand As Double
        Dim fines As Double
        Dim gravelBoundry As Double = 2
        Dim sandBoundry As Double = 0.1
        Double.TryParse(CalculatePercentFines(eddRow), fines)
        percentSand = CalculatePercentSize(eddRow, gravelBoundry, sandBoundry) - fines
        If percentSand >= 0 Then
            Return percentSand
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Gravel is what is left after sand and fines, rounded to three places. Blank sand or fines
    ''' count as 0, so a sample with no PSD data reports 100. A negative remainder reports 0.
    ''' Example: sand 45 and fines 25 give 30.
    ''' </summary>
    Public Function CalculatePercentGravel(ByVal eddRow As DataRow) As String
        Dim percentGravel As Double
        Dim percentSand As Double
        Dim percentFines As Double
        Double.TryParse(CalculatePercentSand(eddRow), percentSand)
        Double.TryParse(CalculatePercentFines(eddRow), percentFines)
        percentGravel = Math.Round(100 - percentSand - percentFines, 3)
        If percentGravel >= 0 Then
            Return percentGravel
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Returns percent finer at particleBoundary from the sample's curve, where x is sieve size and
    ''' y is percent finer. Only rows with y above 0 are used, sorted by x. The result is -1 when no
    ''' case applies, for example when the boundary is above the largest sieve, the first sieve
    ''' lies beyond extrapolationBoundary, or a single sieve gives no line to extrapolate.
    ''' </summary>
    Public Function CalculatePercentSize(ByVal eddRow As DataRow, ByVal particleBoundary As Double, ByVal extrapolationBoundary As Double) As Double

        'This is a general function can be used for any particle size fraction or percentage
        'provided that the sieve and percent finer data are in ascending order
        Dim drows() As DataRow

        Dim m As Double
        Dim b As Double
        Dim x1 As Double
        Dim x2 As Double
        Dim y1 As Double
        Dim y2 As Double

        Dim percentSize As Double = -1
        Dim psdTable As DataTable = GetPSDTable(eddRow)
        drows = psdTable.Select("y > 0", "x")

        If drows.Length > 0 AndAlso drows(0)("x") < particleBoundary Then
            'the boundary is in the middle of the psd data range 
            'keep the loop on the array as there can be three or more sieve results in a grainsize 
            'fraction but we stop at the first match 
            For rw As Integer = 1 To drows.Length - 1
                ' Example: rows (0.05, 20) and (0.1, 40) with boundary 0.06 give m = 400 and b =
                ' 0, so the result is 24.
                If drows(rw)("x") >= particleBoundary AndAlso drows(rw - 1)("x") <= particleBoundary Then
                    If drows(rw)("x") = particleBoundary Then
                        CalculatePercentSize = drows(rw)("y")
                        Exit Function
                    Else

                        y1 = drows(rw - 1)("y")
                        y2 = drows(rw)("y")
                        x1 = drows(rw - 1)("x")
                        x2 = drows(rw)("x")
                        m = (y2 - y1) / (x2 - x1)
                        b = y1 - m * x1
                        percentSize = Math.Round(m * particleBoundary + b, 3)
                        Return percentSize
                    End If
                End If
            Next
        ElseIf drows.Length > 1 AndAlso drows(0)("x") >= particleBoundary AndAlso drows(0)("x") <= extrapolationBoundary Then
            'the first psd value lies between the boundaries: the line through the first two is extrapolated
            y1 = drows(0)("y")
            y2 = drows(1)("y")
            x1 = drows(0)("x")
            x2 = drows(1)("x")
            m = (y2 - y1) / (x2 - x1)
            b = y1 - m * x1
            percentSize = Math.Round(m * particleBoundary + b, 3)
        End If
        Return percentSize
    End Function

    ''' <summary>
    ''' Inverse of CalculatePercentSize: finds the sieve size at which percent finer equals
    ''' yIntercept, using rows with y above 0 sorted by y. The loop does not stop at a match, so the
    ''' last bracketing pair sets the result; "" is returned when no pair brackets the value.
    ''' </summary>
    Public Function CalculateDiameter(ByVal eddRow As DataRow, ByVal yIntercept As Double) As String
        Dim drows() As DataRow
        Dim b As Double
        Dim m As Double
        Dim diameter As String = ""
        Dim x1 As Double
        Dim x2 As Double
        Dim y1 As Double
        Dim y2 As Double
        Dim psdTable As DataTable = GetPSDTable(eddRow)
        drows = psdTable.Select("y > 0", "y")

        'Positive percent finer data required if we are going to Log 
        If drows.Length > 0 Then
            For rw As Integer = 1 To drows.Length - 1
                If drows(rw)("y") >= yIntercept AndAlso drows(rw - 1)("y") <= yIntercept Then

                    y1 = drows(rw - 1)("y")
                    y2 = drows(rw)("y")
                    x1 = drows(rw - 1)("x")
                    x2 = drows(rw)("x")

                    ' A flat segment has no slope to invert, so the upper row's sieve size is
                    ' taken instead of dividing by zero.
                    If y2 = y1 Then
                        diameter = x2
                    Else
                        m = (y2 - y1) / (x2 - x1)
                        b = y1 - m * x1
                        'X = (Y-b)/m
                        diameter = Math.Round((yIntercept - b) / m, 3)
                    End If
                End If
            Next
        End If
        Return diameter
    End Function

    ''' <summary>
    ''' Collects the PSD rows with the same hole, report and start_depth into a two-column Double
    ''' table, x from sieve and y from percent_finer. start_depth is matched as text, so both values
    ''' must be written the same way. Rows where either value fails to parse are dropped, and the
    ''' table is empty when nothing matches.
    ''' </summary>
    Public Function GetPSDTable(ByVal eddRow As DataRow) As DataTable
        Dim drows() As DataRow
        Dim dcol As DataColumn
        Dim dr As DataRow
        Dim hole_id As String = eddRow("si_report_bh_no")
        Dim report_id As String = eddRow("si_report_no")
        Dim depth As String = eddRow("start_depth")
        Dim row As DataRow
        Dim sel As String = "si_report_bh_no = '" & hole_id & "' AND si_report_no = '" & report_id & "' AND start_depth = '" & depth & "'"
        Dim xyTable As New DataTable("xyTable")
        Dim xVal As Double
        Dim yVal As Double

        dcol = New DataColumn
        dcol.DataType = System.Type.GetType("System.Double")
        dcol.ColumnName = "x"
        xyTable.Columns.Add(dcol)

        dcol = New DataColumn
        dcol.DataType = System.Type.GetType("System.Double")
        dcol.ColumnName = "y"
        xyTable.Columns.Add(dcol)

        drows = eddPSD.Select(sel)
        If drows.Length > 0 Then

            For Each row In drows

                If Double.TryParse(row("sieve").ToString, xVal) AndAlso Double.TryParse(row("percent_finer").ToString, yVal) Then
                    dr = xyTable.NewRow
                    dr("x") = xVal
                    dr("y") = yVal
                    xyTable.Rows.Add(dr)
                End If
            Next
        End If
        Return xyTable

    End Function

    ''' <summary>
    ''' Uses D10 and D60. Returns "" when D10 is below 0.02 or above 3, or when D60/D10 lies outside
    ''' 1 to 5. Otherwise returns 0.01 times D10 squared. A blank D10 parses to 0 and so gives "".
    ''' Example: D10 0.1 and D60 0.3 give a ratio of 3 and a result of 0.0001.
    ''' </summary>
    Public Function CalculatePermeability(ByVal eddRow As DataRow) As String
        Dim dValue_dbl As Double
        Dim d60_dbl As Double
        Double.TryParse(CalculateD10(eddRow), dValue_dbl)
        Double.TryParse(CalculateD60(eddRow), d60_dbl)
        If dValue_dbl < 0.02 Or d60_dbl / dValue_dbl < 1 Or d60_dbl / dValue_dbl > 5 Or dValue_dbl > 3 Then
            Return ""
        Else
            Dim permeability As Double
            permeability = 0.01 * dValue_dbl * dValue_dbl
            Return permeability
        End If
    End Function

#End Region

    ''' <summary>
    ''' Rates a hole from 1, the best, to 6 by summing component scores, all looked up by the hole's
    ''' report and borehole numbers. DCP probes use depth, strata, probe data, water levels and
    ''' probe details. Other holes use depth, the row's own geology_rating, SPT, water levels,
    ''' sample presence, hole type, PSD density and soil and water chemistry.
    ''' </summary>
    Public Function CalculateContentRating(ByVal eddRow As DataRow) As Integer
        Dim hole_id As String = eddRow("si_report_bh_no")
        Dim report_id As String = eddRow("si_report_no")
        Dim rating As Integer = 0
        Dim score As Integer = 0

        If eddRow("loc_type") = "DCP" Then

            score += ScoreDCPDepth(hole_id, report_id)
            score += ScoreStratum(hole_id, report_id)
            score += ScoreProbeData(hole_id, report_id)
            score += ScoreWaterLevels(hole_id, report_id)
            score += ScoreProbeDetail(hole_id, report_id)

            ' DCP mapping: 7 or more gives 1, 6 gives 2, 5 gives 3, 3 to 4 gives 4, 2 gives 5, and
            ' anything lower gives 6.
            Select Case score
                Case Is >= 7
                    rating = 1
                Case 6
                    rating = 2
                Case 5
                    rating = 3
                Case Is >= 3 And score <= 4
                    rating = 4
                Case 2
                    rating = 5
                Case Else
                    rating = 6
            End Select
        Else

            score += ScoreDepth(hole_id, report_id)
            score += eddRow("geology_rating")
            score += ScoreSPT(hole_id, report_id)
            score += ScoreWaterLevels(hole_id, report_id)
            score += ScoreSamplePresence(hole_id, report_id)
            score += ScoreHoleType(hole_id, report_id)
            score += ScorePSDDetails(hole_id, report_id)
            score += ScoreSoilChemistry(hole_id, report_id)
            score += ScoreWaterChemistry(hole_id, report_id)

            ' Example: depth 12 (2), geology_rating 3, SPT 3, water 2, samples 2, hole type 1, PSD
            ' 2, soil chemistry 1 and water chemistry 0 total 16, which gives a rating of 3.
            Select Case score
                Case Is >= 23
                    rating = 1
                Case Is >= 20 And score <= 22
                    rating = 2
                Case Is >= 15 And score <= 19
                    rating = 3
                Case Is >= 10 And score <= 14
                    rating = 4
                Case Is >= 4 And score <= 9
                    rating = 5
                Case Else
                    rating = 6
            End Select
        End If
        Return rating
    End Function

#Region "calculate data_content"
    ''' <summary>
    ''' Scores 3 for a total depth of 20 or more, 2 for 10 up to 20, 1 for 5 up to 10, and 0
    ''' otherwise, using the first matching location row, which must exist.
    ''' </summary>
    Public Function ScoreDepth(ByVal hole_id As String, ByVal report_id As String) As Integer
        Dim drows() As DataRow
        Dim depth As Double
        Dim sel As String
        Dim score As Integer = 0

        sel = "si_report_bh_no = '" & hole_id & "' AND si_report_no = '" & report_id & "'"
        drows = eddLocation.Select(sel)
        depth = drows(0)("total_depth")

        Select Case depth
            Case Is >= 20
                score = 3
            Case Is >= 10 And depth < 20
                score = 2
            Case Is >= 5 And depth < 10
                score = 1
        End Select
        Return score
    End Function

    ''' <summary>
    ''' Probe version: scores 2 for a total depth of 10 or more, 1 for 5 up to 10, and 0 below; a
    ''' location row must exist.
    ''' </summary>
    Public Function ScoreDCPDepth(ByVal hole_id As String, ByVal report_id As String) As Integer
        Dim drows() As DataRow
        Dim depth As Double
        Dim sel As String
        Dim score As Integer = 0
        sel = "si_report_bh_no = '" & hole_id & "' AND si_report_no = '" & report_id & "'"
        drows = eddLocation.Select(sel)
        depth = drows(0)("total_depth")

        Select Case depth
            Case Is >= 10
                score = 2

            Case Is >= 5 And depth < 10
                score = 1

        End Select
        Return score
    End Function

    ''' <summary>
    ''' Scores 1 when the first matching location row has any loc_type at all.
    ''' </summary>
    Public Function ScoreHoleType(ByVal hole_id As String, ByVal report_id As String) As Integer
        Dim drows() As DataRow
        Dim sel As String
        Dim score As Integer = 0
        sel = "si_report_bh_no = '" & hole_id & "' AND si_report_no = '" & report_id & "'"
        drows = eddLocation.Select(sel)
        If drows(0)("loc_type") IsNot DBNull.Value Then
            score = 1
        End If

        Return score
    End Function

    ''' <summary>
    ''' Adds one point for each of three cas_rn values (two codes and pH) found on non-water
    ''' chemistry rows for the hole, giving 0 to 3; repeats of the same cas_rn count once.
    ''' </summary>
    Public Function ScoreSoilChemistry(ByVal hole_id As String, ByVal report_id As String) As Integer
        Dim drows() As DataRow
        Dim sel As String
        Dim score As Integer = 0
        sel = "si_report_bh_no = '" & hole_id & "' AND si_report_no = '" & report_id & "' AND NOT sample_method = 'W' AND cas_rn = '14808-79-8'"
        drows = eddChemistry.Select(sel)
        If drows.Length > 0 Then
            score += 1
        End If

        sel = "si_report_bh_no = '" & hole_id & "' AND si_report_no = '" & report_id & "' AND NOT sample_method = 'W' AND cas_rn = '16887-00-6'"
        drows = eddChemistry.Select(sel)
        If drows.Length > 0 Then
            score += 1
        End If

        sel = "si_report_bh_no = '" & hole_id & "' AND si_report_no = '" & report_id & "' AND NOT sample_method = 'W' AND cas_rn = 'pH'"
        drows = eddChemistry.Select(sel)
        If drows.Length > 0 Then
            score += 1
        End If

        Return score
    End Function

    ''' <summary>
    ''' Same three cas_rn values, counted only on rows with sample_method W.
    ''' </summary>
    Public Function ScoreWaterChemistry(ByVal hole_id As String, ByVal report_id As String) As Integer
        Dim drows() As DataRow
        Dim sel As String
        Dim score As Integer = 0
        sel = "si_report_bh_no = '" & hole_id & "' AND si_report_no = '" & report_id & "' AND sample_method = 'W' AND cas_rn = '14808-79-8'"
        drows = eddChemistry.Select(sel)
        If drows.Length > 0 Then
            score += 1
        End If

        sel = "si_report_bh_no = '" & hole_id & "' AND si_report_no = '" & report_id & "' AND sample_method = 'W' AND cas_rn = '16887-00-6'"
        drows = eddChemistry.Select(sel)
        If drows.Length > 0 Then
            score += 1
        End If

        sel = "si_report_bh_no = '" & hole_id & "' AND si_report_no = '" & report_id & "' AND sample_method = 'W' AND cas_rn = 'pH'"
        drows = eddChemistry.Select(sel)
        If drows.Length > 0 Then
            score += 1
        End If
        Return score

    End Function

    ''' <summary>
    ''' Scores 2 when the hole has SPT rows, and 3 when the first row in Select order has both INC1
    ''' and PEN1.
    ''' </summary>
    Public Function ScoreSPT(ByVal hole_id As String, ByVal report_id As String) As Integer
        Dim drows() As DataRow
        Dim sel As String
        Dim score As Integer = 0
        sel = "si_report_bh_no = '" & hole_id & "' AND si_report_no = '" & report_id & "'"
        drows = eddSPT.Select(sel)
        If drows.Length > 0 Then
            score = 2
            If drows(0)("INC1") IsNot DBNull.Value And drows(0)("PEN1") IsNot DBNull.Value Then
                score = 3
            End If
        End If
        Return score

    End Function

    ''' <summary>
    ''' Scores 2 when measurement_method is MEASURED in any letter case, or when DRY_INDICATOR_YN
    ''' holds a value.
    ''' </summary>
    Public Function ScoreWaterLevels(ByVal hole_id As String, ByVal report_id As String) As Integer
        Dim drows() As DataRow
        Dim sel As String
        Dim score As Integer = 0

        sel = "si_report_bh_no = '" & hole_id & "' AND si_report_no = '" & report_id & "'"
        drows = eddLocation.Select(sel)
        If String.Compare(drows(0)("measurement_method").ToString, "MEASURED", True) = 0 Or Not drows(0)("DRY_INDICATOR_YN") Is DBNull.Value Then
            score = 2
        End If

        Return score

    End Function

    ''' <summary>
    ''' Scores 2 when any core, UCS or scored chemistry row exists; chemistry only counts the three
    ''' cas_rn values the two chemistry scores look for.
    ''' </summary>
    Public Function ScoreSamplePresence(ByVal hole_id As String, ByVal report_id As String) As Integer
        Dim drows() As DataRow
        Dim sel As String
        Dim score As Integer = 0

        sel = "si_report_bh_no = '" & hole_id & "' AND si_report_no = '" & report_id & "'"
        Dim core_count As Integer = 0
        Dim ucs_count As Integer = 0
        drows = eddCore.Select(sel)
        core_count = drows.Length

        drows = eddUCS.Select(sel)
        ucs_count = drows.Length

        If core_count > 0 Or ucs_count > 0 Or ScoreSoilChemistry(hole_id, report_id) > 0 Or ScoreWaterChemistry(hole_id, report_id) > 0 Then
            score = 2
        End If
        Return score
    End Function

    ''' <summary>
    ''' Scores 1 when the first core row has INC1; at least one core row must exist for the hole.
    ''' </summary>
    Public Function ScoreDrillingDetails(ByVal hole_id As String, ByVal report_id As String) As Integer
        Dim drows() As DataRow
        Dim sel As String
        Dim score As Integer = 0
        sel = "si_report_bh_no = '" & hole_id & "' AND si_report_no = '" & report_id & "'"
        drows = eddCore.Select(sel)
        If drows(0)("INC1") IsNot DBNull.Value Then
            score = 1
        End If
        Return score
    End Function

    ''' <summary>
    ''' Scores PSD density as the number of distinct PSD start depths per unit of logged thickness,
    ''' using lithology rows whose material_type does not start with ST. A ratio of 0.2 or more
    ''' scores 3, a ratio above 0 scores 2, and anything else scores 0.
    ''' </summary>
    Public Function ScorePSDDetails(ByVal hole_id As String, ByVal report_id As String) As Integer

        Dim drows() As DataRow
        Dim sel As String
        Dim score As Integer = 0
        Dim largestLithoEndDepth As Double
        Dim lithoEndDepth_dblary() As Double
        Dim lithoStartDepth_dblary() As Double
        Dim lithoStartDepth As Double
        Dim lithoThickness As Double
        Dim depthStart As Double
        Dim lithoList() As DataRow
        Dim noOfPSD As Integer = 0
        Dim ratio As Double
        Dim currentDepth As Double

        sel = "si_report_bh_no = '" & hole_id & "' AND si_report_no = '" & report_id & "' AND NOT material_type LIKE 'ST%'"
        lithoList = eddLithology.Select(sel)
        'build array and sort for correct largetEndDepth
        ReDim lithoEndDepth_dblary(0 To lithoList.Length)
        Dim i As Integer
        For i = 0 To lithoList.Length - 1
            Double.TryParse(lithoList(i)("end_depth"), lithoEndDepth_dblary(i))
        Next
        Array.Sort(lithoEndDepth_dblary)
        largestLithoEndDepth = lithoEndDepth_dblary(lithoList.Length)

        'build array and sort for correct startEndDepth
        ReDim lithoStartDepth_dblary(0 To Math.Max(lithoList.Length - 1, 0))
        Dim j As Integer
        For j = 0 To lithoList.Length - 1
            Double.TryParse(lithoList(j)("start_depth"), lithoStartDepth_dblary(j))
        Next
        Array.Sort(lithoStartDepth_dblary)
        lithoStartDepth = lithoStartDepth_dblary(0)

        lithoThickness = largestLithoEndDepth - lithoStartDepth
        sel = "si_report_bh_no = '" & hole_id & "' AND si_report_no = '" & report_id & "'"
        drows = eddPSD.Select(sel, "start_depth")
        If drows.Length > 0 Then
            noOfPSD = 1
            Double.TryParse(drows(0)("start_depth"), depthStart)
            ' The rows are sorted by start_depth, so each change between neighbours marks a new
            ' sampled depth; 1.0, 1.0, 3.0 and 5.0 count as 3.
            For i = 1 To drows.Length - 1
                Double.TryParse(drows(i)("start_depth"), currentDepth)
                If Double.TryParse(drows(i - 1)("start_depth"), depthStart) AndAlso Double.TryParse(drows(i)("start_depth"), currentDepth) AndAlso depthStart <> currentDepth Then
                    noOfPSD += 1
                End If
            Next
        End If

        ' Example: strata spanning 10 with 3 depths give 0.3, which scores 3. A zero thickness
        ' gives infinity (score 3) when PSD rows exist, and NaN (score 0) when none do.
        ratio = noOfPSD / lithoThickness
        If ratio >= 0.2 Then
            score = 3
        ElseIf ratio > 0 Then
            score = 2
        End If
        Return score
    End Function

    ''' <summary>
    ''' Scores 1 when no DCPT row for the hole has blow equal to the empty string, and 0 otherwise.
    ''' </summary>
    Public Function ScoreProbeData(ByVal hole_id As String, ByVal report_id As String) As Integer
        Dim drows() As DataRow
        Dim sel As String
        sel = "si_report_bh_no = '" & hole_id & "' AND si_report_no = '" & report_id & "' and blow = ''"
        Dim blow_count As Integer = 0
        Dim score As Integer = 0
        drows = eddDCPT.Select(sel)
        blow_count = drows.Length

        If blow_count = 0 Then
            score = 1
        End If
        Return score
    End Function

    ''' <summary>
    ''' Scores 1 when a DCPT_TEST row exists, and 2 when the first one has TYPE, MASS, DROP, CONE
    ''' and ROD all filled.
    ''' </summary>
    Public Function ScoreProbeDetail(ByVal hole_id As String, ByVal report_id As String) As Integer
        Dim drows() As DataRow
        Dim sel As String
        sel = "si_report_bh_no = '" & hole_id & "' AND si_report_no = '" & report_id & "'"
        Dim score As Integer = 0

        drows = eddDCPT_Test.Select(sel)
        If drows.Length > 0 Then
            score = 1
            If drows(0)("TYPE") IsNot DBNull.Value And drows(0)("MASS") IsNot DBNull.Value And drows(0)("DROP") IsNot DBNull.Value And drows(0)("CONE") IsNot DBNull.Value And drows(0)("ROD") IsNot DBNull.Value Then
                score = 2
            End If
        End If


        Return score
    End Function

    ''' <summary>
    ''' Scores 1 when the hole has any lithology rows.
    ''' </summary>
    Public Function ScoreStratum(ByVal hole_id As String, ByVal report_id As String) As Integer
        Dim drows() As DataRow
        Dim sel As String
        sel = "si_report_bh_no = '" & hole_id & "' AND si_report_no = '" & report_id & "'"
        Dim score As Integer = 0

        drows = eddLithology.Select(sel)
        If drows.Length > 0 Then
            score = 1
        End If

        Return score
    End Function
#End Region

    ''' <summary>
    ''' Gives the text for each custom error raised by ERR1 to ERR13; the number in brackets matches
    ''' the error code, and every other code falls through to the base class.
    ''' </summary>
    Public Overrides Function ErrorMessage(ByVal err As EarthSoft.EDP.EddErrors) As String
        Select Case err
            Case EarthSoft.EDP.EddErrors.CustomError1
                Return "The start date cannot be in the future (1)"
            Case EarthSoft.EDP.EddErrors.CustomError2
                Return "The bottom depth of a stratum must be greater than the top depth (2)"
            Case EarthSoft.EDP.EddErrors.CustomError3
                Return "The top depth must be less than or equal to the base depth of the lowest geological strata (3)"
            Case EarthSoft.EDP.EddErrors.CustomError4
                Return "The total penetration of the test drive must be less than 300mm (4)"
            Case EarthSoft.EDP.EddErrors.CustomError5
                Return "Rotary coring data cannot be entered unless location type is some form of RC (5)"
            Case EarthSoft.EDP.EddErrors.CustomError6
                Return "The top depth must be less than or equal to the base depth of the lowest geological strata (6)"
            Case EarthSoft.EDP.EddErrors.CustomError7
                Return "RQD must be less than or equal to TCR (7)"
            Case EarthSoft.EDP.EddErrors.CustomError8
                Return "Soil pH values must be between 6.0 and 10.0 (8)"
            Case EarthSoft.EDP.EddErrors.CustomError9
                Return "Water soluble soil sulphate must be wetween 0.01 and 100 g/l (9)"
            Case EarthSoft.EDP.EddErrors.CustomError10
                Return "Water soluble soil chloride must be wetween 0.01 and 10% (10)"
            Case EarthSoft.EDP.EddErrors.CustomError11
                Return "Water pH values must be between 6.0 and 10.5 (11)"
            Case EarthSoft.EDP.EddErrors.CustomError12
                Return "Water sulphate must be wetween 0.1 and 50 g/l (12)"
            Case EarthSoft.EDP.EddErrors.CustomError13
                Return "Water chloride must be wetween 0.1 and 1000 g/l (13)"
            Case Else
                Return MyBase.ErrorMessage(err)
        End Select
    End Function

    ''' <summary>
    ''' Each Check handler lowercases the edited column's name and runs only the checks for that
    ''' column, ignoring all other columns. A check therefore re-evaluates only when one of its own
    ''' trigger columns changes on that row.
    ''' </summary>
    Private Sub CheckLocation(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "start_date"
                Me.ERR1(e)
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' An edit to either depth re-runs the start-versus-end test.
    ''' </summary>
    Private Sub CheckLithology(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "start_depth", "end_depth"
                Me.ERR2(e)
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' start_depth is compared against the deepest stratum (ERR3); PEN3 and PEN4 trigger the
    ''' penetration sum test (ERR4).
    ''' </summary>
    Private Sub CheckSPT(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "start_depth"
                Me.ERR3(e)
            Case "pen3", "pen4"
                Me.ERR4(e)
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Editing si_report_no re-checks the hole's loc_type; end_depth runs both the order test and
    ''' the deepest-stratum test.
    ''' </summary>
    Private Sub CheckCore(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "si_report_no"
                Me.ERR5(e)
            Case "start_depth"
                Me.ERR2(e)
            Case "end_depth"
                Me.ERR2(e)
                Me.ERR6(e)
            Case "rqd"
                Me.ERR7(e)
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Every result_value edit runs all six range checks, and each one clears its own code whenever
    ''' its analyte conditions do not match. Changing CAS_RN, sample_method or analytic_method alone
    ''' does not re-run them.
    ''' </summary>
    Private Sub CheckChemistry(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "start_depth"
                Me.ERR3(e)
            Case "result_value"
                Me.ERR8(e)
                Me.ERR9(e)
                Me.ERR10(e)
                Me.ERR11(e)
                Me.ERR12(e)
                Me.ERR13(e)
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' UCS rows only check start_depth against the deepest stratum.
    ''' </summary>
    Private Sub CheckUCS(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "start_depth"
                Me.ERR3(e)
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' PSD rows only check start_depth against the deepest stratum.
    ''' </summary>
    Private Sub CheckPSD(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "start_depth"
                Me.ERR3(e)
            Case Else
        End Select
    End Sub

#Region "Data Validation"

    ''' <summary>
    ''' Uses a strict greater-than against the current time, so a start date equal to now passes.
    ''' </summary>
    Friend Sub ERR1(ByVal e As DataColumnChangeEventArgs)
        'start_date can not be later than system date. Can be same as system date.
        Dim eddrow As DataRow = e.Row
        Try
            If eddrow("start_date") IsNot DBNull.Value AndAlso CDate(eddrow("start_date")) > Date.Now Then
                'Calling AddError adds the error to the form in the UI and the database
                'so that it will be reported in the EDD Error report in the UI and in 
                'the lower part of the EDD form.
                AddError(e.Row, e.Row.Table.Columns("start_date"), EarthSoft.EDP.EddErrors.CustomError1)
            Else
                ' correct error code
                RemoveError(e.Row, e.Row.Table.Columns("start_date"), EarthSoft.EDP.EddErrors.CustomError1)
            End If

        Catch
            ' Any exception, such as start_date text that CDate cannot convert, is swallowed, and
            ' the column's earlier error state for this code stays as it was.
        End Try
        eddrow = Nothing
    End Sub

    ''' <summary>
    ''' Flags end_depth when start_depth is greater than end_depth; equal depths pass and a null in
    ''' either clears the error. Example: a row from 3.0 to 2.5 is flagged.
    ''' </summary>
    Friend Sub ERR2(ByVal e As DataColumnChangeEventArgs)
        Dim start_depth_dbl As Double
        Dim end_depth_dbl As Double
        Dim eddrow As DataRow = e.Row
        Double.TryParse(eddrow("start_depth").ToString, start_depth_dbl)
        Double.TryParse(eddrow("end_depth").ToString, end_depth_dbl)
        If eddrow("start_depth") IsNot DBNull.Value AndAlso eddrow("end_depth") IsNot DBNull.Value AndAlso start_depth_dbl > end_depth_dbl Then
            AddError(e.Row, e.Row.Table.Columns("end_depth"), EarthSoft.EDP.EddErrors.CustomError2)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("end_depth"), EarthSoft.EDP.EddErrors.CustomError2)
        End If
        eddrow = Nothing
    End Sub

    ''' <summary>
    ''' Flags start_depth when it is deeper than the deepest lithology end depth for the same hole.
    ''' The check is skipped when there are no strata, because the largest depth is then 0. Example:
    ''' with strata down to 8.5, a start of 9 is flagged and 8.5 passes.
    ''' </summary>
    Friend Sub ERR3(ByVal e As DataColumnChangeEventArgs)
        Dim eddrow_ary() As DataRow
        'put larges depth in an Array and sort
        Dim holeid_txt As String = e.Row("si_report_bh_no")
        Dim reportid_txt As String = e.Row("si_report_no")
        Dim sel As String = "si_report_bh_no = '" & holeid_txt & "' AND si_report_no = '" & reportid_txt & "'"

        eddrow_ary = eddLithology.Select(sel)
        Dim lithoenddepth_dblary() As Double
        ' The spare zero slot makes the last element after sorting the largest end depth.
        ReDim lithoenddepth_dblary(0 To eddrow_ary.Length)
        Dim largestlithoenddepth_dbl As Double
        Dim rownumlithoenddepth_int As Integer
        For rownumlithoenddepth_int = 0 To eddrow_ary.Length - 1
            Double.TryParse(eddrow_ary(rownumlithoenddepth_int).Item("end_depth").ToString, lithoenddepth_dblary(rownumlithoenddepth_int))
        Next
        Array.Sort(lithoenddepth_dblary)
        largestlithoenddepth_dbl = lithoenddepth_dblary(eddrow_ary.Length)

        'Add or clear the Error.
        Dim start_depth_dbl As Double
        With e.Row
            If largestlithoenddepth_dbl > 0 AndAlso Double.TryParse(.Item("start_depth").ToString, start_depth_dbl) AndAlso start_depth_dbl > largestlithoenddepth_dbl Then
                AddError(e.Row, .Table.Columns("start_depth"), EarthSoft.EDP.EddErrors.CustomError3)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("start_depth"), EarthSoft.EDP.EddErrors.CustomError3)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Flags PEN4 when PEN3 plus PEN4 is over 300, so a sum of exactly 300 passes; the two column
    ''' values are converted to numbers before they are added.
    ''' </summary>
    Friend Sub ERR4(ByVal e As DataColumnChangeEventArgs)
        Dim eddrow As DataRow = e.Row
        If eddrow("PEN3") IsNot DBNull.Value AndAlso eddrow("PEN4") IsNot DBNull.Value AndAlso (CDbl(eddrow("PEN3")) + CDbl(eddrow("PEN4"))) > 300 Then
            AddError(e.Row, e.Row.Table.Columns("PEN4"), EarthSoft.EDP.EddErrors.CustomError4)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("PEN4"), EarthSoft.EDP.EddErrors.CustomError4)
        End If

        eddrow = Nothing
    End Sub

    ''' <summary>
    ''' Flags the whole core row, not a column, unless the hole's loc_type contains RC as a
    ''' case-sensitive substring; a location row must exist for the hole.
    ''' </summary>
    Friend Sub ERR5(ByVal e As DataColumnChangeEventArgs)
        Dim holeid_txt As String = e.Row("si_report_bh_no")
        Dim reportid_txt As String = e.Row("si_report_no")
        Dim sel As String
        sel = "si_report_bh_no = '" & holeid_txt & "' AND si_report_no = '" & reportid_txt & "'"
        Dim eddrow_ary() As DataRow = eddLocation.Select(sel)

        With e.Row
            If Not eddrow_ary(0)("loc_type").ToString.Contains("RC") Then
                AddError(e.Row, EarthSoft.EDP.EddErrors.CustomError5)
            Else
                RemoveError(e.Row, EarthSoft.EDP.EddErrors.CustomError5)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Same check as ERR3, applied to end_depth under CustomError6: with strata down to 8.5, an end
    ''' of 9 is flagged.
    ''' </summary>
    Friend Sub ERR6(ByVal e As DataColumnChangeEventArgs)
        'put larges depth in an Array and sort
        Dim holeid_txt As String = e.Row("si_report_bh_no")
        Dim reportid_txt As String = e.Row("si_report_no")

        Dim eddrow_ary() As DataRow
        Dim sel As String = "si_report_bh_no = '" & holeid_txt & "' AND si_report_no = '" & reportid_txt & "'"
        eddrow_ary = eddLithology.Select(sel)
        Dim lithoenddepth_dblary() As Double
        ReDim lithoenddepth_dblary(0 To eddrow_ary.Length)
        Dim largestlithoenddepth_dbl As Double
        Dim rownumlithoenddepth_int As Integer
        For rownumlithoenddepth_int = 0 To eddrow_ary.Length - 1
            Double.TryParse(eddrow_ary(rownumlithoenddepth_int).Item("end_depth").ToString, lithoenddepth_dblary(rownumlithoenddepth_int))
        Next
        Array.Sort(lithoenddepth_dblary)
        largestlithoenddepth_dbl = lithoenddepth_dblary(eddrow_ary.Length)

        'Add or clear the Error.
        Dim end_depth_dbl As Double
        With e.Row
            If largestlithoenddepth_dbl > 0 AndAlso Double.TryParse(.Item("end_depth").ToString, end_depth_dbl) AndAlso end_depth_dbl > largestlithoenddepth_dbl Then
                AddError(e.Row, .Table.Columns("end_depth"), EarthSoft.EDP.EddErrors.CustomError6)
            Else
                RemoveError(e.Row, .Table.Columns("end_depth"), EarthSoft.EDP.EddErrors.CustomError6)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Flags RQD when it is greater than TCR; equal values pass and a null in either clears the
    ''' error. Example: RQD 80 with TCR 75 is flagged.
    ''' </summary>
    Friend Sub ERR7(ByVal e As DataColumnChangeEventArgs)
        Dim eddrow As DataRow = e.Row
        Dim rqd_dbl As Double
        Dim tcr_dbl As Double
        Double.TryParse(eddrow("RQD").ToString, rqd_dbl)
        Double.TryParse(eddrow("TCR").ToString, tcr_dbl)
        If eddrow("RQD") IsNot DBNull.Value AndAlso eddrow("TCR") IsNot DBNull.Value AndAlso rqd_dbl > tcr_dbl Then
            AddError(e.Row, e.Row.Table.Columns("RQD"), EarthSoft.EDP.EddErrors.CustomError7)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("RQD"), EarthSoft.EDP.EddErrors.CustomError7)
        End If

        eddrow = Nothing
    End Sub

    ''' <summary>
    ''' Applies to pH rows with sample_method D and no result_unit; values outside 6 to 10 are
    ''' flagged, and text that fails to parse counts as 0 and is flagged too.
    ''' </summary>
    Friend Sub ERR8(ByVal e As DataColumnChangeEventArgs)
        Dim value As Double
        Dim eddrow As DataRow = e.Row
        Double.TryParse(eddrow("result_value").ToString, value)
        If eddrow("result_value") IsNot DBNull.Value AndAlso eddrow("result_unit") Is DBNull.Value AndAlso eddrow("CAS_RN").ToString = "pH" AndAlso eddrow("sample_method").ToString = "D" AndAlso (value < 6 Or value > 10) Then
            AddError(e.Row, e.Row.Table.Columns("result_value"), EarthSoft.EDP.EddErrors.CustomError8)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("result_value"), EarthSoft.EDP.EddErrors.CustomError8)
        End If
        eddrow = Nothing
    End Sub
    ''' <summary>
    ''' Applies to SOLID21WAT rows for its cas_rn; values outside 0.01 to 100 are flagged, and
    ''' unparsable text such as "&lt;0.01" becomes 0 and is flagged.
    ''' </summary>
    Friend Sub ERR9(ByVal e As DataColumnChangeEventArgs)
        Dim value As Double
        Dim eddrow As DataRow = e.Row
        Double.TryParse(eddrow("result_value").ToString, value)
        If eddrow("result_value") IsNot DBNull.Value AndAlso eddrow("analytic_method").ToString = "SOLID21WAT" AndAlso eddrow("CAS_RN").ToString = "14808-79-8" AndAlso (value < 0.01 Or value > 100) Then
            AddError(e.Row, e.Row.Table.Columns("result_value"), EarthSoft.EDP.EddErrors.CustomError9)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("result_value"), EarthSoft.EDP.EddErrors.CustomError9)
        End If
        eddrow = Nothing
    End Sub

    ''' <summary>
    ''' Applies to SOLIDWAT rows for its cas_rn; values outside 0.01 to 10 are flagged.
    ''' </summary>
    Friend Sub ERR10(ByVal e As DataColumnChangeEventArgs)
        Dim value As Double
        Dim eddrow As DataRow = e.Row
        Double.TryParse(eddrow("result_value").ToString, value)
        If eddrow("result_value") IsNot DBNull.Value AndAlso eddrow("analytic_method").ToString = "SOLIDWAT" AndAlso eddrow("CAS_RN").ToString = "16887-00-6" AndAlso (value < 0.01 Or value > 10) Then
            AddError(e.Row, e.Row.Table.Columns("result_value"), EarthSoft.EDP.EddErrors.CustomError10)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("result_value"), EarthSoft.EDP.EddErrors.CustomError10)
        End If
        eddrow = Nothing
    End Sub

    ''' <summary>
    ''' Applies to pH rows with sample_method W, whatever the unit; values outside 6 to 10.5 are
    ''' flagged.
    ''' </summary>
    Friend Sub ERR11(ByVal e As DataColumnChangeEventArgs)
        Dim value As Double
        Dim eddrow As DataRow = e.Row
        Double.TryParse(eddrow("result_value").ToString, value)
        If eddrow("result_value") IsNot DBNull.Value AndAlso eddrow("CAS_RN").ToString = "pH" AndAlso eddrow("sample_method").ToString = "W" AndAlso (value < 6 Or value > 10.5) Then
            AddError(e.Row, e.Row.Table.Columns("result_value"), EarthSoft.EDP.EddErrors.CustomError11)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("result_value"), EarthSoft.EDP.EddErrors.CustomError11)
        End If
        eddrow = Nothing
    End Sub

    ''' <summary>
    ''' Applies to WATER rows for its cas_rn; values outside 0.1 to 50 are flagged.
    ''' </summary>
    Friend Sub ERR12(ByVal e As DataColumnChangeEventArgs)
        Dim value As Double
        Dim eddrow As DataRow = e.Row
        Double.TryParse(eddrow("result_value").ToString, value)
        If eddrow("result_value") IsNot DBNull.Value AndAlso eddrow("analytic_method").ToString = "WATER" AndAlso eddrow("CAS_RN").ToString = "14808-79-8" AndAlso (value < 0.1 Or value > 50) Then
            AddError(e.Row, e.Row.Table.Columns("result_value"), EarthSoft.EDP.EddErrors.CustomError12)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("result_value"), EarthSoft.EDP.EddErrors.CustomError12)
        End If
        eddrow = Nothing
    End Sub

    ''' <summary>
    ''' Applies to WATER rows for this cas_rn; values outside 0.1 to 1000 are flagged.
    ''' </summary>
    Friend Sub ERR13(ByVal e As DataColumnChangeEventArgs)
        Dim value As Double
        Dim eddrow As DataRow = e.Row
        Double.TryParse(eddrow("result_value").ToString, value)
        If eddrow("result_value") IsNot DBNull.Value AndAlso eddrow("analytic_method").ToString = "WATER" AndAlso eddrow("CAS_RN").ToString = "16887-00-6" AndAlso (value < 0.1 Or value > 1000) Then
            AddError(e.Row, e.Row.Table.Columns("result_value"), EarthSoft.EDP.EddErrors.CustomError13)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("result_value"), EarthSoft.EDP.EddErrors.CustomError13)
        End If
        eddrow = Nothing
    End Sub
#End Region

End Class

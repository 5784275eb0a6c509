' Writes the tab-separated, card-by-card text input file for a BMP simulation and optimization
' model of one reach. It draws on a specification file, a BMP spreadsheet and HSPF land output.
' WriteInputTextFile drives the work: it reads the constituents and BMP IDs, applies GLOBAL
' settings, prepares folders and opens one ASCII StreamWriter held in pFile. It then calls the
' WriteCardNNN methods in a fixed order, and each appends a commented header and its data rows.
' Later cards rely on state from earlier ones: card 710 fills gLandUseIDs and writes per-land-use
' timeseries files, card 790 reads gLandUseIDs and fills BMPAreas, and card 795 reads BMPAreas. A
' failure in any card closes the writer and makes the driver return False.
Imports System.IO
Imports atcData
Imports MapWinUtility
Imports atcUtility
Imports atcUtility.modFile
Imports atcUtility.modString

''' <summary>
''' One instance serves one reach. The constructor stores the reach ID and the spreadsheet. The
''' per-card text fields and the BMP collections are rebuilt on each WriteInputTextFile call, so the
''' same instance can write the file again.
''' </summary>
Public Class InputFile
    ''' <summary>
    ''' Site ID of the dummy junction row written first in card 715, and the assessment site in card
    ''' 815 when results are not compiled. With the default value it is the site that the literal
    ''' 1000 in cards 790 and 795 points to. It is Shared, so a change affects every instance.
    ''' </summary>
    Public Shared OutletID As String = "1000" 'Outlet Junction
    Public Shared AskedToEnableSustainoptSediment As Boolean = True
    ''' <summary>
    ''' Shared switch read by GetPollutantDetails and GetLandTypeDetails. When True, names starting
    ''' with "sed" get sediment flag 4 in card 705, other constituents may carry sand/silt/clay
    ''' fractions, and card 710 reads sand/silt/clay partitions. When False, every fraction is
    ''' written as zero.
    ''' </summary>
    Public Shared EnableSustainoptSediment As Boolean = False

    ''' <summary>
    ''' Reloaded on each WriteInputTextFile call. The one-based position of an entry is the BMPSITE
    ''' number written in cards 715, 790, 795, 810 and 815. Cards 790, 795 and 810 look entries up
    ''' by a key of the form BMP name, hyphen, land use.
    ''' </summary>
    Private BMPIDs As atcUtility.atcCollection 'IDs in form "bmpsite_landuse"
    ''' <summary>
    ''' Built by card 790, which maps each routed BMP-landuse key to its drainage area text. Card
    ''' 795 compares these areas to choose a downstream site, so card 790 must run before card 795.
    ''' </summary>
    Private BMPAreas As atcCollection
    ''' <summary>
    ''' Reassigned at the start of every WriteInputTextFile call. Because it is Shared, the latest
    ''' call on any instance determines the constituent list that cards 765 to 770 pass to the
    ''' spreadsheet writer.
    ''' </summary>
    Public Shared ConstituentNames As atcCollection 'list of constituent names like flow or sediment in return

    'required input information
    Public ReachID As String = ""
    ''' <summary>
    ''' Set at the start of WriteInputTextFile. Every section read (GLOBAL, BMPs, Constituents) goes
    ''' through it, so no card method works before that call has set it.
    ''' </summary>
    Private SpecificationFile As clsSpecificationFile = Nothing
    ''' <summary>
    ''' Maps each full "segment:landuse" description to its LANDTYPE number. It is filled only while
    ''' card 710 is written, that is, only for the external land option; otherwise it stays empty.
    ''' </summary>
    Private gLandUseIDs As New atcCollection
    ''' <summary>
    ''' The single writer that every card method appends to. It is open only between its creation in
    ''' WriteInputTextFile and the close at the end of that method or in its handlers.
    ''' </summary>
    Private pFile As StreamWriter

    'BMP cards detail
    Private StrCard720PointSources, StrCard1190ConduitLosses As String
    ''' <summary>
    ''' Written unchanged as the StopDelta column of card 800.
    ''' </summary>
    Private StopDelta As String = "1000" 'in dollar
    ''' <summary>
    ''' Multiplied by the BMP ID count to give MaxRuns in curve mode. A numeric GLOBAL
    ''' RunsPerBmpLandUse entry replaces the default of 20.
    ''' </summary>
    Private RunsPerBmpLandUse As Integer = 20
    ''' <summary>
    ''' Filled by GetAssessPointOptimizationDetails just before WriteCard800 writes it as the only
    ''' data line of card 800.
    ''' </summary>
    Private StrCard800OptimizationControls As String
    Private pBasinToBMPDict As Scripting.Dictionary
    Private pMaxLandTypeGroupID As Short
    ''' <summary>
    ''' Kept so that GetLandTypeDetails can find the Compiled folder three directory levels above
    ''' the input file.
    ''' </summary>
    Private pInputFileName As String

    ''' <summary>
    ''' Card 700 writes it as the land output directory, and GetLandTypeDetails creates the
    ''' Timeseries_*.txt files inside it.
    ''' </summary>
    Public InputFolder As String 'time series file location relative to the input file
    Public OutputFolder As String
    Public pPredevelopedLanduse As String

    Public pLanduseSimulationOption As Integer = 0 'internal=1, external=0
    Public pSWMMLanduseOutflowFile As String 'Text file saved in .MDB
    Public pSWMMPreDevOutflowFile As String 'Text file saved in .MDB

    'VFS-NEW Cards
    'VFS-NEW Card 901
    Private StrCard901_VFS_Dim As String
    'VFS-NEW Card 902
    Private StrCard902_VFS_SegDetails As String
    'VFS-NEW Card 903
    Private StrCard903_VFS_SoilProps As String
    'VFS-NEW Card 904
    Private StrCard904_VFS_Buf_Sed As String
    'VFS-NEW Card 905
    Private StrCard905_VFS_Sed_Filt As String
    'VFS-NEW Card 906
    Private StrCard906_VFS_Sed_Fracion As String
    'VFS-NEW Card 907
    Private StrCard907_VFS_FO_Adsorbed As String
    'VFS-NEW Card 908
    Private StrCard908_VFS_FO_Dissolved As String
    'VFS-NEW Card 909
    Private StrCard909_VFS_TC_Adsorbed As String
    'VFS-NEW Card 910
    Private StrCard910_VFS_TC_Dissolved As String
    Private pTotalPollutantCount As Short
    Private gBMPDrainAreaDict As Scripting.Dictionary

    ''' <summary>
    ''' Twelve values, January first. Card 700 writes them as its last data line. When climate data
    ''' are used, WriteCard700 replaces them with ones before SaveClimate reads them.
    ''' </summary>
    Public MonthlyETCoeffs() As Double = {0.132, 0.132, 0.132, 0.132, 0.132, 0.132, 0.132, 0.132, 0.132, 0.132, 0.132, 0.132}
    ''' <summary>
    ''' Formats each coefficient with DoubleToString (width 5, pattern 0.0##) and puts a tab after
    ''' each one. The default array gives twelve "0.132" fields, and the line ends with a tab.
    ''' </summary>
    Private Function MonthlyETstring() As String
        Dim lString As String = ""
        For Each lValue As Double In MonthlyETCoeffs
            lString &= atcUtility.modString.DoubleToString(lValue, 5, "0.0##") & vbTab
        Next
        Return lString
    End Function

    ''' <summary>
    ''' Written after the data rows of every card, and also between the header and the column line
    ''' of the VFS cards.
    ''' </summary>
    Private Const DashedLine As String = "c--------------------------------------------------------------------------------------------"

    ''' <summary>
    ''' Only stores the spreadsheet and the reach; nothing is read yet. A GLOBAL BMPDatabase entry
    ''' with a different file name replaces the spreadsheet later.
    ''' </summary>
    Public Sub New(ByVal aBMPSpreadsheet As clsBMPSpreadsheet, ByVal aReachID As String)
        BMPSpreadsheet = aBMPSpreadsheet
        ReachID = aReachID
    End Sub

    ''' <summary>
    ''' Returns True after every card is written and the writer is closed. Returns False when the
    ''' data check fails, the file name is empty, the user cancels, or any card throws. In those
    ''' cases the handlers close the writer and the partial file stays on disk. aClimateOption is
    ''' copied as the card 700 climate line.
    ''' </summary>
    Public Function WriteInputTextFile(ByVal aInputFileName As String _
                                    , ByVal aSpecificationFile As clsSpecificationFile _
                                    , ByVal aModelInputDirectory As String _
                                    , ByVal aModelOutputDirectory As String _
                                    , ByVal aClimateOption As String) As Boolean
        SpecificationFile = aSpecificationFile

        ' The constituent names feed cards 765 to 770. An empty list throws here, before the Try,
        ' so this exception reaches the caller directly instead of being logged and turned into
        ' False.
        ConstituentNames = SpecificationFile.ReadConstituents(ReachID)

        'We did not have WaterQualityVariables error before
        If ConstituentNames.Count = 0 Then Throw New ApplicationException("No Constituents found with removal needed in Subbasin " & ReachID)

        Try
            ' Read fresh for this reach. The positions in this collection become the BMPSITE
            ' numbers used throughout the file.
            BMPIDs = SpecificationFile.ReadBMPIDs(ReachID) 'bmpid string is in form "bmpsite_landuse"

            Dim Success As Boolean = True
            Dim MsgStr As String = ""
            ' The data check runs before any folder or file is created, so a failure here leaves
            ' the disk untouched.
            If Not CheckInputFileDataRequirements() Then Return False
            pInputFileName = aInputFileName
            ' An empty name returns False before directories or the writer are created.
            If String.IsNullOrEmpty(pInputFileName) Then Return False

            ' All accumulated card texts, including the ten VFS strings, are reset on each call so
            ' that text from an earlier call on this instance is not written again.
            StrCard720PointSources = ""
            StrCard1190ConduitLosses = ""
            StrCard800OptimizationControls = ""

            'variables used to initialize VFS for sediment modeling
            'VFS-NEW Card 901
            StrCard901_VFS_Dim = ""
            'VFS-NEW Card 902
            StrCard902_VFS_SegDetails = ""
            'VFS-NEW Card 903
            StrCard903_VFS_SoilProps = ""
            'VFS-NEW Card 904
            StrCard904_VFS_Buf_Sed = ""
            'VFS-NEW Card 905
            StrCard905_VFS_Sed_Filt = ""
            'VFS-NEW Card 906
            StrCard906_VFS_Sed_Fracion = ""
            'VFS-NEW Card 907
            StrCard907_VFS_FO_Adsorbed = ""
            'VFS-NEW Card 908
            StrCard908_VFS_FO_Dissolved = ""
            'VFS-NEW Card 909
            StrCard909_VFS_TC_Adsorbed = ""
            'VFS-NEW Card 910
            StrCard910_VFS_TC_Dissolved = ""

            ' The 27 steps are one Logger.Progress call per card from 705 through 815, with 747
            ' and 761 included; the last call after the cards reports max of max.
            Dim lProgressMax As Integer = 27 'must match total of Progress calls below
            Dim lProgressNumber As Integer = 0
            ' Land timeseries are treated as hourly. GetLandTypeDetails rejects HSPF output whose
            ' step is not one hour, so this 60 must stay consistent with that check.
            Dim lLandTimeseriesTimestepMinutes As Integer = 60
            ' Default values written to card 700 unless the GLOBAL section overrides them.
            Dim lBMPsimulationTimestepMinutes As Integer = 5
            Dim lCRRAT As Single = 1.5

            Dim DateTime_StartDate As Date
            Dim DateTime_EndDate As Date

            ' Creates the input file's folder first, because StreamWriter cannot open a file in a
            ' missing folder.
            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(pInputFileName))
            ' Opens with append set to False, so any earlier file is overwritten. The ASCII
            ' encoding turns characters outside ASCII into question marks.
            pFile = New StreamWriter(pInputFileName, False, System.Text.Encoding.ASCII)

            Logger.Status("Writing card 700")
            ' In each GLOBAL row, field 1 holds the setting name and field 2 its value; unknown
            ' names are ignored. The loop runs before any card because card 700 and the
            ' spreadsheet-driven cards use these values.
            For Each lRecord As List(Of String) In SpecificationFile.ReadSection("GLOBAL", Nothing)
                Select Case lRecord(1)
                    Case "BMPDatabase"
                        ' The spreadsheet is reopened only when the file name differs, and the old
                        ' instance is disposed first. The same name keeps the current instance.
                        If BMPSpreadsheet Is Nothing OrElse BMPSpreadsheet.Filename <> lRecord(2) Then
                            If BMPSpreadsheet IsNot Nothing Then
                                BMPSpreadsheet.Dispose()
                            End If
                            BMPSpreadsheet = New clsBMPSpreadsheet(lRecord(2))
                        End If
                    Case "UCI"
                        If UCIFilename <> lRecord(2) Then
                            UCIFilename = lRecord(2)
                        End If
                    Case "BMP_Simulation_Timestep_minutes"
                        Integer.TryParse(lRecord(2), lBMPsimulationTimestepMinutes)
                    Case "CRRAT"
                        Single.TryParse(lRecord(2), lCRRAT)
                    Case "RunsPerBmpLandUse"
                        ' A non-numeric value keeps the current RunsPerBmpLandUse; a numeric one
                        ' is converted implicitly.
                        If IsNumeric(lRecord(2)) Then
                            RunsPerBmpLandUse = lRecord(2)
                        End If
                    Case Else
                        'leave it alone
                End Select

            Next

            ' A separator is appended before the folder is checked and created. Card 700 still
            ' receives the raw aModelOutputDirectory.
            OutputFolder = aModelOutputDirectory
            If Not OutputFolder.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                OutputFolder &= System.IO.Path.DirectorySeparatorChar
            End If
            If Not Directory.Exists(OutputFolder) Then
                Directory.CreateDirectory(OutputFolder)
            End If
            ' An existing folder is used as given. A missing, empty value becomes an In subfolder
            ' of the output folder: output "run\" gives "run\In\". A missing but named folder is
            ' created under that name.
            InputFolder = aModelInputDirectory
            If Not Directory.Exists(InputFolder) Then
                If String.IsNullOrEmpty(InputFolder) Then
                    InputFolder = OutputFolder & "In" & System.IO.Path.DirectorySeparatorChar
                End If
                Directory.CreateDirectory(InputFolder)
            End If

            ' The empty list has no fields beyond index 4, so only the UCI global start and end
            ' dates are used.
            GetStartEndDates(DateTime_StartDate, DateTime_EndDate, New List(Of String)())

            ' Each card call is wrapped so that its error message names the card. The wrapped
            ' exception falls to the outer Catch, which closes the file and returns False.
            Try
                ' Passes True to force hourly model output, and passes the raw output directory
                ' rather than OutputFolder.
                WriteCard700(DateTime_StartDate.Year, DateTime_StartDate.Month, DateTime_StartDate.Day _
                , DateTime_EndDate.Year, DateTime_EndDate.Month, DateTime_EndDate.Day _
                , lLandTimeseriesTimestepMinutes _
                , lBMPsimulationTimestepMinutes _
                , lCRRAT _
                , True _
                , aModelOutputDirectory _
                , aClimateOption)
            Catch ex As Exception
                ' ex.ToString keeps the inner exception's type and stack in the message shown or
                ' logged by the outer handler.
                Throw New ApplicationException("Error writing card 700: " & ex.ToString)
            End Try
            ' The Progress calls sit outside the per-card Try blocks, so a ProgressCancelException
            ' raised by them is not rewrapped and reaches its own handler.
            lProgressNumber += 1
            Logger.Progress("Writing card 705", lProgressNumber, lProgressMax)
            Try
                WriteCard705()
            Catch ex As Exception
                Throw New ApplicationException("Error writing card 705: " & ex.ToString)
            End Try
            lProgressNumber += 1
            Logger.Progress("Writing card 710", lProgressNumber, lProgressMax)
            Try
                ' Must come before cards 790 and 795: WriteCard710 fills gLandUseIDs, which card
                ' 790 uses to find land types, and card 790 fills BMPAreas for card 795.
                WriteCard710()
            Catch ex As Exception
                Throw New ApplicationException("Error writing card 710: " & ex.ToString)
            End Try

            Try
                GetLandTypeRouting()
            Catch ex As Exception
                Throw New ApplicationException("Error in calculating land use distribution: " & ex.ToString)
            End Try

            lProgressNumber += 1
            Logger.Progress("Writing card 715", lProgressNumber, lProgressMax)
            Try
                ' Card 715 defines the site numbering that every later BMP card refers to, so the
                ' order of BMPIDs fixed here must not change before card 815.
                WriteCard715()
            Catch ex As Exception
                Throw New ApplicationException("Error writing card 715: " & ex.ToString)
            End Try
            lProgressNumber += 1
            Logger.Progress("Writing card 720", lProgressNumber, lProgressMax)
            Try
                WriteCard720()
            Catch ex As Exception
                Throw New ApplicationException("Error writing card 720: " & ex.ToString)
            End Try
            lProgressNumber += 1
            Logger.Progress("Writing card 725", lProgressNumber, lProgressMax)
            Try
                WriteCard725()
            Catch ex As Exception
                Throw New ApplicationException("Error writing card 725: " & ex.ToString)
            End Try
            lProgressNumber += 1
            Logger.Progress("Writing card 730", lProgressNumber, lProgressMax)
            Try
                WriteCard730()
            Catch ex As Exception
                Throw New ApplicationException("Error writing card 730: " & ex.ToString)
            End Try
            lProgressNumber += 1
            Logger.Progress("Writing card 735", lProgressNumber, lProgressMax)
            Try
                WriteCard735()
            Catch ex As Exception
                Throw New ApplicationException("Error writing card 735: " & ex.ToString)
            End Try
            lProgressNumber += 1
            Logger.Progress("Writing card 740", lProgressNumber, lProgressMax)
            Try
                WriteCard740()
            Catch ex As Exception
                Throw New ApplicationException("Error writing card 740: " & ex.ToString)
            End Try
            lProgressNumber += 1
            Logger.Progress("Writing card 745", lProgressNumber, lProgressMax)
            Try
                WriteCard745()
            Catch ex As Exception
                Throw New ApplicationException("Error writing card 745: " & ex.ToString)
            End Try
            lProgressNumber += 1
            Logger.Progress("Writing card 745", lProgressNumber, lProgressMax)
            Try
                WriteCard747()
            Catch ex As Exception
                Throw New ApplicationException("Error writing card 747: " & ex.ToString)
            End Try
            lProgressNumber += 1
            Logger.Progress("Writing card 750", lProgressNumber, lProgressMax)
            Try
                WriteCard750()
            Catch ex As Exception
                Throw New ApplicationException("Error writing card 750: " & ex.ToString)
            End Try
            lProgressNumber += 1
            Logger.Progress("Writing card 755", lProgressNumber, lProgressMax)
            Try
                WriteCard755()
            Catch ex As Exception
                Throw New ApplicationException("Error writing card 755: " & ex.ToString)
            End Try
            lProgressNumber += 1
            Logger.Progress("Writing card 761", lProgressNumber, lProgressMax)
            Try
                WriteCard761()
            Catch ex As Exception
                Throw New ApplicationException("Error writing card 761: " & ex.ToString)
            End Try
            lProgressNumber += 1
            Logger.Progress("Writing card 765", lProgressNumber, lProgressMax)
            Try
                WriteCard765()
            Catch ex As Exception
                Throw New ApplicationException("Error writing card 765: " & ex.ToString)
            End Try
            lProgressNumber += 1
            Logger.Progress("Writing card 766", lProgressNumber, lProgressMax)
            Try
                WriteCard766()
            Catch ex As Exception
                Throw New ApplicationException("Error writing card 766: " & ex.ToString)
            End Try
            lProgressNumber += 1
            Logger.Progress("Writing card 767", lProgressNumber, lProgressMax)
            Try
                WriteCard767()
            Catch ex As Exception
                Throw New ApplicationException("Error writing card 767: " & ex.ToString)
            End Try

            lProgressNumber += 1
            Logger.Progress("Writing card 770", lProgressNumber, lProgressMax)
            Try
                WriteCard770()
            Catch ex As Exception
                Throw New ApplicationException("Error writing card 770: " & ex.ToString)
            End Try
            lProgressNumber += 1
            Logger.Progress("Writing card 775", lProgressNumber, lProgressMax)
            Try
                WriteCard775()
            Catch ex As Exception
                Throw New ApplicationException("Error writing card 775: " & ex.ToString)
            End Try
            lProgressNumber += 1
            Logger.Progress("Writing card 780", lProgressNumber, lProgressMax)
            Try
                WriteCard780()
            Catch ex As Exception
                Throw New ApplicationException("Error writing card 780: " & ex.ToString)
            End Try
            lProgressNumber += 1
            Logger.Progress("Writing card 785", lProgressNumber, lProgressMax)
            Try
                WriteCard785()
            Catch ex As Exception
                Throw New ApplicationException("Error writing card 785: " & ex.ToString)
            End Try
            lProgressNumber += 1
            Logger.Progress("Writing card 790", lProgressNumber, lProgressMax)
            Try
                WriteCard786()
            Catch ex As Exception
                Throw New ApplicationException("Error writing card 786: " & ex.ToString)
            End Try
            lProgressNumber += 1
            Logger.Progress("Writing card 786", lProgressNumber, lProgressMax)
            Try
                WriteCard790()
            Catch ex As Exception
                Throw New ApplicationException("Error writing card 790: " & ex.ToString)
            End Try
            lProgressNumber += 1
            Logger.Progress("Writing card 795", lProgressNumber, lProgressMax)
            Try
                WriteCard795()
            Catch ex As Exception
                Throw New ApplicationException("Error writing card 795: " & ex.ToString)
            End Try
            lProgressNumber += 1
            Logger.Progress("Writing card 800", lProgressNumber, lProgressMax)
            Try
                ' Card 800 first computes its own data line through
                ' GetAssessPointOptimizationDetails, which needs BMPIDs already loaded.
                WriteCard800()
            Catch ex As Exception
                Throw New ApplicationException("Error writing card 800: " & ex.ToString)
            End Try
            lProgressNumber += 1
            Logger.Progress("Writing card 805", lProgressNumber, lProgressMax)
            Try
                WriteCard805()
            Catch ex As Exception
                Throw New ApplicationException("Error writing card 805: " & ex.ToString)
            End Try
            lProgressNumber += 1
            Logger.Progress("Writing card 810", lProgressNumber, lProgressMax)
            Try
                WriteCard810()
            Catch ex As Exception
                Throw New ApplicationException("Error writing card 810: " & ex.ToString)
            End Try
            lProgressNumber += 1
            Logger.Progress("Writing card 815", lProgressNumber, lProgressMax)
            Try
                ' Card 815 numbers its pollutants the same way card 705 did, so its FactorGroup
                ' values line up with the IDs written there.
                WriteCard815()
            Catch ex As Exception
                Throw New ApplicationException("Error writing card 815: " & ex.ToString)
            End Try


            'WRITE VFS-NEW CARDS if VFS units are present
            If StrCard901_VFS_Dim <> "" Then

                'write card 900
                Logger.Status("Writing card 900")
                ' Cards 900 to 910 are written together or not at all, depending only on whether
                ' the card 901 text is non-empty.
                Try
                    WriteCard900()
                Catch ex As Exception
                    Throw New ApplicationException("Error writing card 900: " & ex.ToString)
                End Try
                'write card 901
                Logger.Status("Writing card 901")
                Try
                    WriteCard901()
                Catch ex As Exception
                    Throw New ApplicationException("Error writing card 901: " & ex.ToString)
                End Try
                'write card 902
                Logger.Status("Writing card 902")
                Try
                    WriteCard902()
                Catch ex As Exception
                    Throw New ApplicationException("Error writing card 902: " & ex.ToString)
                End Try
                'write card 903
                Logger.Status("Writing card 903")
                Try
                    WriteCard903()
                Catch ex As Exception
                    Throw New ApplicationException("Error writing card 903: " & ex.ToString)
                End Try
                'write card 904
                Logger.Status("Writing card 904")
                Try
                    WriteCard904()
                Catch ex As Exception
                    Throw New ApplicationException("Error writing card 904: " & ex.ToString)
                End Try
                'write card 905
                Logger.Status("Writing card 905")
                Try
                    WriteCard905()
                Catch ex As Exception
                    Throw New ApplicationException("Error writing card 905: " & ex.ToString)
                End Try
                'write card 906
                Logger.Status("Writing card 906")
                Try
                    WriteCard906()
                Catch ex As Exception
                    Throw New ApplicationException("Error writing card 906: " & ex.ToString)
                End Try
                'write card 907
                Logger.Status("Writing card 907")
                Try
                    WriteCard907()
                Catch ex As Exception
                    Throw New ApplicationException("Error writing card 907: " & ex.ToString)
                End Try
                'write card 908
                Logger.Status("Writing card 908")
                Try
                    WriteCard908()
                Catch ex As Exception
                    Throw New ApplicationException("Error writing card 908: " & ex.ToString)
                End Try
                'write card 909
                Logger.Status("Writing card 909")
                Try
                    WriteCard909()
                Catch ex As Exception
                    Throw New ApplicationException("Error writing card 909: " & ex.ToString)
                End Try
                'write card 910
                Logger.Status("Writing card 910")
                Try
                    WriteCard910()
                Catch ex As Exception
                    Throw New ApplicationException("Error writing card 910: " & ex.ToString)
                End Try
            End If

            ' Completes the progress display, then closes the writer so that buffered text reaches
            ' disk before True is returned.
            Logger.Progress(lProgressMax, lProgressMax)
            pFile.Close()
            Logger.Dbg("Input file complete: " & aInputFileName)
            ' Cleared so that later use of this instance cannot write to the closed stream.
            pFile = Nothing
            Return True

        Catch ex As MapWinUtility.ProgressCancelException
            ' Cancel path: warns the user, closes any open writer and returns False, leaving the
            ' partial file in place.
            Logger.Msg("Cancelled writing SUSTAINOPT input", MsgBoxStyle.Exclamation, "WriteInputTextFile")
            If pFile IsNot Nothing Then pFile.Close()
            Return False
        Catch ex As Exception
            ' In data-only compile runs the error goes quietly to the debug log. Otherwise the
            ' user sees a message box with the full exception text.
            If aSpecificationFile.CompileResults = clsSpecificationFile.eCompileResults.CompileDataOnly Then
                Logger.Dbg(ex.ToString)
            Else
                Logger.Msg(ex.ToString, MsgBoxStyle.Exclamation, "Exception in WriteInputTextFile")
            End If
            If pFile IsNot Nothing Then pFile.Close()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Starts from the UCI global block's start and end dates, using year, month and day only. A
    ''' record with more than four fields can override them: field 4, if it parses as a date,
    ''' replaces the start, and field 5 replaces the end. If field 5 is missing or unparseable, the
    ''' end becomes the start plus one day. If field 4 does not parse, both UCI dates stay.
    ''' </summary>
    Public Shared Sub GetStartEndDates(ByRef aStartDate As Date, ByRef aEndDate As Date, ByVal aRecord As List(Of String))
        With modUCI.UCIFile.GlobalBlock
            aStartDate = New Date(.SDate(0), .SDate(1), .SDate(2))
            aEndDate = New Date(.EDate(0), .EDate(1), .EDate(2))
        End With
        If aRecord IsNot Nothing AndAlso aRecord.Count > 4 Then
            If Date.TryParse(aRecord(4), aStartDate) Then
                If aRecord.Count > 5 AndAlso Date.TryParse(aRecord(5), aEndDate) Then
                Else
                    aEndDate = aStartDate.AddDays(1)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns True, which lets WriteInputTextFile go on. If an error is raised, the handler shows
    ''' a message box and the function returns its default value, False.
    ''' </summary>
    Public Function CheckInputFileDataRequirements() As Boolean
        On Error GoTo ErrHand

        Dim lNotFoundStr As String = ""

        Return True

        Exit Function
ErrHand:
        MsgBox("CheckInputFileDataRequirements: " & Err.Description)
    End Function

#Region "WriteCards"
    ''' <summary>
    ''' Writes the model-control card: the land option and folders, the start date, the end date,
    ''' the timesteps with CRRAT, output control and output directory, the climate option line and
    ''' the monthly ET coefficients. When aClimateOption is not "0", it must contain a tab followed
    ''' by the climate file path, because SaveClimate writes that file.
    ''' </summary>
    Public Sub WriteCard700(ByVal aStartYear As Integer _
                            , ByVal aStartMonth As Integer _
                            , ByVal aStartDay As Integer _
                            , ByVal aEndYear As Integer _
                            , ByVal aEndMonth As Integer _
                            , ByVal aEndDay As Integer _
                            , ByVal aLandTimeseriesTimestepMinutes As Integer _
                            , ByVal aBMPsimulationTimestepMinutes As Integer _
                            , ByVal aCRRAT As Single _
                            , ByVal aModelOutputForceHourly As Boolean _
                            , ByVal aModelOutputDirectory As String _
                            , ByVal aClimateOption As String)
        'This subroutine writes card 700 in the input file for sustain
        'formerly written as c701

        pFile.WriteLine("c700 Model Controls")
        pFile.WriteLine("c")
        pFile.WriteLine("c LINE1 = Land simulation control (0-external,1-internal),")
        pFile.WriteLine("c         Land output directory (containing land output timeseries),")
        pFile.WriteLine("c         external land timeseries data must be in this order: flow (in./timestep), groundwater recharge (in./timestep), pollutant 1 (lb/acre/timestep), pollutant2, ...")
        pFile.WriteLine("c         Mixed landuse output file name (for internal control),")
        pFile.WriteLine("c         PreDeveloped landuse output file name (for internal control)")
        pFile.WriteLine("c LINE2 = Start date of simulation (Year Month Day)")
        pFile.WriteLine("c LINE3 = End date of simulation (Year Month Day)")
        pFile.WriteLine("c LINE4 = Land Timeseries timestep (Min),")
        pFile.WriteLine("c         BMP simulation timestep (Min),")
        pFile.WriteLine("c         CRRAT = The ratio of max velocity to mean velocity under typical flow conditions (value of 1.0 or greater)")
        pFile.WriteLine("c         Model output control (0-the same timestep as land time series; 1-hourly),")
        pFile.WriteLine("c         Model output directory")
        pFile.WriteLine("c LINE5 = ET Flag (0-constant monthly ET,1-daily ET from the timeseries,2-calculate daily ET from the daily temperature data),")
        pFile.WriteLine("c         Climate time series file path (required if ET flag is 1 or 2),")
        pFile.WriteLine("c         Latitude (Decimal degrees) required if ET flag is 2")
        pFile.WriteLine("c LINE6 = Monthly ET rate (in/day) if ET flag is 0   OR")
        pFile.WriteLine("c         Monthly pan coefficient (multiplier to ET value) if ET flag is 1   OR")
        pFile.WriteLine("c         Monthly variable coefficient to calculate ET values")
        pFile.WriteLine("c")

        ' The external option writes only the folder. The internal option adds the two outflow
        ' file names with their double quotes removed.
        If pLanduseSimulationOption = 0 Then
            pFile.WriteLine("0" & vbTab & InputFolder)
        Else
            pFile.WriteLine("1" & vbTab & InputFolder & vbTab & Replace(pSWMMLanduseOutflowFile, Chr(34), "") & vbTab & Replace(pSWMMPreDevOutflowFile, Chr(34), ""))
        End If
        pFile.WriteLine(aStartYear & vbTab & aStartMonth & vbTab & aStartDay)
        pFile.WriteLine(aEndYear & vbTab & aEndMonth & vbTab & aEndDay)
        'BMP_Simulation_Timestep_minutes
        Dim lModelOutputTimestep As Integer = 0 '0-same as land time series, 1-hourly
        If aModelOutputForceHourly Then lModelOutputTimestep = 1
        ' With the defaults this line reads 60, 5, 1.5, 1 and the output directory, separated by
        ' tabs.
        pFile.WriteLine(aLandTimeseriesTimestepMinutes & vbTab & aBMPsimulationTimestepMinutes & vbTab & aCRRAT & vbTab & lModelOutputTimestep & vbTab & aModelOutputDirectory)
        ' The climate option is copied as given, so the caller must supply it already
        ' tab-separated in the layout this line expects.
        pFile.WriteLine(aClimateOption)
        ' Setting the coefficients to one before SaveClimate runs means that method finds no
        ' adjustment to make and writes PET unchanged.
        If aClimateOption <> "0" Then
            ' SUSTAIN opt requires an ET value for each month when calculating ET from temperature
            'ensure they are equal to 1 since we are using HSPF's ET in the climate file
            MonthlyETCoeffs = {1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1}
            'save needed daily climate data (Pan Evaporation, Temperature Minimum and Maximum)
            SaveClimate(aClimateOption.Split(vbTab)(1))
        End If
        ' Written after any reset, so with climate data this line holds twelve ones.
        pFile.WriteLine(MonthlyETstring)
        pFile.WriteLine(DashedLine)
    End Sub

    ''' <summary>
    ''' Builds a daily climate file. For each HBN temperature series of the reach it takes the daily
    ''' minimum and maximum, then merges them across series, keeping the overall minimum and maximum
    ''' for each day. It averages daily PET across series, divides by the monthly coefficients when
    ''' any differs from 1, and saves minimum, maximum and PET to aFileName in that order.
    ''' </summary>
    Private Sub SaveClimate(ByVal aFileName As String)
        'gather up the daily climate data from the input file and store in Qa.CSV
        Logger.Status("Computing Daily Temperature Min and Max")
        Dim lTemperatureGroup As atcTimeseriesGroup = GetAllTimeseriesFromHBN(ReachID, "SEGMENT")

        Dim lTMNS As New atcTimeseriesGroup
        Dim lTMXS As New atcTimeseriesGroup
        'get min and max values for each day
        Logger.Status("Computing Daily Temperature Min and Max")
        For Each lHourlyTemp As atcTimeseries In lTemperatureGroup
            lHourlyTemp.ValuesNeedToBeRead = True

            Dim lTMNS_day As atcTimeseries = atcData.modTimeseriesMath.Aggregate(lHourlyTemp, atcUtility.atcTimeUnit.TUDay, 1, atcUtility.atcTran.TranMin)
            Dim lTMXS_day As atcTimeseries = atcData.modTimeseriesMath.Aggregate(lHourlyTemp, atcUtility.atcTimeUnit.TUDay, 1, atcUtility.atcTran.TranMax)

            lTMNS.Add(lTMNS_day)
            lTMXS.Add(lTMXS_day)
            lHourlyTemp.ValuesNeedToBeRead = True
        Next

        ' Merging with TranMin and TranMax collapses overlapping days from several series into one
        ' value per day.
        Dim lFinalTMNS As atcTimeseries = atcData.modTimeseriesMath.MergeTimeseries(lTMNS, False, atcUtility.atcTran.TranMin)
        Dim lFinalTMXS As atcTimeseries = atcData.modTimeseriesMath.MergeTimeseries(lTMXS, False, atcUtility.atcTran.TranMax)

        Logger.Status("Computing Daily PET")
        Dim lPETGroup As atcTimeseriesGroup = GetAllTimeseriesFromHBN(ReachID, "PET")
        'need to divide sum by the number of timeseries
        Dim lFinalPET As atcTimeseries = Nothing
        For Each lPET As atcTimeseries In lPETGroup
            ' TranSumDiv turns each PET series into daily values, and the daily series are then
            ' added point by point.
            Dim lPETsum As atcTimeseries = atcData.modTimeseriesMath.Aggregate(lPET, atcUtility.atcTimeUnit.TUDay, 1, atcUtility.atcTran.TranSumDiv)
            If lFinalPET Is Nothing Then
                lFinalPET = lPETsum
            Else
                lFinalPET += lPETsum
            End If

            lPET.ValuesNeedToBeRead = True
        Next
        ' Dividing by the count turns the sum into a mean: three series giving 0.12, 0.15 and 0.18
        ' on a day yield 0.15. A single series is left as is.
        If lPETGroup.Count > 1 Then
            lFinalPET /= lPETGroup.Count
        End If

        'determine if ET must be adjusted (if MonthlyETCoeffs all equal 1, no need to adjust)
        Dim lNeedToAdjust As Boolean = False
        For Each lVal As Double In MonthlyETCoeffs
            If lVal <> 1.0 Then
                lNeedToAdjust = True
                Exit For
            End If
        Next
        ' Divides each day's PET by its month's coefficient. Element 1 of the J2Date result is
        ' used as the month (1 to 12), hence the -1. For example, a July value of 0.2 with a
        ' coefficient of 0.8 becomes 0.25.
        If lNeedToAdjust Then
            'create monthly ET array
            Dim lDate(5) As Integer
            For lValIndex As Integer = 1 To lFinalPET.numValues
                J2Date(lFinalPET.Dates.Value(lValIndex), lDate)
                lFinalPET.Value(lValIndex) /= MonthlyETCoeffs(lDate(1) - 1)
            Next
        End If

        Dim lCSVsave As New atcTimeseriesSUSTAIN.atcTimeseriesSUSTAIN
        lCSVsave.IncludeTimeWhenSaving = False
        'set watershed number and Area and aggregate over a day, should be Hourly!!
        'modified 4/2010
        Dim lSubBasinNumber As Integer = -1
        Dim lReachNumber As Integer = -1
        ' A numeric reach ID is used directly as the watershed number, so 77 gives 77. Otherwise
        ' GetBmpracRchIds fills the subbasin and reach numbers, and a positive subbasin number
        ' takes precedence.
        If Not Integer.TryParse(ReachID, lReachNumber) Then clsSpecificationFile.GetBmpracRchIds(ReachID, " ", lSubBasinNumber, lReachNumber)
        If lSubBasinNumber > 0 Then
            lCSVsave.WatershedNumber = lSubBasinNumber
        Else 'we are doing bmprac with reach ids such as 77
            lCSVsave.WatershedNumber = lReachNumber
        End If
        lCSVsave.WatershedAcres = 0
        ' The datasets are added in the order minimum, maximum, PET, and Clear after Save empties
        ' the writer.
        lCSVsave.AddDataSet(lFinalTMNS)
        lCSVsave.AddDataSet(lFinalTMXS)
        lCSVsave.AddDataSet(lFinalPET)

        Logger.Status("Saving " & aFileName)
        lCSVsave.Save(aFileName)
        lCSVsave.Clear()
    End Sub

    ''' <summary>
    ''' Writes the pollutant card. GetPollutantDetails supplies one row per Constituents row, with
    ''' IDs numbered from 1.
    ''' </summary>
    Private Sub WriteCard705()

        pFile.WriteLine("c705 Pollutant Definition")
        pFile.WriteLine("c")
        pFile.WriteLine("c POLLUT_ID   = Unique pollutant identifier (Sequence number same as in land output time series)")
        pFile.WriteLine("c POLLUT_NAME = Unique pollutant name")
        pFile.WriteLine("c MULTIPLIER  = Multiplying factor used to convert the pollutant load to lbs (external control)")
        pFile.WriteLine("c               or the pollutant conc to lb/ft3 (internal control)")
        pFile.WriteLine("c SED_FLAG    = The sediment flag (0-not sediment,1-sand,2-silt,3-clay,4-total sediment)")
        pFile.WriteLine("c               if = 4 SEDIMENT will be splitted into sand, silt,and clay based on the fractions defined in card 710.")
        pFile.WriteLine("c SED_QUAL     = The sediment-associated pollutant flag (0-no, 1-yes)")
        pFile.WriteLine("c                      if = 1 then SEDIMENT is required in the pollutant list")
        pFile.WriteLine("c SAND_QFRAC  = The sediment-associated qual-fraction on sand (0-1), only required if SED_QUAL = 1")
        pFile.WriteLine("c SILT_QFRAC  = The sediment-associated qual-fraction on silt (0-1), only required if SED_QUAL = 1")
        pFile.WriteLine("c CLAY_QFRAC  = The sediment-associated qual-fraction on clay (0-1), only required if SED_QUAL = 1")
        pFile.WriteLine("c")
        pFile.WriteLine("c  POLLUT_ID" & vbTab & "POLLUT_NAME" & vbTab & "MULTIPLIER" & vbTab & "SED_FLAG" & vbTab & "SED_QUAL" & vbTab & "SAND_QFRAC" & vbTab & "SILT_QFRAC" & vbTab & "CLAY_QFRAC")
        pFile.Write(GetPollutantDetails)

        pFile.WriteLine(DashedLine)
    End Sub
    'treat missing card as subbasin/operadt/emis/emisname = segment land use
    Private Sub WriteCard710()

        ' Card 710 is also where the land timeseries files, load tables and gLandUseIDs are
        ' filled, so all three hold rows only for the external land option.
        If pLanduseSimulationOption = 0 Then
            pFile.WriteLine("c710 LANDUSE DEFINITION (required if land simulation control is external)")
            pFile.WriteLine("c")
            pFile.WriteLine("c LANDTYPE       = Unique landuse definition identifier")
            pFile.WriteLine("c LANDNAME       = Landuse name")
            pFile.WriteLine("c IMPERVIOUS     = Distinguishes pervious/impervious land unit (0-pervious; 1-impervious)")
            pFile.WriteLine("c TIMESERIESFILE = File name containing input timeseries")
            pFile.WriteLine("c SAND_FRAC      = The fraction of total sediment from the land which is sand (0-1)")
            pFile.WriteLine("c SILT_FRAC      = The fraction of total sediment from the land which is silt (0-1)")
            pFile.WriteLine("c CLAY_FRAC      = The fraction of total sediment from the land which is clay (0-1)")
            pFile.WriteLine("c")
            pFile.WriteLine("c  LANDTYPE" & vbTab & "LANDNAME" & vbTab & "IMPERVIOUS" & vbTab & "TIMESERIESFILE" & vbTab & "SAND_FRAC" & vbTab & "SILT_FRAC" & vbTab & "CLAY_FRAC")
            pFile.Write(GetLandTypeDetails)

            pFile.WriteLine(DashedLine)
        End If
    End Sub

    ''' <summary>
    ''' Writes the junction row, then one row for each BMP-landuse pairing found in BMPIDs. The BMPs
    ''' section is read in groups: a row with a new BMP name opens a group and fetches BMPTYPE,
    ''' DDAREA and cBMPSITE from spreadsheet card 715 by BMPNAME. The rows that follow, with
    ''' segment:landuse descriptions, supply drainage areas. The Reach Total group is only checked
    ''' against TotalAcresUCI and is never written.
    ''' </summary>
    Private Sub WriteCard715()
        pFile.WriteLine("c715 BMP SITE INFORMATION")
        pFile.WriteLine("c")
        pFile.WriteLine("c BMPSITE         = Unique BMP site identifier")
        pFile.WriteLine("c BMPNAME         = BMP template name or site name, not needed for the model")
        pFile.WriteLine("c BMPTYPE         = Distinguishes BMP Types (Bioretention, Rainbarrel, etc.)")
        pFile.WriteLine("c DArea           = Total Drainage Area in acre")
        pFile.WriteLine("c NUMUNIT = Number of BMP structures") 'ID=715
        pFile.WriteLine("c DDAREA  = Design drainage area of the BMP structure (acre)") 'ID=715
        pFile.WriteLine("c PreLUType       = Predevelopment land use type (for external land simulation option)")
        pFile.WriteLine("c AquiferID       = Unique Aquifer ID, 0 --- no aquifer (for external land simulation option)")
        pFile.WriteLine("c")
        pFile.WriteLine("c BMPSITE" & vbTab & "BMPNAME" & vbTab & "BMPTYPE" & vbTab & "DArea" & vbTab & "NUMUNIT" & vbTab & "DDAREA" & vbTab & "PreLUType" & vbTab & "AquiferID")

        'Write dummy BMPsite 1 as outlet to collect all final runoff flow and loads
        pFile.WriteLine(OutletID & vbTab & "Junction" & vbTab & "JUNCTION" & vbTab & "0" & vbTab & "1" & vbTab & "0" & vbTab & "1" & vbTab & "0")

        Dim lPrevBmpName As String = "" ' this is a "previous" field created to access the previous BMP Name in order to check for dups
        Dim lBMPTypeStr As String = ""
        Dim lBMPAreaStr As String = "" 'this corresponds to the DArea in Card 715
        Dim lLUSite As String = ""
        Dim lDDAREA As String = ""

        For Each lRecord As List(Of String) In SpecificationFile.ReadSection("BMPs", ReachID)
            Dim lBMPName As String = lRecord(clsSpecificationFile.LandUseColumns.BMPName)
            ' A row that repeats the previous BMP name, or leaves it empty, falls to the ElseIf
            ' and is read as a land-use row of the current group. Rows before the first named BMP
            ' are skipped.
            If Not String.IsNullOrEmpty(lBMPName) AndAlso lBMPName <> lPrevBmpName Then
                lPrevBmpName = lBMPName
                lBMPTypeStr = BMPSpreadsheet.GetColumnValue(715, "BMPNAME", lPrevBmpName, "BMPTYPE")
                lDDAREA = BMPSpreadsheet.GetColumnValue(715, "BMPNAME", lPrevBmpName, "DDAREA")
                lLUSite = BMPSpreadsheet.GetColumnValue(715, "BMPNAME", lPrevBmpName, "cBMPSITE")

            ElseIf Not String.IsNullOrEmpty(lPrevBmpName) Then
                Dim lLandUseDesc As String = lRecord(clsSpecificationFile.LandUseColumns.LandUseName)
                If Not String.IsNullOrEmpty(lLandUseDesc) Then
                    If lLandUseDesc.Contains(":") Then
                        ' lLU is the trimmed land use. With cBMPSITE it forms the lookup string
                        ' cBMPSITE_landuse.
                        Dim lLU As String = clsSpecificationFile.TrimLandUseDescription(lLandUseDesc)
                        lBMPAreaStr = lRecord(clsSpecificationFile.LandUseColumns.DrainageArea)
                        Dim lDArea As Double
                        ' Rows whose drainage area does not parse as a number produce nothing.
                        If Double.TryParse(lBMPAreaStr, lDArea) Then
                            If lPrevBmpName = "Reach Total" Then
                                ' Field 6 is converted implicitly, so a non-numeric value throws
                                ' and aborts card 715.
                                Dim ltotalArea As Double = lRecord(6) 'TotalAcresUCI
                                ' Prompts only outside data-only compile runs, and only when the
                                ' two areas differ by more than 1 acre: 120.0 against 121.5
                                ' prompts, 120.0 against 120.8 does not. Choosing Cancel aborts
                                ' the whole write.
                                If SpecificationFile.CompileResults <> clsSpecificationFile.eCompileResults.CompileDataOnly AndAlso Math.Abs(lDArea - ltotalArea) > 1.0 Then
                                    If Logger.Msg("Total DrainageArea in BMPs is " & lBMPAreaStr & " but TotalAcresUCI indicates it should be " & lRecord(6), MsgBoxStyle.OkCancel, "Area mismatch for reach " & ReachID & " land use " & lLandUseDesc) = MsgBoxResult.Cancel Then
                                        Throw New ApplicationException("Canceled due to drainage area mismatch")
                                    End If
                                End If
                            Else
                                Dim lNumUnit As Integer
                                ' NUMUNIT is 1 only in data-only compile runs with a positive
                                ' MaxBMPUnits; otherwise it is 0.
                                If SpecificationFile.CompileResults = clsSpecificationFile.eCompileResults.CompileDataOnly AndAlso lRecord(clsSpecificationFile.LandUseColumns.MaxBMPUnits) > 0 Then
                                    lNumUnit = 1
                                Else
                                    lNumUnit = 0
                                End If
                                ' The index is zero-based, so adding 1 gives the BMPSITE number.
                                ' Pairings not found in BMPIDs produce no row.
                                Dim lLoc As Integer = BMPIDs.IndexOf(lLUSite & "_" & lLU) + 1
                                If lLoc > 0 Then
                                    pFile.WriteLine(lLoc & vbTab & lPrevBmpName & "_" & lLU & vbTab & lBMPTypeStr & vbTab & lBMPAreaStr & vbTab & lNumUnit & vbTab & lDDAREA & vbTab & "1" & vbTab & "0")
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next

        pFile.WriteLine(DashedLine)
    End Sub

    ''' <summary>
    ''' The whole card, header included, is omitted when GetPointSourceDetails returns nothing.
    ''' </summary>
    Private Sub WriteCard720()
        Dim lStr As String = GetPointSourceDetails()
        If Not String.IsNullOrEmpty(lStr) Then
            pFile.WriteLine("c720 Point Source Definition")
            pFile.WriteLine("c")
            pFile.WriteLine("c point source timeseries data must be in this order: flow (in./timestep), pollutant 1 (lb/acre/timestep), pollutant2, ...")
            pFile.WriteLine("c")
            pFile.WriteLine("c POINTSOURCE    = Unique point source identifier")
            pFile.WriteLine("c DESCRIPTION    = Point source description (a continuous string without any space)")
            pFile.WriteLine("c BMPSITE        = BMP site identifier in card 715")
            pFile.WriteLine("c MULTIPLIER     = Multiplier applied to the timeseries file (flow and pollutants). It will be in addition to the pollutant multiplier in card 705")
            pFile.WriteLine("c TIMESERIESFILE = File name containing input timeseries")
            pFile.WriteLine("c SAND_FRAC      = The fraction of total sediment which is sand (0-1)")
            pFile.WriteLine("c SILT_FRAC      = The fraction of total sediment which is silt (0-1)")
            pFile.WriteLine("c CLAY_FRAC      = The fraction of total sediment which is clay (0-1)")
            pFile.WriteLine("c")
            pFile.WriteLine("c  POINTSOURCE" & vbTab & "DESCRIPTION" & vbTab & "BMPSITE" & vbTab & "MULTIPLIER" & vbTab & "TIMESERIESFILE" & vbTab & "SAND_FRAC" & vbTab & "SILT_FRAC" & vbTab & "CLAY_FRAC")

            'Will be added to the pollutants uploaded from the landuse output
            pFile.Write(lStr)

            pFile.WriteLine(DashedLine)
        End If
    End Sub

    ''' <summary>
    ''' Cards 725 to 786, except 761 and 790, are delegated to the spreadsheet. It receives the
    ''' writer and BMPIDs, so its rows use the same site numbering; cards 765 to 770 also receive
    ''' ConstituentNames.
    ''' </summary>
    Private Sub WriteCard725()
        BMPSpreadsheet.WriteCard(725, pFile, BMPIDs, Nothing, Nothing)
    End Sub
    Private Sub WriteCard730()
        BMPSpreadsheet.WriteCard(730, pFile, BMPIDs, Nothing, Nothing)
    End Sub

    Private Sub WriteCard735()
        BMPSpreadsheet.WriteCard(735, pFile, BMPIDs, Nothing, Nothing)
    End Sub

    Private Sub WriteCard740()
        BMPSpreadsheet.WriteCard(740, pFile, BMPIDs, Nothing, Nothing)
    End Sub

    Private Sub WriteCard745()
        BMPSpreadsheet.WriteCard(745, pFile, BMPIDs, Nothing, Nothing)
    End Sub

    Private Sub WriteCard747()
        BMPSpreadsheet.WriteCard(747, pFile, BMPIDs, Nothing, Nothing)
    End Sub

    Private Sub WriteCard750()
        BMPSpreadsheet.WriteCard(750, pFile, BMPIDs, Nothing, Nothing)
    End Sub
    Private Sub WriteCard755()
        BMPSpreadsheet.WriteCard(755, pFile, BMPIDs, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Writes nothing. The card 761 progress step still counts toward the total of 27.
    ''' </summary>
    Private Sub WriteCard761()
    End Sub

    Private Sub WriteCard765()
        BMPSpreadsheet.WriteCard(765, pFile, BMPIDs, ConstituentNames, Nothing)
    End Sub

    Private Sub WriteCard766()
        BMPSpreadsheet.WriteCard(766, pFile, BMPIDs, ConstituentNames, Nothing)
    End Sub

    Private Sub WriteCard767()
        BMPSpreadsheet.WriteCard(767, pFile, BMPIDs, ConstituentNames, Nothing)
    End Sub

    Private Sub WriteCard770()
        BMPSpreadsheet.WriteCard(770, pFile, BMPIDs, ConstituentNames, Nothing)
    End Sub

    Private Sub WriteCard775()
        BMPSpreadsheet.WriteCard(775, pFile, BMPIDs, Nothing, Nothing)
    End Sub

    Private Sub WriteCard780()
        BMPSpreadsheet.WriteCard(780, pFile, BMPIDs, Nothing, Nothing)
    End Sub
    'NUTRIENT REMOVAL
    ' SUSTAIN opt. NEW Card 785, nutrient removal and mass balance calculations for sediment
    'Co = Cinf - Ps
    'Co = Cinf * (1+Pg) - Ps
    'where
    'Co = concentration out of the BMP
    'Cinf = concentration flowing into the BMP
    'Ps = the sediment-associated nutrient mass removed by sedimentation
    'Pg = the sediment-associated nutrient generation/resuspension.
    'Pg = Ps * Cncrtn
    'And this could have been NC*Ps
    Private Sub WriteCard785()
        BMPSpreadsheet.WriteCard(785, pFile, BMPIDs, Nothing, Nothing)
    End Sub

    Private Sub WriteCard786()
        BMPSpreadsheet.WriteCard(786, pFile, BMPIDs, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Writes one routing row for each land-use row of every BMP group except Reach Total, but only
    ''' for descriptions that card 710 registered in gLandUseIDs. With the internal land option that
    ''' collection is empty, so only the header is written. UniqueID counts the written rows from 1.
    ''' A pairing found in BMPIDs routes to its site and records its area in BMPAreas; one not found
    ''' routes to 1000 and stays out of BMPAreas.
    ''' </summary>
    Private Sub WriteCard790()
        pFile.WriteLine("c790 LAND TO BMP ROUTING NETWORK (required for external land simulation control in card 700)")
        pFile.WriteLine("c")
        pFile.WriteLine("c UniqueID   = Identifies an instance of LANDTYPE in SCHEMATIC")
        pFile.WriteLine("c LANDTYPE   = Corresponds to LANDTYPE in c710")
        pFile.WriteLine("c AREA       = Area of LANDTYPE in ACRES")
        pFile.WriteLine("c DS         = UNIQUE ID of DS BMP (0 - no BMP, add to end)")
        pFile.WriteLine("c")
        pFile.WriteLine("c UniqueID    LANDTYPE     AREA      DS")
        ' Recreated on each call so that card 795 sees only this run's areas.
        BMPAreas = New atcUtility.atcCollection()
        Dim lPrevBmpName As String = ""
        Dim lLandTypeID As String
        Dim lLocCount As Integer = 0
        For Each lRecord As List(Of String) In SpecificationFile.ReadSection("BMPs", ReachID)
            Dim lBmpName As String = lRecord(clsSpecificationFile.LandUseColumns.BMPName)
            If Not String.IsNullOrEmpty(lBmpName) AndAlso lBmpName <> lPrevBmpName Then
                lPrevBmpName = lBmpName
            ElseIf Not String.IsNullOrEmpty(lPrevBmpName) AndAlso lPrevBmpName <> "Reach Total" Then
                Dim lLandUseDesc As String = lRecord(clsSpecificationFile.LandUseColumns.LandUseName)
                If Not String.IsNullOrEmpty(lLandUseDesc) AndAlso lLandUseDesc.Contains(":") Then
                    ' Looks up the full, untrimmed description, the same form under which
                    ' GetLandTypeDetails registered it.
                    lLandTypeID = gLandUseIDs.ItemByKey(lLandUseDesc)
                    If (lLandTypeID IsNot Nothing) Then
                        lLandUseDesc = clsSpecificationFile.TrimLandUseDescription(lLandUseDesc)
                        ' The key has the form BMP name, hyphen, land use, for example
                        ' Pond1-Forest. The same key indexes BMPAreas.
                        Dim lkey As String = lPrevBmpName & "-" & lLandUseDesc
                        lLocCount += 1
                        Dim lLoc As Integer = BMPIDs.IndexFromKey(lkey) + 1
                        If lLoc > 0 Then
                            pFile.WriteLine(lLocCount & vbTab & lLandTypeID & vbTab & lRecord(clsSpecificationFile.LandUseColumns.DrainageArea) & vbTab & lLoc)
                            BMPAreas.Add(lkey, lRecord(clsSpecificationFile.LandUseColumns.DrainageArea))
                        Else
                            'The following LandUse control/BMP combinations have no appropriate BMP. Land unit flows will not be routed
                            pFile.WriteLine(lLocCount & vbTab & lLandTypeID & vbTab & lRecord(clsSpecificationFile.LandUseColumns.DrainageArea) & vbTab & "1000")
                        End If
                    End If
                End If
            End If
        Next
        pFile.WriteLine(DashedLine)

    End Sub

    ''' <summary>
    ''' Writes one row for each BMPIDs key that begins with a BMP's name and a hyphen, for BMPs
    ''' listed before the Reach Total row. A destination of OUTLET routes to 1000. Otherwise an
    ''' interim entry whose _P_ twin exists routes to that twin; failing that, the same land use at
    ''' the destination is used when its area is at least this one's; failing that, the destination
    ''' pairing with the largest area in BMPAreas is chosen.
    ''' </summary>
    Private Sub WriteCard795()
        pFile.WriteLine("c795 BMP Site ROUTING NETWORK")
        pFile.WriteLine("c")
        pFile.WriteLine("c BMPSITE   =  BMPSITE identifier in card 715")
        pFile.WriteLine("c OUTLET_TYPE   =  Outlet type (1-total, 2-weir, 3-orifice or channel, 4-underdrain)")
        pFile.WriteLine("c DS            =  Downstrem BMP site identifier in card 715 (0 - no BMP, add to end)")
        pFile.WriteLine("c")
        pFile.WriteLine("c BMPSITE" & vbTab & "OUTLET_TYPE" & vbTab & "DS")

        Dim lPrevBmpName As String = ""
        For Each lRecord As List(Of String) In SpecificationFile.ReadSection("BMPs", ReachID)
            Dim lBmpName As String = lRecord(clsSpecificationFile.LandUseColumns.BMPName)
            Dim lDestination As String = lRecord(clsSpecificationFile.BMPColumns.Downstream)
            ' The loop ends at the Reach Total row, so any BMP listed after it gets no routing
            ' row.
            If lBmpName = "Reach Total" Then
                Exit For
            ElseIf Not String.IsNullOrEmpty(lBmpName) AndAlso lBmpName <> lPrevBmpName Then
                lPrevBmpName = lBmpName
                lDestination = lRecord(clsSpecificationFile.BMPColumns.Downstream)
                For lLoc As Integer = 1 To BMPIDs.Count
                    If BMPIDs.Keys(lLoc - 1).StartsWith(lPrevBmpName & "-") Then
                        Dim lSite As Integer = 1000
                        If lDestination.ToUpper <> "OUTLET" Then 'only write a card if something is draining to it
                            Dim lDestBMPline As String = BMPIDs(lLoc - 1).ToString
                            'if interim then outlet otherwise find another BMP
                            If lDestBMPline.Contains("_I_") AndAlso BMPIDs.Contains(lDestBMPline.Replace("_I_", "_P_")) Then
                                lSite = BMPIDs.IndexOf(lDestBMPline.Replace("_I_", "_P_")) + 1
                            Else
                                ' Drops everything up to and including the first underscore, so
                                ' "Pond1_Forest" becomes "Forest" and the key becomes the
                                ' destination name, hyphen, Forest.
                                lDestBMPline = lDestBMPline.Substring(lDestBMPline.IndexOf("_") + 1)
                                Dim lkey As String = lDestination & "-" & lDestBMPline
                                Dim lLandUseIndex As Integer = BMPIDs.IndexFromKey(lkey)
                                ' A direct match needs the destination pairing in BMPIDs and an
                                ' area in BMPAreas no smaller than the source's: 50 against 30
                                ' routes there, while 20 against 30 falls to the largest-area
                                ' search.
                                If lLandUseIndex >= 0 AndAlso BMPAreas.ItemByKey(lkey) >= BMPAreas.ItemByKey(BMPIDs.Keys(lLoc - 1)) Then
                                    lSite = BMPIDs.IndexFromKey(lkey) + 1
                                Else
                                    Dim lMaxAcres As Double = -1
                                    ' Scans the BMPAreas keys that start with the destination name
                                    ' and keeps the one with the largest area. The site written is
                                    ' that BMPAreas position plus one. If no key matches, the site
                                    ' stays 1000.
                                    For i As Integer = 0 To BMPAreas.Count - 1
                                        If BMPAreas.Keys(i).ToString.StartsWith(lDestination) Then
                                            If BMPAreas.Item(i) > lMaxAcres Then
                                                lSite = i + 1
                                                lMaxAcres = BMPAreas.Item(i)
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                        ' OUTLET_TYPE is 1 on every row written here.
                        pFile.WriteLine(lLoc & vbTab & "1" & vbTab & lSite)
                    End If
                Next
            End If
        Next

        pFile.WriteLine(DashedLine)
    End Sub

    ''' <summary>
    ''' The only data line comes from GetAssessPointOptimizationDetails, which is called first.
    ''' </summary>
    Private Sub WriteCard800()
        GetAssessPointOptimizationDetails() 'Card 800 generator

        pFile.WriteLine("c800 Optimization Controls")
        pFile.WriteLine("c")
        pFile.WriteLine("c Technique -- Optimization Techniques")
        pFile.WriteLine("c     0 = no optimization")
        pFile.WriteLine("c     1 = Scatter Search")
        pFile.WriteLine("c     2 = NSGAII")
        pFile.WriteLine("c Option -- Optimization options")
        pFile.WriteLine("c     0 = no optimization")
        pFile.WriteLine("c     1 = specific control target and minimize cost")
        pFile.WriteLine("c     2 = generate cost effectiveness curve")
        pFile.WriteLine("c StopDelta -- Criteria for stopping the optimization iteration")
        pFile.WriteLine("c              in dollars($), meaning if the cost not improved by this criteria, stop the search (for Option 1)")
        pFile.WriteLine("c MaxRuns -- Maximum number of iterations")
        pFile.WriteLine("c NumBest -- Number of best solutions for output (for Option 1)")
        pFile.WriteLine("c")
        pFile.WriteLine("c Technique" & vbTab & "Option" & vbTab & "StopDelta" & vbTab & "MaxRuns" & vbTab & "NumBest")
        pFile.WriteLine(StrCard800OptimizationControls)
        pFile.WriteLine(DashedLine)

    End Sub

    Private Sub WriteCard805()
        BMPSpreadsheet.WriteCard(805, pFile, BMPIDs, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Writes one NUMUNIT range row for each land-use row that has a numeric MaxBMPUnits above zero
    ''' and a key in BMPIDs. FROM is MinBMPUnits, TO is MaxBMPUnits, and STEP is StepBMPUnits raised
    ''' to at least 1.
    ''' </summary>
    Private Sub WriteCard810()
        pFile.WriteLine("c810 BMP SITE Adjustable Parameters")
        pFile.WriteLine("c BMPSITE    = BMP site identifier in card 715")
        pFile.WriteLine("c VARIABLE   = Variable name")
        pFile.WriteLine("c FROM       = From value in the range")
        pFile.WriteLine("c TO         = To value in the range")
        pFile.WriteLine("c STEP       = Increment step")
        pFile.WriteLine("c")
        pFile.WriteLine("c BMPSITE" & vbTab & "VARIABLE" & vbTab & "FROM" & vbTab & "TO" & vbTab & "STEP")

        Dim lPrevBmpName As String = ""
        For Each lRecord As List(Of String) In SpecificationFile.ReadSection("BMPs", ReachID)
            Dim lBmpName As String = lRecord(clsSpecificationFile.LandUseColumns.BMPName)
            If Not String.IsNullOrEmpty(lBmpName) AndAlso lBmpName <> lPrevBmpName Then
                lPrevBmpName = lBmpName
            ElseIf IsNumeric(lRecord(clsSpecificationFile.LandUseColumns.MaxBMPUnits)) Then 'Aggregate storage > 0
                Dim lLandUseDesc As String = lRecord(clsSpecificationFile.LandUseColumns.LandUseName)
                If Not String.IsNullOrEmpty(lLandUseDesc) Then
                    If lLandUseDesc.Contains(":") Then
                        lLandUseDesc = clsSpecificationFile.TrimLandUseDescription(lLandUseDesc)
                        Dim lkey As String = lPrevBmpName & "-" & lLandUseDesc
                        Dim lLoc As Integer = BMPIDs.IndexFromKey(lkey) + 1
                        If lLoc > 0 Then
                            ' MinBMPUnits and StepBMPUnits are converted implicitly, so either
                            ' being non-numeric throws and aborts the card.
                            Dim lAggStorage As Integer = lRecord(clsSpecificationFile.LandUseColumns.MaxBMPUnits)
                            If lAggStorage > 0 Then
                                Dim lFrom As Integer = lRecord(clsSpecificationFile.LandUseColumns.MinBMPUnits)
                                Dim lStep As Integer = lRecord(clsSpecificationFile.LandUseColumns.StepBMPUnits)
                                ' Example: min 0, max 10, step 0 at site 3 writes 3, NUMUNIT, 0,
                                ' 10, 1.
                                If lStep < 1 Then lStep = 1
                                pFile.WriteLine(lLoc & vbTab & "NUMUNIT" & vbTab & lFrom & vbTab & lAggStorage & vbTab & lStep)
                            End If
                        End If
                    End If
                End If
            End If
        Next

        pFile.WriteLine(DashedLine)
    End Sub

    'There should be a line for each simulated assessment point
    'The separate evaluation factors should be on subsequent lines
    Private Sub WriteCard815()
        ' Writes one evaluation row per constituent whose percent-of-existing target is below 100.
        ' The row goes to the outlet when CompileResults is 0; otherwise one row is written for
        ' every BMP site.
        pFile.WriteLine("c815 Assessment Point and Evaluation Factor")
        pFile.WriteLine("c")
        pFile.WriteLine("c BMPSITE -- BMP site identifier in card 715 if it is an assessment point")
        pFile.WriteLine("c FactorGroup -- Flow or pollutant related evaluation factor group")
        pFile.WriteLine("c    -1 = flow related evaluation factor")
        pFile.WriteLine("c     # = pollutant ID in card 705")
        pFile.WriteLine("c FactorType -- Evaluation Factor Type (negative number for flow related and positive number for pollutant related)")
        pFile.WriteLine("c    -1 = AAFV Annual Average Flow Volume (ft3/yr)")
        pFile.WriteLine("c    -2 = PDF  Peak Discharge Flow (cfs)")
        pFile.WriteLine("c    -3 = FEF  Flow Exceeding frequency  (#times/year)")
        pFile.WriteLine("c     1 = AAL  Annual Average Load (lb/yr)")
        pFile.WriteLine("c     2 = AAC  Annual Average Concentration (mg/L)")
        pFile.WriteLine("c     3 = MAC  Maximum #days Average Concentraion (mg/L)")
        pFile.WriteLine("c FactorVal1 -- if FactorType = 3 (MAC): Maximum #Days;")
        pFile.WriteLine("c            -- if FactorType = -3 (FEF): Threshold (cfs)")
        pFile.WriteLine("c            -- all other FactorType : -99")
        pFile.WriteLine("c FactorVal2 -- if FactorType = -3 (FEF): Minimum inter-exceedance time (hr)")
        pFile.WriteLine("c                                    if =  0 then daily running average flow exceeding frequency")
        pFile.WriteLine("c                                    if = -1 then daily average flow exceeding frequency")
        pFile.WriteLine("c                                    otherwise minimum inter-exceedance time for simulation interval")
        pFile.WriteLine("c            -- all other FactorType : -99")
        pFile.WriteLine("c CalcMode -- Evaluation Factor Calculation Mode")
        pFile.WriteLine("c   -99 for Option 0 (card 800): no optimizaiton")
        pFile.WriteLine("c     1 = %      percent of value under existing condition (0-100)")
        pFile.WriteLine("c     2 = S      scale between pre-develop and existing condition (0-1)")
        pFile.WriteLine("c     3 = V  absolute value in the unit as shown in FactorType (third block in this card)")
        pFile.WriteLine("c TargetVal1 -- Target value for evaluation factor calculation mode")
        pFile.WriteLine("c     -99 for Option 0 (card 800): no optimizaiton")
        pFile.WriteLine("c     Target value for minimize cost Option 1 (card 800)")
        pFile.WriteLine("c     Lower limit of target value for cost-effective curve Option 2 (card 800)")
        pFile.WriteLine("c TargetVal2 -- Target value for evaluation factor calculation mode")
        pFile.WriteLine("c     -99 for Option 0 (card 800): no optimizaiton")
        pFile.WriteLine("c     -99 for Option 1 (card 800): minimize cost")
        pFile.WriteLine("c     Upper limit of target value for cost-effective curve Option 2 (card 800)")
        pFile.WriteLine("c Factor_Name -- Evaluation factor name (user specified without any space), e.g. FlowVolume or SEDIMENT")
        pFile.WriteLine("c")
        pFile.WriteLine("c BMPSITE" & vbTab & "FactorGroup" & vbTab & "FactorType" & vbTab & "FactorVal1" & vbTab & "FactorVal2" & vbTab & "CalcMode" & vbTab & "TargetVal1" & vbTab & "TargetVal2" & vbTab & "FactorName")

        'This user selects the type of calculations we will be making
        'Typically it is 'Percent Reduction for Flow'
        Dim lConstituentCounter As Integer = 0
        ' The counter advances for every Constituents row, including rows skipped further down.
        For Each lRecord As List(Of String) In SpecificationFile.ReadSection("Constituents", ReachID)
            ' Each row's FactorGroup is its pollutant ID in card 705, which numbers every row.
            lConstituentCounter += 1
            'assume all constituents have a reduction (or 100% reduction, 1- 0.99 = 0.01
            Dim lPercentOfExisting As Single = (1.0 - CDbl(lRecord(clsSpecificationFile.ConstituentColumns.TargetRemovalFraction))) * 100
            ' The target is the percent of the existing load to keep: a removal fraction of 0.3
            ' gives (1 - 0.3) * 100 = 70. TargetVal2 stays -99 except in curve mode.
            Dim lChangeInPercentOfExisting As Single = -99
            ' BMP-tracking mode writes -99, which is below 100, so its rows are still written.
            ' Mode 2 writes a curve from 0 to 100.
            Select Case SpecificationFile.OptimizationMode
                Case clsSpecificationFile.eOptimizationMode.CompileBMPtracking 'No Optimization
                    lPercentOfExisting = -99
                Case 2 'show curve
                    lPercentOfExisting = 0
                    lChangeInPercentOfExisting = 100
            End Select
            ' A removal fraction of 0 gives exactly 100, so that constituent is skipped; negative
            ' fractions give more than 100 and are skipped too.
            If lPercentOfExisting < 100 Then
                Dim lLoadName As String = lRecord(clsSpecificationFile.ConstituentColumns.NameInBmpDatabase).Replace(" ", "_")
                ' Flow is detected by its spreadsheet name, in any case, after spaces become
                ' underscores. It uses FactorGroup and FactorType -1 (annual average flow volume);
                ' pollutants use their counter and type 1 (annual average load). CalcMode is 1
                ' (percent) on every row.
                If lLoadName.ToLower.Equals("flow") Then
                    If SpecificationFile.CompileResults = 0 Then
                        'FactorGroup always -1 for flow
                        pFile.WriteLine(OutletID & vbTab & "-1" & vbTab & "-1" & vbTab & "-99" & vbTab & "-99" & vbTab & "1" & vbTab & lPercentOfExisting & vbTab & lChangeInPercentOfExisting & vbTab & "AAFV_%")
                    Else
                        ' Site numbers 1 to BMPIDs.Count match the positions used in card 715.
                        For lBMPIndex As Integer = 1 To BMPIDs.Count
                            'FactorGroup always -1 for flow
                            pFile.WriteLine(lBMPIndex & vbTab & "-1" & vbTab & "-1" & vbTab & "-99" & vbTab & "-99" & vbTab & "1" & vbTab & lPercentOfExisting & vbTab & lChangeInPercentOfExisting & vbTab & "AAFV_%")
                        Next
                    End If
                Else
                    If SpecificationFile.CompileResults = 0 Then
                        'FactorGroup always 1 for pollutant
                        pFile.WriteLine(OutletID & vbTab & lConstituentCounter & vbTab & "1" & vbTab & "-99" & vbTab & "-99" & vbTab & "1" & vbTab & lPercentOfExisting & vbTab & lChangeInPercentOfExisting & vbTab & lLoadName & "_AAL_%")
                    Else
                        For lBMPIndex As Integer = 1 To BMPIDs.Count
                            'FactorGroup always 1 for pollutant
                            pFile.WriteLine(lBMPIndex & vbTab & lConstituentCounter & vbTab & "1" & vbTab & "-99" & vbTab & "-99" & vbTab & "1" & vbTab & lPercentOfExisting & vbTab & lChangeInPercentOfExisting & vbTab & lLoadName & "_AAL_%")
                        Next
                    End If
                End If
            End If
        Next

        pFile.WriteLine(DashedLine)
    End Sub
#End Region
#Region "Several Type of Details Cards"
    ''' <summary>
    ''' Builds the card 705 rows, one per Constituents row with IDs from 1: ID, name with spaces as
    ''' underscores, multiplier, then the flags. With sediment enabled, names starting with sed (any
    ''' case) get SED_FLAG 4 and zero fractions. Other rows whose fields 8 to 10 parse and sum above
    ''' zero get SED_QUAL 1 with those fields copied as text; all other rows get zeros. Fractions
    ''' 0.2, 0.5 and 0.3 give 0, 1, 0.2, 0.5, 0.3.
    ''' </summary>
    Public Function GetPollutantDetails() As String
        Dim lStr As String = ""
        Dim lPollutantID As Integer = 1
        For Each lRecord As List(Of String) In SpecificationFile.ReadSection("Constituents", ReachID)
            Dim lSpecName As String = lRecord(clsSpecificationFile.ConstituentColumns.Constituent).Replace(" ", "_")
            lStr &= lPollutantID & vbTab & lSpecName & vbTab & lRecord(clsSpecificationFile.ConstituentColumns.Multiplier) & vbTab
            ' The name test comes before the fraction test, so a sediment row never gets SED_QUAL
            ' 1.
            If EnableSustainoptSediment AndAlso lSpecName.ToLower.StartsWith("sed") Then
                lStr &= "4" & vbTab & "0" & vbTab & "0.000" & vbTab & "0.000" & vbTab & "0.000" & vbCrLf
            Else
                Dim lSandRatio As Double
                Dim lSiltRatio As Double
                Dim lClayRatio As Double
                'Sum of SedSand + SedSilt + SedClay = 1
                If EnableSustainoptSediment AndAlso Double.TryParse(lRecord(8), lSandRatio) _
                    AndAlso Double.TryParse(lRecord(9), lSiltRatio) _
                    AndAlso Double.TryParse(lRecord(10), lClayRatio) _
                    AndAlso lSandRatio + lSiltRatio + lClayRatio > 0.0 Then
                    lStr &= "0" & vbTab & "1" & vbTab '0- no SedSand, SedSilt, SedClay, 1- pollutant is associated with Sed
                    lStr &= lRecord(8) & vbTab
                    lStr &= lRecord(9) & vbTab
                    lStr &= lRecord(10) & vbCrLf
                Else
                    lStr &= "0" & vbTab & "0" & vbTab & "0.0" & vbTab & "0.0" & vbTab & "0.0" & vbCrLf
                End If
            End If
            lPollutantID += 1
        Next

        Return lStr
    End Function
    ''' <summary>
    ''' Produces one card 710 row for each distinct land type in the BMPs section. If a land type's
    ''' hourly timeseries file (flow, groundwater recharge, then the reach's constituents) does not
    ''' exist yet, it writes it. It registers each full description in gLandUseIDs. In compile runs
    ''' it also appends annual per-acre loads and reach totals to the PPScenario load tables.
    ''' </summary>
    Private Function GetLandTypeDetails() As String
        ' The Compiled folder sits three levels above the input file: an input file a\b\c\d\in.inp
        ' gives a\b\Compiled.
        Dim NewCompiledFolderPath As String = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(pInputFileName))), "Compiled")
        PPScenario.LanduseLoadsTable.FullPath = IO.Path.Combine(NewCompiledFolderPath, PPScenario.LanduseLoadsTable.BaseFileName)
        PPScenario.SubbasinLoadsTable.FullPath = IO.Path.Combine(NewCompiledFolderPath, PPScenario.SubbasinLoadsTable.BaseFileName)

        Dim lLanduseLoads As New atcCollection 'cumulative loads for each constituent
        Dim lreturn As String = ""
        Dim lLUID As Integer = 1
        gLandUseIDs = New atcUtility.atcCollection()
        Dim lAllConstituentNames As atcCollection = SpecificationFile.ReadConstituents(ReachID)
        ' The two inserts at position 0 put SURO first and AGWI second, ahead of the constituents,
        ' matching the order card 700 describes: flow, recharge, pollutants.
        If Not lAllConstituentNames.Contains("AGWI") Then lAllConstituentNames.Insert(0, "AGWI", "AGWI")
        If Not lAllConstituentNames.Contains("SURO") Then lAllConstituentNames.Insert(0, "SURO", "SURO")

        Dim lSubBasinNumber As Integer = -1
        Dim lReachNumber As Integer = -1
        ' A numeric reach ID is used as the reach number; otherwise GetBmpracRchIds fills both
        ' numbers, and a positive subbasin number is preferred below.
        If Not Integer.TryParse(ReachID, lReachNumber) Then clsSpecificationFile.GetBmpracRchIds(ReachID, " ", lSubBasinNumber, lReachNumber)

        Dim lLoadingTimeseries As atcTimeseries = Nothing
        For Each lRecord As List(Of String) In SpecificationFile.ReadSection("BMPs", ReachID)
            Dim lLuseDesc As String = lRecord(clsSpecificationFile.LandUseColumns.LandUseName)
            If Not String.IsNullOrEmpty(lLuseDesc) AndAlso lLuseDesc.Contains(":") Then
                Dim lSpecCode As String = clsSpecificationFile.TrimLandUseDescription(lLuseDesc).Replace("_", ":")
                ' Duplicate check: the code, wrapped in tabs, is searched for in the rows built so
                ' far, so each land type gets one row and one ID even when several BMPs share it.
                ' A later description that trims to the same code is not added to gLandUseIDs, so
                ' card 790 skips its rows.
                If Not lreturn.Contains(vbTab & lSpecCode & vbTab) Then
                    Dim lImpervious As Integer = 0 'perv
                    If lLuseDesc.StartsWith("I") Then lImpervious = 1 'imperv
                    Dim BARI As Double = 0.0
                    Dim BARM As Double = 0.0
                    Dim BARL As Double = 0.0
                    Dim RCOEF As Double = 0.0
                    Dim RCOEF2 As Double = 0.0
                    Dim RCOEF3 As Double = 0.0
                    ' The partitions stay at zero unless sediment is enabled.
                    If EnableSustainoptSediment Then SpecificationFile.ReadSandSiltClayPartitions(ReachID, "SED", BARI, BARM, BARL, RCOEF, RCOEF2, RCOEF3)
                    ' The file name comes from the land-type code passed through SafeFilename,
                    ' with an underscore as the replacement argument.
                    Dim lTSFileName As String = IO.Path.Combine(InputFolder, SafeFilename("Timeseries_" & lSpecCode & ".txt", "_"))
                    ' An existing file is reused as it is. Nothing is regenerated and, in compile
                    ' runs, no land-use loads are appended for that land type, so old files must
                    ' be deleted before their loads can be refreshed.
                    If Not IO.File.Exists(lTSFileName) Then
                        'List of constituents same for each landuse that have removal
                        Logger.Status("Writing " & lTSFileName)
                        Dim lHspfTimeseriesWriter As New atcTimeseriesSUSTAIN.atcTimeseriesSUSTAIN
                        If lSubBasinNumber > 0 Then
                            lHspfTimeseriesWriter.WatershedNumber = lSubBasinNumber
                        Else 'we are doing bmprac with reach ids such as 77
                            lHspfTimeseriesWriter.WatershedNumber = lReachNumber
                        End If
                        lHspfTimeseriesWriter.WatershedAcres = 1
                        For Each lHspfConstituentName As String In lAllConstituentNames.Keys 'key for each constituent
                            Dim lConstituentName As String = lAllConstituentNames.ItemByKey(lHspfConstituentName)
                            Dim lConstituentKey As String = lHspfConstituentName
                            ' The key variable itself is rebound. The lookup, multiplier and log
                            ' text for pervious land all use PERO, while lConstituentName and the
                            ' lLanduseLoads key lConstituentKey still hold the SURO entry.
                            If lHspfConstituentName = "SURO" AndAlso Not lImpervious = 1 Then
                                'pervious surface flow
                                lHspfConstituentName = "PERO"
                            End If

                            Logger.Status("Writing timeseries for reach " & ReachID & ", " & lLuseDesc & ", " & lHspfConstituentName)
                            Dim lHspfTimeseriesGroup As atcTimeseriesGroup = Nothing
                            If lSubBasinNumber > 0 Then
                                ' Loading series are fetched by subbasin number when one was
                                ' parsed, otherwise by reach number. If neither is positive, the
                                ' group stays Nothing.
                                lHspfTimeseriesGroup = modUCI.GetLoadingTimeseries(lSubBasinNumber, lHspfConstituentName, lSpecCode)
                            ElseIf lReachNumber > 0 Then 'we are doing bmprac with reach ids such as 77
                                lHspfTimeseriesGroup = modUCI.GetLoadingTimeseries(lReachNumber, lHspfConstituentName, lSpecCode)
                            End If
                            ' The flow series of the current land type becomes the template.
                            ' Because SURO is inserted ahead of AGWI, the template is set before
                            ' AGWI is reached whenever both were inserted here.
                            If lHspfConstituentName = "SURO" OrElse lHspfConstituentName = "PERO" Then
                                'keep the flow timeseries as the template for an empty AGWI timeseries
                                lLoadingTimeseries = lHspfTimeseriesGroup(0)
                            ElseIf lHspfConstituentName = "AGWI" Then
                                'replace AGWI with an empty timeseries spanning the flow timeseries
                                lHspfTimeseriesGroup.Clear()
                                ' The empty AGWI series spans the template from its first to its
                                ' last date. Its time unit and step come from the template,
                                ' defaulting to hours and 1.
                                Dim lAGWI As atcTimeseries = atcData.modTimeseriesMath.NewTimeseries(lLoadingTimeseries.Dates.Value(0), lLoadingTimeseries.Dates.Value(lLoadingTimeseries.numValues), lLoadingTimeseries.Attributes.GetValue("tu", atcTimeUnit.TUHour), lLoadingTimeseries.Attributes.GetValue("ts", 1))
                                lAGWI.Attributes.SetValue("Constituent", "AGWI")
                                lAGWI.Attributes.SetValue("Description", "Empty, no AGWI for this segment")
                                lHspfTimeseriesGroup.Add(lAGWI)
                            End If

                            ' The multiplier comes from the specification for this reach number,
                            ' the HSPF name (PERO for pervious flow) and the impervious flag.
                            Dim lMultiplier As Double = SpecificationFile.ReadMultiplierLink(lReachNumber, lHspfConstituentName, lLuseDesc.StartsWith("I"))

                            Dim lAcreInchTimeseries As atcTimeseries = lHspfTimeseriesGroup(0)
                            Select Case lHspfTimeseriesGroup.Count
                                Case 0
                                    Throw New ApplicationException("Did not find land surface response at Reach " & ReachID & " for " & lHspfConstituentName & " from " & lLuseDesc & " in HSPF output.")
                                Case 1
                                    ' Hourly check: the gap between the second and third dates
                                    ' must be within one second of an hour, or the whole write
                                    ' aborts.
                                    If Math.Abs(atcUtility.JulianHour - (lHspfTimeseriesGroup(0).Dates.Value(2) - lHspfTimeseriesGroup(0).Dates.Value(1))) > atcUtility.JulianSecond Then
                                        Throw New ApplicationException("Land surface response is not hourly at Reach " & ReachID & " for " & lHspfConstituentName & " from " & lLuseDesc & " in HSPF output.")
                                    Else
                                        ' A multiplier of exactly 1 clones the series, so the
                                        ' writer holds its own copy; any other value produces a
                                        ' new scaled series.
                                        If lMultiplier = 1.0 Then
                                            lAcreInchTimeseries = lAcreInchTimeseries.Clone
                                        Else
                                            lAcreInchTimeseries *= lMultiplier
                                        End If
                                        lHspfTimeseriesWriter.AddDataSet(lAcreInchTimeseries)
                                    End If
                                Case Else
                                    Dim lArgs As New atcDataAttributes
                                    lArgs.Add("Timeseries", lHspfTimeseriesGroup)
                                    ' When several series match, they are summed point by point
                                    ' before the multiplier is applied.
                                    Dim lSumTimeseries As atcTimeseries = atcData.modTimeseriesMath.DoMath("Add", lArgs)

                                    If Math.Abs(atcUtility.JulianHour - (lAcreInchTimeseries.Dates.Value(2) - lAcreInchTimeseries.Dates.Value(1))) > atcUtility.JulianSecond Then
                                        Throw New ApplicationException("Land surface response is not hourly at Reach " & ReachID & " for " & lHspfConstituentName & " from " & lLuseDesc & " in HSPF output.")
                                    Else
                                        If lMultiplier = 1.0 Then
                                            lAcreInchTimeseries = lSumTimeseries
                                        Else
                                            lAcreInchTimeseries = lSumTimeseries * lMultiplier
                                            lSumTimeseries.ValuesNeedToBeRead = True
                                        End If
                                        lHspfTimeseriesWriter.AddDataSet(lAcreInchTimeseries)
                                    End If
                                    Logger.Dbg("Added " & lHspfTimeseriesGroup.Count & " Timeseries: Reach " & ReachID & " " & lLuseDesc & " " & lHspfConstituentName)
                            End Select

                            ' Only compile runs record loads. The SumAnnual of the written series
                            ' goes to the land-use table as a per-acre value, and that value times
                            ' the segment's land-use area accumulates per constituent: 2.5
                            ' lb/ac/yr on 40 acres adds 100.
                            If SpecificationFile.CompileResults <> 0 Then
                                Dim lAnnualVal As Double = lAcreInchTimeseries.Attributes.GetValue("SumAnnual")
                                ' The description must contain a colon: the segment comes before
                                ' it and the land use after it.
                                Dim lSegmentLanduse() As String = lLuseDesc.Split(":")
                                Dim lLandsegment As String = lSegmentLanduse(0)
                                Dim lLanduse As String = lSegmentLanduse(1)

                                If lSubBasinNumber > 0 Then
                                    PPScenario.LanduseLoadsTable.AppendLine(lSubBasinNumber, lLandsegment, lLanduse, lConstituentName, DoubleToString(lAnnualVal, 10, Nothing, Nothing), ConstituentLoadingUnits(lConstituentName) & "/ac/yr")
                                    ' The running total is keyed by lConstituentKey, so pervious
                                    ' PERO amounts accumulate under SURO.
                                    lLanduseLoads.Increment(lConstituentKey, lAnnualVal * PPScenario.LandUseArea(lSubBasinNumber, lLandsegment))
                                Else
                                    PPScenario.LanduseLoadsTable.AppendLine(lReachNumber, lLandsegment, lLanduse, lConstituentName, DoubleToString(lAnnualVal, 10, Nothing, Nothing), ConstituentLoadingUnits(lConstituentName) & "/ac/yr")
                                    lLanduseLoads.Increment(lConstituentKey, lAnnualVal * PPScenario.LandUseArea(lReachNumber, lLandsegment))
                                End If
                            End If
                        Next
                        Logger.Status("Saving " & lTSFileName)
                        ' Saving and then clearing the writer keeps each file to a single land
                        ' type's series.
                        lHspfTimeseriesWriter.Save(lTSFileName)
                        lHspfTimeseriesWriter.Clear()
                    End If

                    'add to the string that is returned
                    lreturn &= lLUID & vbTab & lSpecCode & vbTab
                    lreturn &= lImpervious & vbTab & lTSFileName & vbTab
                    If lImpervious = 1 Then
                        'impervious
                        lreturn &= DoubleToString(BARI, 10, Nothing, Nothing) & vbTab & DoubleToString(BARM, 10, Nothing, Nothing) & vbTab & DoubleToString(BARL, 10, Nothing, Nothing) & vbCrLf
                    Else
                        'pervious
                        lreturn &= DoubleToString(RCOEF, 10, Nothing, Nothing) & vbTab & DoubleToString(RCOEF2, 10, Nothing, Nothing) & vbTab & DoubleToString(RCOEF3, 10, Nothing, Nothing) & vbCrLf
                    End If
                    ' Maps the full description to its ID for card 790. Only the first description
                    ' for each code is registered.
                    gLandUseIDs.Add(lLuseDesc, lLUID)
                    lLUID += 1
                End If
            End If
        Next

        ' Each accumulated total is written twice: as is, and reduced by field 7 of the
        ' Constituents row whose field 2 equals the key. Example: 100 with 0.3 gives 70. Keys with
        ' no matching row keep lTargetRemovalFraction at 0, so both columns are equal.
        If SpecificationFile.CompileResults <> 0 Then
            For lLoadingIndex As Integer = 0 To lLanduseLoads.Count - 1
                Dim lConstituentKey As String = lLanduseLoads.Keys(lLoadingIndex) 'key for each constituent
                Dim lConstituentName As String = lConstituentKey
                ' Keys found in the constituent list are written under their mapped name; others
                ' are written under the key.
                If lAllConstituentNames.Keys.Contains(lConstituentKey) Then lConstituentName = lAllConstituentNames.ItemByKey(lConstituentKey)
                Dim lTargetRemovalFraction As Double = 0.0
                ' Takes the first Constituents row whose Constituent field equals the key. An
                ' unparseable fraction also leaves 0, because TryParse sets its output to 0 on
                ' failure.
                For Each lRecord As List(Of String) In SpecificationFile.ReadSection("Constituents", ReachID)
                    If lRecord(clsSpecificationFile.ConstituentColumns.Constituent) = lConstituentKey Then
                        Double.TryParse(lRecord(clsSpecificationFile.ConstituentColumns.TargetRemovalFraction), lTargetRemovalFraction)
                        Exit For
                    End If
                Next
                Dim lCurrentTotalLoad As Double = lLanduseLoads.ItemByIndex(lLoadingIndex)
                If lSubBasinNumber > 0 Then
                    ' Each reach total row carries the load before and after removal, with units
                    ' per year.
                    PPScenario.SubbasinLoadsTable.AppendLine(lSubBasinNumber, lConstituentName, DoubleToString(lCurrentTotalLoad, 10, Nothing, Nothing), DoubleToString(lCurrentTotalLoad - (lCurrentTotalLoad * lTargetRemovalFraction), 10, Nothing, Nothing), ConstituentLoadingUnits(lConstituentName) & "/yr")
                Else
                    PPScenario.SubbasinLoadsTable.AppendLine(lReachNumber, lConstituentName, DoubleToString(lCurrentTotalLoad, 10, Nothing, Nothing), DoubleToString(lCurrentTotalLoad - (lCurrentTotalLoad * lTargetRemovalFraction), 10, Nothing, Nothing), ConstituentLoadingUnits(lConstituentName) & "/yr")
                End If
            Next
        End If

        Return lreturn
    End Function

    ''' <summary>
    ''' Returns a unit label by upper-cased name: flows are inches, PB and ZN grams, BACT counts,
    ''' and every other name, including unknown ones, pounds. Callers append /ac/yr or /yr.
    ''' </summary>
    Private Function ConstituentLoadingUnits(ByVal aConstituentNameInBMP As String) As String
        Select Case aConstituentNameInBMP.ToUpper
            Case "SURO" : Return "in"
            Case "AGWI" : Return "in"
            Case "SED" : Return "lb"
            Case "TSS" : Return "lb"
            Case "BACT" : Return "count"
            Case "PB" : Return "g"
            Case "ZN" : Return "g"
            Case "CBOD" : Return "lb"
            Case "NH3N" : Return "lb"
            Case "NO3N" : Return "lb"
            Case "ORTHOP" : Return "lb"
            Case "ORGN" : Return "lb"
            Case "ORGP" : Return "lb"
            Case "TN" : Return "lb"
            Case "TP" : Return "lb"
            Case Else : Return "lb"
        End Select

    End Function
    ''' <summary>
    ''' Supplies the card 720 rows; an empty result makes WriteCard720 write nothing.
    ''' </summary>
    Private Function GetPointSourceDetails() As String
        Return ""
    End Function
    ''' <summary>
    ''' Splits on spaces and tabs and drops empty pieces, so "a", two spaces, "b", a tab and "c"
    ''' gives a, b, c. Because aString is ByRef, the caller's string ends up with its spaces
    ''' replaced by tabs. An error jumps to the empty handler, and the function returns Nothing.
    ''' </summary>
    Public Function CustomSplit(ByRef aString As String) As String()
        'Creates Customized split string ..
        'aString  String to be parsed
        On Error GoTo ErrHand

        Dim lOutStrArray(0) As String
        ' Blank input returns a one-element array here, before aString is modified.
        If Trim(aString) = "" Then Return Split(Trim(aString), " ")

        aString = Replace(aString, " ", vbTab)
        Dim lStrArray() As String = Split(aString, vbTab, -1, CompareMethod.Text)
        Dim lCounter As Integer = 0

        Dim lLoop As Int16
        For lLoop = 0 To UBound(lStrArray)
            If Not Trim(lStrArray(lLoop)) = "" Then
                ' The array grows by one element for each kept piece; the first kept piece fills
                ' the initial element.
                ReDim Preserve lOutStrArray(lCounter)
                lOutStrArray(lCounter) = lStrArray(lLoop)
                lCounter += 1
            End If
        Next
        CustomSplit = lOutStrArray

        Exit Function
ErrHand:
    End Function

    Public Sub BMPCardsDetail(ByRef bmpId As Int16)
        On Error GoTo ErrHand

        Exit Sub
ErrHand:
        MsgBox("BMPCardsDetail: " & Err.Description)
    End Sub

    ' Detail Cards For Conveyance or channel
    Private Sub ConduitCardsDetails(ByRef bmpId As Int16)
    End Sub

    Private Sub VFSCardsDetail(ByRef bmpId As Int16)
    End Sub
#End Region
#Region "Determination of Dictionaries Sub Program"

    Private Sub GetLandTypeRouting()
    End Sub
    Private Sub DefineBasinToBMPDictionary()
    End Sub

    ''' <summary>
    ''' Builds the single card 800 line: technique and option both take OptimizationMode, followed
    ''' by StopDelta, MaxRuns and NumBest 1. Curve mode 2 uses the BMP count times
    ''' RunsPerBmpLandUse, so 5 IDs times 20 give 100. Other modes use the count times 6 minus 10,
    ''' so 5 IDs give 20. Mode 2 with 5 IDs writes 2, 2, 1000, 100, 1.
    ''' </summary>
    Private Sub GetAssessPointOptimizationDetails()
        '1 Cards 800 depends on Specification file or table
        'taking the "OPTIMIZATION" Section of the Lookup Table as it defines
        '2 Need to know the optimize Factors and Maximum Runs by the optimization program
        Dim lMaxRuns As Integer

        If SpecificationFile.OptimizationMode = 2 Then
            'curve
            If RunsPerBmpLandUse > 0 Then
                'runsperBmpLanduse is the field added in the BMP_Check_Data Sheet
                lMaxRuns = BMPIDs.Count * RunsPerBmpLandUse
            Else
                ' A RunsPerBmpLandUse of 0 or less falls back to 20 runs per ID.
                lMaxRuns = BMPIDs.Count * 20
            End If
        Else
            'optimize
            lMaxRuns = (BMPIDs.Count * 6) - 10 'several loops before the program ends
        End If

        StrCard800OptimizationControls = SpecificationFile.OptimizationMode & vbTab & SpecificationFile.OptimizationMode & vbTab & StopDelta & vbTab & lMaxRuns & vbTab & "1"
    End Sub
#End Region

#Region "VFS Cards for Updates"
    'VFS-NEW Card 900 General Information for VFS Simulations
    Private Sub WriteCard900()
        ' Writes only the descriptive header and the column line; no data values follow.
        pFile.WriteLine("c900 Vegetative Filter Strip Simulation control card")
        pFile.WriteLine("c")
        pFile.WriteLine("c N             = Number of nodes in the domain(must be an odd number for a quadratic finite element solution")
        pFile.WriteLine("c THETAW        = Time-weight factor for the Crank-Nicholson solution (0.5 recommended)")
        pFile.WriteLine("c CR            = Courant number for the calculation of time step from 0.5 - 0.8 (recommended).")
        pFile.WriteLine("c MAXITER       = Maximum number of iterations alowed in the Picard loop (integer).")
        pFile.WriteLine("c NPOL          = Number of nodal points over each element")
        pFile.WriteLine("c IELOUT        = Flag to output elemental information - (1-Feeeback, 0-No Feedback - SUSTAIN Always -0 )")
        pFile.WriteLine("c KPG           = Flag to choose the Petrov-Galerkin solution (1) or regular finite element (0)")
        pFile.WriteLine(DashedLine)
        pFile.WriteLine("c N THETAW CR MAXITER NPOL IELOUT KPG")
        pFile.WriteLine(DashedLine)
    End Sub
    ''VFS-NEW Card 901 VFS Surface Solution 
    Private Sub WriteCard901()
        ' Each VFS card prints its header and then the accumulated text as it is. Write adds no
        ' line break, so that text must end with its own.
        pFile.WriteLine("c901 Vegetative Filter Strip (VFS) Overland Flow Solution")
        pFile.WriteLine("c")
        pFile.WriteLine("c VFSID         = Unique Filter strip identifier")
        pFile.WriteLine("c LABEL         = Filter strip name for identification")
        pFile.WriteLine("c FWIDTH        = Width of the filter strip (ft)")
        pFile.WriteLine("c VL            = Lenght of the filter strip (ft)")
        pFile.WriteLine("c NPROP         = Number of segments with different surface properties (slope or roughness)")
        pFile.WriteLine(DashedLine)
        pFile.WriteLine("c VFSID LABEL FWIDTH VL NPROP")
        pFile.Write(StrCard901_VFS_Dim)
        pFile.WriteLine(DashedLine)
    End Sub
    ''VFS-NEW Card 902 VFS Surface Solution : VFS Segment Details
    Private Sub WriteCard902()
        pFile.WriteLine("c902 VFS Segment Details")
        pFile.WriteLine("c")
        pFile.WriteLine("c VFSID           = Unique Filter strip identifier")
        pFile.WriteLine("c SegID           = Segment identifier")
        pFile.WriteLine("c SX(SegID)       = Horizontal distance from the beginning on the filter (ft)")
        pFile.WriteLine("c RNA(SegID)      = Manning’s roughness for each segment (s.ft^(-1/3))")
        pFile.WriteLine("c SOA(SegID)      = Slope at each segment")
        pFile.WriteLine("c                  SX, RNA, SOA will be for SegID = 1 to NPROP")
        pFile.WriteLine(DashedLine)
        pFile.WriteLine("c VFSID SEGID SX(SegID) RNA(SegID) SOA(SegID)")
        pFile.Write(StrCard902_VFS_SegDetails)

        pFile.WriteLine(DashedLine)
    End Sub
    'Card 903 VFS Infiltration
    Private Sub WriteCard903()
        pFile.WriteLine("c903 VFS Soil Properties")
        pFile.WriteLine("c")
        pFile.WriteLine("c VFSID           = Unique Filter strip identifier ")
        pFile.WriteLine("c VKS             = Saturated hydraulic conductivity (in/hr)")
        pFile.WriteLine("c SAV             = Green-Ampt’s average suction at wet front(ft)")
        pFile.WriteLine("c OS              = Saturated soil-water content(ft^3/ft^3)")
        pFile.WriteLine("c OI              = Initial soil-water content (ft^3/ft^3)")
        pFile.WriteLine("c SM              = Maximum surface storage (ft)")
        pFile.WriteLine("c SCHK            = Relative distance from de upper filter edge where the check for ponding conditions is made (i.e. 1= end filter, 0.5= mid point, 0= beginning)")
        pFile.WriteLine(DashedLine)
        pFile.WriteLine("c VFSID VKS SAV OS OI SM SCHK ")
        pFile.Write(StrCard903_VFS_SoilProps)
        pFile.WriteLine(DashedLine)
    End Sub
    'VFS-NEW Card 904 VFS Buffer Properties for Sediment Filtration Model
    Private Sub WriteCard904()
        ' Unlike cards 901 to 903 and 906 to 910, cards 904 and 905 write no column-name line
        ' between the dashed lines.
        pFile.WriteLine("c904 VFS Buffer Properties for Sediment Filtration Model")
        pFile.WriteLine("c")
        pFile.WriteLine("c VFSID         = Unique Filter strip identifier ")
        pFile.WriteLine("c SS            = Spacing of the filter media elements (in)")
        pFile.WriteLine("c VN            = Filter media Manning's n (0.012 for cylindrical media) (s.in^(-1/3))")
        pFile.WriteLine("c H             = Filter media height (ft)")
        pFile.WriteLine("c VN2           = Bare surface Manning's n for sediment inundated area and overland flow (s.ft^(-1/3))")
        pFile.WriteLine("c ICO           = Flag to feedback the change in slope and surface roughness at the sediment wedge for each time step (0= no feedback; 1= feedback - SUSTAIN always 0)")
        pFile.WriteLine(DashedLine)
        pFile.Write(StrCard904_VFS_Buf_Sed)
        pFile.WriteLine(DashedLine)
    End Sub
    'VFS-NEW Card 905 VFS Sediment Properties for Sediment Filtration Model
    Private Sub WriteCard905()
        pFile.WriteLine("c905 VFS Sediment Properties for Sediment Filtration Model")
        pFile.WriteLine("c")
        pFile.WriteLine("c VFSID         = Unique Filter strip identifier ")
        pFile.WriteLine("c NPARTi        = Incoming sediment particle class according to the USDA (1975) particle classes for 3 soil size classes(where i=1,2,3)")
        pFile.WriteLine("c COARSEi       = % of particles from incoming sediment with diameter > 0.0037 cm (coarse fraction that will be routed through wedge) (unit fraction, i.e. 100% = 1.0) for 3 soil size classes(where i=1,2,3)")
        pFile.WriteLine("c PORi          = Porosity of deposited sediment (unit fraction, i.e. 43.4% = 0.434) for 3 soil size classes(where i=1,2,3)")
        pFile.WriteLine("c DPi           = Sediment particle size, diameter(in), required only if NPART=7 for 3 soil size classes(where i=1,2,3)")
        pFile.WriteLine("c SGi           = Sediment particle density (lb/ft^3), required only if NPART=7 for 3 soil size classes(where i=1,2,3)")
        pFile.WriteLine(DashedLine)
        pFile.Write(StrCard905_VFS_Sed_Filt)
        pFile.WriteLine(DashedLine)
    End Sub
    'VFS-NEW Card 906 VFS Pollutant Sediment Fraction for Bioavailable Fraction
    Private Sub WriteCard906()
        ' Each row of cards 906 to 910 should hold one value per pollutant, in the order of the
        ' timeseries columns set by card 710.
        pFile.WriteLine("c906 VFS Pollutant Sediment Fraction for the pollutants")
        pFile.WriteLine("c")
        pFile.WriteLine("c VFSID         = Unique Filter strip identifier")
        pFile.WriteLine("c QUALSEDFRACi  = Sediment fraction for pollutant i (hr^-1)")
        pFile.WriteLine("c              Where i = 1 to N (N = Number of QUAL from TIMESERIES FILES)")
        pFile.WriteLine(DashedLine)
        pFile.WriteLine("c VFSID  QUALSEDFRAC1  QUALSEDFRAC2 ... QUALSEDFRACN")
        pFile.Write(StrCard906_VFS_Sed_Fracion)
        pFile.WriteLine(DashedLine)
    End Sub
    'VFS-NEW Card 907 VFS Pollutant First Order Decay Factors in the adsorbed fraction
    Private Sub WriteCard907()
        pFile.WriteLine("c907 VFS Pollutant First Order Decay Factors in the adsorbed fraction")
        pFile.WriteLine("c")
        pFile.WriteLine("c VFSID         = Unique Filter strip identifier ")
        pFile.WriteLine("c QUALDECAYi    = First-order decay rate for pollutant i (hr^-1)")
        pFile.WriteLine("c              Where i = 1 to N (N = Number of QUAL from TIMESERIES FILES)")
        pFile.WriteLine(DashedLine)
        pFile.WriteLine("c VFSID  QUALDECAY1  QUALDECAY2 ... QUALDECAYN")
        pFile.Write(StrCard907_VFS_FO_Adsorbed)
        pFile.WriteLine(DashedLine)
    End Sub
    'VFS-NEW Card 908 VFS Pollutant First Order Decay Factors in the dissolved fraction
    Private Sub WriteCard908()
        pFile.WriteLine("c908 VFS Pollutant First Order Decay Factors in the dissolved fraction")
        pFile.WriteLine("c")
        pFile.WriteLine("c VFSID         = Unique Filter strip identifier ")
        pFile.WriteLine("c QUALDECAYi    = First-order decay rate for pollutant i (hr^-1)")
        pFile.WriteLine("c              Where i = 1 to N (N = Number of QUAL from TIMESERIES FILES)")
        pFile.WriteLine(DashedLine)
        pFile.WriteLine("c VFSID  QUALDECAY1  QUALDECAY2 ... QUALDECAYN")
        pFile.Write(StrCard908_VFS_FO_Dissolved)
        pFile.WriteLine(DashedLine)
    End Sub
    'VFS-NEW Card 909 VFS Pollutant Temperature Correction Factors in the adsorbed fraction
    Private Sub WriteCard909()
        pFile.WriteLine("c909 VFS Pollutant Temperature Correction Factors in the adsorbed fraction")
        pFile.WriteLine("c")
        pFile.WriteLine("c VFSID          = Unique Filter strip identifier ")
        pFile.WriteLine("c TEMPCORRi      = Temperature correction for pollutant i ")
        pFile.WriteLine("c              Where i = 1 to N (N = Number of QUAL from TIMESERIES FILES)")
        pFile.WriteLine(DashedLine)
        pFile.WriteLine("c VFSID  TEMPCORR1  TEMPCORR2 ... TEMPCORRN")
        pFile.Write(StrCard909_VFS_TC_Adsorbed)
        pFile.WriteLine(DashedLine)
    End Sub
    'VFS-NEW Card 910 VFS Pollutant Temperature Correction Factors in the dissolved fraction
    Private Sub WriteCard910()
        pFile.WriteLine("c910 VFS Pollutant Temperature Correction Factors in the dissolved fraction")
        pFile.WriteLine("c")
        pFile.WriteLine("c VFSID           = Unique Filter strip identifier ")
        pFile.WriteLine("c TEMPCORRi       = Temperature correction for pollutant i ")
        pFile.WriteLine("c              Where i = 1 to N (N = Number of QUAL from TIMESERIES FILES)")
        pFile.WriteLine(DashedLine)
        pFile.WriteLine("c VFSID  TEMPCORR1  TEMPCORR2 ... TEMPCORRN")
        pFile.Write(StrCard910_VFS_TC_Dissolved)
        pFile.WriteLine(DashedLine)
    End Sub
#End Region

End Class

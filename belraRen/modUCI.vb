' Wraps one cached atcUCI.HspfUci model, opened lazily through UCIFile from the path in
' UCIFilename, and offers queries, edits and result handling for its reaches and BMPRAC
' operations. The query methods walk the OpnBlks, Connections and MassLinks collections to return
' reach ids, BMPRAC-to-reach maps, contributing areas, constituent names and removal fractions.
' The edit methods add a BMPRAC ahead of a reach (AddBmp, PutSchematicRecord, AddMassLink), split
' land area between a reach and its BMPRAC, and write removal fractions into BMPRAC tables.
' Loading timeseries come from the BINO files listed in the FILES block; they are matched by
' location and loading name and copied before each file is released. AfterSustainOpt stores an
' optimization result in a WDM and wires it into the reach through
' AddSustainTimeseriesAsExtSource. Most methods go through UCIFile, so UCIFilename must be set or
' the dialog answered first, and SaveUciFileAs is the only code here that saves the model.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Windows.Forms
Imports MapWinUtility

Public Module modUCI
    ''' <summary>
    ''' Path of the UCI to work on. UCIFile compares it with the cached model's Name, so assigning a
    ''' different path makes the next UCIFile call reload from disk. SaveUciFileAs puts the Name
    ''' back to this value so that no reload happens.
    ''' </summary>
    Public UCIFilename As String
    ''' <summary>
    ''' Cached model shared by every method in the module. It is replaced only inside UCIFile, so
    ''' all queries and edits between reloads read and change this same object.
    ''' </summary>
    Private pUCI As atcUCI.HspfUci
    ''' <summary>
    ''' Message object passed to the UCI reader. MsgFile creates it on first use unless a caller has
    ''' assigned one.
    ''' </summary>
    Private pMsg As atcUCI.HspfMsg

    ''' <summary>
    ''' Suffix ending in .uci for a derived UCI name, in the same style as the .SEBT.wdm name that
    ''' CopyWDMsTo gives the copied target WDM.
    ''' </summary>
    Public Const gNewUCIExtension As String = ".SEBT.uci"

    ''' <summary>
    ''' Returns the cached model and reloads only when none is cached or UCIFilename no longer
    ''' equals its Name. When the path is unset or the file is missing, an open-file dialog repeats
    ''' until an existing file is chosen. Cancel returns Nothing and leaves the cached model as it
    ''' was, so a later call in the same state asks again.
    ''' </summary>
    Public Function UCIFile() As atcUCI.HspfUci
        ' The Name test lets a changed UCIFilename trigger a reload even when a model is already
        ' cached.
        If pUCI Is Nothing OrElse UCIFilename <> pUCI.Name Then
            If UCIFilename Is Nothing OrElse Not File.Exists(UCIFilename) Then
                ' Existence is tested again after each OK, so a file that cannot be found reopens
                ' the dialog instead of being read.
                Do
                    With New OpenFileDialog
                        .Title = "Select UCI file to open"
                        .Filter = "UCI files|*.uci"
                        .FilterIndex = 0
                        .CheckFileExists = True
                        Select Case .ShowDialog
                            Case DialogResult.OK
                                UCIFilename = .FileName
                                Logger.Dbg("User specified file '" & UCIFilename & "'")
                            ' Cancel leaves both UCIFilename and pUCI as they were before the
                            ' call.
                            Case DialogResult.Cancel : Return Nothing
                        End Select
                    End With
                Loop While Not File.Exists(UCIFilename)
            End If
            Logger.Status("Opening " & UCIFilename)
            ' A new HspfUci is built on every reload, so unsaved edits held in the previous object
            ' are dropped, not merged.
            pUCI = New atcUCI.HspfUci()
            ' Reading MsgFile here creates the default message object on the first load when no
            ' caller has set one.
            pUCI.FastReadUciForStarter(MsgFile, UCIFilename)
            Logger.Status("")
        End If
        Return pUCI
    End Function

    ''' <summary>
    ''' Calls pUCI.Save for the active Uci
    ''' </summary>
    ''' <param name="aNewUciFileName">New .uci file name</param>
    ''' <remarks>This should be used only when the uci filename changes after the sustain runs</remarks>
    Public Sub SaveUciFileAs(ByVal aNewUciFileName As String)
        ' There is nothing to save until UCIFile has loaded a model. The call is logged and
        ' skipped; it does not force a load.
        If pUCI Is Nothing Then
            Logger.Dbg("UCI File Not Yet Created, Cannot Save", aNewUciFileName)
            Exit Sub
        End If
        ' Name points at the new path only for the Save call and is then restored to UCIFilename.
        ' Without the restore, the next UCIFile call would see a mismatched Name and reload the
        ' model from the original file.
        pUCI.Name = aNewUciFileName
        pUCI.Save()
        Logger.Dbg("UCI file saved as " & aNewUciFileName)
        pUCI.Name = UCIFilename
    End Sub

    ''' <summary>
    ''' Message object created lazily from the relative name hspfmsg.wdm on the first Get. A Set
    ''' replaces it for all later UCI loads.
    ''' </summary>
    Public Property MsgFile() As atcUCI.HspfMsg
        Get
            If pMsg Is Nothing Then
                pMsg = New atcUCI.HspfMsg("hspfmsg.wdm")
            End If
            Return pMsg
        End Get
        Set(ByVal value As atcUCI.HspfMsg)
            pMsg = value
        End Set
    End Property

    ''' <summary>
    ''' Collects the id of every operation in the RCHRES block and sorts them by value. For example,
    ''' ids read as 12, 3, 7 come back as 3, 7, 12.
    ''' </summary>
    Public Function AllRchresInUCI() As atcUtility.atcCollection
        Dim lAllRchresInUCI As New atcUtility.atcCollection
        For Each lRchresOper As atcUCI.HspfOperation In UCIFile.OpnBlks("RCHRES").Ids
            lAllRchresInUCI.Add(lRchresOper.Id)
        Next
        lAllRchresInUCI.SortByValue()
        Return lAllRchresInUCI
    End Function

    ''' <summary>
    ''' Maps each reach id to the ids of the BMPRAC operations whose downstream RCHRES is that
    ''' reach. Every RCHRES id gets a key, with an empty list when no BMPRAC drains to it; a BMPRAC
    ''' with no downstream reach is left out. Example: BMPRAC 5 and 7 both draining to RCHRES 5,
    ''' plus RCHRES 6 with none, give {5: [5, 7], 6: []}. Keys stay in order because both
    ''' dictionaries are SortedDictionary.
    ''' </summary>
    Public Function AllRchresBmpracsInUCI() As SortedDictionary(Of Integer, List(Of Integer))
        Dim lRCHRESDict As New SortedDictionary(Of Integer, atcUCI.HspfOperation)
        Dim lDownOper As Integer
        Dim lOpnBlk As atcUCI.HspfOpnBlk = UCIFile.OpnBlks("RCHRES")
        Dim lnIndex As Integer
        For lnIndex = 0 To lOpnBlk.Ids.Count - 1
            ' Keyed by id only to get the sorted set of reach ids used in the final pass. Add
            ' throws if two RCHRES operations share an id.
            lRCHRESDict.Add(lOpnBlk.Ids(lnIndex).Id, lOpnBlk.Ids(lnIndex))
        Next
        lOpnBlk = Nothing
        Dim lDownList As New SortedDictionary(Of Integer, List(Of Integer))

        For Each lBMPRACOper As atcUCI.HspfOperation In UCIFile.OpnBlks("BMPRAC").Ids
            ' DownOper returns 0 when this BMPRAC has no RCHRES downstream; the branch below uses
            ' that to skip it.
            lDownOper = lBMPRACOper.DownOper("RCHRES")
            If lDownOper = 0 Then
                'no downstream reach 
            Else
                ' The list for a reach is created by its first BMPRAC, so the ids within a list
                ' keep the order of the BMPRAC block.
                If Not lDownList.ContainsKey(lDownOper) Then lDownList.Add(lDownOper, New List(Of Integer))
                lDownList(lDownOper).Add(lBMPRACOper.Id)
            End If
        Next

        ' This second pass gives reaches without any BMPRAC an empty entry, so callers can index
        ' every reach without a ContainsKey check.
        For Each lKey As Integer In lRCHRESDict.Keys
            If Not lDownList.ContainsKey(lKey) Then lDownList.Add(lKey, New List(Of Integer))
        Next
        Return lDownList
    End Function

    ''' <summary>
    ''' Appends only values that are not Nothing and not already present. The test uses the list's
    ''' case-sensitive string equality, so 'SED' and 'sed' would both be kept.
    ''' </summary>
    Public Sub AddUnique(ByVal aList As List(Of String), ByVal aAddItem As String)
        If Not aAddItem Is Nothing AndAlso Not aList.Contains(aAddItem) Then
            aList.Add(aAddItem)
        End If
    End Sub

    ''' <summary>
    ''' Looks up the BMPRAC operation by id. The parameter is a reach id because AddBmp gives a new
    ''' BMPRAC the same id as its reach.
    ''' </summary>
    Public Function GetBMP(ByVal aReachID As Integer) As atcUCI.HspfOperation
        Return UCIFile.OpnBlks("BMPRAC").OperFromID(aReachID)
    End Function

    ''' <summary>
    ''' Builds the sorted list of constituent names that enter any BMPRAC, read from mass links
    ''' whose target is BMPRAC INFLOW. Fixed members map to fixed names by subscript. ICON, IDQAL
    ''' and ISQAL take the name from the CONID or GQID of the matching CONS-FRAC or GQ-FRAC table on
    ''' the first BMPRAC that has it. Names are kept unique, flow, heat, Temp and dissolved oxygen
    ''' are dropped at the end, and an unlisted member or subscript adds nothing.
    ''' </summary>
    Public Function GetConstituents() As List(Of String)
        Dim lConstituentList As New List(Of String)
        ' Fetched once, because the ICON and qual branches search its operations for every
        ' matching mass link.
        Dim lBmpBlk As atcUCI.HspfOpnBlk = UCIFile.OpnBlks("BMPRAC")

        For Each lMassLink As atcUCI.HspfMassLink In UCIFile.MassLinks
            If lMassLink.Target.VolName = "BMPRAC" Then
                If lMassLink.Target.Group = "INFLOW" Then
                    'Need to create a list of unique constituents 
                    Select Case lMassLink.Target.Member
                        Case "IVOL" : AddUnique(lConstituentList, "flow")
                        Case "ICON"
                            Dim lMemSub1 As Integer = lMassLink.Target.MemSub1
                            Dim lCONS_FRAC_TableName As String = "CONS-FRAC"
                            ' Index 1 uses the bare table name and later indexes use a colon
                            ' suffix; for example, MemSub1 = 3 looks for CONS-FRAC:3. A subscript
                            ' of 0 also falls to the bare name.
                            If lMemSub1 > 1 Then 'need to add a number
                                lCONS_FRAC_TableName &= ":" & lMemSub1.ToString
                            End If

                            ' The name comes from the first BMPRAC that has the table, which
                            ' assumes every BMPRAC holds the same id at a given index. If no
                            ' BMPRAC has the table, nothing is added.
                            For Each lBmpOper As atcUCI.HspfOperation In lBmpBlk.Ids
                                If lBmpOper.TableExists(lCONS_FRAC_TableName) Then
                                    Dim lTable As atcUCI.HspfTable = lBmpOper.Tables(lCONS_FRAC_TableName)
                                    AddUnique(lConstituentList, lTable.Parms("CONID").Value)
                                    Exit For ' only need one to get the constituent names 
                                End If
                            Next

                        Case "IHEAT" : AddUnique(lConstituentList, "Temp")
                        Case "ISED" : AddUnique(lConstituentList, "SED")
                        Case "IDQAL"
                            Dim lMemSub1 As Integer = lMassLink.Target.MemSub1
                            Dim lGQ_FRAC_TableName As String = "GQ-FRAC"
                            If lMemSub1 > 1 Then  'need to add a number
                                lGQ_FRAC_TableName &= ":" & lMemSub1.ToString
                            End If
                            For Each lBmpOper As atcUCI.HspfOperation In lBmpBlk.Ids
                                If lBmpOper.TableExists(lGQ_FRAC_TableName) Then
                                    Dim lTable As atcUCI.HspfTable = lBmpOper.Tables(lGQ_FRAC_TableName)
                                    AddUnique(lConstituentList, lTable.Parms("GQID").Value)
                                    Exit For ' only need one to get the constituent names 
                                End If
                            Next
                        Case "ISQAL"
                            ' For ISQAL the qual index is MemSub2, as in AfterSustainOpt, where
                            ' MemSub1 carries the sand, silt or clay class and MemSub2 the qual
                            ' number.
                            Dim lMemSub2 As Integer = lMassLink.Target.MemSub2
                            Dim lGQ_FRAC_TableName As String = "GQ-FRAC"
                            If lMemSub2 > 1 Then  'need to add a number
                                lGQ_FRAC_TableName &= ":" & lMemSub2.ToString
                            End If
                            For Each lBmpOper As atcUCI.HspfOperation In lBmpBlk.Ids
                                If lBmpOper.TableExists(lGQ_FRAC_TableName) Then
                                    Dim lTable As atcUCI.HspfTable = lBmpOper.Tables(lGQ_FRAC_TableName)
                                    AddUnique(lConstituentList, lTable.Parms("GQID").Value)
                                    Exit For ' only need one to get the constituent names 
                                End If
                            Next
                        ' Subscript 1 is named dissolved oxygen and any other subscript CBOD. The
                        ' dissolved oxygen entry is removed from the returned list at the end.
                        Case "IOX"
                            If lMassLink.Target.MemSub1 = 1 Then
                                AddUnique(lConstituentList, "dissolved oxygen")
                            Else
                                AddUnique(lConstituentList, "CBOD")
                            End If
                        ' Subscripts 1 to 4 each map to one name; any other IDNUT subscript is
                        ' ignored.
                        Case "IDNUT"
                            If lMassLink.Target.MemSub1 = 1 Then
                                AddUnique(lConstituentList, "NO3N")
                            ElseIf lMassLink.Target.MemSub1 = 2 Then
                                AddUnique(lConstituentList, "NH3N")
                            ElseIf lMassLink.Target.MemSub1 = 3 Then
                                AddUnique(lConstituentList, "dissolved nitrite")
                            ElseIf lMassLink.Target.MemSub1 = 4 Then
                                AddUnique(lConstituentList, "ORTHOP")
                            End If
                        ' Only subscripts 1 and 4 produce names; every other ISNUT subscript adds
                        ' nothing.
                        Case "ISNUT"
                            If lMassLink.Target.MemSub1 = 1 Then
                                AddUnique(lConstituentList, "ammonia adsorbed to sediment")
                            ElseIf lMassLink.Target.MemSub1 = 4 Then
                                AddUnique(lConstituentList, "phosphate adsorbed to sediment")
                            End If
                        ' Subscripts 1 to 5 map to plankton and refractory organic names. ORGN and
                        ' ORGP are the same short names that GetBmpRemoval and
                        ' FindLoadingConstituentName accept.
                        Case "IPLK"
                            If lMassLink.Target.MemSub1 = 1 Then
                                AddUnique(lConstituentList, "phytoplankton")
                            ElseIf lMassLink.Target.MemSub1 = 2 Then
                                AddUnique(lConstituentList, "zooplankton")
                            ElseIf lMassLink.Target.MemSub1 = 3 Then
                                AddUnique(lConstituentList, "ORGN")
                            ElseIf lMassLink.Target.MemSub1 = 4 Then
                                AddUnique(lConstituentList, "ORGP")
                            ElseIf lMassLink.Target.MemSub1 = 5 Then
                                AddUnique(lConstituentList, "dead refractory organic carbon")
                            End If
                        ' Only subscripts 1 and 4 map to names here.
                        Case "IPH"
                            If lMassLink.Target.MemSub1 = 1 Then
                                AddUnique(lConstituentList, "total inorganic carbon")
                            ElseIf lMassLink.Target.MemSub1 = 4 Then
                                AddUnique(lConstituentList, "dissolved CO2")
                            End If
                    End Select
                End If
            End If
        Next

        ' These names can be collected during the scan but are not returned to callers. Each one
        ' is removed only if present.
        If lConstituentList.Contains("flow") Then lConstituentList.Remove("flow")
        If lConstituentList.Contains("heat") Then lConstituentList.Remove("heat")
        If lConstituentList.Contains("Temp") Then lConstituentList.Remove("Temp")
        If lConstituentList.Contains("dissolved oxygen") Then lConstituentList.Remove("dissolved oxygen")
        ' Sorted with the default string comparer, so the order follows culture-aware comparison,
        ' not the order of discovery.
        lConstituentList.Sort()
        Return lConstituentList
    End Function

    ''' <summary>
    ''' The return value is the IMPLND or PERLND area coming in to a given RCHRES excluding any BMPs and 
    ''' includes in the return value ONLY areas that come to the given RCHRES WITHOUT PASSING THROUGH ANY BMPRAC.
    ''' This is the "Original Area" oftentimes referred to in the Land Use project and is consistent with the 
    ''' areas that are shown in the GIS display when the mouse is hovered over a given reach.
    ''' </summary>
    ''' <param name="aRchId">Integer ID of the RCHRES (If the desired associated BMP ID is stored in the same variable,
    ''' Should use GetTotalBmpArea to get the other value)</param>
    ''' <returns>Area from all directly contributing PERLND and IMPLND (without passing through any
    ''' other operation including BMPRAC</returns>
    ''' <remarks>Used in the LandUse project to add the "Original" unprotected area</remarks>
    Public Function GetTotalArea(ByVal aRchId As Integer) As Double
        ' Starts at 0 and stays 0 when no RCHRES has aRchId.
        Dim lTotalArea As Double = 0
        ' Records each PERLND:id or IMPLND:id source already counted. A land segment linked by
        ' several records therefore adds its area once, using the factor of the first record seen.
        Dim lImplndPerlndIdList As New atcUtility.atcCollection
        Dim lRchresBlk As atcUCI.HspfOpnBlk = UCIFile.OpnBlks("RCHRES")
        Dim lReachOper As atcUCI.HspfOperation = lRchresBlk.OperFromID(aRchId)
        If lReachOper IsNot Nothing Then
            For Each lConnection As atcUCI.HspfConnection In UCIFile.Connections
                ' Only type 3 connections are examined, the same filter the other area methods
                ' here use.
                If lConnection.Typ = 3 Then
                    If lConnection.Target.Opn IsNot Nothing Then
                        ' Both Id and Name are compared because a BMPRAC can share the reach's id,
                        ' and its connections must not be counted as reach area.
                        If lConnection.Target.Opn.Id = lReachOper.Id And lConnection.Target.Opn.Name = lReachOper.Name Then
                            If lConnection.Source.VolName = "PERLND" OrElse lConnection.Source.VolName = "IMPLND" Then
                                ' Example: PERLND 4 to reach 9 with factor 12.5, IMPLND 2 to reach
                                ' 9 with factor 3, and a second PERLND 4 record with factor 1 give
                                ' keys PERLND:4 and IMPLND:2 and a total of 15.5.
                                Dim lsImplndPerlnd As String = lConnection.Source.VolName & ":" & lConnection.Source.VolId
                                If Not lImplndPerlndIdList.Keys.Contains(lsImplndPerlnd) Then
                                    lImplndPerlndIdList.Add(lsImplndPerlnd, lConnection.MFact)
                                    lTotalArea += lConnection.MFact
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If
        Return lTotalArea
    End Function

    ''' <summary>
    ''' Total BMP area coming into a given BMP
    ''' </summary>
    ''' <param name="aBmpId">Integer id of the BMP for which the user wants the total area coming in.  
    ''' It is the same as the associated RCHRES id </param>
    ''' <returns>Total area draining into the associated BMP (can be less than the total area for the associated Rchres id if 0 flow between the Reach and the BMPRAC)</returns>
    ''' <remarks>Used in the LandUse project to add the total BMP area</remarks>
    Public Function GetTotalBmpArea(ByVal aBmpId As Integer) As Double
        ' Same walk as GetTotalArea, but aimed at the BMPRAC and without the land-type filter. Any
        ' source volume, including an upstream reach, adds its first record's factor once per
        ' name:id key.
        Dim lTotalArea As Double = 0
        Dim lImplndPerlndIdList As New atcUtility.atcCollection
        Dim lBmpOprBlk As atcUCI.HspfOpnBlk = UCIFile.OpnBlks("BMPRAC")
        Dim lBmpOpr As atcUCI.HspfOperation = lBmpOprBlk.OperFromID(aBmpId)

        If lBmpOpr IsNot Nothing Then
            For Each lConnection As atcUCI.HspfConnection In UCIFile.Connections
                If lConnection.Typ = 3 Then
                    If lConnection.Target.Opn IsNot Nothing Then
                        ' Name is compared too, so a RCHRES with the same id as the BMPRAC is not
                        ' counted.
                        If lConnection.Target.Opn.Id = lBmpOpr.Id And lConnection.Target.Opn.Name = lBmpOpr.Name Then
                            Dim lSourceKey As String = lConnection.Source.VolName & ":" & lConnection.Source.VolId
                            If Not lImplndPerlndIdList.Keys.Contains(lSourceKey) Then
                                lImplndPerlndIdList.Add(lSourceKey, lConnection.MFact)
                                lTotalArea += lConnection.MFact
                            End If
                        End If
                    End If
                End If
            Next
        End If
        Return lTotalArea
    End Function
    ''' <summary>
    ''' Finds all PERLNDs and IMPLNDs draining into aBmpId
    ''' </summary>
    ''' <param name="aBmpId"></param>
    ''' <returns>atcCollection: Keys string that begin with I or P to indicate IMPLND or PERLND:ID, Values - Double Area draining into aBmpId</returns>
    ''' <remarks></remarks>
    Public Function GetBmpAreas(ByVal aBmpId As Integer) As atcUtility.atcCollection
        ' Returns each source of the BMPRAC with the factor of its first record. The key is the
        ' first letter of the source volume, an underscore, the volume id, a colon and the source
        ' operation's Description.
        Dim lImplndPerlndIdList As New atcUtility.atcCollection
        Dim lBmpOprBlk As atcUCI.HspfOpnBlk = UCIFile.OpnBlks("BMPRAC")
        Dim lBmpOpr As atcUCI.HspfOperation = lBmpOprBlk.OperFromID(aBmpId)

        If lBmpOpr IsNot Nothing Then
            For Each lConnection As atcUCI.HspfConnection In UCIFile.Connections
                If lConnection.Typ = 3 Then
                    If lConnection.Target.Opn IsNot Nothing Then
                        ' Sources without an operation object are skipped, because the key needs
                        ' Source.Opn.Description.
                        If lConnection.Target.Opn.Id = lBmpOpr.Id AndAlso _
                           lConnection.Target.Opn.Name = lBmpOpr.Name AndAlso _
                           lConnection.Source.Opn IsNot Nothing Then
                            ' Example: PERLND 12 whose Description is Forest gives the key
                            ' P_12:Forest. AfterSustainOpt turns a timeseries location P:12 into
                            ' the prefix P_12: to find this entry, so this format must stay in
                            ' step with that code.
                            Dim lSourceKey As String = lConnection.Source.VolName.Substring(0, 1) & "_" & lConnection.Source.VolId & ":" & lConnection.Source.Opn.Description
                            If Not lImplndPerlndIdList.Keys.Contains(lSourceKey) Then
                                lImplndPerlndIdList.Add(lSourceKey, lConnection.MFact)
                            End If
                        End If
                    End If
                End If
            Next
        End If
        Return lImplndPerlndIdList
    End Function

    ''' <summary>
    ''' Used in Sensitivity project to load timeseries for just a given constituent
    ''' </summary>
    ''' <param name="aBMPId">Id of BMP to load loading timeseries</param>
    ''' <param name="aConstituentName">Name of constituent to load</param>
    ''' <param name="aLandUse">Land use to include</param>
    ''' <returns></returns>
    ''' <remarks>Opens then closes the hbn data sources each time it is called for each constituent.
    ''' Same is true for GetAllTimeseriesFromHBN which is used by the Land Use project.
    ''' </remarks>
    Public Function GetLoadingTimeseries(ByVal aBMPId As Integer, ByVal aConstituentName As String, ByVal aLandUse As String) As atcData.atcTimeseriesGroup
        ' Breadcrumb text that is extended before each step and carried into the
        ' ApplicationException below, so a failure report shows the last step reached.
        Dim lMsg As String = "start"
        Dim lRetTimeseriesGroup As New atcData.atcTimeseriesGroup
        Try
            ' HBN names from the FILES block are combined with the folder of UCIFilename, so
            ' relative names resolve against the UCI's folder.
            Dim lUCIFolder As String = IO.Path.GetDirectoryName(UCIFilename)

            ' The BMPRAC with aBMPId is the starting point. FindUpstreamOpns with recursion
            ' supplies its upstream list, so land segments and reaches several steps up are
            ' included and each is searched in every HBN file.
            Dim lBMPOper As atcUCI.HspfOperation = UCIFile.OpnBlks("BMPRAC").OperFromID(aBMPId)
            Dim lContributingOpersList As atcUtility.atcCollection = FindUpstreamOpns(lBMPOper, True)

            lMsg &= vbCrLf & "Find all HBN file names"
            Dim lHBNFileNames As New atcUtility.atcCollection
            Dim lFBlock As atcUCI.HspfFilesBlk = UCIFile.FilesBlock
            For lFileIndex As Integer = 1 To lFBlock.Count
                ' Only files typed BINO are treated as binary output, and their names are trimmed
                ' before use.
                If lFBlock.Value(lFileIndex).Typ = "BINO" Then
                    lHBNFileNames.Add(lFBlock.Value(lFileIndex).Name.Trim)
                End If
            Next

            Dim lLocName As String = ""

            lMsg &= vbCrLf & "For Each lContributingOper"
            For Each lContributingOper As atcUCI.HspfOperation In lContributingOpersList
                ' The location text is the first letter of the operation name, a colon and its id;
                ' for example, PERLND 12 becomes P:12. This is the Location attribute searched in
                ' each HBN file and the form aLandUse must take.
                lLocName = lContributingOper.Name.Substring(0, 1) & ":" & lContributingOper.Id.ToString
                lMsg &= vbCrLf & "lLocName = " & lLocName

                ' A Nothing aLandUse keeps every contributing operation. Otherwise only the
                ' operation whose location text equals it, such as I:3, is processed.
                If aLandUse Is Nothing OrElse lLocName = aLandUse Then
                    'Open all HBN files
                    For Each lHBNName As String In lHBNFileNames
                        lMsg &= vbCrLf & "lHBNName = " & lHBNName
                        Dim lHBNFullName As String = IO.Path.Combine(lUCIFolder, lHBNName)
                        Dim lOpenHBN As atcHspfBinOut.atcTimeseriesFileHspfBinOut

                        ' Retry (the Else case) tests the path again, Ignore leaves the file
                        ' missing so it is skipped, and Abort ends the whole call through the
                        ' exception.
                        Do While Not File.Exists(lHBNFullName)
                            Select Case Logger.Msg("Could not find '" & lHBNFullName & "'", MsgBoxStyle.AbortRetryIgnore, "Data file not found")
                                Case MsgBoxResult.Ignore
                                    Exit Do 'skip this hbn file
                                Case MsgBoxResult.Abort
                                    ' The breadcrumb is replaced, so the wrapped exception from
                                    ' the catch carries only this marker plus the inner message.
                                    lMsg = "OpenHBN"
                                    Throw New ApplicationException("Could not find '" & lHBNFullName)
                                Case Else
                                    'let the loop try again
                            End Select
                        Loop

                        If File.Exists(lHBNFullName) Then
                            lMsg &= vbCrLf & "OpenHBN: " & lHBNFullName
                            ' OpenHBN reuses a source the data manager already holds for this
                            ' path. Because the source is removed below, each visit opens the file
                            ' afresh.
                            lOpenHBN = OpenHBN(lHBNFullName)
                        End If

                        ' A file skipped with Ignore, or one that fails to open, is logged and the
                        ' loop moves to the next file.
                        If lOpenHBN Is Nothing Then
                            Logger.Dbg("Could not open '" & lHBNFullName & "' so skipping it")
                        Else
                            lMsg &= vbCrLf & "lAtLocation = FindData " & lLocName
                            ' Narrows the file's datasets to those of the current operation before
                            ' constituent names are matched.
                            Dim lAtLocation As atcData.atcTimeseriesGroup = lOpenHBN.DataSets.FindData("Location", lLocName)
                            Dim lConsName As String = ""

                            Dim lNoLoadingTimeseriesFound As Boolean = True

                            lMsg &= vbCrLf & "For Each lLoadingConsName"

                            ' FindLoadingConstituentName can return several names joined by tabs
                            ' (dissolved and adsorbed qual members), so the result is split and
                            ' empty pieces are skipped. When no mass link matches, it returns
                            ' aConstituentName itself.
                            For Each lConsName In FindLoadingConstituentName(aConstituentName, lContributingOper, aBMPId, vbTab).Split(vbTab)
                                If Not String.IsNullOrEmpty(lConsName) Then
                                    lMsg &= vbCrLf & "For Each lTimeseries in FindData(" & lConsName
                                    ' Each loading name is matched against the CONS attribute of
                                    ' this operation's datasets.
                                    Dim lFoundLoading As atcData.atcTimeseriesGroup = lAtLocation.FindData("CONS", lConsName)
                                    If Not lFoundLoading Is Nothing AndAlso lFoundLoading.Count > 0 Then
                                        ' Copies are stored rather than the found datasets,
                                        ' because the source datasets are cleared once this file
                                        ' is done.
                                        lRetTimeseriesGroup.AddRange(ConstructTargetDatasets(lFoundLoading))
                                        lNoLoadingTimeseriesFound = False
                                        lFoundLoading.Clear()
                                        lFoundLoading = Nothing
                                    End If
                                End If
                            Next

                            'DONE WITH THIS RCH
                            lAtLocation.Clear()
                            lAtLocation = Nothing
                            ' Removing the source from the data manager and clearing each dataset
                            ' releases this file before the next one. The copies already returned
                            ' are unaffected.
                            atcData.atcDataManager.RemoveDataSource(lOpenHBN)
                            For Each lTmpTs As atcData.atcTimeseries In lOpenHBN.DataSets
                                lTmpTs.Clear()
                                lTmpTs.Attributes.Clear()
                                lTmpTs = Nothing
                            Next
                            lOpenHBN.Clear()
                            lOpenHBN = Nothing
                        End If
                    Next
                End If
            Next
        Catch e As Exception
            ' The failure is logged with the breadcrumb and rethrown wrapped, with the breadcrumb
            ' as the message and the original exception as the inner one.
            Logger.Dbg("Exception '" & e.Message & "' after: " & vbCrLf & lMsg)
            Throw New ApplicationException(lMsg, e)
        End Try
        Return lRetTimeseriesGroup
    End Function

    ''' <summary>
    ''' Loads all HBN timeseries for the given location but only if they contain CONS named aConstituentName.  
    ''' This is used in the LandUse project which loops through the basins and constituent combinations
    ''' </summary>
    ''' <param name="aReachId">ID of RCHRES or BMPRAC reach as string</param>
    ''' <param name="aConstituentName">Name of constituent for which results are requested</param>
    ''' <returns>Collection of all datasets for aConstituentName in each Hbn file.</returns>
    ''' <remarks>This sub removes and clears each HBN datasource it opens.</remarks>
    Public Function GetAllTimeseriesFromHBN(ByVal aReachId As String, ByVal aConstituentName As String) As atcData.atcTimeseriesGroup
        ' A numeric aReachId is used only as a RCHRES id, and lBmpracId stays -1. Any other text is
        ' split by GetBmpracRchIds into a BMPRAC id and a RCHRES id.
        Dim lBmpracId As Integer = -1
        Dim lRchresId As Integer = -1
        ' Integer.TryParse writes 0 into lRchresId when parsing fails, so for text ids the reach
        ' id comes only from GetBmpracRchIds.
        If Not Integer.TryParse(aReachId, lRchresId) Then
            'Typecast failed and could not set the value above
            clsSpecificationFile.GetBmpracRchIds(aReachId, " ", lBmpracId, lRchresId)
        End If

        Dim lMsg As String = "start"
        Dim lRetTimeseriesGroup As New atcData.atcTimeseriesGroup
        Try
            ' File discovery is the same as in GetLoadingTimeseries, but here each HBN is opened
            ' once and searched for all contributing operations before it is released.
            Dim lUCIFolder As String = IO.Path.GetDirectoryName(UCIFilename)
            lMsg &= vbCrLf & "Find all HBN file names"
            Dim lHBNFileNames As New atcUtility.atcCollection
            Dim lFBlock As atcUCI.HspfFilesBlk = UCIFile.FilesBlock
            For lFileIndex As Integer = 1 To lFBlock.Count
                If lFBlock.Value(lFileIndex).Typ = "BINO" Then
                    lHBNFileNames.Add(lFBlock.Value(lFileIndex).Name.Trim)
                End If
            Next

            'Open, get data from all HBN files, then close them
            For Each lHBNName As String In lHBNFileNames
                lMsg &= vbCrLf & "lHBNName = " & lHBNName
                Dim lHBNFullName As String = IO.Path.Combine(lUCIFolder, lHBNName)

                Dim lOpenHBN As atcHspfBinOut.atcTimeseriesFileHspfBinOut

                ' Same Abort, Retry and Ignore handling as in GetLoadingTimeseries: Abort throws,
                ' Ignore skips the file, and anything else tests again.
                Do While Not File.Exists(lHBNFullName)
                    Select Case Logger.Msg("Could not find '" & lHBNFullName & "'", MsgBoxStyle.AbortRetryIgnore, "Data file not found")
                        Case MsgBoxResult.Ignore
                            Exit Do 'to ignore and skip this hbn file
                        Case MsgBoxResult.Abort
                            lMsg = "OpenHBN"
                            Throw New ApplicationException("Could not find '" & lHBNFullName)
                        Case Else
                            'let the loop try again
                    End Select
                Loop

                If File.Exists(lHBNFullName) Then
                    lMsg &= vbCrLf & "OpenHBN: " & lHBNFullName
                    lOpenHBN = OpenHBN(lHBNFullName)
                End If

                If lOpenHBN Is Nothing Then
                    Logger.Dbg("Could not open '" & lHBNFullName & "' so skipping it")
                Else
                    Dim lLoadingDataFound As Boolean = False
                    ' The reach lookup runs first, and the BMPRAC id is tried only when no RCHRES
                    ' has lRchresId. A numeric aReachId therefore resolves to a reach whenever one
                    ' exists.
                    Dim lReachOper As atcUCI.HspfOperation = UCIFile.OpnBlks("RCHRES").OperFromID(lRchresId)
                    If lReachOper Is Nothing Then
                        'Check to see if is bmp operation
                        lReachOper = UCIFile.OpnBlks("BMPRAC").OperFromID(lBmpracId)
                    End If
                    ' With recursion the list holds the direct land sources plus every reach or
                    ' BMPRAC upstream, followed by their own sources.
                    Dim lContributingOpersList As atcUtility.atcCollection = FindUpstreamOpns(lReachOper, True)
                    For Each lContributingOper As atcUCI.HspfOperation In lContributingOpersList
                        ' Entries can be Nothing because FindUpstreamOpns adds the Opn of
                        ' non-reach sources without checking it.
                        If lContributingOper IsNot Nothing Then
                            Dim lLocName As String = lContributingOper.Name.Substring(0, 1) & ":" & lContributingOper.Id.ToString

                            Dim lAtLocation As atcData.atcTimeseriesGroup = lOpenHBN.DataSets.FindData("Location", lLocName)

                            ' Unlike GetLoadingTimeseries, this requires the CONS attribute to
                            ' equal aConstituentName exactly; no mass-link name mapping is done.
                            Dim lFoundData As atcData.atcTimeseriesGroup = lAtLocation.FindData("CONS", aConstituentName)
                            If lFoundData.Count > 0 Then
                                lLoadingDataFound = True
                                ' Copies are kept for the same reason as in GetLoadingTimeseries:
                                ' the file's datasets are cleared once the file is done.
                                lRetTimeseriesGroup.AddRange(ConstructTargetDatasets(lFoundData))
                            End If

                            'DONE WITH THIS RCH
                            lAtLocation.Clear()
                            lFoundData.Clear()
                            lAtLocation = Nothing
                            lFoundData = Nothing
                        End If
                    Next

                    'DONE WITH THIS lHBNFullName by uncertain of these calls
                    atcData.atcDataManager.RemoveDataSource(lOpenHBN)

                    'This next loop does not seem to be how to get rid of it from the datamanager
                    For Each lTmpTs As atcData.atcTimeseries In lOpenHBN.DataSets
                        lTmpTs.Clear()
                        lTmpTs.Attributes.Clear()
                        lTmpTs = Nothing
                    Next
                    lOpenHBN.Clear()
                    lOpenHBN = Nothing
                End If
            Next
        Catch e As Exception
            Logger.Dbg("Exception '" & e.Message & "' after: " & vbCrLf & lMsg)
            Throw New ApplicationException(lMsg, e)
        End Try
        Return lRetTimeseriesGroup
    End Function

    ''' <summary>
    ''' Builds standalone copies of each timeseries so that results survive the clearing of their
    ''' source files. An attribute is copied only when its type string is String, Integer, Boolean,
    ''' Decimal, Double or Float, or starts with atc; all others are dropped. Values and
    ''' Dates.Values are copied from position 0, so each date stays paired with its value.
    ''' </summary>
    Private Function ConstructTargetDatasets(ByVal aAtLocationCons As atcData.atcTimeseriesGroup) As atcData.atcTimeseriesGroup
        Dim lRetGroup As New atcData.atcTimeseriesGroup
        For Each lSourceTs As atcData.atcTimeseries In aAtLocationCons
            Dim lTargetTs As atcData.atcTimeseries = New atcData.atcTimeseries(Nothing)
            With lTargetTs
                For Each lDV As atcData.atcDefinedValue In lSourceTs.Attributes
                    If lDV.Definition.TypeString = "String" _
                       OrElse lDV.Definition.TypeString = "Integer" _
                       OrElse lDV.Definition.TypeString = "Boolean" _
                       OrElse lDV.Definition.TypeString = "Decimal" _
                       OrElse lDV.Definition.TypeString = "Double" _
                       OrElse lDV.Definition.TypeString.StartsWith("atc") _
                       OrElse lDV.Definition.TypeString = "Float" Then

                        .Attributes.SetValue(lDV.Definition, lDV.Value, lDV.Arguments)
                    End If
                Next
                ' The copy gets its own Dates timeseries instead of referring to the source's, and
                ' numValues is set before the arrays are filled.
                .Dates = New atcData.atcTimeseries(Nothing)
                .numValues = lSourceTs.numValues
                lSourceTs.Dates.Values.CopyTo(.Dates.Values, 0)
                lSourceTs.Values.CopyTo(.Values, 0)
            End With
            lRetGroup.Add(lTargetTs)
        Next
        Return lRetGroup
    End Function

    ''' <summary>
    ''' Returns the flow-weighted mean of a concentration series: the sum of c times q over the sum
    ''' of q. With aLogTransform it returns the exponential of the flow-weighted mean of ln c.
    ''' Example with c = 2, 4 and q = 1, 3: plain gives (2 + 12) / 4 = 3.5, and log gives exp((0.693
    ''' + 3 x 1.386) / 4) = exp(1.213) = 3.36. A total flow that is zero or negative returns 0. Both
    ''' series are read from index 1 to aWQts.numValues.
    ''' </summary>
    Private Function FlowWeightedConc(ByRef aWQts As atcData.atcTimeseries, ByVal aFlowts As atcData.atcTimeseries, ByVal aLogTransform As Boolean) As Double
        Dim lConc As Double = 0.0#
        Dim lLoadNum As Double = 0.0#
        Dim lLoadDen As Double = 0.0#
        Dim i As Integer
        If Not aLogTransform Then
            For i = 1 To aWQts.numValues
                lLoadNum += aWQts.Values(i) * aFlowts.Values(i)
                lLoadDen += aFlowts.Values(i)
            Next
            If lLoadDen > 0.0# Then
                lConc = lLoadNum / lLoadDen
            End If
        Else
            For i = 1 To aWQts.numValues
                lLoadNum += Math.Log(aWQts.Values(i)) * aFlowts.Values(i)
                lLoadDen += aFlowts.Values(i)
            Next
            If lLoadDen > 0.0# Then
                lConc = Math.Exp(lLoadNum / lLoadDen)
            End If
        End If
        Return lConc
    End Function

    ''' <summary>Recursive search for all upstream reaches, returns if those reaches are BMPs</summary>
    ''' <param name="aOperation">Operation for which to search for upstream reaches</param>
    ''' <param name="aAllByRecursion">If aAllByRecursion = false (the default), the passed 
    ''' RchresOper and the first upstream reach, and any upstream BMPs and any reaches upstream of them are returned.
    ''' If aAllByRecursion = true, all upstream reaches are returned if only the Reachoper is sent.</param>
    Private Function FindUpstreamOpns(ByRef aOperation As atcUCI.HspfOperation, Optional ByVal aAllByRecursion As Boolean = False) As atcUtility.atcCollection
        ' Lists the operations feeding aOperation through its Sources connections. Reach and
        ' BMPRAC sources are added when their Opn is set; with aAllByRecursion they are also
        ' followed upstream, and their own sources are added after them. Any other source adds its
        ' Opn as is, without that Nothing check, and is not searched further. There is no visited
        ' set, so an operation reachable by two paths is listed once per path.
        Dim lUpstreamOpers As New atcUtility.atcCollection

        For Each lConnection As atcUCI.HspfConnection In aOperation.Sources
            If lConnection.Source.VolName = "RCHRES" OrElse lConnection.Source.VolName = "BMPRAC" Then
                If lConnection.Source.Opn IsNot Nothing Then
                    lUpstreamOpers.Add(lConnection.Source.Opn)
                    If aAllByRecursion Then
                        ' The recursive call always passes True, so once recursion starts it
                        ' continues to the top of the network.
                        For Each lOperation As atcUCI.HspfOperation In FindUpstreamOpns(lConnection.Source.Opn, True)
                            lUpstreamOpers.Add(lOperation)
                        Next
                    End If
                End If
            Else
                'Found a PERLND or IMPLND 
                lUpstreamOpers.Add(lConnection.Source.Opn)
            End If
        Next

        Return lUpstreamOpers
    End Function

    ''' <summary>Add BMP operator aBMPID, and BMPRAC table, and initialize BMP tables. 
    ''' PutSchematicRecord with BMPRAC to RCHRES</summary>
    Public Sub AddBmp(ByVal aUCI As atcUCI.HspfUci, ByVal aBMPID As Integer)
        ' When no BMPRAC with aBMPID exists, creates one with the reach's id and places it before
        ' that reach in the operation sequence. Its tables are sized from the reach's ACTIVITY
        ' flags and constituent definitions, and it is then linked to the reach. For an existing
        ' BMPRAC only the link is refreshed, toward the reach its first target connection names.
        ' PutSchematicRecord edits UCIFile, not aUCI, so aUCI is expected to be the cached model.
        Dim lBmpBlk As atcUCI.HspfOpnBlk = aUCI.OpnBlks("BMPRAC")
        Dim lUseRchId As Boolean = True
        Dim lRchresId As Integer = aBMPID
        If lBmpBlk.Count() > 0 Then
            Dim lOper As atcUCI.HspfOperation = lBmpBlk.OperFromID(aBMPID)
            If lOper IsNot Nothing Then
                lUseRchId = False
                ' The reach id is taken from the first target connection, so an existing BMPRAC
                ' keeps the reach it already drains to, even when that id differs from aBMPID.
                lRchresId = lOper.Targets(0).Target.VolId
            End If
        End If

        If lUseRchId Then
            aUCI.AddOperation("BMPRAC", aBMPID)
            'search for the RCHRES with the same id
            Dim lRchresSeqIndex As Integer = aUCI.OpnSeqBlock.Opns.Count
            For lnIndex As Integer = 0 To aUCI.OpnSeqBlock.Opns.Count - 1
                If (aUCI.OpnSeqBlock.Opn(lnIndex).Name = "RCHRES") And (aUCI.OpnSeqBlock.Opn(lnIndex).Id = aBMPID) Then
                    lRchresSeqIndex = lnIndex
                End If
            Next
            Dim lOperBmpHspfOper As atcUCI.HspfOperation = lBmpBlk.OperFromID(aBMPID)
            ' This description is later written into the BMPID parameter of GEN-INFO; for example,
            ' id 7 gives 'BMP for RCH7'.
            lOperBmpHspfOper.Description = "BMP for RCH" & aBMPID.ToString
            ' Back references to the model and the block are set by hand on the operation fetched
            ' after AddOperation.
            lOperBmpHspfOper.Uci = aUCI
            lOperBmpHspfOper.OpnBlk = lBmpBlk
            aUCI.OpnSeqBlock.AddBefore(lOperBmpHspfOper, lRchresSeqIndex)

            Dim lReachOper As atcUCI.HspfOperation = aUCI.OpnBlks("RCHRES").OperFromID(aBMPID)

            'initialize loop variable and values
            Dim lNConstituents As Integer = 0
            Dim lNSed As Integer = 0
            Dim lNGQuals As Integer = 0
            Dim lNOxygen As Integer = 0
            Dim lNNutrients As Integer = 0
            Dim lNPlankton As Integer = 0
            Dim lNPH As Integer = 0
            Dim lTable As atcUCI.HspfTable = Nothing

            Dim lGQualIds As atcUtility.atcCollection = New atcUtility.atcCollection
            Dim lGQualQuan As atcUtility.atcCollection = New atcUtility.atcCollection
            Dim lConstituentIds As atcUtility.atcCollection = New atcUtility.atcCollection
            Dim lConstituentQuan As atcUtility.atcCollection = New atcUtility.atcCollection

            If lReachOper IsNot Nothing Then ' found reach so get values 
                lTable = lReachOper.Tables("ACTIVITY")
                ' These flag values seed the counts. CONSFG and GQALFG are replaced by the NCONS
                ' and NGQUAL counts when those tables exist; the other flags only switch tables on
                ' or off.
                lNConstituents = lTable.Parms("CONSFG").Value
                lNSed = lTable.Parms("SEDFG").Value
                lNGQuals = lTable.Parms("GQALFG").Value
                lNOxygen = lTable.Parms("OXFG").Value
                lNNutrients = lTable.Parms("NUTFG").Value
                lNPlankton = lTable.Parms("PLKFG").Value
                lNPH = lTable.Parms("PHFG").Value

                'get all constituent ids for GQ-QALDATA tables, could be more than one
                If lReachOper.TableExists("GQ-GENDATA") Then
                    lTable = lReachOper.Tables("GQ-GENDATA")
                    If lTable IsNot Nothing Then
                        ' Example: NGQUAL = 3 reads GQ-QALDATA, GQ-QALDATA:2 and GQ-QALDATA:3 and
                        ' stores each GQID and QTYID under keys 1 to 3.
                        lNGQuals = lTable.Parms("NGQUAL").Value
                        If lNGQuals > 0 Then
                            lTable = lReachOper.Tables("GQ-QALDATA")
                            If lTable IsNot Nothing Then
                                lGQualIds.Add(1, lTable.Parms("GQID").Value)
                                lGQualQuan.Add(1, lTable.Parms("QTYID").Value)
                            End If
                            For lgqual As Integer = 2 To lNGQuals
                                lTable = lReachOper.Tables("GQ-QALDATA:" & lgqual.ToString)
                                If lTable IsNot Nothing Then
                                    lGQualIds.Add(lgqual, lTable.Parms("GQID").Value)
                                    lGQualQuan.Add(lgqual, lTable.Parms("QTYID").Value)
                                End If
                            Next
                        End If
                    End If
                End If
                If lReachOper.TableExists("NCONS") Then ' get all constituent ids, could be more than one
                    lTable = lReachOper.Tables("NCONS")
                    ' lNConstituents still holds the CONSFG flag at this point, so NCONS is read
                    ' only when constituents are switched on. With the flag at 0, no CONS-FRAC
                    ' tables are made.
                    If lTable IsNot Nothing And lNConstituents > 0 Then
                        lNConstituents = lTable.Parms("NCONS").Value
                        If lNConstituents > 0 Then
                            lTable = lReachOper.Tables("CONS-DATA")
                            If lTable IsNot Nothing Then
                                lConstituentIds.Add(1, lTable.Parms("CONID").Value)
                                lConstituentQuan.Add(1, lTable.Parms("QTYID").Value)
                            End If
                            For lcons As Integer = 2 To lNConstituents
                                lTable = lReachOper.Tables("CONS-DATA:" & lcons.ToString)
                                If lTable IsNot Nothing Then
                                    lConstituentIds.Add(lcons, lTable.Parms("CONID").Value)
                                    lConstituentQuan.Add(lcons, lTable.Parms("QTYID").Value)
                                End If
                            Next
                        End If
                    End If
                End If
            End If
            ' PRINT-INFO and GEN-INFO are added for every new BMPRAC, even when the reach was not
            ' found and all counts stay 0.
            aUCI.AddTable("BMPRAC", aBMPID, "PRINT-INFO")
            aUCI.AddTable("BMPRAC", aBMPID, "GEN-INFO")
            lTable = lOperBmpHspfOper.Tables("GEN-INFO")
            lTable.Parms("BMPID").Value = lOperBmpHspfOper.Description
            ' NGQUAL and NCONS on the BMPRAC equal the reach's counts, so its GQ-FRAC and
            ' CONS-FRAC tables line up index for index with the reach's GQ-QALDATA and CONS-DATA
            ' tables.
            lTable.Parms("NGQUAL").Value = CStr(lNGQuals)
            lTable.Parms("NCONS").Value = CStr(lNConstituents)

            If lNConstituents > 0 Then
                aUCI.AddTable("BMPRAC", aBMPID, "CONS-FRAC")
                lTable = lOperBmpHspfOper.Tables("CONS-FRAC")
                ' Reads use position lcons - 1 while storage used key lcons, so entries are taken
                ' by position in the order they were added.
                lTable.Parms("CONID").Value = CStr(lConstituentIds(0))
                lTable.Parms("CQTYID").Value = CStr(lConstituentQuan(0))
                For lcons As Integer = 2 To lNConstituents
                    aUCI.AddTable("BMPRAC", aBMPID, "CONS-FRAC:" & lcons.ToString)
                    lTable = lOperBmpHspfOper.Tables("CONS-FRAC:" & lcons.ToString)
                    If lTable IsNot Nothing Then
                        lTable.Parms("CONID").Value = CStr(lConstituentIds(lcons - 1))
                        lTable.Parms("CQTYID").Value = CStr(lConstituentQuan(lcons - 1))
                    End If
                Next
            End If

            ' The sediment, oxygen, nutrient, plankton and pH fraction tables are added only when
            ' the reach's flag is positive. Their values are left as AddTable creates them.
            If lNSed > 0 Then
                aUCI.AddTable("BMPRAC", aBMPID, "SED-FRAC")
            End If

            If lNGQuals > 0 Then

                aUCI.AddTable("BMPRAC", aBMPID, "GQ-FRAC")
                lTable = lOperBmpHspfOper.Tables("GQ-FRAC")
                lTable.Parms("GQID").Value = CStr(lGQualIds(0))
                lTable.Parms("GQTYID").Value = CStr(lGQualQuan(0))
                For lgqual As Integer = 2 To lNGQuals
                    aUCI.AddTable("BMPRAC", aBMPID, "GQ-FRAC:" & lgqual.ToString)
                    lTable = lOperBmpHspfOper.Tables("GQ-FRAC:" & lgqual.ToString)
                    If lTable IsNot Nothing Then
                        lTable.Parms("GQID").Value = CStr(lGQualIds(lgqual - 1))
                        lTable.Parms("GQTYID").Value = CStr(lGQualQuan(lgqual - 1))
                    End If
                Next
            End If
            If lNOxygen > 0 Then
                aUCI.AddTable("BMPRAC", aBMPID, "OXY-FRAC")
            End If
            If lNNutrients > 0 Then
                ' A positive NUTFG adds both the dissolved and the adsorbed nutrient fraction
                ' tables.
                aUCI.AddTable("BMPRAC", aBMPID, "DNUT-FRAC")
                aUCI.AddTable("BMPRAC", aBMPID, "ADSNUT-FRAC")
            End If
            If lNPlankton > 0 Then
                aUCI.AddTable("BMPRAC", aBMPID, "PLANK-FRAC")
            End If
            If lNPH > 0 Then
                aUCI.AddTable("BMPRAC", aBMPID, "PH-FRAC")
            End If
        End If
        ' Runs for new and existing BMPRACs alike with factor 1, so a second AddBmp for the same
        ' id resets the factor of that link instead of adding another record.
        PutSchematicRecord("BMPRAC", aBMPID, "RCHRES", lRchresId, 1)
    End Sub

    ''' <summary>Adds PERLND or IMPLND connection to BMPRAC with new or existing masslink with 0 vol id.
    ''' Also adds connection from either of them to RCHRES.</summary>
    Private Sub PutSchematicRecord(ByVal aSName As String, ByVal aSId As Integer, ByVal aTName As String, ByVal aTId As Integer, ByVal aMultFact As Double)
        ' Sets the area factor of the link from aSName aSId to aTName aTId. Every matching type 3
        ' connection gets aMultFact. If no match exists and the factor is not near zero, a new
        ' connection is created with a shared or new mass link; if the factor is near zero and a
        ' match existed, the link is removed. Requests from RCHRES to BMPRAC are ignored. Example:
        ' SetBmpAreaPercent at 100 % passes 0 for the reach link, which removes it.
        Dim lNotFound As Boolean = True
        Dim lFoundZero As Boolean = False
        Dim lZeroIndex As Integer = 0

        If aSName = "RCHRES" And aTName = "BMPRAC" Then
            '' do nothing
        Else
            If aSName = "RCHRES" And aTName = "RCHRES" Then aMultFact = 1    '' force mult fact to 1 for now 
            lNotFound = True
            lFoundZero = False
            lZeroIndex = 0

            For lcon As Integer = 0 To (UCIFile.Connections.Count - 1)
                Dim lCurrentConnection As atcUCI.HspfConnection = UCIFile.Connections(lcon)
                If lCurrentConnection.Typ = 3 AndAlso lCurrentConnection.Source.Opn IsNot Nothing AndAlso lCurrentConnection.Target.Opn IsNot Nothing Then
                    If lCurrentConnection.Target.Opn.Id = aTId And _
                       lCurrentConnection.Target.Opn.Name = aTName And _
                       lCurrentConnection.Source.Opn.Id = aSId And _
                       lCurrentConnection.Source.Opn.Name = aSName Then
                        ' lNotFound stays True only when no record for this source and target pair
                        ' was seen. When a record is seen, its factor is overwritten in place with
                        ' aMultFact.
                        lNotFound = False
                        lCurrentConnection.MFact = aMultFact
                        ' Values within 1e-8 of zero count as zero, and the last such match is
                        ' remembered for removal.
                        If System.Math.Abs(aMultFact) < 1.0E-08 Then
                            lFoundZero = True
                            lZeroIndex = lcon
                        End If
                    End If
                End If
            Next
            ' A near-zero factor with no existing record does nothing, so asking for 0 area never
            ' creates an empty link.
            If lNotFound And System.Math.Abs(aMultFact) > 1.0E-08 Then

                Dim lNewConnection As New atcUCI.HspfConnection
                Dim lHspfOpnBlk As atcUCI.HspfOpnBlk
                Dim lHspfOper As atcUCI.HspfOperation

                lHspfOpnBlk = UCIFile.OpnBlks(aSName)
                lHspfOper = lHspfOpnBlk.OperFromID(aSId)
                lNewConnection.Source.Opn = lHspfOper
                lNewConnection.Source.VolName = lHspfOper.Name
                lNewConnection.Source.VolId = lHspfOper.Id
                lNewConnection.Typ = 3
                lNewConnection.MFact = aMultFact

                'start of modifications to add zero mass link for labelling btw bmp and rchres 
                lHspfOpnBlk = UCIFile.OpnBlks(aTName)
                lHspfOper = lHspfOpnBlk.OperFromID(aTId)
                lNewConnection.Target.Opn = lHspfOper
                lNewConnection.Target.VolName = lHspfOper.Name
                lNewConnection.Target.VolId = lHspfOper.Id
                Dim lMassLinkId As Integer = 0
                ' Reuses the mass link of any existing connection between the same two volume
                ' types. For example, a new PERLND to BMPRAC link shares the number already used
                ' by other PERLND to BMPRAC links.
                GetMassLinkID(UCIFile, aSName, aTName, lMassLinkId) ' calls from perlnd and implnd 
                If lMassLinkId = 0 Then
                    AddMassLink(UCIFile, aSName, aTName, lMassLinkId) ' adds a new massLinkId
                End If
                'summary  : if the masslink does not currently exist, 
                'create a new one. then proceed to add the schematic record with 
                'the appropriate masslink no. for the triplet. 
                lNewConnection.MassLink = lMassLinkId

                lNewConnection.Uci = UCIFile
                'add the source and target to the new connection:
                lHspfOpnBlk = UCIFile.OpnBlks(aSName)

                lHspfOper = lHspfOpnBlk.OperFromID(aSId)
                ' The new connection is registered in three places: the source's Targets, the
                ' target's Sources and the model's Connections. Other methods read each list
                ' (FindLoadingConstituentName reads Targets, FindUpstreamOpns reads Sources, and
                ' the area methods read Connections), so all three must stay in step.
                lHspfOper.Targets.Add(lNewConnection)
                lNewConnection.Source.Opn = lHspfOper
                lHspfOpnBlk = UCIFile.OpnBlks(aTName)
                lHspfOper = lHspfOpnBlk.OperFromID(aTId)
                lHspfOper.Sources.Add(lNewConnection)
                lNewConnection.Target.Opn = lHspfOper
                UCIFile.Connections.Add(lNewConnection)
            Else
                If lFoundZero Then  'remove it
                    ' Only the remembered entry is removed from Connections, while the loops below
                    ' drop every matching entry from the source's Targets and the target's
                    ' Sources.
                    UCIFile.Connections.RemoveAt(lZeroIndex)
                    Dim lHspfOpnBlk As atcUCI.HspfOpnBlk = UCIFile.OpnBlks(aSName)
                    Dim lHspfOper As atcUCI.HspfOperation = lHspfOpnBlk.OperFromID(aSId)
                    ' Matches are gathered first and removed afterwards, because removing from a
                    ' collection inside its own For Each would break the enumeration.
                    Dim lDelConnections As New atcUtility.atcCollection
                    For Each lCon As atcUCI.HspfConnection In lHspfOper.Targets
                        If lCon.Target.VolName = aTName And lCon.Target.VolId = aTId Then
                            lDelConnections.Add(lCon)
                        End If
                    Next

                    For Each lCon As atcUCI.HspfConnection In lDelConnections
                        lHspfOper.Targets.Remove(lCon)
                    Next
                    lHspfOpnBlk = UCIFile.OpnBlks(aTName)
                    lHspfOper = lHspfOpnBlk.OperFromID(aTId)
                    lDelConnections.Clear()
                    For Each lCon As atcUCI.HspfConnection In lHspfOper.Sources
                        If lCon.Source.VolName = aSName And lCon.Source.VolId = aSId Then
                            lDelConnections.Add(lCon)
                        End If
                    Next

                    For Each lCon As atcUCI.HspfConnection In lDelConnections
                        lHspfOper.Sources.Remove(lCon)
                    Next
                End If
            End If
        End If
    End Sub

    'Find the masslinkid from HspfUci Connections given two names
    Private Sub GetMassLinkID(ByVal aUCI As atcUCI.HspfUci, ByVal aSName As String, ByVal aTName As String, ByRef aMLId As Integer)
        ' Returns the mass link number of the last type 3 connection between the two volume names,
        ' or 0 when there is none.
        aMLId = 0
        For Each lConnection As atcUCI.HspfConnection In aUCI.Connections
            If lConnection.Typ = 3 Then
                If lConnection.Source.VolName = aSName And lConnection.Target.VolName = aTName Then
                    aMLId = lConnection.MassLink
                End If
            End If
        Next
    End Sub

    'Add a new masslink ID number to the list of Masslinks 
    Private Sub AddMassLink(ByVal aUCI As atcUCI.HspfUci, ByVal aSName As String, ByVal aTName As String, ByRef aMLId As Integer)
        ' Picks the lowest mass link number not in use, then fills it with copies of the rows of a
        ' template link chosen by the pair. BMPRAC to RCHRES copies the PERLND to RCHRES link;
        ' PERLND or IMPLND to BMPRAC copies the link from the same source to RCHRES. Other pairs,
        ' or a missing template, leave the new number with no rows, but the number is still
        ' returned.
        Dim lIdInUse As Boolean = True
        aMLId = 1
        Dim lMassLinkIndex As Integer

        ' The scan restarts after each increment, so with ids 1, 2 and 4 in use the result is 3,
        ' whatever order the list holds them in.
        Do While lIdInUse
            lIdInUse = False
            For Each lMassLink As atcUCI.HspfMassLink In aUCI.MassLinks
                If lMassLink.MassLinkId = aMLId Then
                    aMLId += 1
                    lIdInUse = True
                    Exit For
                End If
            Next
        Loop
        Dim lMassLinkId As Integer = 0
        If aSName = "BMPRAC" And aTName = "RCHRES" Then
            GetMassLinkID(aUCI, "PERLND", aTName, lMassLinkId)
        ElseIf (aSName = "PERLND" And aTName = "BMPRAC") Then
            GetMassLinkID(aUCI, aSName, "RCHRES", lMassLinkId)
        ElseIf (aSName = "IMPLND" And aTName = "BMPRAC") Then
            GetMassLinkID(aUCI, aSName, "RCHRES", lMassLinkId)
        End If
        'now if the target name is BMPRAC, check the sname to define the masslink to that "input" name:
        If aMLId > 0 And lMassLinkId > 0 Then
            For lMassLinkIndex = 0 To aUCI.MassLinks.Count - 1
                Dim lMassLink As atcUCI.HspfMassLink = aUCI.MassLinks.Item(lMassLinkIndex)
                If lMassLink.MassLinkId = lMassLinkId Then
                    Dim lNewML As New atcUCI.HspfMassLink
                    lNewML.Uci = aUCI
                    lNewML.MassLinkId = aMLId
                    lNewML.Source.VolName = aSName
                    lNewML.Source.VolId = 0
                    lNewML.Source.Group = lMassLink.Source.Group
                    lNewML.Source.Member = lMassLink.Source.Member
                    lNewML.Source.MemSub1 = lMassLink.Source.MemSub1
                    lNewML.Source.MemSub2 = lMassLink.Source.MemSub2
                    lNewML.MFact = lMassLink.MFact
                    lNewML.Tran = lMassLink.Tran
                    lNewML.Target.VolName = aTName
                    lNewML.Target.VolId = 0
                    lNewML.Target.Group = lMassLink.Target.Group
                    lNewML.Target.Member = lMassLink.Target.Member
                    lNewML.Target.MemSub1 = lMassLink.Target.MemSub1
                    lNewML.Target.MemSub2 = lMassLink.Target.MemSub2

                    ' Template rows aimed at reach input members are renamed to BMPRAC input
                    ' members; for example, OXIF becomes IOX and NUIF1 becomes IDNUT. Other
                    ' members, such as IVOL, keep their names.
                    If (aSName = "PERLND" Or aSName = "IMPLND") And aTName = "BMPRAC" Then
                        'reset the name of the target to set suitable INPUT name 
                        If lMassLink.Target.Member = "OXIF" Then
                            lNewML.Target.Member = "IOX"
                        ElseIf lMassLink.Target.Member = "NUIF1" Then
                            lNewML.Target.Member = "IDNUT"
                        ElseIf lMassLink.Target.Member = "NUIF2" Then
                            lNewML.Target.Member = "ISNUT"
                        ElseIf lMassLink.Target.Member = "PKIF" Then
                            lNewML.Target.Member = "IPLK"
                        End If

                    End If

                    ' For BMPRAC to RCHRES, the source side is rebuilt from the template's target:
                    ' group ROFLOW, a member derived from the target member, and subscripts copied
                    ' from the target, with factor 1. Example: a template row into INFLOW ICON 2
                    ' becomes BMPRAC ROFLOW ROCON 2 into RCHRES INFLOW ICON 2. A target member not
                    ' listed keeps the template's source member.
                    If aSName = "BMPRAC" And aTName = "RCHRES" Then
                        'reset the name of the target to set suitable source name
                        lNewML.Source.Group = "ROFLOW"
                        lNewML.MFact = 1
                        If lMassLink.Target.Member = "IVOL" Then
                            lNewML.Source.Member = "ROVOL"
                        ElseIf lMassLink.Target.Member = "CIVOL" Then
                            lNewML.Source.Member = "CROVOL"
                        ElseIf lMassLink.Target.Member = "ICON" Then
                            lNewML.Source.Member = "ROCON"
                        ElseIf lMassLink.Target.Member = "IHEAT" Then
                            lNewML.Source.Member = "ROHEAT"
                        ElseIf lMassLink.Target.Member = "ISED" Then
                            lNewML.Source.Member = "ROSED"
                        ElseIf lMassLink.Target.Member = "IDQAL" Then
                            lNewML.Source.Member = "RODQAL"
                        ElseIf lMassLink.Target.Member = "ISQAL" Then
                            lNewML.Source.Member = "ROSQAL"
                        ElseIf lMassLink.Target.Member = "OXIF" Then
                            lNewML.Source.Member = "ROOX"
                        ElseIf lMassLink.Target.Member = "NUIF1" Then
                            lNewML.Source.Member = "RODNUT"
                        ElseIf lMassLink.Target.Member = "NUIF2" Then
                            lNewML.Source.Member = "ROSNUT"
                        ElseIf lMassLink.Target.Member = "PKIF" Then
                            lNewML.Source.Member = "ROPLK"
                        ElseIf lMassLink.Target.Member = "PHIF" Then
                            lNewML.Source.Member = "ROPH"
                        End If

                        lNewML.Source.MemSub1 = lMassLink.Target.MemSub1
                        lNewML.Source.MemSub2 = lMassLink.Target.MemSub2

                    End If

                    ' Rows are compared on every field except the transform and the volume ids.
                    ' For BMPRAC to RCHRES, template rows that differ only on the source side
                    ' become identical after rebuilding, and only the first one is added.
                    Dim IsAlreadyInList As Boolean = False
                    For Each lMassLink2 As atcUCI.HspfMassLink In aUCI.MassLinks
                        If lMassLink2.MassLinkId = lNewML.MassLinkId _
                        AndAlso lMassLink2.MFact = lNewML.MFact _
                        AndAlso lMassLink2.Source.VolName = lNewML.Source.VolName _
                        AndAlso lMassLink2.Source.Group = lNewML.Source.Group _
                        AndAlso lMassLink2.Source.Member = lNewML.Source.Member _
                        AndAlso lMassLink2.Source.MemSub1 = lNewML.Source.MemSub1 _
                        AndAlso lMassLink2.Source.MemSub2 = lNewML.Source.MemSub2 _
                        AndAlso lMassLink2.Target.VolName = lNewML.Target.VolName _
                        AndAlso lMassLink2.Target.Group = lNewML.Target.Group _
                        AndAlso lMassLink2.Target.Member = lNewML.Target.Member _
                        AndAlso lMassLink2.Target.MemSub1 = lNewML.Target.MemSub1 _
                        AndAlso lMassLink2.Target.MemSub2 = lNewML.Target.MemSub2 _
                            Then
                            IsAlreadyInList = True
                        End If

                    Next

                    If Not IsAlreadyInList Then
                        aUCI.MassLinks.Add(lNewML)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Uses the same matching as GetTotalArea, but returns each PERLND:id or IMPLND:id key with the
    ''' factor of its first record instead of their sum.
    ''' </summary>
    Private Function GetNonBmpAreas(ByVal aRchId As Integer) As atcUtility.atcCollection
        Dim lImplndPerlndIdList As New atcUtility.atcCollection
        Dim lRchresBlk As atcUCI.HspfOpnBlk = UCIFile.OpnBlks("RCHRES")
        Dim lReachOper As atcUCI.HspfOperation = lRchresBlk.OperFromID(aRchId)
        If lReachOper IsNot Nothing Then
            For Each lConnection As atcUCI.HspfConnection In UCIFile.Connections
                If lConnection.Typ = 3 Then
                    If lConnection.Target.Opn IsNot Nothing Then
                        If lConnection.Target.Opn.Id = lReachOper.Id And lConnection.Target.Opn.Name = lReachOper.Name Then
                            If lConnection.Source.VolName = "PERLND" OrElse lConnection.Source.VolName = "IMPLND" Then
                                Dim lsImplndPerlnd As String = lConnection.Source.VolName & ":" & lConnection.Source.VolId
                                If Not lImplndPerlndIdList.Keys.Contains(lsImplndPerlnd) Then
                                    lImplndPerlndIdList.Add(lsImplndPerlnd, lConnection.MFact)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If
        Return lImplndPerlndIdList
    End Function

    ''' <summary>
    ''' Reads a per-reach multiplier from a text file beside the UCI. Its name is the UCI path with
    ''' the extension replaced by .Mult plus Impervious.txt or Pervious.txt; for example, model.uci
    ''' gives model.MultImpervious.txt. Each line holds ids separated by spaces, a colon and a
    ''' number. Returns 1 when the file is missing or no line applies.
    ''' </summary>
    Public Function GetConstituentMultiplierLink(ByVal aRchId As Integer, ByVal aCons As String, ByVal aImpervious As Boolean) As Double
        Dim lRetMult As Double = 1
        Try
            Dim lMulFilename As String = IO.Path.ChangeExtension(UCIFilename, ".Mult")
            If aImpervious Then
                lMulFilename &= "Impervious.txt"
            Else
                lMulFilename &= "Pervious.txt"
            End If
            If MapWinUtility.modFile.FileExists(lMulFilename, False, True) Then
                Dim lStringWithId As String
                For Each lLine As String In atcUtility.modFile.LinesInFile(lMulFilename)
                    ' Lines without exactly one colon are skipped. The text before the colon
                    ' becomes a comma-wrapped id list; for example, '3 5 7' becomes ',3,5,7,', so
                    ' ',5,' matches id 5 but not 15.
                    Dim asSplits() As String = lLine.Split(":")
                    If asSplits.Length = 2 Then
                        lStringWithId = "," & asSplits(0).Replace(" ", ",") & ","
                        Dim lFoundThis As Boolean = lStringWithId.Contains("," & aRchId & ",")
                        ' Any id text containing 'all', in any case, is a wildcard. A parsed
                        ' wildcard value is kept but scanning goes on, while a matching id ends
                        ' the scan, so an id line wins over wildcard lines placed before or after
                        ' it.
                        If lFoundThis OrElse lStringWithId.ToLower.Contains("all") Then 'allow a wildcard in the multiplier file
                            Dim lMult As Double
                            If Double.TryParse(asSplits(1), lMult) Then
                                lRetMult = lMult
                                If lFoundThis Then Exit For 'allow the matching id number to trump the wildcard 
                            Else
                                ' A number that cannot be parsed is reported to the user, and the
                                ' scan continues with the multiplier unchanged.
                                Logger.Msg("Could not parse multiplier '" & asSplits(1) & "'" & vbCrLf & _
                                           "from line '" & lLine & "'" & vbCrLf & _
                                           "in file '" & lMulFilename & "'", MsgBoxStyle.OkOnly, "GetConstituentMultiplierLink")
                            End If
                        End If
                    End If
                Next 'line
            End If 'file exists
        Catch
        End Try
        ' Any exception above is swallowed, so the value returned is whatever was set before it,
        ' or 1 if nothing was.
        Return lRetMult
    End Function

    ''' <summary>
    ''' Divisor that AfterSustainOpt applies to result series: sed or sediment, in any case, give
    ''' 2000, and every other name gives 1 with a debug note.
    ''' </summary>
    Public Function GetConstituentMultiplierToPounds(ByVal aCons As String) As Double
        Dim lConMult As Double = 1.0
        Select Case aCons.ToLowerInvariant
            Case "sed", "sediment" : lConMult = 2000
            Case Else
                Logger.Dbg("Unknown constituent multiplier, assuming already in pounds: " & aCons)
        End Select
        Return lConMult
    End Function

    ''' <summary>
    ''' Returns +
    '''     1 sand,  2 silt, 3 clay - for aPSand, aPSilt aPClay
    ''' and + 
    '''     1 sand,  2 silt, 3 clay - for aISand, aISilt, aIClay
    ''' </summary>
    ''' <param name="aConstituent">String name of constituent for which MUST look up the transformation values</param>
    ''' <param name="aPSand">byref to 1 sand - double frac, no measurement units</param>
    ''' <param name="aPSilt">byref to 2 silt - double frac, no measurement units</param>
    ''' <param name="aPClay">byref to 3 clay - double frac, no measurement units</param>
    ''' <param name="aISand">byref to 1 sand - double frac, no measurement units</param>
    ''' <param name="aISilt">byref to 2 silt - double frac, no measurement units</param>
    ''' <param name="aIClay">byref to 3 clay - double frac, no measurement units</param>
    ''' <remarks></remarks>
    Public Sub GetSandSiltClayPartitions(ByVal aConstituent As String, _
                                         ByRef aPSand As Double, ByRef aPSilt As Double, ByRef aPClay As Double, _
                                         ByRef aISand As Double, ByRef aISilt As Double, ByRef aIClay As Double)
        Dim lTargetMember As String = ""
        Dim lGQualIndex As Integer = 0
        aPSand = 0
        aPSilt = 0
        aPClay = 0
        aISand = 0
        aISilt = 0
        aIClay = 0

        ' Sediment is matched on the ISED member. Any other name is treated as a general qual,
        ' matched on ISQAL with its index resolved below.
        If aConstituent = "SED" OrElse aConstituent.ToUpper = "SEDIMENT" Then
            lTargetMember = "ISED"
        Else 'index aConstituent as a constituent option for GQ constituents
            lTargetMember = "ISQAL"
        End If
        If lTargetMember = "ISQAL" Then
            If UCIFile.OpnBlks("RCHRES").Count > 0 Then
                ' Only the first reach's qual tables are searched, so every reach is expected to
                ' list the same quals in the same order.
                Dim lReachOper As atcUCI.HspfOperation = UCIFile.OpnBlks("RCHRES").Ids(0)
                Dim lTable As atcUCI.HspfTable
                If lReachOper.TableExists("GQ-GENDATA") Then
                    Dim lNGQuals As Integer = 0
                    lTable = lReachOper.Tables("GQ-GENDATA")
                    If lTable IsNot Nothing Then
                        lNGQuals = lTable.Parms("NGQUAL").Value
                        If lNGQuals > 0 Then
                            lTable = lReachOper.Tables("GQ-QALDATA")
                            If lTable IsNot Nothing Then
                                ' Example: GQID values A, B and C in GQ-QALDATA, :2 and :3 with
                                ' aConstituent B give index 2. With no match the index stays 0.
                                If aConstituent = lTable.Parms("GQID").Value Then lGQualIndex = 1
                            End If
                            For lgqual As Integer = 2 To lNGQuals
                                lTable = lReachOper.Tables("GQ-QALDATA:" & lgqual.ToString)
                                If lTable IsNot Nothing Then
                                    If aConstituent = lTable.Parms("GQID").Value Then lGQualIndex = lgqual
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        End If

        For Each lMassLink As atcUCI.HspfMassLink In UCIFile.MassLinks
            If lMassLink.Target.Member = lTargetMember Then
                ' For ISED the index stays 0, so sediment rows are those with MemSub2 of 0. For a
                ' qual, MemSub2 must equal its index.
                If lMassLink.Target.MemSub2 = lGQualIndex Then
                    If lMassLink.Source.VolName = "PERLND" And lMassLink.Target.MemSub1 = 1 Then
                        aPSand = lMassLink.MFact
                    ElseIf lMassLink.Source.VolName = "PERLND" And lMassLink.Target.MemSub1 = 2 Then
                        aPSilt = lMassLink.MFact
                    ElseIf lMassLink.Source.VolName = "PERLND" And lMassLink.Target.MemSub1 = 3 Then
                        aPClay = lMassLink.MFact
                    ElseIf lMassLink.Source.VolName = "IMPLND" And lMassLink.Target.MemSub1 = 1 Then
                        aISand = lMassLink.MFact
                    ElseIf lMassLink.Source.VolName = "IMPLND" And lMassLink.Target.MemSub1 = 2 Then
                        aISilt = lMassLink.MFact
                    ElseIf lMassLink.Source.VolName = "IMPLND" And lMassLink.Target.MemSub1 = 3 Then
                        aIClay = lMassLink.MFact
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads the removal fraction a BMPRAC table holds for a constituent. aCons is upper-cased and
    ''' matched against fixed names or prefixes that pick a table and parameter; any other name is
    ''' looked up by GQID or CONID on the related reach. Returns 0 with a debug note when aOper is
    ''' Nothing, the table is missing or nothing matches. The DQAL and GQUAL branch also adds a
    ''' missing GQ-FRAC table to every BMPRAC before reading.
    ''' </summary>
    Public Function GetBmpRemoval(ByVal aOper As atcUCI.HspfOperation, ByVal aCons As String) As Double
        Dim lbmptablename As String = ""
        Dim lcon As String = ""
        Dim lconno As Integer = 1
        Dim lTable As atcUCI.HspfTable = Nothing

        If Not aOper Is Nothing Then
            aCons = aCons.ToUpper
            ' VOL and FLOW both read VOLFRC from FLOW-FRAC.
            If aCons = "VOL" OrElse aCons = "FLOW" Then
                lbmptablename = "FLOW-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename) 'this is using the Flow frac as the only volume measurement
                    ' CDbl converts the stored parameter value, so a blank or non-numeric value
                    ' throws to the caller.
                    Return CDbl(lTable.Parms("VOLFRC").Value)
                End If
            ElseIf aCons.StartsWith("CON") Then
                lbmptablename = "CONS-FRAC"
                ' The text after the last colon is the constituent index. For example, CONS:3
                ' reads CONS-FRAC:3 and CON alone reads CONS-FRAC. A suffix that is not a number
                ' makes CInt throw.
                If aCons.Contains(":") Then
                    lconno = CInt(aCons.Substring(aCons.LastIndexOf(":") + 1))
                End If
                If lconno > 1 Then lbmptablename &= ":" & lconno.ToString
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    Return CDbl(lTable.Parms("CONFRC").Value)
                End If
            ElseIf aCons = "HEAT" OrElse aCons = "TW" OrElse aCons = "TEMP" Then
                ' HEAT, TW and TEMP all read HTFRC from HEAT-FRAC.
                lbmptablename = "HEAT-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    Return CDbl(lTable.Parms("HTFRC").Value)
                End If
            ElseIf aCons = "SEDIMENT" OrElse aCons = "SED" OrElse aCons = "SSED:4" Then
                ' SSED:4 is read like SED and SEDIMENT, from the first SEDFRC slot. SetBmpRemoval
                ' writes SED and SSED:4 to all three slots.
                lbmptablename = "SED-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    Return CDbl(lTable.Parms("SEDFRC(1)").Value)
                End If
            ElseIf aCons = "SSED" Then
                lbmptablename = "SED-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    Return CDbl(lTable.Parms("SEDFRC(1)").Value)
                End If
            ElseIf aCons = "SSED:2" Then
                lbmptablename = "SED-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    Return CDbl(lTable.Parms("SEDFRC(2)").Value)
                End If
            ElseIf aCons = "SSED:3" Then
                lbmptablename = "SED-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    Return CDbl(lTable.Parms("SEDFRC(3)").Value)
                End If

            ElseIf aCons.StartsWith("DQAL") OrElse aCons.StartsWith("GQUAL") Then
                lbmptablename = "GQ-FRAC"
                If aCons.Contains(":") Then
                    lconno = CInt(aCons.Substring(aCons.LastIndexOf(":") + 1))
                End If
                If lconno > 1 Then lbmptablename &= ":" & lconno.ToString
                If Not aOper.TableExists(lbmptablename) Then 'check for all elements in HSPF defined constituents 
                    ' Adds the table to every BMPRAC operation, not just this one, so later reads
                    ' and writes for other BMPs find it too.
                    aOper.Uci.OpnBlks("BMPRAC").AddTableForAll(lbmptablename, "BMPRAC")
                End If
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    ' The parameter is taken by position 2, not by name. SetBmpRemoval writes
                    ' positions 2 to 5 for the same names.
                    Return CDbl(lTable.Parms(2).Value)
                End If

            ElseIf aCons = "DISSOLVED OXYGEN" OrElse aCons = "DOX" OrElse aCons = "DO" Then
                ' Oxygen fractions: OXYFRC(1) serves the dissolved oxygen names and OXYFRC(2) the
                ' BOD names just below.
                lbmptablename = "OXY-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    Return CDbl(lTable.Parms("OXYFRC(1)").Value)
                End If
            ElseIf aCons = "BIOCHEMICAL OXYGEN DEMAND" OrElse aCons = "BOD" OrElse aCons = "CBOD" Then
                lbmptablename = "OXY-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    Return CDbl(lTable.Parms("OXYFRC(2)").Value)
                End If
            ElseIf aCons = "DISSOLVED NITRATE" OrElse aCons = "DNUST" OrElse aCons = "NO3" OrElse aCons = "NO3N" Then
                ' Dissolved nutrients map by slot: nitrate 1, ammonia 2, nitrite 3 and
                ' orthophosphate 4.
                lbmptablename = "DNUT-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    Return CDbl(lTable.Parms("DNUFRC(1)").Value)
                End If

            ElseIf aCons = "TOTAL AMMONIA" OrElse aCons = "DNUST:2" OrElse aCons = "TAM" OrElse aCons = "NH3N" Then
                lbmptablename = "DNUT-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    Return CDbl(lTable.Parms("DNUFRC(2)").Value)
                End If

            ElseIf aCons = "DISSOLVED NITRITE" OrElse aCons = "DNUST:3" OrElse aCons = "NO2" Then
                lbmptablename = "DNUT-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    Return CDbl(lTable.Parms("DNUFRC(3)").Value)
                End If

            ElseIf aCons = "DISSOLVED ORTHOPHOSPHATE" OrElse aCons = "DNUST:4" OrElse aCons = "PO4" OrElse aCons = "ORTHOP" Then
                lbmptablename = "DNUT-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    Return CDbl(lTable.Parms("DNUFRC(4)").Value) 'MAPS TO "IPO4"
                End If

            ElseIf aCons = "AMMONIA ADSORBED TO SEDIMENT" OrElse aCons = "AMMONIA" OrElse aCons = "RSNH4" Then
                lbmptablename = "ADSNUT-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    Return CDbl(lTable.Parms("SNUFRC(1)").Value) 'MAPS TO "ISNH4" 
                End If

            ElseIf aCons = "PHOSPHATE ADSORBED TO SEDIMENT" OrElse aCons = "PHOSPHATE" OrElse aCons = "RSPO4" Then
                lbmptablename = "ADSNUT-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    Return CDbl(lTable.Parms("SNUFRC(4)").Value) 'MAPS TO "ISPO4" 
                End If

            ElseIf aCons = "PHYTOPLANKTON" OrElse aCons = "PHYCLA" OrElse aCons = "CHLA" Then
                ' Plankton and refractory organics share PLANK-FRAC: slots 1 to 5 hold
                ' phytoplankton, zooplankton, organic N, organic P and organic C.
                lbmptablename = "PLANK-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    Return CDbl(lTable.Parms("PLKFRC(1)").Value) 'phyto class 1 
                End If
            ElseIf aCons = "ZOOPLANKTON" OrElse aCons = "ZOO" Then
                lbmptablename = "PLANK-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    Return CDbl(lTable.Parms("PLKFRC(2)").Value) 'zoo 
                End If

            ElseIf aCons = "DEAD REFRACTORY ORGANIC NITROGEN" OrElse aCons = "PKST3:4" OrElse aCons = "ORGN" Then
                lbmptablename = "PLANK-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    Return CDbl(lTable.Parms("PLKFRC(3)").Value) 'dissolved refr org n 
                End If
            ElseIf aCons = "DEAD REFRACTORY ORGANIC PHOSPHORUS" OrElse aCons = "PKST3:5" OrElse aCons = "ORGP" Then
                lbmptablename = "PLANK-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    Return CDbl(lTable.Parms("PLKFRC(4)").Value) ' dissolved refr org p 
                End If
            ElseIf aCons = "DEAD REFRACTORY ORGANIC CARBON" OrElse aCons = "PKST3:6" OrElse aCons = "ORGC" Then
                lbmptablename = "PLANK-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    Return CDbl(lTable.Parms("PLKFRC(5)").Value) 'dissolved refr org c
                End If

            ElseIf aCons = "TOTAL INORGANIC CARBON" OrElse aCons = "PHST" OrElse aCons = "TIC" Then
                ' PH-FRAC slot 1 holds total inorganic carbon and slot 2 dissolved CO2.
                lbmptablename = "PH-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    Return CDbl(lTable.Parms("PHFRC(1)").Value) ' total inorganic carbon 
                End If
            ElseIf aCons = "DISSOLVED CO2" OrElse aCons = "PHST:2" OrElse aCons = "CO2" Then
                lbmptablename = "PH-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    Return CDbl(lTable.Parms("PHFRC(2)").Value) ' dissolved co2 
                End If
            Else 'GQuals and constituents
                'check for the presence of cons data in gquals 
                Dim lgqual As Integer = 0
                Dim lcqual As String = ""
                ' The related reach is the RCHRES with the same id. For a BMPRAC whose id has no
                ' reach, it is the reach named by the BMPRAC's first target connection.
                Dim lReachOper As atcUCI.HspfOperation = aOper.Uci.OpnBlks("RCHRES").OperFromID(aOper.Id)
                If lReachOper Is Nothing AndAlso aOper.Name = "BMPRAC" Then
                    lReachOper = aOper.Uci.OpnBlks("RCHRES").OperFromID(aOper.Targets(0).Target.VolId)
                End If
                If lReachOper.TableExists("GQ-GENDATA") Then
                    lgqual = CInt(lReachOper.Tables("GQ-GENDATA").ParmValue("NGQUAL"))
                End If

                ' Quals are checked before constituents. The first GQID that equals the
                ' upper-cased aCons after trimming decides the GQ-FRAC index; for example, the
                ' third qual reads GQ-FRAC:3. GQIDs are compared with the upper-cased aCons, so
                ' only upper-case GQIDs match.
                For lgno As Integer = 1 To lgqual
                    lbmptablename = "GQ-QALDATA"
                    If lgno > 1 Then lbmptablename &= ":" & lgno.ToString
                    If lReachOper.TableExists(lbmptablename) Then
                        lcqual = lReachOper.Tables(lbmptablename).ParmValue("GQID")
                        If lcqual.Trim = aCons Then
                            lbmptablename = "GQ-FRAC"
                            If lgno > 1 Then lbmptablename &= ":" & lgno.ToString
                            If aOper.TableExists(lbmptablename) Then
                                lTable = aOper.Tables(lbmptablename)
                                Return CDbl(lTable.Parms("GQDFRC(*)").Value)
                            End If
                        End If
                    End If
                Next
                'check for cons data 
                Dim lncons As Integer = 0
                Dim lccon As String = ""
                If lReachOper.TableExists("NCONS") Then
                    lncons = CInt(lReachOper.Tables("NCONS").ParmValue("NCONS"))
                End If

                ' Constituents are checked next, and a CONID match decides the CONS-FRAC index in
                ' the same way; for example, the second constituent reads CONS-FRAC:2.
                For lnindex As Integer = 1 To lncons
                    lbmptablename = "CONS-DATA"
                    If lnindex > 1 Then lbmptablename &= ":" & lnindex.ToString
                    If lReachOper.TableExists(lbmptablename) Then
                        lccon = lReachOper.Tables(lbmptablename).ParmValue("CONID")
                        If lccon.Trim = aCons Then
                            lbmptablename = "CONS-FRAC"
                            If lnindex > 1 Then lbmptablename &= ":" & lnindex.ToString
                            If aOper.TableExists(lbmptablename) Then
                                lTable = aOper.Tables(lbmptablename)
                                Return CDbl(lTable.Parms("CONFRC").Value)
                            End If
                        End If
                    End If
                Next
            End If
        End If
        ' Reached when aOper is Nothing, the chosen table is absent or no name matched. 0 is
        ' returned, meaning no removal.
        Logger.Dbg("Removal not found for " & aCons)
        Return 0

    End Function

    ''' <summary>
    ''' Finds the BMPRAC by id in aUCI and passes it to SetBmpRemoval. A missing id reaches that
    ''' method as Nothing, so the result is False.
    ''' </summary>
    Private Function SetBmpRemovalX(ByVal aUCI As atcUCI.HspfUci, ByVal aBmpId As Integer, ByVal aCons As String, ByVal aFrac As Double) As Boolean
        'return true when success in set for given aBmpId, aCons
        Dim lBmpBlk As atcUCI.HspfOpnBlk = aUCI.OpnBlks("BMPRAC")
        Dim lOper As atcUCI.HspfOperation = lBmpBlk.OperFromID(aBmpId)
        Return SetBmpRemoval(lOper, aCons, aFrac)
    End Function

    ''' <summary>Check for aCons as named constituent in sus_wq_opt. Check if gq-frac 
    ''' table exists for aCons, if not add and set value to aFrac</summary>
    ''' <returns>Success</returns>
    Public Function SetBmpRemoval(ByVal aOper As atcUCI.HspfOperation, ByVal aCons As String, ByVal aFrac As Double) As Boolean
        ' Writes aFrac into the BMPRAC table and parameter that GetBmpRemoval reads for the same
        ' upper-cased name. Returns True once the value is written, and False when aOper is
        ' Nothing, the table is missing or the name is not listed. Unlike the getter, it has no
        ' GQID or CONID lookup, and some names fan out to several slots: SED and SSED:4 set all
        ' three SEDFRC slots, DQAL and GQUAL set positions 2 to 5, AMMONIA sets SNUFRC 1 to 3, and
        ' PHOSPHATE sets SNUFRC 4 to 6.
        Dim lSuccess As Boolean = False
        Dim lbmptablename As String = ""
        Dim lcon As String = ""
        Dim lconno As Integer = 1
        Dim lTable As atcUCI.HspfTable = Nothing
        If Not aOper Is Nothing Then
            aCons = aCons.ToUpper
            If aCons = "VOL" OrElse aCons = "FLOW" Then
                lbmptablename = "FLOW-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename) 'this is using the Flow frac as the only volume measurement
                    lTable.Parms("VOLFRC").Value = aFrac
                    Return True
                End If
            ElseIf aCons.StartsWith("CON") Then
                lbmptablename = "CONS-FRAC"
                If aCons.Contains(":") Then
                    lconno = CInt(aCons.Substring(aCons.LastIndexOf(":") + 1))
                End If
                If lconno > 1 Then lbmptablename &= ":" & lconno.ToString
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("CONFRC").Value = CStr(aFrac)
                    ' lSuccess is set before the early return. The final return of lSuccess is
                    ' reached only when no branch wrote a value, so it returns False there.
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "HEAT" OrElse aCons = "TW" OrElse aCons = "TEMP" Then
                lbmptablename = "HEAT-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("HTFRC").Value = aFrac
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "SED" OrElse aCons = "SSED:4" Then
                lbmptablename = "SED-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("SEDFRC(1)").Value = aFrac
                    ' All three sediment classes get the same fraction; for example, the 0.999
                    ' passed by AfterSustainOpt sets SEDFRC(1), (2) and (3) to 0.999.
                    lTable.Parms("SEDFRC(2)").Value = aFrac
                    lTable.Parms("SEDFRC(3)").Value = aFrac
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "SSED" Then
                lbmptablename = "SED-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("SEDFRC(1)").Value = aFrac
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "SSED:2" Then
                lbmptablename = "SED-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("SEDFRC(2)").Value = aFrac
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "SSED:3" Then
                lbmptablename = "SED-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("SEDFRC(3)").Value = aFrac
                    lSuccess = True
                    Return True
                End If

            ElseIf aCons.StartsWith("DQAL") OrElse aCons.StartsWith("GQUAL") Then
                lbmptablename = "GQ-FRAC"
                If aCons.Contains(":") Then
                    lconno = CInt(aCons.Substring(aCons.LastIndexOf(":") + 1))
                End If
                If lconno > 1 Then lbmptablename &= ":" & lconno.ToString
                If Not aOper.TableExists(lbmptablename) Then 'check for all elements in HSPF defined constituents 
                    ' A missing GQ-FRAC table is first added to every BMPRAC, so this call can
                    ' succeed on a BMPRAC that lacked the table.
                    aOper.Uci.OpnBlks("BMPRAC").AddTableForAll(lbmptablename, "BMPRAC")
                End If
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    ' Positions 2 to 5 all receive aFrac, and position 1 is left as it is.
                    lTable.Parms(2).Value = CStr(aFrac)
                    lTable.Parms(3).Value = CStr(aFrac)
                    lTable.Parms(4).Value = CStr(aFrac)
                    lTable.Parms(5).Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "DOX" OrElse aCons = "DO" Then
                lbmptablename = "OXY-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("OXYFRC(1)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "BOD" OrElse aCons = "CBOD" Then
                lbmptablename = "OXY-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("OXYFRC(2)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "DNUST" OrElse aCons = "NO3" OrElse aCons = "NO3N" Then
                lbmptablename = "DNUT-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("DNUFRC(1)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "DNUST:2" OrElse aCons = "TAM" OrElse aCons = "NH3N" Then
                lbmptablename = "DNUT-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("DNUFRC(2)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "DNUST:3" OrElse aCons = "NO2" Then
                lbmptablename = "DNUT-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("DNUFRC(3)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "DNUST:4" OrElse aCons = "PO4" OrElse aCons = "ORTHOP" Then
                lbmptablename = "DNUT-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("DNUFRC(4)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "AMMONIA" OrElse aCons = "RSNH4" Then
                lbmptablename = "ADSNUT-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("SNUFRC(1)").Value = CStr(aFrac)
                    ' The adsorbed ammonia fractions in slots 1 to 3 are set together; phosphate
                    ' below uses slots 4 to 6.
                    lTable.Parms("SNUFRC(2)").Value = CStr(aFrac)
                    lTable.Parms("SNUFRC(3)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "PHOSPHATE" OrElse aCons = "RSPO4" Then
                lbmptablename = "ADSNUT-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("SNUFRC(4)").Value = CStr(aFrac)
                    lTable.Parms("SNUFRC(5)").Value = CStr(aFrac)
                    lTable.Parms("SNUFRC(6)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "PHYCLA" OrElse aCons = "CHLA" Then
                lbmptablename = "PLANK-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("PLKFRC(1)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "ZOOPLANKTON" OrElse aCons = "ZOO" Then
                lbmptablename = "PLANK-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("PLKFRC(2)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "PKST3:4" OrElse aCons = "ORGN" Then
                lbmptablename = "PLANK-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("PLKFRC(3)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "PKST3:5" OrElse aCons = "ORGP" Then
                lbmptablename = "PLANK-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("PLKFRC(4)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "PKST3:6" OrElse aCons = "ORGC" Then
                lbmptablename = "PLANK-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("PLKFRC(5)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "PHST" OrElse aCons = "TIC" Then
                lbmptablename = "PH-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("PHFRC(1)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "PHST:2" OrElse aCons = "CO2" Then
                lbmptablename = "PH-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("PHFRC(2)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            End If
        End If
        Return lSuccess
    End Function

    ''' <summary>
    ''' Operation selector taken by SetBmpRemovalA. Replace, value 0, is that method's default.
    ''' </summary>
    Public Enum BMPRACOPN
        Replace = 0
        Add = 1
        Subtract = 2
        Multiply = 3
    End Enum

    ''' <summary>
    ''' Uses the same table and parameter choices as SetBmpRemoval, but aCons is not upper-cased, so
    ''' names must match case exactly. Temp, Ammonia and Phosphate are recognised only in that mixed
    ''' case, and only ZOO (not ZOOPLANKTON) selects PLKFRC(2). Each branch writes aFrac into its
    ''' parameter as given.
    ''' </summary>
    Public Function SetBmpRemovalA(ByVal aOper As atcUCI.HspfOperation, ByVal aCons As String, ByVal aFrac As Double, Optional ByVal aBMPRACOpn As BMPRACOPN = BMPRACOPN.Replace) As Boolean
        Dim lSuccess As Boolean = False
        Dim lbmptablename As String = ""
        Dim lcon As String = ""
        Dim lconno As Integer = 1
        Dim lTable As atcUCI.HspfTable = Nothing
        If Not aOper Is Nothing Then
            If aCons = "VOL" OrElse aCons = "FLOW" Then
                lbmptablename = "FLOW-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename) 'this is using the Flow frac as the only volume measurement
                    lTable.Parms("VOLFRC").Value = aFrac
                    Return True
                End If
            ElseIf aCons.StartsWith("CON") Then
                lbmptablename = "CONS-FRAC"
                If aCons.Contains(":") Then lconno = CInt(aCons.Substring(aCons.LastIndexOf(":") + 1))
                If lconno > 1 Then lbmptablename &= ":" & lconno.ToString
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("CONFRC").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "HEAT" OrElse aCons = "TW" OrElse aCons = "Temp" Then
                ' Case-sensitive: upper-case TEMP does not reach this branch, although it does in
                ' SetBmpRemoval.
                lbmptablename = "HEAT-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("HTFRC").Value = aFrac
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "SED" OrElse aCons = "SSED:4" Then
                lbmptablename = "SED-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("SEDFRC(1)").Value = aFrac
                    lTable.Parms("SEDFRC(2)").Value = aFrac
                    lTable.Parms("SEDFRC(3)").Value = aFrac
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "SSED" Then
                lbmptablename = "SED-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("SEDFRC(1)").Value = aFrac
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "SSED:2" Then
                lbmptablename = "SED-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("SEDFRC(2)").Value = aFrac
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "SSED:3" Then
                lbmptablename = "SED-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("SEDFRC(3)").Value = aFrac
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons.StartsWith("DQAL") OrElse aCons.StartsWith("GQUAL") Then
                lbmptablename = "GQ-FRAC"
                If aCons.Contains(":") Then lconno = CInt(aCons.Substring(aCons.LastIndexOf(":") + 1))
                If lconno > 1 Then lbmptablename &= ":" & lconno.ToString
                If Not aOper.TableExists(lbmptablename) Then 'check for all elements in HSPF defined constituents 
                    aOper.Uci.OpnBlks("BMPRAC").AddTableForAll(lbmptablename, "BMPRAC")
                End If
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms(2).Value = CStr(aFrac)
                    lTable.Parms(3).Value = CStr(aFrac)
                    lTable.Parms(4).Value = CStr(aFrac)
                    lTable.Parms(5).Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "DOX" OrElse aCons = "DO" Then
                lbmptablename = "OXY-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("OXYFRC(1)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "BOD" OrElse aCons = "CBOD" Then
                lbmptablename = "OXY-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("OXYFRC(2)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "DNUST" OrElse aCons = "NO3" OrElse aCons = "NO3N" Then
                lbmptablename = "DNUT-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("DNUFRC(1)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "DNUST:2" OrElse aCons = "TAM" OrElse aCons = "NH3N" Then
                lbmptablename = "DNUT-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("DNUFRC(2)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "DNUST:3" OrElse aCons = "NO2" Then
                lbmptablename = "DNUT-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("DNUFRC(3)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "DNUST:4" OrElse aCons = "PO4" OrElse aCons = "ORTHOP" Then
                lbmptablename = "DNUT-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("DNUFRC(4)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "Ammonia" OrElse aCons = "RSNH4" Then
                ' Matches only the exact spellings Ammonia or RSNH4.
                lbmptablename = "ADSNUT-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("SNUFRC(1)").Value = CStr(aFrac)
                    lTable.Parms("SNUFRC(2)").Value = CStr(aFrac)
                    lTable.Parms("SNUFRC(3)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "Phosphate" OrElse aCons = "RSPO4" Then
                lbmptablename = "ADSNUT-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("SNUFRC(4)").Value = CStr(aFrac)
                    lTable.Parms("SNUFRC(5)").Value = CStr(aFrac)
                    lTable.Parms("SNUFRC(6)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "PHYCLA" OrElse aCons = "CHLA" Then
                lbmptablename = "PLANK-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("PLKFRC(1)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "ZOO" Then
                lbmptablename = "PLANK-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("PLKFRC(2)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "PKST3:4" OrElse aCons = "ORGN" Then
                lbmptablename = "PLANK-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("PLKFRC(3)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "PKST3:5" OrElse aCons = "ORGP" Then
                lbmptablename = "PLANK-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("PLKFRC(4)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "PKST3:6" OrElse aCons = "ORGC" Then
                lbmptablename = "PLANK-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("PLKFRC(5)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "PHST" OrElse aCons = "TIC" Then
                lbmptablename = "PH-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("PHFRC(1)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            ElseIf aCons = "PHST:2" OrElse aCons = "CO2" Then
                lbmptablename = "PH-FRAC"
                If aOper.TableExists(lbmptablename) Then
                    lTable = aOper.Tables(lbmptablename)
                    lTable.Parms("PHFRC(2)").Value = CStr(aFrac)
                    lSuccess = True
                    Return True
                End If
            End If
        End If
        Return lSuccess
    End Function

    ''' <summary>Splits the area of a PERLND or IMPLND between the BMPRAC and the RCHRES by the given percent</summary>
    ''' <returns>Area routed through the BMPRAC</returns>
    Public Function SetBmpAreaPercent(ByVal aSourceOpName As String, ByVal aSourceOpId As Integer, ByVal aBMPOpId As Integer, ByVal aRchOpId As Integer, ByVal aPercent As Double) As Double
        ' The total area for the source is every factor of its links to the reach plus every
        ' factor of its links to the BMPRAC; that total is then split by aPercent. Example: PERLND
        ' 3 with 40 to reach 5 and 10 to BMPRAC 5 at 30 % gives a total of 50, a BMPRAC share of
        ' 15 and a reach share of 35. Both links are rewritten through PutSchematicRecord, which
        ' deletes a link whose share is 0, such as the reach link at 100 %.
        Dim lTotalArea As Double = 0
        Dim lBmpArea As Double
        Dim lRchArea As Double
        For lIndex As Integer = 0 To UCIFile.Connections.Count - 1
            Dim lConnection As atcUCI.HspfConnection = UCIFile.Connections(lIndex)
            If lConnection.Typ = 3 AndAlso lConnection.Source.Opn IsNot Nothing AndAlso lConnection.Target.Opn IsNot Nothing Then
                If lConnection.Target.Opn.Id = aRchOpId And _
                   lConnection.Target.Opn.Name = "RCHRES" And _
                   lConnection.Source.Opn.Id = aSourceOpId And _
                   lConnection.Source.Opn.Name = aSourceOpName Then
                    ' Unlike the area getters, every matching record adds its factor, duplicates
                    ' included.
                    lTotalArea += lConnection.MFact
                End If
            End If
        Next
        For lIndex As Integer = 0 To UCIFile.Connections.Count - 1
            Dim lConnection As atcUCI.HspfConnection = UCIFile.Connections(lIndex)
            If lConnection.Typ = 3 AndAlso lConnection.Source.Opn IsNot Nothing AndAlso lConnection.Target.Opn IsNot Nothing Then
                If lConnection.Target.Opn.Id = aBMPOpId And _
                   lConnection.Target.Opn.Name = "BMPRAC" And _
                   lConnection.Source.Opn.Id = aSourceOpId And _
                   lConnection.Source.Opn.Name = aSourceOpName Then
                    lTotalArea += lConnection.MFact
                End If
            End If
        Next
        ' aPercent is on a 0 to 100 scale.
        lBmpArea = lTotalArea * aPercent / 100
        lRchArea = lTotalArea * (100 - aPercent) / 100
        PutSchematicRecord(aSourceOpName, aSourceOpId, "BMPRAC", aBMPOpId, lBmpArea)
        PutSchematicRecord(aSourceOpName, aSourceOpId, "RCHRES", aRchOpId, lRchArea)
        ' Returns the BMPRAC share, so callers can total the area routed through the BMPRAC.
        Return lBmpArea
    End Function

    ''' <summary>Put schematic blocks and connect with PERLND and RCHRES</summary>
    Private Function SetAllBmpAreaPercent(ByVal aBMPOpId As Integer, ByVal aRchOpId As Integer, ByVal aPercent As Double) As Double
        ' Applies SetBmpAreaPercent to every PERLND and then every IMPLND that links to the reach
        ' or the BMPRAC, and returns the summed BMPRAC shares. Each id is processed once, even
        ' when it links to both.
        Dim lPerlndIdList As New atcUtility.atcCollection
        For Each lConnection As atcUCI.HspfConnection In UCIFile.Connections
            If lConnection.Typ = 3 Then
                ' And binds tighter than OrElse, so the test reads: the target is the reach or the
                ' BMPRAC, and the source is PERLND.
                If (lConnection.Target.Opn.Id = aRchOpId And lConnection.Target.Opn.Name = "RCHRES" OrElse _
                    lConnection.Target.Opn.Id = aBMPOpId And lConnection.Target.Opn.Name = "BMPRAC") And _
                   lConnection.Source.Opn.Name = "PERLND" Then
                    If Not lPerlndIdList.Contains(lConnection.Source.Opn.Id) Then
                        lPerlndIdList.Add(lConnection.Source.Opn.Id)
                    End If
                End If
            End If
        Next

        Dim lImplndIdList As New atcUtility.atcCollection
        For Each lConnection As atcUCI.HspfConnection In UCIFile.Connections
            If lConnection.Typ = 3 Then
                If (lConnection.Target.Opn.Id = aRchOpId And lConnection.Target.Opn.Name = "RCHRES" OrElse _
                    lConnection.Target.Opn.Id = aBMPOpId And lConnection.Target.Opn.Name = "BMPRAC") And _
                   lConnection.Source.Opn.Name = "IMPLND" Then
                    If Not lImplndIdList.Contains(lConnection.Source.Opn.Id) Then
                        lImplndIdList.Add(lConnection.Source.Opn.Id)
                    End If
                End If
            End If
        Next

        Dim lRetSetBmpArea As Double = 0
        For Each lOpId As Integer In lPerlndIdList
            lRetSetBmpArea += SetBmpAreaPercent("PERLND", lOpId, aBMPOpId, aRchOpId, aPercent)
        Next
        For Each lOpId As Integer In lImplndIdList
            lRetSetBmpArea += SetBmpAreaPercent("IMPLND", lOpId, aBMPOpId, aRchOpId, aPercent)
        Next

        Return lRetSetBmpArea 'should match the number passed in 
    End Function

    ''' <summary>Look for name in aUpstreamOper.Uci qualifactionlist for the top level reach.  
    ''' LU, if needed in the name cons =  LU + "-" + CON combination</summary>
    Private Function FindLoadingConstituentName(ByVal aConName As String, ByVal aUpstreamOper As atcUCI.HspfOperation, ByVal aBMPId As Integer, Optional ByVal aDelimiter As String = vbTab) As String
        ' Turns a constituent name into the loading member name used in aUpstreamOper's output. It
        ' takes the mass link of aUpstreamOper's last connection to BMPRAC aBMPId and maps
        ' aConName to a BMPRAC input member and subscripts. The result is the source member of the
        ' first row of that mass link with that target. Names not in the fixed list are looked up
        ' as quals or constituents on the RCHRES with id aBMPId, and several qual members are
        ' joined with aDelimiter. aConName itself comes back when nothing matches; an empty string
        ' is returned only when reading NGQUAL fails.
        Dim lLoadingConName As String = ""
        Dim lMassLinkId As Integer = 0
        ' If aUpstreamOper has no connection to this BMPRAC, lMassLinkId stays 0, and only rows of
        ' a mass link numbered 0 can match below.
        For Each lConnection As atcUCI.HspfConnection In aUpstreamOper.Targets
            If lConnection.Target.VolName = "BMPRAC" And lConnection.Target.VolId = aBMPId Then
                'get the right masslink 
                lMassLinkId = lConnection.MassLink
            End If
        Next
        Dim lMemberName As String = ""
        ' Subscripts default to 1. For example, CBOD maps to IOX with MemSub1 2, and phosphate
        ' adsorbed to sediment maps to ISNUT with MemSub2 2.
        Dim lMemSub1 As Integer = 1
        Dim lMemSub2 As Integer = 1
        ' Case-sensitive: only the lower-case long names and the short codes listed are accepted,
        ' so Flow with a capital letter does not map to IVOL.
        If aConName = "flow" Then
            lMemberName = "IVOL"
        ElseIf aConName = "heat" OrElse aConName = "Temp" Then
            lMemberName = "IHEAT"
        ElseIf aConName = "sediment" OrElse aConName = "SED" Then
            lMemberName = "ISED"
        ElseIf aConName = "dissolved oxygen" Then
            lMemberName = "IOX"
        ElseIf aConName = "biochemical oxygen demand" OrElse aConName = "CBOD" Then
            lMemberName = "IOX"
            lMemSub1 = 2
        ElseIf aConName = "dissolved nitrate" OrElse aConName = "NO3N" Then
            lMemberName = "IDNUT"
        ElseIf aConName = "total ammonia" OrElse aConName = "NH3N" Then
            lMemberName = "IDNUT"
            lMemSub1 = 2
        ElseIf aConName = "dissolved nitrite" Then
            lMemberName = "IDNUT"
            lMemSub1 = 3
        ElseIf aConName = "dissolved orthophosphate" OrElse aConName = "ORTHOP" Then
            lMemberName = "IDNUT"
            lMemSub1 = 4
        ElseIf aConName = "ammonia adsorbed to sediment" Then
            lMemberName = "ISNUT"
        ElseIf aConName = "phosphate adsorbed to sediment" Then
            lMemberName = "ISNUT"
            lMemSub2 = 2
        ElseIf aConName = "phytoplankton" Then
            lMemberName = "IPLK"
        ElseIf aConName = "zooplankton" Then
            lMemberName = "IPLK"
            lMemSub1 = 2
        ElseIf aConName = "ORGN" OrElse aConName = "dead refractory organic nitrogen" Then
            lMemberName = "IPLK"
            lMemSub1 = 3
        ElseIf aConName = "ORGP" OrElse aConName = "dead refractory organic phosphorus" Then
            lMemberName = "IPLK"
            lMemSub1 = 4
        ElseIf aConName = "ORGC" OrElse aConName = "dead refractory organic carbon" Then
            lMemberName = "IPLK"
            lMemSub1 = 5
        ElseIf aConName = "total inorganic carbon" Then
            lMemberName = "IPH"
        ElseIf aConName = "dissolved CO2" Then
            lMemberName = "IPH"
            lMemSub1 = 2
        End If

        Dim lTargetMemSub1 As Integer = 0
        Dim lTargetMemSub2 As Integer = 0
        ' Skipped when the name is not in the fixed list, which leaves the work to the qual and
        ' constituent search below.
        If lMemberName.Length > 0 Then
            Dim lGroup As String = ""
            Dim lMemSubInput As Integer = 1
            For Each lMassLink As atcUCI.HspfMassLink In aUpstreamOper.Uci.MassLinks
                If lMassLink.MassLinkId = lMassLinkId Then
                    If lMassLink.Target.Member = lMemberName Then
                        lTargetMemSub1 = lMassLink.Target.MemSub1
                        lTargetMemSub2 = lMassLink.Target.MemSub2
                        ' Blank subscripts are read as 0 and treated as 1, so a row without
                        ' subscripts matches the default index.
                        If lTargetMemSub1 = 0 Then lTargetMemSub1 = 1
                        If lTargetMemSub2 = 0 Then lTargetMemSub2 = 1
                        If lTargetMemSub1 = lMemSub1 And lTargetMemSub2 = lMemSub2 Then
                            lGroup = lMassLink.Source.Group
                            lLoadingConName = lMassLink.Source.Member
                            lMemSubInput = lMassLink.Source.MemSub1
                            Exit For
                        End If
                    End If
                End If
            Next lMassLink
            ' For PQUAL and IQUAL sources, the QUALID of the matching QUAL-PROPS table on
            ' aUpstreamOper is appended. Example: source member M with MemSub1 2 and a
            ' QUAL-PROPS:2 QUALID of Q gives M-Q.
            If lGroup = "PQUAL" OrElse lGroup = "IQUAL" Then
                Dim lQualPropsTName As String = "QUAL-PROPS"
                If lMemSubInput > 1 Then lQualPropsTName &= ":" & lMemSubInput.ToString 'not simply memsub1 value, defaults to 1
                If aUpstreamOper.TableExists(lQualPropsTName) Then
                    lLoadingConName = lLoadingConName & "-" & aUpstreamOper.Tables(lQualPropsTName).ParmValue("QUALID")
                End If
            End If
        End If
        Try
            ' The fixed list had no match, so aConName is treated as a GQID or CONID on the reach
            ' that shares the BMPRAC's id. This relies on AddBmp giving a new BMPRAC its reach's
            ' id.
            If lLoadingConName.Length = 0 Then 'DO THE WORK OF LOADING GQUALS
                'find out how many, if any, cons AND gquals there are using a rchres
                Dim lReachOper As atcUCI.HspfOperation = aUpstreamOper.Uci.OpnBlks("RCHRES").OperFromID(aBMPId)
                Dim lNGQuals As Integer = 0
                Dim lcon As String = ""
                Dim lGQNo As Integer = 0
                Dim lNCons As Integer = 0
                Dim lCName As String = ""
                Dim lConsNo As Integer = 0
                If lReachOper IsNot Nothing Then
                    If lReachOper.TableExists("GQ-GENDATA") Then
                        Try
                            ' If reading NGQUAL fails, a warning is shown once per constituent
                            ' through AlreadyWarnedCons and an empty string is returned, which
                            ' skips the aConName fallback at the end. GetLoadingTimeseries then
                            ' has no names to search.
                            lNGQuals = CInt(lReachOper.Tables("GQ-GENDATA").ParmValue("NGQUAL"))
                        Catch ex As Exception
                            If Not AlreadyWarnedCons.Contains(aConName) Then
                                AlreadyWarnedCons.Add(aConName)
                                Logger.Msg("Could not find " & aConName & vbCrLf & _
                                           "lNGQuals = lRchOper.Tables(GQ-GENDATA).ParmValue(NGQUAL)" & vbCrLf & _
                                           ex.Message, "Exception in FindLoadingConstituentName")
                            End If
                            Return ""
                        End Try
                    End If
                    'assume bmps all have the same number of gquals
                    Dim lTableName As String
                    ' When several tables share the GQID, the last index wins; the constituent
                    ' loop below works the same way.
                    For lgqIndex As Integer = 1 To lNGQuals
                        lTableName = "GQ-QALDATA"
                        If lgqIndex > 1 Then lTableName &= ":" & lgqIndex.ToString
                        If lReachOper.TableExists(lTableName) Then
                            lcon = lReachOper.Tables(lTableName).ParmValue("GQID")
                            If lcon.Trim = aConName Then
                                lGQNo = lgqIndex
                            End If
                        End If
                    Next
                    If lReachOper.TableExists("NCONS") Then
                        lNCons = CInt(lReachOper.Tables("NCONS").ParmValue("NCONS"))
                    End If
                    For lconno As Integer = 1 To lNCons
                        Dim lConsTableName As String = "CONS-DATA"
                        If lconno > 1 Then lConsTableName &= ":" & lconno.ToString
                        If lReachOper.TableExists(lConsTableName) Then
                            lCName = lReachOper.Tables(lConsTableName).ParmValue("CONID")
                            If lCName.Trim = aConName Then
                                lConsNo = lconno
                            End If
                        End If
                    Next
                End If

                ' Quals take priority over constituents. The IDQAL row whose MemSub1 equals the
                ' qual index supplies the dissolved member. Each matching row's member is appended
                ' with aDelimiter, and -aConName is added for PQUAL or IQUAL sources. Example:
                ' members D and S from PQUAL give D-aConName, a tab, then S-aConName.
                If lGQNo > 0 Then 'found it
                    lMemberName = "IDQAL"
                    lMemSub1 = lGQNo
                    lMemSub2 = 1   'constant
                    Dim lGroup As String = ""
                    For Each lMassLink As atcUCI.HspfMassLink In aUpstreamOper.Uci.MassLinks
                        If lMassLink.MassLinkId = lMassLinkId Then
                            If lMassLink.Target.Member = lMemberName Then
                                lTargetMemSub1 = lMassLink.Target.MemSub1
                                lTargetMemSub2 = lMassLink.Target.MemSub2
                                If lTargetMemSub1 = 0 Then lTargetMemSub1 = 1
                                If lTargetMemSub2 = 0 Then lTargetMemSub2 = 1
                                If lTargetMemSub1 = lMemSub1 And lTargetMemSub2 = lMemSub2 Then
                                    lGroup = lMassLink.Source.Group
                                    If lLoadingConName.Length > 0 Then
                                        lLoadingConName = lLoadingConName & aDelimiter & lMassLink.Source.Member
                                    Else
                                        lLoadingConName = lMassLink.Source.Member
                                    End If
                                    If lGroup = "PQUAL" OrElse lGroup = "IQUAL" Then
                                        lLoadingConName = lLoadingConName & "-" & aConName
                                    End If
                                End If
                            End If
                        End If
                    Next lMassLink
                    ' Only the ISQAL row with MemSub1 1 and MemSub2 equal to the index is used, so
                    ' a single adsorbed member is returned even when sand, silt and clay rows all
                    ' exist.
                    lMemberName = "ISQAL"
                    lMemSub1 = 1
                    lMemSub2 = lGQNo
                    For Each lMassLink As atcUCI.HspfMassLink In aUpstreamOper.Uci.MassLinks
                        If lMassLink.MassLinkId = lMassLinkId Then
                            If lMassLink.Target.Member = lMemberName Then
                                lTargetMemSub1 = lMassLink.Target.MemSub1
                                lTargetMemSub2 = lMassLink.Target.MemSub2
                                If lTargetMemSub1 = 0 Then lTargetMemSub1 = 1
                                If lTargetMemSub2 = 0 Then lTargetMemSub2 = 1
                                If lTargetMemSub1 = lMemSub1 And lTargetMemSub2 = lMemSub2 Then
                                    lGroup = lMassLink.Source.Group
                                    If lLoadingConName.Length > 0 Then
                                        lLoadingConName = lLoadingConName & aDelimiter & lMassLink.Source.Member
                                    Else
                                        lLoadingConName = lMassLink.Source.Member
                                    End If
                                    If lGroup = "PQUAL" OrElse lGroup = "IQUAL" Then
                                        lLoadingConName = lLoadingConName & "-" & aConName
                                    End If
                                End If
                            End If
                        End If
                    Next lMassLink
                ElseIf lConsNo > 0 Then ' check for regular cons
                    ' A constituent match takes the source member of the last matching ICON row; a
                    ' later match replaces the name instead of being joined to it.
                    lMemberName = "ICON"
                    lMemSub1 = lConsNo
                    lMemSub2 = 1   'constant
                    Dim lGroup As String = ""

                    For Each lMassLink As atcUCI.HspfMassLink In aUpstreamOper.Uci.MassLinks
                        If lMassLink.MassLinkId = lMassLinkId Then
                            If lMassLink.Target.Member = lMemberName Then
                                lTargetMemSub1 = lMassLink.Target.MemSub1
                                lTargetMemSub2 = lMassLink.Target.MemSub2
                                If lTargetMemSub1 = 0 Then lTargetMemSub1 = 1
                                If lTargetMemSub2 = 0 Then lTargetMemSub2 = 1
                                If lTargetMemSub1 = lMemSub1 And lTargetMemSub2 = lMemSub2 Then
                                    lGroup = lMassLink.Source.Group
                                    lLoadingConName = lMassLink.Source.Member
                                    If lGroup = "PQUAL" OrElse lGroup = "IQUAL" Then
                                        lLoadingConName = lLoadingConName & "-" & aConName
                                    End If
                                End If
                            End If
                        End If
                    Next lMassLink
                End If
            End If
        Catch ex As Exception
            ' Any failure in the qual and constituent search is shown to the user, and the method
            ' falls back to aConName.
            Logger.Msg(ex.ToString, "FindLoadingConstituentName(" & aConName & ")")
        End Try

        If String.IsNullOrEmpty(lLoadingConName) Then lLoadingConName = aConName ' failed to find constituent
        Return lLoadingConName
    End Function

    ''' <summary>Make a copy of each WDM file and set the source.  
    ''' Copy any WDMs found in the uci file, copy them and modify the names in the new uci file</summary>
    Public Function CopyWDMsTo(ByVal aRunFolder As String) As atcWDM.atcDataSourceWDM
        ' Prepares the FILES block for a run in aRunFolder. The WDM that receives external targets
        ' is copied into aRunFolder under a .SEBT.wdm name, and its FILES entry is set to that
        ' short name. Other WDM entries become paths relative to aRunFolder, and BINO entries lose
        ' their folder part. The copied target WDM is then opened and returned.
        Dim lFBlock As atcUCI.HspfFilesBlk = UCIFile.FilesBlock
        'if this uci file has more than 1 wdm this will not necessarily work
        Dim lTGTWDMFilename As String = GetExtTargetsWDM()
        Dim lUCIFolder As String = IO.Path.GetDirectoryName(UCIFilename)
        For lFileIndex As Integer = 1 To lFBlock.Count
            Dim lFile As atcUCI.HspfFile = lFBlock.Value(lFileIndex)
            Dim lFileName As String = lFile.Name.Trim
            If lFileName.ToLower.EndsWith(".wdm") Then
                Dim lShortFileName As String = IO.Path.GetFileName(lFileName)
                Dim lFullFilePath As String = atcUtility.modFile.AbsolutePath(lFileName, lUCIFolder)
                ' Compared with the trimmed FILES name as written in the UCI, which is what
                ' GetExtTargetsWDM returns, so both sides use the same unresolved text.
                If lFileName = lTGTWDMFilename Then
                    ' The short name is lower-cased before the suffix is inserted; for example,
                    ' Model.WDM becomes model.SEBT.wdm.
                    lShortFileName = lShortFileName.ToLower.Replace(".wdm", ".SEBT.wdm")
                    Dim lFullNewWDMName As String = IO.Path.Combine(aRunFolder, lShortFileName)
                    ' An existing copy is kept, so later calls for the same folder reuse the
                    ' earlier copy instead of recopying the original.
                    If Not File.Exists(lFullNewWDMName) Then
                        File.Copy(lFullFilePath, lFullNewWDMName)
                    End If
                    lTGTWDMFilename = lFullNewWDMName
                    lFile.Name = lShortFileName
                Else
                    lFile.Name = atcUtility.modFile.RelativeFilename(lFullFilePath, aRunFolder)
                End If
            ElseIf lFile.Typ = "BINO" Then
                ' BINO entries keep only the file name. GetLoadingTimeseries later combines such
                ' names with the folder of UCIFilename.
                Dim lLocalPathName As String = IO.Path.GetDirectoryName(lFileName)
                If lLocalPathName.Length > 0 Then
                    lFile.Name = IO.Path.GetFileName(lFileName)
                End If
            End If
            lFile = Nothing
        Next
        Return OpenWDM(lTGTWDMFilename)
    End Function

    ''' <summary>
    ''' Returns the data manager's already open source for this path when there is one. Otherwise it
    ''' opens and registers a new one, returning Nothing if opening fails.
    ''' </summary>
    Public Function OpenHBN(ByVal aFileName As String) As atcHspfBinOut.atcTimeseriesFileHspfBinOut
        Dim lHBN As atcHspfBinOut.atcTimeseriesFileHspfBinOut = atcData.atcDataManager.DataSourceBySpecification(aFileName)
        If lHBN Is Nothing Then
            lHBN = New atcHspfBinOut.atcTimeseriesFileHspfBinOut
            If Not atcData.atcDataManager.OpenDataSource(lHBN, aFileName, Nothing) Then
                lHBN = Nothing
            End If
        End If
        Return lHBN
    End Function

    ''' <summary>
    ''' Same reuse-or-open pattern as OpenHBN, applied to WDM files.
    ''' </summary>
    Public Function OpenWDM(ByVal aFileName As String) As atcWDM.atcDataSourceWDM
        Dim lWDM As atcWDM.atcDataSourceWDM = atcData.atcDataManager.DataSourceBySpecification(aFileName)
        If lWDM Is Nothing Then
            lWDM = New atcWDM.atcDataSourceWDM
            If Not atcData.atcDataManager.OpenDataSource(lWDM, aFileName, Nothing) Then
                lWDM = Nothing
            End If
        End If
        Return lWDM
    End Function

    ''' <summary>
    ''' Constituent names already warned about in FindLoadingConstituentName. The list lasts for the
    ''' life of the process, so each warning is shown once.
    ''' </summary>
    Private AlreadyWarnedCons As New List(Of String)

    ''' <summary>
    ''' Takes one optimization result series for a subbasin and constituent and converts it when
    ''' GetConstituentMultiplierToPounds gives a divisor other than 1. It stores the series in
    ''' aWDMToSaveIn and adds connections that feed it into the reach's INFLOW members, and for many
    ''' constituents it also sets the BMPRAC's removal fraction. Sediment and adsorbed nutrients are
    ''' spread over sand, silt and clay, using the given fractions as factors. Other names are
    ''' looked up as reach constituents or quals, and quals are split into dissolved and adsorbed
    ''' parts using upstream loadings.
    ''' </summary>
    Public Sub AfterSustainOpt(ByVal aSubbasin As String, ByVal aConName As String, ByVal aSustainTs As atcData.atcTimeseries, ByVal aSedimentTS As atcData.atcTimeseries, ByVal aRunFolder As String, ByVal aWDMToSaveIn As atcWDM.atcDataSourceWDM, ByRef aPSand As Double, ByRef aPSilt As Double, ByRef aPClay As Double)
        'list of constituents already warned about when sediment data was not found
        Static AlreadyWarned As New List(Of String)
        'Sustain has completed for this sub and constituent combination
        '   Get the BMPID and RCHID from the Subbasin string
        '   Put the data back into an appropriate wdm file
        '   Alter the UCI file to point to the appropriate WDM time series in the Connections and Masslinks

        'convert the timeseries from pounds for sediments
        Dim lMult As Double = GetConstituentMultiplierToPounds(aConName)
        Dim lNewTS As atcData.atcTimeseries
        ' Divides only when the divisor is neither 1 nor near zero, so sediment values are divided
        ' by 2000 and other constituents are used as given.
        If lMult <> 1.0 AndAlso Math.Abs(lMult) > 1.0E-30 Then
            ' In the Else branch lNewTS is aSustainTs itself, so the TSTYPE set below also applies
            ' to the caller's series.
            lNewTS = aSustainTs / lMult
        Else
            lNewTS = aSustainTs
        End If
        ' TSTYPE is the first four characters of the constituent name; for example, flow stays
        ' flow and sediment becomes sedi. AddSustainTimeseriesAsExtSource uses it as the source
        ' member and to choose the transform.
        lNewTS.Attributes.SetValue("TSTYPE", atcUtility.modString.SafeSubstring(aConName, 0, 4))
        ' The series is added before any connection is built, because
        ' AddSustainTimeseriesAsExtSource reads the ID attribute it holds as the source volume id.
        aWDMToSaveIn.AddDataSet(lNewTS, atcData.atcDataSource.EnumExistAction.ExistRenumber)
        Dim lBMPID As Integer
        Dim lRchresId As Integer
        ' Underscores are turned into spaces because GetBmpracRchIds splits on a space. When there
        ' is no BMPRAC id but there is a reach id, the BMPRAC id is taken to equal the reach id,
        ' as AddBmp assigns.
        clsSpecificationFile.GetBmpracRchIds(aSubbasin.Replace("_", " "), " ", lBMPID, lRchresId)
        If lBMPID < 0 AndAlso lRchresId > 0 Then
            lBMPID = lRchresId
        End If
        ' Every connection added here targets the reach. The BMPRAC id only selects which fraction
        ' tables change.
        Dim lTargetRchId As Integer = lRchresId
        Dim lTargetGroup As String = "INFLOW"
        Dim lTargetMember As String = ""
        Dim lTargetSub1 As Integer = 0
        Dim lTargetSub2 As Integer = 0
        Dim lMultFact As Double = 1.0
        ' Can be Nothing; SetBmpRemoval then returns False and nothing is set.
        Dim lCurBmp As atcUCI.HspfOperation = UCIFile.OpnBlks("BMPRAC").OperFromID(lBMPID)
        If aConName = "flow" Then
            lTargetMember = "IVOL"
            ' Flow uses the fixed factor 0.0826 on its single IVOL connection, and the BMPRAC's
            ' volume fraction is set to 1.0.
            lMultFact = 0.0826
            AddSustainTimeseriesAsExtSource(lNewTS, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
            SetBmpRemoval(lCurBmp, "FLOW", 1.0)
        ElseIf aConName = "heat" OrElse aConName = "Temp" Then
            lTargetMember = "IHEAT"
            AddSustainTimeseriesAsExtSource(lNewTS, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
        ElseIf aConName = "sediment" OrElse aConName = "SED" Then
            ' Example: aPSand 0.2, aPSilt 0.5 and aPClay 0.3 give three ISED connections with
            ' subscripts 1, 2 and 3 and those factors, all reading the same series. The BMPRAC's
            ' sediment fraction is then set to 0.999 in all three classes through SSED:4.
            lTargetMember = "ISED"
            lTargetSub1 = 1
            lMultFact = aPSand
            AddSustainTimeseriesAsExtSource(lNewTS, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
            lTargetSub1 = 2
            lMultFact = aPSilt
            AddSustainTimeseriesAsExtSource(lNewTS, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
            lTargetSub1 = 3
            lMultFact = aPClay
            AddSustainTimeseriesAsExtSource(lNewTS, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
            SetBmpRemoval(lCurBmp, "SSED:4", 0.999)
        ElseIf aConName = "dissolved oxygen" Then
            lTargetMember = "OXIF"
            lTargetSub1 = 1
            AddSustainTimeseriesAsExtSource(lNewTS, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
            SetBmpRemoval(lCurBmp, "DOX", 1.0)
        ElseIf aConName = "biochemical oxygen demand" OrElse aConName = "CBOD" Then
            lTargetMember = "OXIF"
            lTargetSub1 = 2
            AddSustainTimeseriesAsExtSource(lNewTS, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
            SetBmpRemoval(lCurBmp, "BOD", 1.0)
        ElseIf aConName = "dissolved nitrate" OrElse aConName = "NO3N" Then
            lTargetMember = "NUIF1"
            lTargetSub1 = 1
            AddSustainTimeseriesAsExtSource(lNewTS, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
            SetBmpRemoval(lCurBmp, "DNUST", 1.0)
        ElseIf aConName = "total ammonia" OrElse aConName = "NH3N" Then
            lTargetMember = "NUIF1"
            lTargetSub1 = 2
            AddSustainTimeseriesAsExtSource(lNewTS, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
            SetBmpRemoval(lCurBmp, "DNUST:2", 1.0)
        ElseIf aConName = "dissolved nitrite" Then
            lTargetMember = "NUIF1"
            lTargetSub1 = 3
            AddSustainTimeseriesAsExtSource(lNewTS, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
        ElseIf aConName = "dissolved orthophosphate" OrElse aConName = "ORTHOP" Then
            lTargetMember = "NUIF1"
            lTargetSub1 = 4
            AddSustainTimeseriesAsExtSource(lNewTS, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
            SetBmpRemoval(lCurBmp, "DNUST:4", 1.0)
        ElseIf aConName = "ammonia adsorbed to sediment" Then
            ' Adsorbed ammonia and phosphate use the same class split: MemSub1 is the class, and
            ' MemSub2 1 selects ammonia while 2 selects phosphate.
            lTargetMember = "NUIF2"
            lTargetSub1 = 1
            lTargetSub2 = 1
            lMultFact = aPSand
            AddSustainTimeseriesAsExtSource(lNewTS, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
            lTargetMember = "NUIF2"
            lTargetSub1 = 2
            lTargetSub2 = 1
            lMultFact = aPSilt
            AddSustainTimeseriesAsExtSource(lNewTS, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
            lTargetMember = "NUIF2"
            lTargetSub1 = 3
            lTargetSub2 = 1
            lMultFact = aPClay
            AddSustainTimeseriesAsExtSource(lNewTS, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
        ElseIf aConName = "phosphate adsorbed to sediment" Then
            lTargetMember = "NUIF2"
            lTargetSub1 = 1
            lTargetSub2 = 2
            lMultFact = aPSand
            AddSustainTimeseriesAsExtSource(lNewTS, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
            lTargetMember = "NUIF2"
            lTargetSub1 = 2
            lTargetSub2 = 2
            lMultFact = aPSilt
            AddSustainTimeseriesAsExtSource(lNewTS, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
            lTargetMember = "NUIF2"
            lTargetSub1 = 3
            lTargetSub2 = 2
            lMultFact = aPClay
            AddSustainTimeseriesAsExtSource(lNewTS, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
        ElseIf aConName = "phytoplankton" Then
            lTargetMember = "PKIF"
            lTargetSub1 = 1
            AddSustainTimeseriesAsExtSource(lNewTS, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
            SetBmpRemoval(lCurBmp, "PHYCLA", 1.0)
        ElseIf aConName = "zooplankton" Then
            lTargetMember = "PKIF"
            lTargetSub1 = 2
            AddSustainTimeseriesAsExtSource(lNewTS, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
        ElseIf aConName = "ORGN" OrElse aConName = "dead refractory organic nitrogen" Then
            lTargetMember = "PKIF"
            lTargetSub1 = 3
            AddSustainTimeseriesAsExtSource(lNewTS, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
            SetBmpRemoval(lCurBmp, "PKST3:4", 1.0)
        ElseIf aConName = "ORGP" OrElse aConName = "dead refractory organic phosphorus" Then
            lTargetMember = "PKIF"
            lTargetSub1 = 4
            AddSustainTimeseriesAsExtSource(lNewTS, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
            SetBmpRemoval(lCurBmp, "PKST3:5", 1.0)
        ElseIf aConName = "dead refractory organic carbon" Then
            lTargetMember = "PKIF"
            lTargetSub1 = 5
            AddSustainTimeseriesAsExtSource(lNewTS, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
        ElseIf aConName = "total inorganic carbon" Then
            lTargetMember = "PHIF"
            lTargetSub1 = 1
            AddSustainTimeseriesAsExtSource(lNewTS, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
        ElseIf aConName = "dissolved CO2" Then
            lTargetMember = "PHIF"
            lTargetSub1 = 1
            AddSustainTimeseriesAsExtSource(lNewTS, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
        Else  'DO THE WORK OF LOADING GQUALS or cons
            ' Fallback for names outside the fixed list. The reach's CONS-DATA and GQ-QALDATA
            ' tables are counted in the order Tables yields them, and the count at a match is the
            ' constituent or qual index.
            Dim lRchOper As atcUCI.HspfOperation = UCIFile.OpnBlks("RCHRES").OperFromID(lRchresId)

            Dim lTableName As String = ""
            Dim lcon As String = ""
            Dim lconno As Integer = 0
            Dim lgno As Integer = 0
            Dim lCTable As atcUCI.HspfTable
            For Each lCTable In lRchOper.Tables
                If lCTable.Name = "CONS-DATA" Then ' cons
                    lconno += 1
                    lcon = lCTable.Parms("CONID").Value
                    ' A constituent match adds one ICON connection at its index; no BMPRAC
                    ' fraction is set for constituents.
                    If lcon.Trim = aConName Then
                        lTargetMember = "ICON"
                        lTargetSub1 = lconno
                        AddSustainTimeseriesAsExtSource(lNewTS, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
                    End If
                ElseIf lCTable.Name = "GQ-QALDATA" Then  ' gqual
                    lgno += 1
                    lcon = lCTable.Parms("GQID").Value
                    If lcon = aConName Then
                        Dim lTsFromMasslink As atcData.atcTimeseries = Nothing
                        Dim lTsToMasslink As atcData.atcTimeseries = Nothing
                        ' Upstream loadings for this qual are weighted by each source's area into
                        ' the BMPRAC. Series whose Constituent attribute starts with SOQS are
                        ' summed into lTsToMasslink and all others into lTsFromMasslink. These
                        ' sums only set the dissolved share; the stored values come from lNewTS.
                        Dim lAreas As atcUtility.atcCollection = GetBmpAreas(lBMPID)
                        For Each lTs As atcData.atcTimeseries In GetLoadingTimeseries(lBMPID, aConName, Nothing)
                            ' Example: the location P:12 becomes the prefix P_12:, which matches
                            ' the GetBmpAreas key P_12:Forest. The search runs from the end, so
                            ' the last matching key wins, and a location with no key gets weight
                            ' 0.
                            Dim lLocation As String = lTs.Attributes.GetValue("Location").Replace(":", "_") & ":"
                            Dim lFrac As Double = 0 'a location with no area sends nothing
                            For lLocationIndex As Integer = lAreas.Count - 1 To 0 Step -1
                                If lAreas.Keys(lLocationIndex).ToString.StartsWith(lLocation) Then
                                    lFrac = lAreas.ItemByIndex(lLocationIndex)
                                    Exit For
                                End If
                            Next
                            Dim lMassLinkTS As atcData.atcTimeseries = lTs * lFrac

                            If lTs.Attributes.GetValue("Constituent").ToString.StartsWith("SOQS") Then
                                If lTsToMasslink Is Nothing Then
                                    lTsToMasslink = lMassLinkTS
                                Else
                                    lTsToMasslink += lMassLinkTS
                                End If
                            Else
                                If lTsFromMasslink Is Nothing Then
                                    lTsFromMasslink = lMassLinkTS
                                Else
                                    lTsFromMasslink += lMassLinkTS
                                End If
                            End If
                        Next
                        ' If either part has no upstream series, the whole result goes to the
                        ' dissolved IDQAL input without a split.
                        If lTsToMasslink Is Nothing OrElse lTsFromMasslink Is Nothing Then
                            'Add all to one timeseries if one is missing
                            lTargetMember = "IDQAL"
                            lTargetSub1 = lgno
                            AddSustainTimeseriesAsExtSource(lNewTS, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
                        Else
                            ' The clones supply arrays of the right length with the same dates;
                            ' their values are overwritten step by step below.
                            Dim lTsDissolved As atcData.atcTimeseries = lTsFromMasslink.Clone
                            Dim lTsAdsorbed As atcData.atcTimeseries = lTsToMasslink.Clone
                            ' The dissolved share at each step is dissolved / (dissolved +
                            ' adsorbed) from the upstream loadings, used only when sediment at
                            ' that step passes the threshold; otherwise the step stays fully
                            ' dissolved. Example: upstream values 3 and 1 with a result of 8 give
                            ' a share of 0.75, so 6 is dissolved and 2 adsorbed.
                            For lIndexIntoTS As Integer = 1 To lTsDissolved.numValues
                                Dim lFraction As Double = 1.0
                                ' Without a sediment series every step stays fully dissolved, and
                                ' the user is told once per constituent through the static
                                ' AlreadyWarned list.
                                If aSedimentTS Is Nothing Then
                                    If Not AlreadyWarned.Contains(aConName) Then
                                        Logger.Msg("Sediment data was not found when splitting " & aConName & " into dissolved and adsorbed.", MsgBoxStyle.OkOnly)
                                        AlreadyWarned.Add(aConName)
                                    End If
                                Else
                                    If aSedimentTS.Value(lIndexIntoTS) / 2000 > 0.0000001 Then
                                        Dim lDissolvedValue As Double = lTsDissolved.Value(lIndexIntoTS)
                                        If Math.Abs(lDissolvedValue) > 1.0E-30 Then
                                            Dim lTotalValue As Double = lDissolvedValue + lTsAdsorbed.Value(lIndexIntoTS)
                                            If Math.Abs(lTotalValue) > 1.0E-30 Then
                                                lFraction = lDissolvedValue / lTotalValue
                                            End If
                                        End If
                                    End If
                                End If
                                lTsDissolved.Value(lIndexIntoTS) = lFraction * lNewTS.Value(lIndexIntoTS)
                                lTsAdsorbed.Value(lIndexIntoTS) = (1.0 - lFraction) * lNewTS.Value(lIndexIntoTS)
                            Next
                            ' Both split series are stored first, so they hold ids before they are
                            ' wired in as sources.
                            aWDMToSaveIn.AddDataSet(lTsDissolved, atcData.atcDataSource.EnumExistAction.ExistRenumber)
                            aWDMToSaveIn.AddDataSet(lTsAdsorbed, atcData.atcDataSource.EnumExistAction.ExistRenumber)
                            lTargetMember = "IDQAL"
                            lTargetSub1 = lgno
                            AddSustainTimeseriesAsExtSource(lTsDissolved, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)

                            ' The adsorbed part feeds ISQAL for this qual three times, with the
                            ' sand, silt and clay fractions as factors, as in the sediment case.
                            lTargetMember = "ISQAL"
                            lTargetSub1 = 1
                            lTargetSub2 = lgno
                            lMultFact = aPSand
                            AddSustainTimeseriesAsExtSource(lTsAdsorbed, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
                            lTargetMember = "ISQAL"
                            lTargetSub1 = 2
                            lTargetSub2 = lgno
                            lMultFact = aPSilt
                            AddSustainTimeseriesAsExtSource(lTsAdsorbed, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
                            lTargetMember = "ISQAL"
                            lTargetSub1 = 3
                            lTargetSub2 = lgno
                            lMultFact = aPClay
                            AddSustainTimeseriesAsExtSource(lTsAdsorbed, lMultFact, lTargetRchId, lTargetGroup, lTargetMember, lTargetSub1, lTargetSub2)
                        End If
                        ' The removal name DQAL or DQAL:n selects GQ-FRAC or GQ-FRAC:n in
                        ' SetBmpRemoval, which also creates a missing table on every BMPRAC.
                        lTableName = "DQAL"
                        If lgno > 1 Then lTableName &= ":" & CStr(lgno)
                        SetBmpRemoval(lCurBmp, lTableName, 1.0)
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>Add connector </summary>
    Public Sub AddSustainTimeseriesAsExtSource(ByVal aTs As atcData.atcTimeseries,
                                               ByVal aMfact As Double, ByVal aTargetId As Integer, _
                                               ByVal aTargetGroup As String, ByVal aTargetMember As String, _
                                               ByVal aTargetSub1 As Integer, ByVal aTargetSub2 As Integer)
        ' Adds a type 1 connection from the FILES volume holding aTs to the given group, member
        ' and subscripts of RCHRES aTargetId, with factor aMfact. The source volume id is the
        ' series' ID and the member is its TSTYPE. The transform follows from the series' time
        ' unit compared with the run step, and the connection is added to the model's Connections
        ' and the reach's Sources.
        Dim lTscode As Integer
        Dim lTstype As String = ""
        Dim lTran As String = ""
        Dim lId As Integer = 0
        Dim lDataFileName As String = ""
        ' With no series, the time unit defaults to a day, and the id, type and file name stay 0
        ' or empty.
        If aTs Is Nothing Then
            lTscode = atcUtility.atcTimeUnit.TUDay
        Else
            lId = aTs.Attributes.GetValue("ID")
            lTstype = aTs.Attributes.GetValue("TSTYPE")
            lTscode = aTs.Attributes.GetValue("tu", atcUtility.atcTimeUnit.TUDay)
            lDataFileName = aTs.Attributes.GetValue("Data Source")

        End If

        ' FLOW series pass through with SAME. For other series, the run's default unit is an hour,
        ' or a day when the sequence Delt is 1440, and a larger atcTimeUnit value counts as a
        ' longer unit. A coarser series gets DIV, an equal one SAME and a finer one SUM; for
        ' example, a daily series in an hourly run gets DIV.
        If lTstype.ToUpper = "FLOW" Then
            lTran = "SAME"
        Else
            'set the transform code based on the DELT, and the tcode of the source
            Dim ltdefcode As Integer = atcUtility.atcTimeUnit.TUHour
            If UCIFile.OpnSeqBlock.Delt = 1440 Then
                ltdefcode = atcUtility.atcTimeUnit.TUDay
            End If
            If lTscode > ltdefcode Then
                lTran = "DIV"
            ElseIf lTscode = ltdefcode Then
                lTran = "SAME"
            ElseIf lTscode < ltdefcode Then
                lTran = "SUM"
            End If
        End If
        ' A placeholder name keeps the lookup below from working with an empty name; it matches no
        ' FILES entry unless one has that exact name.
        If String.IsNullOrWhiteSpace(lDataFileName) Then
            lDataFileName = "NoFileName.wdm"
        End If

        lDataFileName = atcUtility.modFile.FilenameNoPath(lDataFileName).ToUpper

        Dim lSourceFromPath As String = ""

        Dim lFBlock As atcUCI.HspfFilesBlk = UCIFile.FilesBlock
        For lFileIndex As Integer = 1 To lFBlock.Count
            ' Matched on the file name without its folder and without regard to case, so a source
            ' opened from any folder still maps to its FILES entry. That entry's Typ becomes the
            ' source volume name, which stays empty when nothing matches.
            If atcUtility.modFile.FilenameNoPath(lFBlock.Value(lFileIndex).Name.Trim).ToUpper = lDataFileName Then
                lSourceFromPath = lFBlock.Value(lFileIndex).Typ
                Exit For
            End If
        Next

        Dim lTargetOper As atcUCI.HspfOperation = UCIFile.OpnBlks("RCHRES").OperFromID(aTargetId)

        Dim lNewConnection As New atcUCI.HspfConnection
        lNewConnection.Uci = UCIFile
        lNewConnection.Typ = 1
        lNewConnection.Source.VolName = lSourceFromPath
        lNewConnection.Source.VolId = lId
        lNewConnection.Source.Member = lTstype
        ' Source MemSub1 is fixed at 1 and the unit system at ENGL for every connection added
        ' here.
        lNewConnection.Source.MemSub1 = 1
        lNewConnection.Ssystem = "ENGL"
        lNewConnection.Sgapstrg = ""
        lNewConnection.MFact = aMfact
        lNewConnection.Tran = lTran
        lNewConnection.Target.VolName = "RCHRES"
        lNewConnection.Target.VolId = aTargetId
        lNewConnection.Target.Group = aTargetGroup
        lNewConnection.Target.Member = aTargetMember
        lNewConnection.Target.MemSub1 = aTargetSub1
        lNewConnection.Target.MemSub2 = aTargetSub2
        lNewConnection.Comment = ""
        lNewConnection.Target.Opn = lTargetOper
        ' Only the model's list and the reach's Sources receive the connection, because there is
        ' no source operation to register it with.
        UCIFile.Connections.Add(lNewConnection)
        lTargetOper.Sources.Add(lNewConnection)
    End Sub

    ''' <summary>
    ''' Returns the trimmed FILES name of the WDM that reach outputs go to. It is decided by the
    ''' first reach target connection whose volume name starts with WDM and has a FILES entry of
    ''' that Typ. Returns an empty string when none is found.
    ''' </summary>
    Public Function GetExtTargetsWDM() As String
        Dim lVolName As String = ""
        For Each lOper As atcUCI.HspfOperation In UCIFile.OpnBlks("RCHRES").Ids
            For Each lConnection As atcUCI.HspfConnection In lOper.Targets
                If lConnection.Target.VolName.StartsWith("WDM") Then
                    lVolName = lConnection.Target.VolName
                    'get the file name and return that
                    Dim lFBlock As atcUCI.HspfFilesBlk = UCIFile.FilesBlock
                    For lFileIndex As Integer = 1 To lFBlock.Count
                        If lFBlock.Value(lFileIndex).Typ = lVolName Then
                            Return lFBlock.Value(lFileIndex).Name.Trim
                        End If
                    Next
                End If
            Next
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Returns the FILES name of the volume that supplies the first PREC met segment record found
    ''' across reaches, or an empty string when there is none.
    ''' </summary>
    Public Function GetMetWDM() As String
        Dim lVolName As String = ""
        'loop through the met segment records of the reaches
        For Each lOper As atcUCI.HspfOperation In UCIFile.OpnBlks("RCHRES").Ids
            For Each lMetSeg As atcUCI.HspfMetSegRecord In lOper.MetSeg.MetSegRecs
                If lMetSeg.Name = "PREC" Then
                    lVolName = lMetSeg.Source.VolName
                    'get the file name and return that
                    Dim lFBlock As atcUCI.HspfFilesBlk = UCIFile.FilesBlock
                    For lFileIndex As Integer = 1 To lFBlock.Count
                        If lFBlock.Value(lFileIndex).Typ = lVolName Then
                            Return lFBlock.Value(lFileIndex).Name.Trim
                        End If
                    Next
                End If
            Next
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Points the FILES entry of the first PREC volume found at aNewMetWDMFileName; only that entry
    ''' changes. Nothing changes when there is no PREC record or no matching entry.
    ''' </summary>
    Public Sub SetMetWDM(ByVal aNewMetWDMFileName As String)
        Dim lVolName As String = ""
        'loop through the met segment records of the reaches
        For Each lOper As atcUCI.HspfOperation In UCIFile.OpnBlks("RCHRES").Ids
            For Each lMetSeg As atcUCI.HspfMetSegRecord In lOper.MetSeg.MetSegRecs
                If lMetSeg.Name = "PREC" Then
                    lVolName = lMetSeg.Source.VolName
                    'set the file name
                    Dim lFBlock As atcUCI.HspfFilesBlk = UCIFile.FilesBlock
                    For lFileIndex As Integer = 1 To lFBlock.Count
                        If lFBlock.Value(lFileIndex).Typ = lVolName Then
                            lFBlock.Value(lFileIndex).Name = aNewMetWDMFileName
                            Return
                        End If
                    Next
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns the source VolId of the first met segment record named aMemberName on reach
    ''' aRchresID, or 0 when the reach or the record is absent.
    ''' </summary>
    Public Function GetDSNFromSubbasinID(ByVal aMemberName As String, ByVal aRchresID As Integer) As Integer

        For Each lOper As atcUCI.HspfOperation In UCIFile.OpnBlks("RCHRES").Ids
            If lOper.Id = aRchresID Then
                For Each lMetSeg As atcUCI.HspfMetSegRecord In lOper.MetSeg.MetSegRecs
                    If lMetSeg.Name = aMemberName Then
                        Return lMetSeg.Source.VolId
                    End If
                Next
            End If
        Next
        Return 0
    End Function

End Module

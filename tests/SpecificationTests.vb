Imports atcUtility
Imports belraRen
Imports MapWinUtility
Imports Xunit

Public Class SpecificationTests
    ''' <summary>Points the program at a copy of the sample model and BMP database, as the new-specification wizard does.</summary>
    Friend Shared Function UseSampleModel() As String
        ' Each test works in its own fresh copy, so it can rewrite the model file without touching
        ' the shared sample or other tests.
        Dim lFolder As String = CopyToNewFolder()
        ' The model path and BMP spreadsheet are shared settings that later specification calls
        ' read, so every test calls this helper before anything else.
        modUCI.UCIFilename = IO.Path.Combine(lFolder, "sample.uci")
        ModuleUtility.BMPSpreadsheet = New clsBMPSpreadsheet(IO.Path.Combine(lFolder, "BMPDatabase.xlsx"))
        Return lFolder
    End Function

    ''' <summary>A specification for subbasin 12 with both BMPs, SED and NO3N, optimizing SED, as the wizard's Save writes it.</summary>
    Friend Shared Function WriteSampleSpecification(ByVal aSaveAs As String) As String
        Dim lSubbasins As New atcCollection
        lSubbasins.Add("12")
        ' The arguments are the optimize row (subbasin, BMP and constituent, with "all" for the
        ' first two), two constituent lists, the BMP names, then 20 and False.
        Return clsSpecificationFile.WriteNew(aSaveAs, lSubbasins, New List(Of String()) From {New String() {"all", "all", "SED"}}, _
                                             New List(Of String) From {"NO3N", "SED"}, New List(Of String) From {"NO3N", "SED"}, _
                                             New List(Of String) From {"BioRetention", "GrassSwale"}, 20, False)
    End Function

    <Theory>
    <InlineData(".txt")>
    <InlineData(".xlsx")>
    Public Sub NewSpecificationReadsBack(ByVal aExtension As String)
        ' The theory runs once for the text file and once for the workbook, and expects identical
        ' rows back from both.
        Dim lFolder As String = UseSampleModel()
        Dim lSaved As String = WriteSampleSpecification(IO.Path.Combine(lFolder, "sample.bmpspec" & aExtension))
        ' On success WriteNew returns the path it saved to.
        Assert.Equal(IO.Path.Combine(lFolder, "sample.bmpspec" & aExtension), lSaved)

        Dim lSpec As New clsSpecificationFile(lSaved)
        ' ReadSubbasins yields numbers, so the values are boxed to compare against the integer 12.
        Assert.Equal({12}, lSpec.ReadSubbasins.Cast(Of Object).ToArray)
        ' The first two columns are dropped and the next eight joined with "|", so each row is
        ' matched whole; empty trailing fields show up as bare separators.
        Dim lRows As List(Of String) = lSpec.ReadSection("BMPs", "12").Select(Function(aRow) String.Join("|", aRow.Skip(2).Take(8))).ToList
        Assert.Contains("BioRetention|I_101:Urban|20|20|0|40|4|", lRows) 'MaxBMPUnits 20 ac / 0.5 ac a unit
        Assert.Contains("BioRetention|P_101:Forest|50|50|0|100|10|", lRows) 'shared with the swale
        Assert.Contains("GrassSwale|I_101:Urban|0|0|0|0|1|Unsuitable BMP/LU combination", lRows)
        Assert.Contains("Reach Total|P_101:Forest|100|100|100|||", lRows)
        ' Find returns Nothing if there is no SED row, which makes the next assertion fail.
        Dim lSED As List(Of String) = lSpec.ReadSection("Constituents", "12").Find(Function(aRow) aRow(2) = "SED")
        Assert.Equal({"0.4", "0.05", "0.55", "0.4"}, lSED.Skip(7).Take(4).ToArray) 'removal from SED-FRAC, partitions from the mass-link
        ' The Optimize section is read without a subbasin key, and its row at index 1 is checked
        ' after skipping that row's first field.
        Assert.Equal({"all", "all", "SED", "2000-01-01", "2000-01-11"}, lSpec.ReadSection("Optimize", Nothing)(1).Skip(1).Take(5).ToArray)
    End Sub

    <Fact>
    Public Sub AvailableLandsLimitUnitsToWholeUnitsThatFit()
        Dim lFolder As String = UseSampleModel()
        'the urban land drains 0.3 ac, too little for one BioRetention unit of 0.5 ac
        IO.File.WriteAllText(modUCI.UCIFilename, IO.File.ReadAllText(modUCI.UCIFilename).Replace("IMPLND 101                        20.0", "IMPLND 101                         0.3"))
        Dim lAvailableLands As New atcTableDelimited 'subbasin, land, its name, available acres, BMPs
        For Each lRow As String() In {New String() {"12", "P_101", "Forest", "0.09", "*"}, New String() {"12", "I_101", "Urban", "0.05", "BioRetention"}}
            ' Each row is written into a new record, and its five fields are filled by 1-based
            ' field index.
            lAvailableLands.CurrentRecord += 1
            For lField As Integer = 1 To 5
                lAvailableLands.Value(lField) = lRow(lField - 1)
            Next
        Next
        ' The table is rewound to its first record so reading it starts there, not at the last row
        ' written.
        lAvailableLands.CurrentRecord = 1
        Dim lSubbasins As New atcCollection
        lSubbasins.Add("12")
        Dim lSpec As New clsSpecificationFile(clsSpecificationFile.WriteNew(IO.Path.Combine(lFolder, "lands.bmpspec.txt"), lSubbasins, Nothing, New List(Of String) From {"SED"}, _
                                              New List(Of String) From {"SED"}, New List(Of String) From {"BioRetention", "GrassSwale"}, 20, False, lAvailableLands))
        Dim lRows As List(Of String) = lSpec.ReadSection("BMPs", "12").Select(Function(aRow) String.Join("|", aRow.Skip(2).Take(6))).ToList
        ' The forest row reports 0.045 of its 0.09 available acres for the swale.
        Assert.Contains("GrassSwale|P_101:Forest|50|0.045|0|1", lRows) '0.045 ac holds 1.96 swales of 0.023 ac
        ' The urban row keeps the 0.3 ac drainage from the edited model but gets zero units, since
        ' no whole 0.5 ac unit fits.
        Assert.Contains("BioRetention|I_101:Urban|0.3|0|0|0", lRows)
    End Sub

    <Theory>
    <InlineData(".txt")>
    <InlineData(".xlsx")>
    Public Sub NoBMPLandUseAsksWhetherThisIsABaseRun(ByVal aExtension As String)
        Dim lFolder As String = UseSampleModel()
        modUCI.UCIFilename = IO.Path.Combine(lFolder, "nobmp.uci") 'no land drains to a BMPRAC
        Dim lSubbasins As New atcUtility.atcCollection
        lSubbasins.Add("12")
        ' The queued answer replies to the question WriteNew asks when no land drains to a BMP.
        ' With "No", it returns a message instead of a path.
        Logger.Answers.Enqueue("No")
        Dim lAnswer As String = clsSpecificationFile.WriteNew(IO.Path.Combine(lFolder, "base.bmpspec" & aExtension), lSubbasins, Nothing, _
                                  New List(Of String) From {"SED"}, New List(Of String) From {"SED"}, New List(Of String) From {"BioRetention"}, 20, False)
        Assert.StartsWith("Could not save Specification File", lAnswer)

        Logger.Answers.Enqueue("Yes")
        lAnswer = clsSpecificationFile.WriteNew(IO.Path.Combine(lFolder, "base.bmpspec" & aExtension), lSubbasins, Nothing, _
                                  New List(Of String) From {"SED"}, New List(Of String) From {"SED"}, New List(Of String) From {"BioRetention"}, 20, False)
        Dim lSpec As New clsSpecificationFile(lAnswer)
        ' Accepted as a base run, the file has no BMP rows and a single constituent row.
        Assert.Empty(lSpec.ReadBMPIDs("12"))
        Assert.Single(lSpec.ReadSection("Constituents", "12"))
        ' An empty queue shows that the question was asked on both calls.
        Assert.Empty(Logger.Answers)
    End Sub
End Class

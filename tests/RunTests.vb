Imports atcUtility
Imports belraRen
Imports MapWinUtility
Imports Xunit

''' <summary>The jobs of the run window, through the calls its buttons make, on the sample model.</summary>
Public Class RunTests
    ''' <summary>Writes the sample specification and its SUSTAINOPT inputs as Write .inp does; returns the run folder.</summary>
    Friend Shared Function WriteSampleInputs(ByRef aSpec As clsSpecificationFile) As String
        Dim lFolder As String = SpecificationTests.UseSampleModel()
        NewMainForm.Dispose() 'registers the data plugins
        aSpec = New clsSpecificationFile(SpecificationTests.WriteSampleSpecification(IO.Path.Combine(lFolder, "sample.bmpspec.txt")))
        aSpec.CompileResults = 0
        aSpec.OptimizationMode = 2
        Dim lRunFolder As String = IO.Path.Combine(lFolder, "sample_Run")
        Assert.True(aSpec.WriteInputTextFiles(aSpec.ReadSubbasins, True, lRunFolder))
        Return lRunFolder
    End Function

    <Fact>
    Public Sub WriteInputsWritesCardsAndLandTimeseries()
        Dim lSpec As clsSpecificationFile = Nothing
        Dim lRunFolder As String = WriteSampleInputs(lSpec)
        Dim lInp() As String = IO.File.ReadAllLines(IO.Path.Combine(lRunFolder, "12", "12.inp"))
        Dim lCards As List(Of String) = lInp.Where(Function(aLine) aLine Like "c[78]## *").Select(Function(aLine) aLine.Substring(1, 3)).ToList
        Assert.Equal({"700", "705", "710", "715", "725", "735", "765", "790", "795", "800", "805", "810", "815"}, lCards.ToArray)
        Assert.Contains("2000" & vbTab & "1" & vbTab & "10", lInp) 'end date from the model
        Assert.Contains("2" & vbTab & "SED" & vbTab & "2000" & vbTab & "0" & vbTab & "0" & vbTab & "0.0" & vbTab & "0.0" & vbTab & "0.0", lInp)
        Assert.Contains("2" & vbTab & "BioRetention_P_101" & vbTab & "BIORETENTION" & vbTab & "50" & vbTab & "0" & vbTab & "0.5" & vbTab & "1" & vbTab & "0", lInp)
        Assert.Contains("1" & vbTab & "NUMUNIT" & vbTab & "0" & vbTab & "40" & vbTab & "4", lInp)
        Assert.Contains("1000" & vbTab & "2" & vbTab & "1" & vbTab & "-99" & vbTab & "-99" & vbTab & "1" & vbTab & "0" & vbTab & "100" & vbTab & "SED_AAL_%", lInp)

        Dim lLand() As String = IO.File.ReadAllLines(IO.Path.Combine(lRunFolder, "12", "Input", "Timeseries_P_101.txt"))
        Assert.Equal("Year" & vbTab & "Month" & vbTab & "Day" & vbTab & "Hour" & vbTab & "Minute" & vbTab & "PERO" & vbTab & "AGWI" & vbTab & "POQUAL-NO3" & vbTab & "SOSED", lLand(2))
        Assert.Equal(3 + 240, lLand.Length) 'hourly over the ten days of the model
        Assert.True(IO.File.Exists(IO.Path.Combine(lRunFolder, "12", "Input", "CLIMATE.txt")))
    End Sub
End Class

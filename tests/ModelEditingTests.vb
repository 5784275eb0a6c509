Imports belraRen
Imports Xunit

Public Class ModelEditingTests
    <Fact>
    Public Sub AddedBmpAreaAndRemovalAreSavedAndReadBack()
        ' Edits and saves happen in a fresh copy of the sample data, so no other test sees the
        ' changed model.
        Dim lFolder As String = CopyToNewFolder()
        modUCI.UCIFilename = IO.Path.Combine(lFolder, "nobmp.uci")
        Assert.Null(modUCI.GetBMP(12))
        Assert.Equal(120, modUCI.GetTotalArea(12))

        modUCI.AddBmp(modUCI.UCIFile, 12)
        Assert.Equal(25, modUCI.SetBmpAreaPercent("PERLND", 101, 12, 12, 25))
        Assert.True(modUCI.SetBmpRemoval(modUCI.GetBMP(12), "SED", 0.6))
        Dim lSaved As String = IO.Path.Combine(lFolder, "edited.uci")
        modUCI.SaveUciFileAs(lSaved)

        ' The checks after this point are made against the saved file, so they cover what
        ' SaveUciFileAs wrote and not only the edit.
        modUCI.UCIFilename = lSaved
        Assert.Equal(0.6, modUCI.GetBmpRemoval(modUCI.GetBMP(12), "SED"))
        Assert.Equal(0, modUCI.GetBmpRemoval(modUCI.GetBMP(12), "NO3N"))
        Assert.Equal(25, modUCI.GetBmpAreas(12).ItemByKey("P_101:Forest"))
        Assert.Equal(95, modUCI.GetTotalArea(12)) 'what is left to flow straight to the reach
        ' The 25 routed through the BMP and the 95 still going to the reach add back up to the 120
        ' checked before the edit.
        Assert.Equal(25, modUCI.GetTotalBmpArea(12))
        Assert.Equal({"NO3N", "SED"}, modUCI.GetConstituents.ToArray) 'found through the new BMPRAC's mass-link
    End Sub
End Class

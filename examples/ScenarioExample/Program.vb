Imports PostProcessorData

''' <summary>
''' Opens a compiled folder (the Compiled folder that "Compile inputs for the BMP processor" writes),
''' builds its watershed and prints the subbasins, their land uses and the BMP effectiveness.
''' </summary>
Module Program
    Sub Main(ByVal aArgs() As String)
        Dim lScenario As New clsPostProcessorScenario
        lScenario.Open(aArgs(0))
        lScenario.SetupWatershed()
        For Each lSubbasin As clsSubbasin In lScenario.Watershed.Subbasins
            Console.WriteLine("Subbasin " & lSubbasin.ID)
            For Each lLanduse As clsLanduse In lSubbasin.Landuses
                Console.WriteLine("  " & lLanduse.sID & " " & lLanduse.sType & ": " & lLanduse.Area & " ac")
                For Each lBMP As clsBMPSpec In lLanduse.BMPs
                    For Each lConstituent As clsConstituent In lBMP.Constituents
                        Console.WriteLine("    " & lBMP.Name & " removes " & _
                            lScenario.GetBMPEffectiveness(lSubbasin.ID, lLanduse.sID, lBMP.Name, lConstituent.Name) & _
                            " " & lConstituent.Name & " per unit")
                    Next
                Next
            Next
        Next
    End Sub
End Module

Imports atcUtility
Imports belraRen
Imports Xunit

Public Class BMPDatabaseTests
    <Fact>
    Public Sub ReadersAnswerFromTheDatabaseWorkbook()
        ' The spreadsheet is also assigned to ModuleUtility.BMPSpreadsheet, so code that reads
        ' that shared field during the card writing below uses this same workbook.
        Dim lDatabase As New clsBMPSpreadsheet(IO.Path.Combine(CopyToNewFolder, "BMPDatabase.xlsx"))
        ModuleUtility.BMPSpreadsheet = lDatabase
        With lDatabase
            Assert.Equal({"BioRetention", "GrassSwale"}, .GetBMPNames.ToArray) 'the junction is no BMP
            Assert.Equal({"SED", "NO3N"}, .GetConstituentNames.ToArray)
            ' GetColumnValue takes a card number, the column to match, the value to look for and
            ' the column to return, and answers with a string; "bmpname" and "BIORETENTION" still
            ' find BioRetention, so the expected result depends on names and values matching
            ' without regard to case.
            Assert.Equal("0.5", .GetColumnValue(715, "bmpname", "BIORETENTION", "DDAREA"))
            ' The card can also be given as an eColumn value rather than a plain number.
            Assert.Equal("15000", .GetColumnValue(clsBMPSpreadsheet.eColumn.ConstantCost, "cBMPSITE", "BR", "ConstantCost"))
            ' Footprint is in acres: 20 x 40 = 800 square feet, divided by 43560 square feet per
            ' acre, is about 0.018365.
            Assert.Equal(20 * 40 / 43560, .GetBMPFootprint("BioRetention"), 9)
            Assert.Equal(10 * 100 / 43560, .GetBMPFootprint("GrassSwale"), 9) 'a swale's size is on card 735
            ' Entries read BMP:land type letter:land use; Nothing selects every BMP, and a list
            ' keeps only the BMPs it names.
            Assert.Equal({"BioRetention:P:Forest", "BioRetention:I:Urban", "GrassSwale:P:Forest"}, .GetBMP_Landuse(Nothing).ToArray)
            Assert.Equal({"GrassSwale:P:Forest"}, .GetBMP_Landuse(New List(Of String) From {"GrassSwale"}).ToArray)
            ' Each train entry pairs a BMP with the one after the colon; GrassSwale has nothing
            ' after its colon.
            Assert.Equal({"BioRetention:GrassSwale", "GrassSwale:"}, .GetBMP_Trains(Nothing).ToArray)

            Dim lCardFile As String = IO.Path.GetTempFileName
            Dim lBMPIDs As New atcCollection
            lBMPIDs.Add("SW_P_101")
            lBMPIDs.Add("BR_P_101")
            lBMPIDs.Add("BR_I_101")
            Dim lConstituents As New atcCollection
            lConstituents.Add("NO3N")
            Using lWriter As New IO.StreamWriter(lCardFile)
                .WriteCard(765, lWriter, lBMPIDs, lConstituents)
            End Using
            ' Row numbers follow each ID's position in lBMPIDs, with SW_P_101 as 1, but the two
            ' BioRetention sites come first; each row holds the NO3N fraction of its BMP, 0.3 for
            ' BioRetention and 0.1 for GrassSwale.
            Assert.Equal({"c765 POLLUTANT REMOVAL FRACTION" & vbTab, "cBMPSITE" & vbTab & "NO3N", "2" & vbTab & "0.3", "3" & vbTab & "0.3", "1" & vbTab & "0.1", _
                          "c--------------------------------------------------------------------------------------------"}, IO.File.ReadAllLines(lCardFile))
            Dim lLabels As New atcCollection 'each ID labelled by its own name
            For Each lID As String In lBMPIDs
                lLabels.Add(lID, "Site" & lID)
            Next
            Using lWriter As New IO.StreamWriter(lCardFile)
                .WriteCard(765, lWriter, lBMPIDs, lConstituents, lLabels)
            End Using
            ' When labels are passed, each row starts with its label instead of the position
            ' number; Skip(2) passes the card heading and the column line.
            Assert.Equal({"SiteBR_P_101" & vbTab & "0.3", "SiteBR_I_101" & vbTab & "0.3", "SiteSW_P_101" & vbTab & "0.1"}, IO.File.ReadAllLines(lCardFile).Skip(2).Take(3).ToArray)
        End With
    End Sub

    <Fact>
    Public Sub MissingWorkbookSheetsAndCardsGiveEmptyAnswers()
        ' A workbook that does not exist makes every reader answer empty instead of failing,
        ' except GetWorksheetByName, which throws.
        Dim lDatabase As New clsBMPSpreadsheet(IO.Path.Combine(CopyToNewFolder, "NoSuchDatabase.xlsx"))
        Assert.Empty(lDatabase.GetBMPNames)
        Assert.Empty(lDatabase.GetConstituentNames)
        Assert.Empty(lDatabase.GetBMP_Landuse(Nothing))
        Assert.Empty(lDatabase.GetBMP_Trains(Nothing))
        Assert.Equal("", lDatabase.GetColumnValue(715, "BMPNAME", "BioRetention", "DDAREA"))
        Dim lException As Exception = Assert.ThrowsAny(Of Exception)(Function() lDatabase.GetWorksheetByName("BMP_Trains"))
        Assert.StartsWith("Did not find worksheet", lException.Message)

        lDatabase = New clsBMPSpreadsheet(IO.Path.Combine(CopyToNewFolder, "BMPDatabase.xlsx"))
        ' With the real workbook, an unknown card, column or key value each give an empty string.
        Assert.Equal("", lDatabase.GetColumnValue(999, "cBMPSITE", "BR", "DDAREA")) 'no such card
        Assert.Equal("", lDatabase.GetColumnValue(715, "cBMPSITE", "BR", "NoSuchColumn"))
        Assert.Equal("", lDatabase.GetColumnValue(715, "cBMPSITE", "XX", "DDAREA"))

        Using lBook As New ClosedXML.Excel.XLWorkbook(lDatabase.Filename)
            ' ClosedXML blanks row 4, column 3 of sheet 715 and saves, and a new instance reads
            ' the changed file.
            lBook.Worksheet("715").Cell(4, 3).Clear() 'GrassSwale has no BMP type
            lBook.Save()
        End Using
        ' A BMP whose type cell is empty is still listed, in the same order.
        Assert.Equal({"BioRetention", "GrassSwale"}, New clsBMPSpreadsheet(lDatabase.Filename).GetBMPNames.ToArray)
    End Sub
End Class

' Stand-in for atcHspfBinOut.atcTimeseriesFileHspfBinOut, an outside library that can't be had here.
' The real .hbn is a binary output file of an outside program. This stand-in reads the plain-text
' layout of the .wdm stand-in (atcWDM/atcDataSourceWDM.vb), one block per series:
'   DSN 1 2000/01/01 00:00 3 1      series number, start, time unit (3 = hour, 4 = day), units per step
'   Location=P:101                  operation: first letter of its name and its number (P:, I:, R:, B:)
'   CONS=PERO                       output member (PERO, SOSED, POQUAL-NO3 ... or SEGMENT, PET)
'   Constituent=PERO                constituent name (the column name of the SUSTAIN files)
'   0 0.01 0.2 ...                  values separated by blanks
' Read only; values are read from the file when first used.
Imports atcData

Namespace atcHspfBinOut
    Public Class atcTimeseriesFileHspfBinOut
        Inherits atcTimeseriesSource

        Friend Overrides ReadOnly Property FileExtension As String
            Get
                Return ".hbn"
            End Get
        End Property

        Public Overrides Function Open(ByVal aSpecification As String, Optional ByVal aAttributes As atcDataAttributes = Nothing) As Boolean
            Return atcWDM.atcDataSourceWDM.OpenFile(Me, aSpecification)
        End Function

        Friend Overrides Sub ReadData(ByVal aTs As atcTimeseries)
            atcWDM.atcDataSourceWDM.ReadValues(Me, aTs)
        End Sub
    End Class
End Namespace

Option Explicit On

''' <summary>A BMP's areas and costs per unit, and its load reductions where it treats a land use.</summary>
Public Class clsBMPSpec
    Public ID As Integer
    Public Name As String
    ''' <summary>Drainage area of one unit (ac)</summary>
    Public DDArea As Double
    ''' <summary>Footprint of one unit (ac)</summary>
    Public FootPrint As Double
    ''' <summary>Construction cost ($)</summary>
    Public Construction As Double
    ''' <summary>Operation and maintenance cost ($)</summary>
    Public OperationMaint As Double
    Public Landuse As clsLanduse
    Public Constituents As New List(Of clsConstituent)

    Public Function GetConstituent(ByVal aName As String) As clsConstituent
        Return Constituents.Find(Function(aConstituent) aConstituent.Name = aName)
    End Function

    ''' <summary>
    ''' A copy of the spec values for one land use. With aCopyConstituents False the copy starts
    ''' with no constituents; otherwise it lists this spec's constituents too.
    ''' </summary>
    Public Function Clone(ByVal aCopyConstituents As Boolean) As clsBMPSpec
        Dim lClone As clsBMPSpec = CType(MemberwiseClone(), clsBMPSpec)
        lClone.Landuse = Nothing
        If aCopyConstituents Then
            lClone.Constituents = New List(Of clsConstituent)(Constituents)
        Else
            lClone.Constituents = New List(Of clsConstituent)
        End If
        Return lClone
    End Function
End Class

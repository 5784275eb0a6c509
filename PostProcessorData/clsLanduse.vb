Option Explicit On

''' <summary>A land use of a subbasin: its areas, unit-area loads and the BMPs that treat it.</summary>
Public Class clsLanduse
    Public SubbasinID As Integer
    Public Subbasin As clsSubbasin
    ''' <summary>Land use code, such as P_101</summary>
    Public sID As String
    ''' <summary>Land use name</summary>
    Public sType As String
    ''' <summary>Drainage area (ac)</summary>
    Public Area As Double
    ''' <summary>Footprint area available for BMPs (ac)</summary>
    Public AreaBMP As Double
    Public Constituents As New List(Of clsConstituent)
    Public BMPs As New List(Of clsBMPSpec)

    Public Function GetConstituent(ByVal aName As String) As clsConstituent
        Return Constituents.Find(Function(aConstituent) aConstituent.Name = aName)
    End Function

    Public Function GetBMPByName(ByVal aName As String) As clsBMPSpec
        Return BMPs.Find(Function(aBMP) aBMP.Name = aName)
    End Function
End Class

Option Explicit On

''' <summary>
''' A constituent's load: per acre of a land use, as subbasin totals, or as the reduction one unit of
''' a BMP gives.
''' </summary>
Public Class clsConstituent
    Public Name As String
    Public Unit As String
    Public Landuse As clsLanduse
    Public LoadOriginalUnitArea As Double
    Public LoadCurrent As Double
    Public LoadTarget As Double
    Public UnitBMPLoadReduction As Double
End Class

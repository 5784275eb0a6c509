Option Explicit On

''' <summary>A subbasin with its land uses and its total loads of each constituent.</summary>
Public Class clsSubbasin
    Public ID As Integer
    Public Landuses As New List(Of clsLanduse)
    Public Constituents As New List(Of clsConstituent)

    Public Function GetLanduse(ByVal aID As String) As clsLanduse
        Return Landuses.Find(Function(aLanduse) aLanduse.sID = aID)
    End Function

    Public Function GetConstituent(ByVal aName As String) As clsConstituent
        Return Constituents.Find(Function(aConstituent) aConstituent.Name = aName)
    End Function
End Class

''' <summary>
''' Polyline helpers.
''' </summary>
Public Class TORTERIOAcPLine

    ''' <summary>The offset curves of poly at Dist; an open polyline whose ends meet (IsOnePline) is offset as
    ''' a closed one.</summary>
    Public Shared Function PolyOffset(ByVal doc As Document, ByVal poly As Polyline, ByVal Dist As Double, ByVal IsOnePline As Boolean) As DBObjectCollection
        If IsOnePline AndAlso Not poly.Closed Then
            Dim ring As New Polyline
            For i = 0 To poly.NumberOfVertices - 2
                ring.AddVertexAt(i, poly.GetPoint2dAt(i), poly.GetBulgeAt(i), 0, 0)
            Next
            ring.Closed = True
            Return ring.GetOffsetCurves(Dist)
        End If
        Return poly.GetOffsetCurves(Dist)
    End Function

End Class

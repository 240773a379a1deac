' The project's own implementation of the shared point type its callers name: LatLon, the point
' at which GhInt_Sat reads the satellite grids.
Namespace Global.RdmTools.[Lib].Types

    ''' <summary>
    ''' A geographic point in degrees, latitude north and longitude east positive.
    ''' </summary>
    Public Structure LatLon
        Friend ReadOnly Lat As Double
        Friend ReadOnly Lon As Double

        Public Sub New(ByVal lat As Double, ByVal lon As Double)
            Me.Lat = lat
            Me.Lon = lon
        End Sub
    End Structure

End Namespace

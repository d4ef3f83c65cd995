''' <summary>A 3D point: projected X, Y and Z, or lat, lng and alt.</summary>
Public Class dPT3d
    Public X, Y, Z As Double
End Class

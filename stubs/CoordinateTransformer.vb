' Stand-in for the receiver SDK's PFTCoordinateTransformer interop types. The projecting is handed
' to ProjNET; the settings XML holds the projected system as OGC WKT:
' <CoordinateSystem>PROJCS[...]</CoordinateSystem>
Imports System.Xml.Linq
Imports ProjNet.CoordinateSystems
Imports ProjNet.CoordinateSystems.Transformations

Namespace PFTCoordinateTransformer

    Public Enum CoordinateTransformerErrorCode
        kNoError
        kInvalidCoordinateSystemOffset
        kInvalidHelmertParameter
        kNoGridFiles
        kNoTransformerSettings
        kProGridFileError
    End Enum

    Public Interface CoordinateTransformer
        Function LoadTransformerSettings(settings As String) As CoordinateTransformerErrorCode
        Function GetTransformerSettings(ByRef settings As String) As CoordinateTransformerErrorCode
        Sub TransformFromWGS84(latitude As Double, longitude As Double, altitude As Double, ByRef x As Double, ByRef y As Double, ByRef z As Double)
        Sub TransformToWGS84(x As Double, y As Double, z As Double, ByRef latitude As Double, ByRef longitude As Double, ByRef altitude As Double)
        Function ShowCoordinateSystemDialog() As Boolean
    End Interface

    Public Class CoordinateTransformerClass
        Implements CoordinateTransformer

        Private _system As CoordinateSystem
        Private _toSystem, _toWGS84 As MathTransform

        ''' <summary>Nothing when the WKT does not parse.</summary>
        Private Shared Function ParseWkt(wkt As String) As CoordinateSystem
            Try
                Return New CoordinateSystemFactory().CreateFromWkt(wkt)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Private Sub UseSystem(system As CoordinateSystem)
            _system = system
            _toSystem = New CoordinateTransformationFactory().CreateFromCoordinateSystems(GeographicCoordinateSystem.WGS84, system).MathTransform
            _toWGS84 = _toSystem.Inverse()
        End Sub

        ''' <summary>The system in use stays when the settings hold no system that parses.</summary>
        Public Function LoadTransformerSettings(settings As String) As CoordinateTransformerErrorCode Implements CoordinateTransformer.LoadTransformerSettings
            Dim system As CoordinateSystem = Nothing
            Try
                system = ParseWkt(XElement.Parse(settings).Value)
            Catch ex As Exception
            End Try
            If system Is Nothing Then Return CoordinateTransformerErrorCode.kNoTransformerSettings
            UseSystem(system)
            Return CoordinateTransformerErrorCode.kNoError
        End Function

        Public Function GetTransformerSettings(ByRef settings As String) As CoordinateTransformerErrorCode Implements CoordinateTransformer.GetTransformerSettings
            If _system Is Nothing Then Return CoordinateTransformerErrorCode.kNoTransformerSettings
            settings = New XElement("CoordinateSystem", _system.WKT).ToString()
            Return CoordinateTransformerErrorCode.kNoError
        End Function

        ''' <summary>With no system set, x is the longitude and y the latitude. z is the height as given.</summary>
        Public Sub TransformFromWGS84(latitude As Double, longitude As Double, altitude As Double, ByRef x As Double, ByRef y As Double, ByRef z As Double) Implements CoordinateTransformer.TransformFromWGS84
            Dim point As Double() = {longitude, latitude}
            If _toSystem IsNot Nothing Then point = _toSystem.Transform(point)
            x = point(0)
            y = point(1)
            z = altitude
        End Sub

        Public Sub TransformToWGS84(x As Double, y As Double, z As Double, ByRef latitude As Double, ByRef longitude As Double, ByRef altitude As Double) Implements CoordinateTransformer.TransformToWGS84
            Dim point As Double() = {x, y}
            If _toWGS84 IsNot Nothing Then point = _toWGS84.Transform(point)
            longitude = point(0)
            latitude = point(1)
            altitude = z
        End Sub

        ''' <summary>True only on OK with WKT that parses, which then becomes the system in use.</summary>
        Public Function ShowCoordinateSystemDialog() As Boolean Implements CoordinateTransformer.ShowCoordinateSystemDialog
            Dim editor As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical, .Text = If(_system Is Nothing, "", _system.WKT)}
            If Not ShowEditor("Coordinate System (OGC WKT)", editor) Then Return False
            Dim system As CoordinateSystem = ParseWkt(editor.Text)
            If system Is Nothing Then Return False
            UseSystem(system)
            Return True
        End Function
    End Class

End Namespace

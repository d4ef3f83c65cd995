' Stand-in for the receiver SDK's PFTSSFWriter interop types. The maker's binary SSF format is not
' rebuilt: this writes a plain text file of its own. Its first line names the file; each saved
' feature is a block:
'   FEATURE,<type>,<name>,<positions>
'   POSITION,<UTC time>,<lat>,<lng>,<alt>,<satellites>,<accuracy>   (one line per position)
'   END
' Positions outside a feature are written as POSITION lines only while EnableNotInFeatureLogging.
Imports System.Globalization
Imports PFTGPSReceiver

Namespace PFTSSFWriter

    Public Enum SSFWriterErrorCode
        kNoSSFWriterError
        kCannotCreateFile
    End Enum

    Public Enum FeatureType
        kPoint
        kLinear
    End Enum

    Public Interface SSFWriter
        Sub AttachToGPSReceiverObject(receiver As GPSReceiver)
        Sub DetachFromGPSReceiverObject()
        Property EnableNotInFeatureLogging As Boolean
        Function StartSSFFile(folder As String, name As String) As SSFWriterErrorCode
        Function IsSSFFileInProgress() As Boolean
        Sub EndSSFFile()
        Sub StartFeature(type As FeatureType)
        Function IsFeatureInProgress() As Boolean
        Function NumberOfPositionsLoggedInFeature() As Integer
        Sub EndFeature(name As String)
        Sub CancelFeature()
    End Interface

    Public Class SSFWriterClass
        Implements SSFWriter

        Private _receiver As GPSReceiverClass
        Private _file As StreamWriter
        Private _featureType As FeatureType
        ''' <summary>The positions of the feature in progress; Nothing when there is none.</summary>
        Private _feature As List(Of GPSPosition)

        Public Property EnableNotInFeatureLogging As Boolean Implements SSFWriter.EnableNotInFeatureLogging

        Public Sub AttachToGPSReceiverObject(receiver As GPSReceiver) Implements SSFWriter.AttachToGPSReceiverObject
            DetachFromGPSReceiverObject()
            _receiver = CType(receiver, GPSReceiverClass)
            AddHandler _receiver.PositionLogged, AddressOf OnPosition
        End Sub

        Public Sub DetachFromGPSReceiverObject() Implements SSFWriter.DetachFromGPSReceiverObject
            If _receiver IsNot Nothing Then RemoveHandler _receiver.PositionLogged, AddressOf OnPosition
            _receiver = Nothing
        End Sub

        Private Sub OnPosition(position As GPSPosition)
            If _feature IsNot Nothing Then
                _feature.Add(position)
            ElseIf EnableNotInFeatureLogging AndAlso _file IsNot Nothing Then
                _file.WriteLine(PositionLine(position))
            End If
        End Sub

        Private Shared Function PositionLine(p As GPSPosition) As String
            Return String.Format(CultureInfo.InvariantCulture, "POSITION,{0:yyyy-MM-ddTHH:mm:ssZ},{1:0.0000000},{2:0.0000000},{3:0.000},{4},{5:0.00}",
                                 p.GPSTime, p.Latitude, p.Longitude, p.Altitude, p.NumberOfSatellites, p.EstimatedAccuracy)
        End Function

        Public Function StartSSFFile(folder As String, name As String) As SSFWriterErrorCode Implements SSFWriter.StartSSFFile
            EndSSFFile()
            Try
                _file = New StreamWriter(Path.Combine(folder, name), False)
            Catch ex As Exception
                Return SSFWriterErrorCode.kCannotCreateFile
            End Try
            _file.WriteLine("SSF," & name)
            Return SSFWriterErrorCode.kNoSSFWriterError
        End Function

        Public Function IsSSFFileInProgress() As Boolean Implements SSFWriter.IsSSFFileInProgress
            Return _file IsNot Nothing
        End Function

        Public Sub EndSSFFile() Implements SSFWriter.EndSSFFile
            If _file Is Nothing Then Return
            _file.Close()
            _file = Nothing
        End Sub

        Public Sub StartFeature(type As FeatureType) Implements SSFWriter.StartFeature
            _featureType = type
            _feature = New List(Of GPSPosition)
        End Sub

        Public Function IsFeatureInProgress() As Boolean Implements SSFWriter.IsFeatureInProgress
            Return _feature IsNot Nothing
        End Function

        Public Function NumberOfPositionsLoggedInFeature() As Integer Implements SSFWriter.NumberOfPositionsLoggedInFeature
            Return If(_feature Is Nothing, 0, _feature.Count)
        End Function

        ''' <summary>Writes the feature in progress under this name and flushes the file.</summary>
        Public Sub EndFeature(name As String) Implements SSFWriter.EndFeature
            If _feature Is Nothing OrElse _file Is Nothing Then Return
            _file.WriteLine(String.Join(",", "FEATURE", _featureType, name, _feature.Count))
            For Each position As GPSPosition In _feature
                _file.WriteLine(PositionLine(position))
            Next
            _file.WriteLine("END")
            _file.Flush()
            _feature = Nothing
        End Sub

        Public Sub CancelFeature() Implements SSFWriter.CancelFeature
            _feature = Nothing
        End Sub
    End Class

End Namespace

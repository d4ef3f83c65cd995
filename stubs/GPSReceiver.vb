' Stand-in for the receiver SDK's PFTGPSReceiver interop types. There is no receiver here: the
' licence is always refused, so only simulated GNSS is produced, from a small fixed constellation.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

Namespace PFTGPSReceiver

    Public Enum DGPSStatusSource
        kNoStatusSource
        kCorrectionSource
    End Enum

    Public Enum AntennaStatusCode
        kAntennaOK
        kAntennaOpen
        kAntennaShorted
    End Enum

    Public Enum DGPSSourceType
        kNoDGPS
        kIntegratedBeacon
        kIntegratedComSatellite
        kSBAS
        kExternalReceiverPort
        kExternalDirectDial
        kExternalInternet
        kExternalSerialPort
        kRTKCorrect
    End Enum

    Public Enum ExternalSourceStatusCode
        kDisconnected
        kConnected
    End Enum

    Public Enum BatteryLevel
        kBatteryUnknown
        kBatteryLow
        kBatteryHigh
    End Enum

    Public Enum DGPSStatusCode
        kNoCorrections
        kReceivingCorrections
    End Enum

    Public Enum GPSStatusCode
        kNotTracking
        kTracking
    End Enum

    Public Enum GPSReceiverErrorCode
        kNoReceiverError
        kNoReceiver
    End Enum

    Public Enum GPSSolutionType
        GPS_SOLUTION_TYPE_AUTONOMOUS
        GPS_SOLUTION_TYPE_DGPS
        GPS_SOLUTION_TYPE_SBAS
    End Enum

    Public Enum DOPTypeCode
        kAutomatic
        kPDOP
        kHDOP
    End Enum

    Public Enum SBASTrackingMode
        kAutomaticTracking
        kCustomTracking
    End Enum

    Public Enum LicenseStatusCode
        kNotLicensed
        kLicensed
    End Enum

    Public Enum GNSSType
        kGPS
    End Enum

    <Guid("5B0C1E7A-3D2F-4A8B-9C61-2E4F7A90D1B3")>
    Public Interface IGPSReceiverEvents
        Sub NewDGPSSource(SourceType As DGPSStatusSource, SourceString As String)
        Sub NewAntennaStatus(code As AntennaStatusCode, description As String)
        Sub NewExternalSourceStatus(Source As DGPSSourceType, SourceStatusCode As ExternalSourceStatusCode)
        Sub NewHDOP(newHDOP As Double)
        Sub NewPDOP(newPDOP As Double)
        Sub NewConstellationInformation(constellation As GPSConstellation)
        Sub NewBatteryLevel(level As BatteryLevel, voltage As Double, percentageRemaining As Double)
        Sub NewCourseAndSpeed(course As Double, speed As Double)
        Sub NewDGPSStatus(statusCode As DGPSStatusCode, statusString As String)
        Sub NewGPSStatus(statusCode As GPSStatusCode, statusString As String)
        Sub NewError(errorCode As GPSReceiverErrorCode, errorString As String)
        Sub NewPosition(position As GPSPosition)
    End Interface

    Public Class GPSPosition
        Public Latitude, Longitude, Altitude, EstimatedAccuracy As Double
        Public GPSTime As Date
        Public NumberOfSatellites As Integer
        Public SolutionType As GPSSolutionType
    End Class

    ''' <summary>A snapshot of the simulated satellites, numbered from 1.</summary>
    Public Class GPSConstellation
        Friend Elevations As Double()
        Friend Mask As Double

        Public ReadOnly Property NumberOfSatellitesInList As Integer
            Get
                Return Elevations.Length
            End Get
        End Property

        Public Sub GetSatelliteInformation(index As Integer, ByRef type As GNSSType, ByRef prn As Short, ByRef elevation As Double, ByRef azimuth As Double, ByRef snr As Double, ByRef age As Double, ByRef tracking As Boolean, ByRef used As Boolean)
            type = GNSSType.kGPS
            prn = CShort(index * 3 - 1)
            elevation = Elevations(index - 1)
            azimuth = index * 45
            snr = 30 + elevation / 6
            age = 0
            tracking = True
            ' In this stub, used depends only on the elevation mask and MinimumSNRMask is never
            ' applied, whereas a receiver leaves out satellites whose SNR is below its mask.
            used = elevation >= Mask
        End Sub
    End Class

    ''' <summary>Settings groups expand in the property pages.</summary>
    <TypeConverter(GetType(ExpandableObjectConverter))>
    Public MustInherit Class SettingsGroup
        Public Overrides Function ToString() As String
            Return ""
        End Function
    End Class

    Public Class SimulationSettings
        Inherits SettingsGroup
        Public Property Latitude As Double
        Public Property Longitude As Double
        Public Property Altitude As Double
        Public Property Radius As Double
        Public Property IsSimulationEnabled As Boolean

        Public Sub ShowSimulationDialog()
            ShowEditor("Simulation", New PropertyGrid With {.SelectedObject = Me})
        End Sub
    End Class

    Public Class IntegratedBeaconSettings
        Inherits SettingsGroup
        Public Property Mode As Integer
        Public Property Frequency As Double
    End Class

    Public Class IntegratedComSatelliteSettings
        Inherits SettingsGroup
        Public Property Provider As Integer
        Public Property ReferenceStation As Integer
        Public Property Frequency As Double
        Public Property DataRate As Integer
    End Class

    Public Interface SBASTrackingStateEntry
        Property SatelliteNumber As Integer
        Property TrackingState As Integer
    End Interface

    Public Class SBASTrackingStateEntryClass
        Implements SBASTrackingStateEntry
        Public Property SatelliteNumber As Integer Implements SBASTrackingStateEntry.SatelliteNumber
        Public Property TrackingState As Integer Implements SBASTrackingStateEntry.TrackingState
    End Class

    Public Class IntegratedSBASSettings
        Inherits SettingsGroup
        Public Property TrackingMode As SBASTrackingMode
        Public ReadOnly Property CustomTrackingState As New List(Of SBASTrackingStateEntry)
    End Class

    Public Class ExternalReceiverPortSettings
        Inherits SettingsGroup
        Public Property ReceiverPort As String
        Public Property BaudRate As Integer = 9600
        Public Property DataBits As Integer = 8
        Public Property StopBits As Integer = 1
        Public Property Parity As Integer
        Public Property StationID As Integer
        Public Property RealtimeProtocol As Integer
        Public Property SourceBase As String
    End Class

    Public Class ExternalDirectDialSettings
        Inherits SettingsGroup
        Public Property Modem As String
        Public Property PhoneNumber As String
        Public Property SourceBase As String
        Public Property StationID As Integer
    End Class

    Public Class ExternalInternetSettings
        Inherits SettingsGroup
        Public Property NeedsAuthentication As Boolean
        Public Property NTRIPServerName As String
        Public Property Password As String
        Public Property PortID As Integer = 2101
        Public Property SendNMEA As Boolean
        Public Property ServerType As Integer
        Public Property SourceBase As String
        Public Property StationID As Integer
        Public Property URL As String
        Public Property UserID As String
    End Class

    Public Class ExternalSerialPortSettings
        Inherits SettingsGroup
        Public Property SourceBase As String
        Public Property StationID As Integer
        Public Property BaudRate As Integer = 9600
        Public Property DataBits As Integer = 8
        Public Property Parity As Integer
        Public Property SerialPort As String
        Public Property StopBits As Integer = 1
    End Class

    Public Class DGPSSettings
        Inherits SettingsGroup
        Public Property Source As DGPSSourceType
        Public Property PositionMode As Integer
        Public Property RTCMAgeLimit As Integer = 60
        Public Property SecondarySource As DGPSSourceType
        Public ReadOnly Property IntegratedBeaconSettings As New IntegratedBeaconSettings
        Public ReadOnly Property IntegratedComSatelliteSettings As New IntegratedComSatelliteSettings
        Public ReadOnly Property IntegratedSBASSettings As New IntegratedSBASSettings
        Public ReadOnly Property ExternalReceiverPortSettings As New ExternalReceiverPortSettings
        Public ReadOnly Property ExternalDirectDialSettings As New ExternalDirectDialSettings
        Public ReadOnly Property ExternalInternetSettings As New ExternalInternetSettings
        Public ReadOnly Property ExternalSerialPortSettings As New ExternalSerialPortSettings
    End Class

    Public Class DGPSStatusDetails
        ''' <summary>No correction source sends anything here.</summary>
        Public Function GetDataBytesReceived(ByRef bytes As Integer) As Boolean
            bytes = 0
            Return True
        End Function
    End Class

    Public Interface GPSReceiver
        Function ReadLicenseFromFile(file As String, key As String) As Boolean
        Function ReadLicenseFromString(licence As String, key As String) As Boolean
        Sub GetLicenseStatus(ByRef status As LicenseStatusCode, ByRef statusString As String, ByRef licenseDate As String, ByRef customer As String, ByRef level As Integer)
        ReadOnly Property SimulationSettings As SimulationSettings
        ReadOnly Property DGPSSettings As DGPSSettings
        ReadOnly Property DGPSStatusDetails As DGPSStatusDetails
        Property CommPort As String
        Property SmartSettings As Boolean
        Property DOPType As DOPTypeCode
        Property MaximumPDOPMask As Double
        Property MaximumHDOPMask As Double
        Property MinimumElevationAngleMask As Double
        Property MinimumSNRMask As Double
        Property PositionMinimumInterval As Double
        ReadOnly Property IsTracking As Boolean
        Function StartTracking() As Boolean
        Function StopTracking() As Boolean
        Sub ResetGPSReceiver()
        Function GetHDOP(ByRef hdop As Double) As Boolean
        Function GetCourseAndSpeed(ByRef course As Double, ByRef speed As Double) As Boolean
        Function GetConstellationInformation(ByRef constellation As GPSConstellation) As Boolean
        Function ConnectExternalSource() As Boolean
        Function DisconnectExternalSource() As Boolean
        Function ShowPropertyPages() As Boolean
    End Interface

    Public Class GPSReceiverClass
        Implements GPSReceiver, IConnectionPointContainer

        Private Const MetresPerDegree As Double = 111320
        Private Shared ReadOnly SatelliteElevations As Double() = {5, 12, 20, 30, 42, 55, 68, 85}
        Private ReadOnly _eventPoint As New ReceiverEventsPoint(Me)
        Private WithEvents _epochTimer As New Timer
        Private _last, _previous As GPSPosition
        Private _epoch As Integer

        ''' <summary>Each position reaches the stand-in's feature writer before the event sinks.</summary>
        Friend Event PositionLogged(position As GPSPosition)

        <Browsable(False)>
        Public ReadOnly Property IsExternalSourceConnected As Boolean

        Public Function ReadLicenseFromFile(file As String, key As String) As Boolean Implements GPSReceiver.ReadLicenseFromFile
            Return False
        End Function

        Public Function ReadLicenseFromString(licence As String, key As String) As Boolean Implements GPSReceiver.ReadLicenseFromString
            Return False
        End Function

        Public Sub GetLicenseStatus(ByRef status As LicenseStatusCode, ByRef statusString As String, ByRef licenseDate As String, ByRef customer As String, ByRef level As Integer) Implements GPSReceiver.GetLicenseStatus
            status = LicenseStatusCode.kNotLicensed
            statusString = "no licence"
            licenseDate = ""
            customer = ""
            level = 0
        End Sub

        Public ReadOnly Property SimulationSettings As New SimulationSettings Implements GPSReceiver.SimulationSettings
        Public ReadOnly Property DGPSSettings As New DGPSSettings Implements GPSReceiver.DGPSSettings
        <Browsable(False)>
        Public ReadOnly Property DGPSStatusDetails As New DGPSStatusDetails Implements GPSReceiver.DGPSStatusDetails
        ''' <summary>
        ''' CommPort is never opened in this stub and no receiver is read through it, unlike the
        ''' SDK's receiver, which reaches the GPS through this port.
        ''' </summary>
        Public Property CommPort As String = "COM3" Implements GPSReceiver.CommPort
        Public Property SmartSettings As Boolean Implements GPSReceiver.SmartSettings
        Public Property DOPType As DOPTypeCode Implements GPSReceiver.DOPType
        Public Property MaximumPDOPMask As Double = 6 Implements GPSReceiver.MaximumPDOPMask
        Public Property MaximumHDOPMask As Double = 4 Implements GPSReceiver.MaximumHDOPMask
        Public Property MinimumElevationAngleMask As Double = 15 Implements GPSReceiver.MinimumElevationAngleMask
        Public Property MinimumSNRMask As Double = 33 Implements GPSReceiver.MinimumSNRMask
        Public Property PositionMinimumInterval As Double = 1 Implements GPSReceiver.PositionMinimumInterval

        <Browsable(False)>
        Public ReadOnly Property IsTracking As Boolean Implements GPSReceiver.IsTracking
            Get
                Return _epochTimer.Enabled
            End Get
        End Property

        ''' <summary>Without a licence only simulated GNSS can be tracked.</summary>
        Public Function StartTracking() As Boolean Implements GPSReceiver.StartTracking
            If Not SimulationSettings.IsSimulationEnabled Then Return False
            _epochTimer.Interval = CInt(Math.Max(1, PositionMinimumInterval) * 1000)
            _epochTimer.Start()
            Return True
        End Function

        Public Function StopTracking() As Boolean Implements GPSReceiver.StopTracking
            _epochTimer.Stop()
            Return True
        End Function

        Public Sub ResetGPSReceiver() Implements GPSReceiver.ResetGPSReceiver
            StopTracking()
            _last = Nothing
            _previous = Nothing
            _epoch = 0
        End Sub

        Private Function Constellation() As GPSConstellation
            Return New GPSConstellation With {.Elevations = SatelliteElevations, .Mask = MinimumElevationAngleMask}
        End Function

        Private Function UsedSatellites() As Integer
            Return SatelliteElevations.Count(Function(e) e >= MinimumElevationAngleMask)
        End Function

        ''' <summary>HDOP grows as fewer satellites are used.</summary>
        Private Function HDOP() As Double
            ' In this stub, HDOP comes from the count of used satellites, not from their geometry
            ' as it does on a receiver. With the default 15-degree mask, six of the eight
            ' elevations are used, which gives 8 / 6 ≈ 1.33 and an EstimatedAccuracy of 1.33 × 2.5
            ' ≈ 3.33.
            Return If(UsedSatellites() = 0, 99.9, 8.0 / UsedSatellites())
        End Function

        ''' <summary>One epoch: a step of 10 degrees along the simulation circle.</summary>
        Private Sub EpochTimer_Tick(sender As Object, e As EventArgs) Handles _epochTimer.Tick
            Dim sim As SimulationSettings = SimulationSettings
            Dim angle As Double = _epoch * Math.PI / 18
            _epoch += 1
            Dim position As New GPSPosition With {
                .Latitude = sim.Latitude + sim.Radius * Math.Cos(angle) / MetresPerDegree,
                .Longitude = sim.Longitude + sim.Radius * Math.Sin(angle) / (MetresPerDegree * Math.Cos(sim.Latitude * Math.PI / 180)),
                .Altitude = sim.Altitude, .GPSTime = Date.UtcNow, .SolutionType = GPSSolutionType.GPS_SOLUTION_TYPE_AUTONOMOUS,
                .NumberOfSatellites = UsedSatellites(), .EstimatedAccuracy = HDOP() * 2.5}
            _previous = _last
            _last = position
            RaiseEvent PositionLogged(position)
            ' Only NewPosition reaches the sinks in this stub, and no other IGPSReceiverEvents
            ' member is ever called, whereas the SDK's receiver also reports status, DOP and
            ' constellation changes.
            For Each sink As IGPSReceiverEvents In _eventPoint.Sinks.Values.ToArray()
                sink.NewPosition(position)
            Next
        End Sub

        Public Function GetHDOP(ByRef hdopValue As Double) As Boolean Implements GPSReceiver.GetHDOP
            If _last Is Nothing Then Return False
            hdopValue = HDOP()
            Return True
        End Function

        ''' <summary>Course in degrees and speed in m/s between the last two positions.</summary>
        Public Function GetCourseAndSpeed(ByRef course As Double, ByRef speed As Double) As Boolean Implements GPSReceiver.GetCourseAndSpeed
            If _last Is Nothing Then Return False
            course = 0
            speed = 0
            If _previous Is Nothing Then Return True
            Dim north As Double = (_last.Latitude - _previous.Latitude) * MetresPerDegree
            Dim east As Double = (_last.Longitude - _previous.Longitude) * MetresPerDegree * Math.Cos(_last.Latitude * Math.PI / 180)
            Dim seconds As Double = (_last.GPSTime - _previous.GPSTime).TotalSeconds
            If north <> 0 Or east <> 0 Then course = (Math.Atan2(east, north) * 180 / Math.PI + 360) Mod 360
            If seconds > 0 Then speed = Math.Sqrt(north * north + east * east) / seconds
            Return True
        End Function

        Public Function GetConstellationInformation(ByRef constellationInfo As GPSConstellation) As Boolean Implements GPSReceiver.GetConstellationInformation
            constellationInfo = Constellation()
            Return True
        End Function

        Public Function ConnectExternalSource() As Boolean Implements GPSReceiver.ConnectExternalSource
            ' Only the flag changes in this stub: no correction source is opened, and
            ' NewExternalSourceStatus is never sent.
            _IsExternalSourceConnected = True
            Return True
        End Function

        Public Function DisconnectExternalSource() As Boolean Implements GPSReceiver.DisconnectExternalSource
            _IsExternalSourceConnected = False
            Return True
        End Function

        Public Function ShowPropertyPages() As Boolean Implements GPSReceiver.ShowPropertyPages
            Return ShowEditor("GPS Settings", New PropertyGrid With {.SelectedObject = Me})
        End Function

        Public Sub FindConnectionPoint(ByRef riid As Guid, ByRef ppCP As IConnectionPoint) Implements IConnectionPointContainer.FindConnectionPoint
            If riid <> GetType(IGPSReceiverEvents).GUID Then Throw New COMException("No such connection point", &H80040200)
            ppCP = _eventPoint
        End Sub

        Public Sub EnumConnectionPoints(ByRef ppEnum As IEnumConnectionPoints) Implements IConnectionPointContainer.EnumConnectionPoints
            ' This throws in this stub, where a COM connection point container returns an
            ' enumerator of its connection points.
            Throw New NotImplementedException()
        End Sub
    End Class

    ''' <summary>The receiver's one connection point: the sinks advised for IGPSReceiverEvents.</summary>
    Friend Class ReceiverEventsPoint
        Implements IConnectionPoint

        Private ReadOnly _container As IConnectionPointContainer
        Private _lastCookie As Integer
        Friend ReadOnly Sinks As New Dictionary(Of Integer, IGPSReceiverEvents)

        Friend Sub New(container As IConnectionPointContainer)
            _container = container
        End Sub

        Public Sub Advise(pUnkSink As Object, ByRef pdwCookie As Integer) Implements IConnectionPoint.Advise
            _lastCookie += 1
            ' In this stub, a sink that does not implement IGPSReceiverEvents throws
            ' InvalidCastException here, whereas COM's Advise fails with CONNECT_E_CANNOTCONNECT.
            Sinks(_lastCookie) = CType(pUnkSink, IGPSReceiverEvents)
            pdwCookie = _lastCookie
        End Sub

        Public Sub Unadvise(dwCookie As Integer) Implements IConnectionPoint.Unadvise
            ' An unknown cookie is silently ignored in this stub, whereas COM's Unadvise fails
            ' with CONNECT_E_NOCONNECTION.
            Sinks.Remove(dwCookie)
        End Sub

        Public Sub GetConnectionInterface(ByRef pIID As Guid) Implements IConnectionPoint.GetConnectionInterface
            pIID = GetType(IGPSReceiverEvents).GUID
        End Sub

        Public Sub GetConnectionPointContainer(ByRef ppCPC As IConnectionPointContainer) Implements IConnectionPoint.GetConnectionPointContainer
            ppCPC = _container
        End Sub

        Public Sub EnumConnections(ByRef ppEnum As IEnumConnections) Implements IConnectionPoint.EnumConnections
            ' This throws in this stub, where a COM connection point returns an enumerator of its
            ' current connections.
            Throw New NotImplementedException()
        End Sub
    End Class

End Namespace

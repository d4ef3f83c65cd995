' Connects a COM receiver and coordinate transformer to a mobile user control: it registers itself
' as the receiver's event sink, loads saved receiver and coordinate-system settings, starts
' tracking, and then reacts to each NewPosition callback. Each callback refreshes the labels, can
' write the debug log and the track log, reconnects the correction source when flagged, and drives
' automatic SSF point recording. A timer counts ticks between callbacks and blanks the display
' when positions stop. Callers use the public methods in order: load, start, then request
' positions, record SSF features, and release at the end.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text
Imports System.Threading
Imports PFTSSFWriter
Imports PFTGPSReceiver
Imports PFTCoordinateTransformer
Imports System.Runtime.InteropServices.ComTypes
Imports System.Security.Permissions

''' <summary>
''' Drives one receiver and one coordinate transformer and gets the receiver's events through a COM
''' connection point. It shows the latest fix on four tabs and writes the debug log, track log and
''' SSF files. Positions arrive only after pelritoLoadGPS hooks the events and
''' pelritoStartTracking starts the receiver. pelritoRelease frees both COM objects.
''' </summary>
Public Class ProGPS
    Inherits System.Windows.Forms.UserControl
    Implements IGPSReceiverEvents

    Dim _GPSReceiver As GPSReceiver
    Dim _CoordTransformer As CoordinateTransformer
    Dim _SSF As SSFWriter
    Dim _positionLatest As GPSPosition
    ''' <summary>
    ''' Cookie that Advise returns in TSIP_AssignHandles. ReleaseHandles must pass it back to
    ''' Unadvise to unregister this control as the sink.
    ''' </summary>
    Dim igpsReceiverEventsCookie As Integer
    Dim _bLicenseCheckComplete As Boolean = False
    Dim _bHandlesAssigned As Boolean = False
    ''' <summary>
    ''' Timer ticks since the last NewPosition callback. Each callback resets it, and the timer
    ''' blanks the display after three ticks without one.
    ''' </summary>
    Dim iTimeOutCount As Integer = 0
    ''' <summary>
    ''' One-shot flag. The next NewPosition callback clears it and calls ConnectExternalSource, so
    ''' the correction source connects only once the receiver is already delivering positions.
    ''' </summary>
    Dim _bConnectOnNextPosition As Boolean = False
    Dim _bLog As Boolean = False
    Dim _gbLoggingSSF As Boolean = False
    ''' <summary>
    ''' Job path the open SSF session belongs to. StartAutoRecordSSFPoint compares it with the
    ''' CURRENTJOB setting to decide whether to close the session and open a new one.
    ''' </summary>
    Dim _sOpenSSFfileForJOB As String = ""
    Dim _sOpenSSFsession As String = ""
    Dim _sTrackLog As String = ""
    ''' <summary>
    ''' Feature ID for an automatic point. When it is non-empty, NewPosition ends the feature itself
    ''' once enough epochs are logged. Manual features clear it.
    ''' </summary>
    Dim _sSSFFeatureBeingRecorded As String = ""
    ''' <summary>
    ''' Counts positions, not time, between checks of the SSF file size in NewPosition.
    ''' </summary>
    Dim _iSecsSinceSSFSizeCheck As Integer
    ''' <summary>
    ''' Timer ticks since the last position. When it goes past 45, the reset button appears.
    ''' </summary>
    Dim _iTimeSinceGPS As Integer
    ''' <summary>
    ''' Epochs an automatic point needs before it saves. RecordSSFFile reloads it from the PPCOUNT
    ''' setting each time a session opens.
    ''' </summary>
    Dim _iPPepochs As Integer = 3
    ''' <summary>
    ''' Raised on every position callback with the fix code, satellites and estimated accuracy. The
    ''' timeout tick also raises it, with fix 0 and accuracy 999.
    ''' </summary>
    Public Event eNewPosition(ByVal iFixType As Integer, ByVal iSats As Integer, ByVal dAcc As Double)
    ''' <summary>
    ''' Carries the epochs still needed for the current feature. Zero means the feature has finished
    ''' or been ended.
    ''' </summary>
    Public Event ePPupdate(ByVal iTimeRemain As Integer)
    ''' <summary>
    ''' Appends one line to the debug log, but only while _bLog is on. The marker "***" deletes the
    ''' file first, so each start of tracking begins a fresh log that holds just the marker.
    ''' </summary>
    Private Sub AddLog(ByVal sMSG As String)
        If Not _bLog Then Exit Sub
        Dim sLogFile As String = "\TSIP.txt"
        If sMSG = "***" Then File.Delete(sLogFile)
        Dim xStr As New StreamWriter(sLogFile, True)
        xStr.WriteLine(sMSG)
        xStr.Close()
    End Sub
    ''' <summary>
    ''' Reads a whole file as UTF-16 text. Returns an empty string when the file is missing, or when
    ''' reading fails after a message box has been shown.
    ''' </summary>
    Private Function xGetUniCodeFileContents(ByVal sFile As String) As String
        If Not File.Exists(sFile) Then Return ""
        Dim sR As String = ""
        Try
            Dim dataReader As StreamReader
            dataReader = New StreamReader(sFile, Encoding.Unicode)
            sR = dataReader.ReadToEnd
            dataReader.Close()
        Catch
            MessageBox.Show("xGetFileContents: " & sFile)
        End Try
        Return sR
    End Function
    ''' <summary>
    ''' Returns True when the standard time-zone name is one of the two GMT names, or when the
    ''' COMPANY config setting starts with a fixed prefix. LicCheck uses it to decide whether to
    ''' show the fallback splash screen.
    ''' </summary>
    Private Function ZoneOK() As Boolean
        Dim s As String = TimeZone.CurrentTimeZone.StandardName
        If s = "GMT" Then Return True
        If s = "GMT Standard Time" Then Return True
        If pelritoUtils.GetConfigSetting("COMPANY").ToUpper.StartsWith("LANVIVAN") Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Tries each license source in turn and returns True on the first one the receiver accepts. It
    ''' tries two license files, then a third file read as UTF-16 text after a splash screen and a
    ''' pause. If none is accepted, it shows the receiver's own status string in a warning and
    ''' returns False.
    ''' </summary>
    Private Function LicCheck() As Boolean
        If _GPSReceiver.ReadLicenseFromFile("\Windows\MR.lic", "") Then
            Return True
        End If
        If _GPSReceiver.ReadLicenseFromFile("\Windows\PFT.lic", "") Then
            Return True
        End If

        Dim sDL As String = ""
        Dim iLevel As Integer
        Dim sCustomer As String = ""
        Dim sLicDate As String = ""
        Dim sStatusString As String = ""
        Dim InterfaceStatus As LicenseStatusCode
        Dim sMSG As String
        Dim sSplash As String = "\program files\KGPS\Trimble.TPS.Mobile_Splash.exe"
        ' The first splash executable runs if it is present. Otherwise the application's own
        ' splash runs, but only when ZoneOK passes.
        If File.Exists(sSplash) Then
            pelritoUtils.StartNewApp(sSplash, "", True, True, False)
        Else
            If ZoneOK() Then pelritoUtils.StartNewApp(pelritoUtils.getAppPath & "\pelritoSplash.exe", "", True, True, False)
        End If

        pelritoUtils.pauseForSecs(1.0) 'Give Customrs 1sec in CPF to see licence
        If File.Exists("\Windows\DL.lic") Then
            sDL = xGetUniCodeFileContents("\Windows\DL.lic")
            If _GPSReceiver.ReadLicenseFromString(sDL, "") Then
                Return True
            End If
        End If

        ' Only the status string from this call is used, to fill in the warning message.
        _GPSReceiver.GetLicenseStatus(InterfaceStatus, sStatusString, sLicDate, sCustomer, iLevel)
        sMSG = String.Format("The GPS Pathfinder Field Toolkit is not licensed ({0}). Only simulated GNSS will be available.", sStatusString)
        MessageBox.Show(sMSG, "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
        Return False
    End Function

#Region "IGPSReceiverEvents"

    Private Sub IGPSReceiverEvents_NewDGPSSource(ByVal SourceType As PFTGPSReceiver.DGPSStatusSource, ByVal SourceString As String) Implements PFTGPSReceiver.IGPSReceiverEvents.NewDGPSSource

    End Sub

    Private Sub IGPSReceiverEvents_NewAntennaStatus(ByVal code As PFTGPSReceiver.AntennaStatusCode, ByVal description As String) Implements PFTGPSReceiver.IGPSReceiverEvents.NewAntennaStatus

    End Sub

    Private Sub IGPSReceiverEvents_NewExternalSourceStatus(ByVal Source As PFTGPSReceiver.DGPSSourceType, ByVal SourceStatusCode As PFTGPSReceiver.ExternalSourceStatusCode) Implements PFTGPSReceiver.IGPSReceiverEvents.NewExternalSourceStatus

    End Sub

    Private Sub IGPSReceiverEvents_NewHDOP(ByVal newHDOP As System.Double) Implements PFTGPSReceiver.IGPSReceiverEvents.NewHDOP

    End Sub

    Private Sub IGPSReceiverEvents_NewPDOP(ByVal newPDOP As System.Double) Implements PFTGPSReceiver.IGPSReceiverEvents.NewPDOP

    End Sub

    Private Sub IGPSReceiverEvents_NewConstellationInformation(ByVal constellation As PFTGPSReceiver.GPSConstellation) Implements PFTGPSReceiver.IGPSReceiverEvents.NewConstellationInformation

    End Sub

    Private Sub IGPSReceiverEvents_NewBatteryLevel(ByVal level As PFTGPSReceiver.BatteryLevel, ByVal voltage As System.Double, ByVal percentageRemaining As System.Double) Implements PFTGPSReceiver.IGPSReceiverEvents.NewBatteryLevel

    End Sub

    Private Sub IGPSReceiverEvents_NewCourseAndSpeed(ByVal course As System.Double, ByVal speed As System.Double) Implements PFTGPSReceiver.IGPSReceiverEvents.NewCourseAndSpeed

    End Sub

    Private Sub IGPSReceiverEvents_NewDGPSStatus(ByVal statusCode As PFTGPSReceiver.DGPSStatusCode, ByVal statusString As String) Implements PFTGPSReceiver.IGPSReceiverEvents.NewDGPSStatus

    End Sub

    Private Sub IGPSReceiverEvents_NewGPSStatus(ByVal statusCode As PFTGPSReceiver.GPSStatusCode, ByVal statusString As String) Implements PFTGPSReceiver.IGPSReceiverEvents.NewGPSStatus

    End Sub

    Private Sub GpsReceiver_NewPDOP(ByVal PDOP As Double)

    End Sub

    Private Function GetInterfaceGuid(ByVal interfaceType As Type) As Guid
        ' The interface type must carry a GuidAttribute. Without one, attr is Nothing and the next
        ' line throws.
        Dim attr As GuidAttribute = CType(Attribute.GetCustomAttribute(interfaceType, GetType(GuidAttribute)), GuidAttribute)
        Return New Guid(attr.Value)
    End Function

    ''' <summary>
    ''' Looks up the connection point for IGPSReceiverEvents by the interface GUID and advises this
    ''' control as the sink. From then on, the receiver calls the Implements methods in this class.
    ''' Releasing the connection point object afterwards does not undo the advise; only Unadvise
    ''' with the cookie does. The flag records that ReleaseHandles has something to undo.
    ''' </summary>
    Private Sub TSIP_AssignHandles()
        Dim connectionPoint As IConnectionPoint
        Dim connectionPointContainer As IConnectionPointContainer = CType(_GPSReceiver, IConnectionPointContainer)
        connectionPointContainer.FindConnectionPoint(GetInterfaceGuid(GetType(IGPSReceiverEvents)), connectionPoint)
        connectionPoint.Advise(Me, igpsReceiverEventsCookie)
        If Marshal.IsComObject(connectionPoint) Then Marshal.ReleaseComObject(connectionPoint)
        _bHandlesAssigned = True
    End Sub

    Private Sub IGPSReceiverEvents_NewError(ByVal errorCode As PFTGPSReceiver.GPSReceiverErrorCode, ByVal errorString As String) Implements PFTGPSReceiver.IGPSReceiverEvents.NewError

    End Sub

#End Region

    '--------------- PELRITO -----------------------

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        PanelInit.Top = 0
        PanelInit.BringToFront()
        ' Both COM objects are created here and belong to this control until pelritoRelease.
        _GPSReceiver = New GPSReceiverClass
        _CoordTransformer = New CoordinateTransformerClass
        Dim sBMP As String = pelritoUtils.GetMyMobileResourcesFile("dish.png")
        If File.Exists(sBMP) Then
            picGPS.Image = New Bitmap(sBMP)
        End If
    End Sub

    ''' <summary>
    ''' Converts a WGS84 latitude, longitude and altitude with whatever settings the transformer has
    ''' loaded. The transformer writes the results straight into the X, Y and Z of the returned
    ''' point.
    ''' </summary>
    Private Function LatLngToEN(ByVal dLat As Double, ByVal dLng As Double, ByVal dAlt As Double) As dPT3d
        Dim dPt As New dPT3d
        _CoordTransformer.TransformFromWGS84(dLat, dLng, dAlt, dPt.X, dPt.Y, dPt.Z)
        Return dPt
    End Function

    ''' <summary>
    ''' Inverse of LatLngToEN, returning results through the ByRef arguments.
    ''' </summary>
    Public Function ENToLatLng(ByVal dX As Double, ByVal dY As Double, ByVal dZ As Double, ByRef dLat As Double, ByRef dLng As Double, ByRef dAlt As Double) As Boolean
        If _CoordTransformer Is Nothing Then Return True
        _CoordTransformer.TransformToWGS84(dX, dY, dZ, dLat, dLng, dAlt)

        Return True
    End Function

    ''' <summary>
    ''' Maps the internal fix codes that NewPosition assigns to label text. Code 0 from the timeout
    ''' and code 9 for other solution types both fall to "No Fix".
    ''' </summary>
    Private Function FixTypeDesc(ByVal iFixType As Integer) As String
        Select Case iFixType
            Case 1
                Return "Auto"
            Case 2
                Return "Diff"
            Case 3
                Return "RTK Flt"
            Case Else
                Return "No Fix"
        End Select
    End Function

    ''' <summary>
    ''' Chooses units by size. For example, 12.3 gives "12m", 2.34 gives "2.3m" and 0.456 gives
    ''' "46cm". Exactly 10 takes the one-decimal branch ("10.0m"), and exactly 1 gives "100cm".
    ''' </summary>
    Private Function FormatAccuracy(dAcc As Double) As String
        If dAcc > 10 Then Return dAcc.ToString("0") & "m"
        If dAcc > 1 Then Return dAcc.ToString("0.0") & "m"
        Return (dAcc * 100).ToString("0") & "cm"
    End Function

    ' If we are tracking paths then send every epoch to a log file

    Private Sub LogTrackingMessage(ByVal iFixType As Integer, ByVal position As PFTGPSReceiver.GPSPosition)
        ' Builds a GGA-style line in which the time, latitude, longitude, fix code, satellites and
        ' accuracy come from the position, and the remaining fields are fixed text. Projected X, Y
        ' and Z are appended after the checksum field. The writer opens and closes on each epoch,
        ' so every line reaches the file straight away.
        Dim s As String = "$GPGGA,"
        Dim dPT As dPT3d
        Dim xsw As StreamWriter

        s += position.GPSTime.ToString("HHmmss") + ".00,"
        s += position.Latitude.ToString("0.0000000") + ",N," + Math.Abs(position.Longitude).ToString("0.0000000") + "," & IIf(position.Longitude > 0, "E", "W") & ","
        s += iFixType & "," & position.NumberOfSatellites & "," & position.EstimatedAccuracy & ",50.00,M,10.00,M,,*40"

        ' _positionLatest was set to this same position before NewPosition calls this method, so
        ' the coordinates match the GGA fields above.
        dPT = LatLngToEN(_positionLatest.Latitude, _positionLatest.Longitude, _positionLatest.Altitude)
        s += "," + dPT.X.ToString("0.000") + "," + dPT.Y.ToString("0.000") + "," + dPT.Z.ToString("0.000")

        xsw = New StreamWriter(_sTrackLog, True)
        xsw.WriteLine(s)
        xsw.Close()
    End Sub

    ''' <summary>
    ''' Runs once per position from the receiver. It resets both timeout counters, derives a fix
    ''' code, and updates the labels only while the control is visible. The one-shot external
    ''' connect, the track log and SSF point handling still run when the control is hidden.
    ''' eNewPosition is raised on every call, including when SSF logging is off.
    ''' </summary>
    Private Sub IGPSReceiverEvents_NewPosition(ByVal position As PFTGPSReceiver.GPSPosition) Implements PFTGPSReceiver.IGPSReceiverEvents.NewPosition
        Dim iFixType As Integer = 0
        Dim dAlt, dHDOP, dBrng, dSpeed As Double
        Dim iBytesReceived As Integer
        Dim dPT As dPT3d

        iTimeOutCount = 0
        _iTimeSinceGPS = 0

        ' In simulation, the solution type is ignored and the fix is always reported as code 1.
        If _GPSReceiver.SimulationSettings.IsSimulationEnabled Then
            iFixType = 1
        Else
            Select Case position.SolutionType
                Case GPSSolutionType.GPS_SOLUTION_TYPE_AUTONOMOUS
                    iFixType = 1
                Case GPSSolutionType.GPS_SOLUTION_TYPE_DGPS
                    iFixType = 2
                Case GPSSolutionType.GPS_SOLUTION_TYPE_SBAS
                    iFixType = 3
                Case Else
                    iFixType = 9
            End Select
        End If

        If _bLog Then
            _GPSReceiver.GetHDOP(dHDOP)
            AddLog(iFixType.ToString & "," & position.NumberOfSatellites.ToString & "," & dHDOP & "," & position.EstimatedAccuracy.ToString("0.000") & "," & position.Latitude.ToString("0.0000000") & "," & position.Longitude.ToString("0.0000000"))
        End If

        ' Stored before any other step so the pelritoRequestLast methods and LogTrackingMessage
        ' see this fix. The timer clears it again after three silent ticks.
        _positionLatest = position
        If Me.Visible Then
            lblFix.Text = FixTypeDesc(iFixType)
            lblSats.Text = position.NumberOfSatellites.ToString
            lblAcc.Text = FormatAccuracy(position.EstimatedAccuracy)

            ' ignore antenna height from tripod etc as TSIP needs ezact coordinate of dish - not in G470 survey pole!
            dAlt = position.Altitude
            ' In simulation, the configured simulation altitude is used for the displayed height
            ' and projected Z. The stored position keeps its own altitude.
            If _GPSReceiver.SimulationSettings.IsSimulationEnabled Then dAlt = _GPSReceiver.SimulationSettings.Altitude
            dPT = LatLngToEN(position.Latitude, position.Longitude, dAlt)
            lblEN.Text = dPT.X.ToString("0.000") & ":" & dPT.Y.ToString("0.000")
            lblZ.Text = dPT.Z.ToString("0.000")

            If _GPSReceiver.GetCourseAndSpeed(dBrng, dSpeed) Then
                lblSpeedBrg.Text = dBrng.ToString("0.0") & "° " & dSpeed.ToString("0.0") & "m/s"
            End If

            lblLatLng.Text = position.Latitude.ToString("0.000000") & ":" & position.Longitude.ToString("0.000000")
            lblAlt.Text = dAlt.ToString("0.000")
            lblTime.Text = pelritoUtils.StandardDate(position.GPSTime, True)

            If _GPSReceiver.GetHDOP(dHDOP) Then
                lblQuality.Text = dHDOP.ToString("0.0") & "hdop"
            End If
            ' In simulation, the count stays at -1 and shows as "-1b". Real counts switch to
            ' kilobytes at 1000. For example, 2500 shows as "2.5Kb".
            iBytesReceived = -1
            If Not _GPSReceiver.SimulationSettings.IsSimulationEnabled Then
                _GPSReceiver.DGPSStatusDetails.GetDataBytesReceived(iBytesReceived)
            End If

            If iBytesReceived < 1000 Then
                lnkDataBytes.Text = iBytesReceived & "b"
            Else
                lnkDataBytes.Text = (iBytesReceived / 1000).ToString("0.0") & "Kb"
            End If

        End If

        ' The flag is set by StartTracking or the VRS reconnect. The "...." text marks the link as
        ' connecting until the next visible update overwrites it with the byte count.
        If _bConnectOnNextPosition Then
            _bConnectOnNextPosition = False
            lnkDataBytes.Text = "...."
            _GPSReceiver.ConnectExternalSource()
        End If

        If _sTrackLog <> "" Then LogTrackingMessage(iFixType, position)


        ' With no SSF session open, _SSF may be Nothing, so the jump skips every use of it and
        ' only raises eNewPosition.
        If Not _gbLoggingSSF Then GoTo Finished
        ' For example, with _iPPepochs at 3 and one position logged in the feature, 2 is raised.
        ' At three logged positions the result is 0 and the automatic point is saved.
        Dim iRemainingEpochs As Integer = _iPPepochs - _SSF.NumberOfPositionsLoggedInFeature()
        RaiseEvent ePPupdate(iRemainingEpochs)
        ' Only features started by StartAutoRecordSSFPoint set _sSSFFeatureBeingRecorded, so only
        ' those end themselves here once enough epochs are logged.
        If _SSF.IsFeatureInProgress And _sSSFFeatureBeingRecorded <> "" Then
            If iRemainingEpochs <= 0 Then
                SaveAutoRecordSSFPoint()
                RaiseEvent ePPupdate(0)
            End If
        End If

        ' Counts positions, so the size check below runs on the 31st position after the last
        ' check.
        _iSecsSinceSSFSizeCheck += 1

        If _iSecsSinceSSFSizeCheck > 30 Then
            _iSecsSinceSSFSizeCheck = 0
            ' Once the session file passes 1024000 bytes and no feature is open, the session is
            ' closed. _gbLoggingSSF becomes False, so the next automatic point opens a new file
            ' for the job.
            If pelritoUtils.GetFileLength(_sOpenSSFsession) > 1024000 And Not _SSF.IsFeatureInProgress Then RecordSSFFile(False)
        End If

Finished:
        ' If there is any interest in the display fields outside this class (i.e. for monitoring)..
        ' provide an event:
        RaiseEvent eNewPosition(iFixType, position.NumberOfSatellites, position.EstimatedAccuracy)

    End Sub

    ''' <summary>
    ''' Picks a default serial port from the device model string, used when the settings file holds
    ''' no COMMPORT. The longer model string is tested before the shorter one it contains, because
    ''' Contains would match the shorter one first. Unknown models get COM3.
    ''' </summary>
    Private Function GuessComPort() As String
        Dim sDevice As String = pelritoUtilsMobile.GetDeviceModel.ToUpper
        If sDevice.Contains("GEO 7X") Then Return "COM3"
        If sDevice.Contains("GEOEXPLORER6000") Then Return "COM3"
        If sDevice.Contains("GEOEXPLORER5T") Then Return "COM3"
        If sDevice.Contains("JUNO 5") Then Return "COM2"
        If sDevice.Contains("JUNO") Then Return "COM4"
        If sDevice.Contains("NOMAD") Then Return "COM2"
        Return "COM3"
    End Function

    ''' <summary>
    ''' Applies each KEY=value line of the settings file to the receiver. Keys are compared
    ''' upper-cased, so the mixed-case stop-bits key that SaveSettings writes still matches. Lines
    ''' with an empty value are skipped and unknown keys are ignored. Values go to the receiver
    ''' properties as strings.
    ''' </summary>
    Private Sub RestoreSettings()
        Dim sLine As String
        Dim oReader As StreamReader
        Dim bSmartMode As Boolean
        Dim sINIFile As String

        sINIFile = pelritoUtils.GetMyDaldarixFolder() & "\K-GPSsettings.txt"
        ' A missing settings file throws here, before the Try. pelritoLoadGPS catches it.
        oReader = New StreamReader(sINIFile)

        sLine = ""
        bSmartMode = False
        ' ok this is a bit kludge-y, as multi feature config is managedin SF, not unit
        ' so just restore the configs to the standards once on opening program or changing device
        ' will clear any unwanted multi config... ha ha ha ha!
        Dim sCommPort As String = ""
        ' Smart settings and DOP type are reset before the lines are read, so a file without
        ' SMARTSETTINGS=1 leaves smart settings off.
        _GPSReceiver.SmartSettings = False
        _GPSReceiver.DOPType = DOPTypeCode.kAutomatic
        Try
            Do While oReader.Peek <> -1
                sLine = oReader.ReadLine()
                Dim sParts() As String = sLine.Split("="c)
                If sParts(1) Is Nothing Then Continue Do
                If sParts(1) = "" Then Continue Do
                Select Case sParts(0).ToUpper
                    Case "SIMULATIONLAT"
                        _GPSReceiver.SimulationSettings.Latitude = Convert.ToDouble(sParts(1))
                    Case "SIMULATIONLNG"
                        _GPSReceiver.SimulationSettings.Longitude = Convert.ToDouble(sParts(1))

                    Case "SIMULATIONALT"
                        _GPSReceiver.SimulationSettings.Altitude = Convert.ToDouble(sParts(1))

                    Case "SIMULATIONRADS"
                        _GPSReceiver.SimulationSettings.Radius = Convert.ToDouble(sParts(1))

                    Case "SIMULATIONON"
                        If sParts(1) = "1" Then _GPSReceiver.SimulationSettings.IsSimulationEnabled = True

                    Case "COMMPORT"
                        sCommPort = sParts(1)

                    Case "MAXPDOP"
                        _GPSReceiver.MaximumPDOPMask = sParts(1)

                    Case "MAXHDOP"
                        _GPSReceiver.MaximumHDOPMask = sParts(1)

                    Case "MINELEV"
                        _GPSReceiver.MinimumElevationAngleMask = sParts(1)

                    Case "MINSNR"
                        _GPSReceiver.MinimumSNRMask = sParts(1)

                    Case "MININT"
                        _GPSReceiver.PositionMinimumInterval = sParts(1)

                    Case "DIFSOURCE"
                        _GPSReceiver.DGPSSettings.Source = sParts(1)

                    Case "BEACONMODE"
                        _GPSReceiver.DGPSSettings.IntegratedBeaconSettings.Mode = sParts(1)

                    Case "BEACONFREQ"
                        _GPSReceiver.DGPSSettings.IntegratedBeaconSettings.Frequency = sParts(1)

                    Case "COMSATPROV"
                        _GPSReceiver.DGPSSettings.IntegratedComSatelliteSettings.Provider = sParts(1)

                    Case "COMSATSAT"
                        _GPSReceiver.DGPSSettings.IntegratedComSatelliteSettings.ReferenceStation = sParts(1)

                    Case "COMSATFREQ"
                        _GPSReceiver.DGPSSettings.IntegratedComSatelliteSettings.Frequency = sParts(1)

                    Case "COMSATRATE"
                        _GPSReceiver.DGPSSettings.IntegratedComSatelliteSettings.DataRate = sParts(1)

                    Case "SBASMODE"
                        _GPSReceiver.DGPSSettings.IntegratedSBASSettings.TrackingMode = sParts(1)

                    Case "RECEIVERPORT"
                        _GPSReceiver.DGPSSettings.ExternalReceiverPortSettings.ReceiverPort = sParts(1)

                    Case "RECEIVERBAUD"
                        _GPSReceiver.DGPSSettings.ExternalReceiverPortSettings.BaudRate = sParts(1)

                    Case "RECEIVERBITS"
                        _GPSReceiver.DGPSSettings.ExternalReceiverPortSettings.DataBits = sParts(1)

                    Case "RECEIVERSTOP"
                        _GPSReceiver.DGPSSettings.ExternalReceiverPortSettings.StopBits = sParts(1)

                    Case "RECEIVERPARITY"
                        _GPSReceiver.DGPSSettings.ExternalReceiverPortSettings.Parity = sParts(1)

                    Case "RECEIVERSTNID"
                        _GPSReceiver.DGPSSettings.ExternalReceiverPortSettings.StationID = sParts(1)

                    Case "RECEIVERPROTOCOL"
                        _GPSReceiver.DGPSSettings.ExternalReceiverPortSettings.RealtimeProtocol = sParts(1)

                    Case "RECEIVERPSOURCEBASE"
                        _GPSReceiver.DGPSSettings.ExternalReceiverPortSettings.SourceBase = sParts(1)

                    Case "EXTERNALDIRECTDIALMODEM"
                        _GPSReceiver.DGPSSettings.ExternalDirectDialSettings.Modem = sParts(1)

                    Case "EXTERNALDIRECTDIALPHONENUMBER"
                        _GPSReceiver.DGPSSettings.ExternalDirectDialSettings.PhoneNumber = sParts(1)

                    Case "EXTERNALDIRECTDIALSOURCEBASE"
                        _GPSReceiver.DGPSSettings.ExternalDirectDialSettings.SourceBase = sParts(1)

                    Case "EXTERNALDIRECTDIALSTATIONID"
                        _GPSReceiver.DGPSSettings.ExternalDirectDialSettings.StationID = sParts(1)

                    Case "EXTERNALINTERNETAUTH"
                        _GPSReceiver.DGPSSettings.ExternalInternetSettings.NeedsAuthentication = sParts(1)

                    Case "EXTERNALINTERNETSERVERNAME"
                        _GPSReceiver.DGPSSettings.ExternalInternetSettings.NTRIPServerName = sParts(1)

                    Case "EXTERNALINTERNETPASSWORD"
                        _GPSReceiver.DGPSSettings.ExternalInternetSettings.Password = sParts(1)

                    Case "EXTERNALINTERNETPORTID"
                        _GPSReceiver.DGPSSettings.ExternalInternetSettings.PortID = sParts(1)

                    Case "EXTERNALINTERNETSENDNMEA"
                        _GPSReceiver.DGPSSettings.ExternalInternetSettings.SendNMEA = sParts(1)

                    Case "EXTERNALINTERNETSEREVERTYPE"
                        _GPSReceiver.DGPSSettings.ExternalInternetSettings.ServerType = sParts(1)

                    Case "EXTERNALINTERNETSOURCEBASE"
                        _GPSReceiver.DGPSSettings.ExternalInternetSettings.SourceBase = sParts(1)

                    Case "EXTERNALINTERNETSTATONID"
                        _GPSReceiver.DGPSSettings.ExternalInternetSettings.StationID = sParts(1)

                    Case "EXTERNALINTERNETURL"
                        _GPSReceiver.DGPSSettings.ExternalInternetSettings.URL = sParts(1)

                    Case "EXTERNALINTERNETUSERID"
                        _GPSReceiver.DGPSSettings.ExternalInternetSettings.UserID = sParts(1)

                    Case "EXTERNALSERIALPORTSOURCEBASE"
                        _GPSReceiver.DGPSSettings.ExternalSerialPortSettings.SourceBase = sParts(1)

                    Case "EXTERNALSERIALPORTSTATIONID"
                        _GPSReceiver.DGPSSettings.ExternalSerialPortSettings.StationID = sParts(1)

                    Case "EXTERNALSERIALPORTBAUD"
                        _GPSReceiver.DGPSSettings.ExternalSerialPortSettings.BaudRate = sParts(1)

                    Case "EXTERNALSERIALPORTDATABITS"
                        _GPSReceiver.DGPSSettings.ExternalSerialPortSettings.DataBits = sParts(1)

                    Case "EXTERNALSERIALPORTPARITY"
                        _GPSReceiver.DGPSSettings.ExternalSerialPortSettings.Parity = sParts(1)

                    Case "EXTERNALSERIALPORTSERIALPORT"
                        _GPSReceiver.DGPSSettings.ExternalSerialPortSettings.SerialPort = sParts(1)

                    Case "EXTERNALSERIALPORTSTOPBITS"
                        _GPSReceiver.DGPSSettings.ExternalSerialPortSettings.StopBits = sParts(1)

                    Case "RTCMAGELIMIT"
                        _GPSReceiver.DGPSSettings.RTCMAgeLimit = sParts(1)

                    Case "DGPSSOURCETYPE"
                        _GPSReceiver.DGPSSettings.SecondarySource = sParts(1)

                    Case "DGPSPOSITIONMODE"
                        _GPSReceiver.DGPSSettings.PositionMode = sParts(1)

                    Case "SMARTSETTINGS"
                        If sParts(1) = "1" Then bSmartMode = True

                End Select

            Loop
            ' Checked after the loop so it sees the SBASMODE value from the file. The custom
            ' satellite list is only reloaded in custom tracking mode.
            If _GPSReceiver.DGPSSettings.IntegratedSBASSettings.TrackingMode = SBASTrackingMode.kCustomTracking Then
                RestoreSBASSettings()
            End If
            ' The port is assigned after all other settings, and falls back to the model-based
            ' guess when the file gave none.
            If sCommPort = "" Then sCommPort = GuessComPort()
            _GPSReceiver.CommPort = sCommPort

            ' Enabled last, after every other receiver setting from the file has been applied.
            If bSmartMode Then _GPSReceiver.SmartSettings = True
        Catch e As Exception
            ' An exception stops the loop at the failing line. Lines already applied stay in
            ' effect, but the SBAS, port and smart-settings steps after the loop are skipped.
            MessageBox.Show("Restore Settings Error: " & e.Message)
        Finally
            oReader.Close()
        End Try

    End Sub


    ''' <summary>
    ''' Writes one "SBAS&lt;satellite&gt;=&lt;state&gt;" line per custom tracking entry, replacing
    ''' the file. With an empty list the method returns early and any older file is left in place.
    ''' </summary>
    Private Sub SaveSBASSettings()
        Dim xTrack As SBASTrackingStateEntry
        Dim iIndex As Integer
        Dim xsw As StreamWriter
        Dim sSBASFile As String = pelritoUtils.GetMyDaldarixFolder() & "\K-sbas.txt"

        ' do we have custom SBAS settings??
        If _GPSReceiver.DGPSSettings.IntegratedSBASSettings.CustomTrackingState.Count = 0 Then Exit Sub

        Try
            xsw = New StreamWriter(sSBASFile)
            For iIndex = 0 To _GPSReceiver.DGPSSettings.IntegratedSBASSettings.CustomTrackingState.Count - 1
                xTrack = _GPSReceiver.DGPSSettings.IntegratedSBASSettings.CustomTrackingState.Item(iIndex)
                xsw.WriteLine("SBAS" & xTrack.SatelliteNumber.ToString & "=" & xTrack.TrackingState)
            Next
            xsw.Close()
        Catch e As Exception
            MessageBox.Show(e.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Updates the tracking state of the entry for this satellite number if there is one. Otherwise
    ''' it appends a new entry, so repeated numbers in the file do not create duplicates.
    ''' </summary>
    Private Sub SetSBASSatellite(iSatNum As Integer, iSatStatus As Integer)
        Dim xTrack As SBASTrackingStateEntry
        Dim iIndex As Integer

        Try
            For iIndex = 0 To _GPSReceiver.DGPSSettings.IntegratedSBASSettings.CustomTrackingState.Count - 1
                xTrack = _GPSReceiver.DGPSSettings.IntegratedSBASSettings.CustomTrackingState.Item(iIndex)
                If pelritoUtils.ToInt(xTrack.SatelliteNumber) = iSatNum Then
                    xTrack.TrackingState = iSatStatus
                    Exit Sub
                End If
            Next
            xTrack = New SBASTrackingStateEntryClass
            xTrack.SatelliteNumber = iSatNum
            xTrack.TrackingState = iSatStatus
            _GPSReceiver.DGPSSettings.IntegratedSBASSettings.CustomTrackingState.Add(xTrack)
        Catch e As Exception
            MessageBox.Show("Error Configuring SBAS Collection")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the lines SaveSBASSettings writes, strips "SBAS" from the key and applies each pair.
    ''' For example, "SBAS7=1" sets satellite 7 to state 1. A missing file leaves the list
    ''' unchanged.
    ''' </summary>
    Private Sub RestoreSBASSettings()
        Dim xLines As List(Of String)
        Dim sFile As String = GetMyDaldarixFolder() & "\K-sbas.txt"
        Dim sLine As String


        If Not File.Exists(sFile) Then Return

        xLines = ReadAllLines(sFile)
        For Each sLine In xLines
            Dim sNum As String = getCSVField(0, sLine, "=").Replace("SBAS", "")
            Dim sDo As String = getCSVField(1, sLine, "=")
            SetSBASSatellite(ToInt(sNum), ToInt(sDo))
        Next

    End Sub

    ''' <summary>
    ''' Writes every receiver setting in the KEY=value form that RestoreSettings reads back, with
    ''' booleans stored as "1" or "0". It then saves the custom SBAS list to its own file. Any
    ''' failure shows a message, and the file may be left partly written.
    ''' </summary>
    Private Sub SaveSettings()
        Try
            Dim sINIFile As String
            sINIFile = GetMyDaldarixFolder() & "\K-GPSsettings.txt"
            Dim oWriter As StreamWriter
            oWriter = New StreamWriter(sINIFile)
            oWriter.WriteLine("SIMULATIONLAT=" & _GPSReceiver.SimulationSettings.Latitude.ToString("0.000000"))
            oWriter.WriteLine("SIMULATIONLNG=" & _GPSReceiver.SimulationSettings.Longitude.ToString("0.000000"))
            oWriter.WriteLine("SIMULATIONALT=" & _GPSReceiver.SimulationSettings.Altitude.ToString("0.000"))
            oWriter.WriteLine("SIMULATIONRADS=" & _GPSReceiver.SimulationSettings.Radius.ToString("0.0"))
            Dim sSim As String = "0"
            If _GPSReceiver.SimulationSettings.IsSimulationEnabled Then sSim = "1"
            oWriter.WriteLine("SIMULATIONON=" & sSim)
            oWriter.WriteLine("COMMPORT=" + _GPSReceiver.CommPort)
            oWriter.WriteLine("MAXPDOP=" & _GPSReceiver.MaximumPDOPMask)
            oWriter.WriteLine("MAXHDOP=" & _GPSReceiver.MaximumHDOPMask)
            oWriter.WriteLine("MINELEV=" & _GPSReceiver.MinimumElevationAngleMask)
            oWriter.WriteLine("MINSNR=" & _GPSReceiver.MinimumSNRMask)
            oWriter.WriteLine("MININT=" & _GPSReceiver.PositionMinimumInterval)
            oWriter.WriteLine("DIFSOURCE=" & _GPSReceiver.DGPSSettings.Source)
            oWriter.WriteLine("BEACONMODE=" & _GPSReceiver.DGPSSettings.IntegratedBeaconSettings.Mode)
            oWriter.WriteLine("BEACONFREQ=" & _GPSReceiver.DGPSSettings.IntegratedBeaconSettings.Frequency)
            oWriter.WriteLine("COMSATPROV=" & _GPSReceiver.DGPSSettings.IntegratedComSatelliteSettings.Provider)
            oWriter.WriteLine("COMSATSAT=" & _GPSReceiver.DGPSSettings.IntegratedComSatelliteSettings.ReferenceStation)
            oWriter.WriteLine("COMSATFREQ=" & _GPSReceiver.DGPSSettings.IntegratedComSatelliteSettings.Frequency)
            oWriter.WriteLine("COMSATRATE=" & _GPSReceiver.DGPSSettings.IntegratedComSatelliteSettings.DataRate)
            oWriter.WriteLine("SBASMODE=" & _GPSReceiver.DGPSSettings.IntegratedSBASSettings.TrackingMode)
            oWriter.WriteLine("RECEIVERPORT=" & _GPSReceiver.DGPSSettings.ExternalReceiverPortSettings.ReceiverPort)
            oWriter.WriteLine("RECEIVERBAUD=" & _GPSReceiver.DGPSSettings.ExternalReceiverPortSettings.BaudRate)
            oWriter.WriteLine("RECEIVERBITS=" & _GPSReceiver.DGPSSettings.ExternalReceiverPortSettings.DataBits)
            oWriter.WriteLine("RECEIVERSTOP=" & _GPSReceiver.DGPSSettings.ExternalReceiverPortSettings.StopBits)
            oWriter.WriteLine("RECEIVERPARITY=" & _GPSReceiver.DGPSSettings.ExternalReceiverPortSettings.Parity)
            oWriter.WriteLine("RECEIVERSTNID=" & _GPSReceiver.DGPSSettings.ExternalReceiverPortSettings.StationID)
            oWriter.WriteLine("RECEIVERPROTOCOL=" & _GPSReceiver.DGPSSettings.ExternalReceiverPortSettings.RealtimeProtocol)
            oWriter.WriteLine("RECEIVERPSOURCEBASE=" & _GPSReceiver.DGPSSettings.ExternalReceiverPortSettings.SourceBase)
            oWriter.WriteLine("EXTERNALDIRECTDIALMODEM=" & _GPSReceiver.DGPSSettings.ExternalDirectDialSettings.Modem)
            oWriter.WriteLine("EXTERNALDIRECTDIALPHONENUMBER=" & _GPSReceiver.DGPSSettings.ExternalDirectDialSettings.PhoneNumber)
            oWriter.WriteLine("EXTERNALDIRECTDIALSOURCEBASE=" & _GPSReceiver.DGPSSettings.ExternalDirectDialSettings.SourceBase)
            oWriter.WriteLine("EXTERNALDIRECTDIALSTATIONID=" & _GPSReceiver.DGPSSettings.ExternalDirectDialSettings.StationID)
            oWriter.WriteLine("EXTERNALINTERNETAUTH=" & _GPSReceiver.DGPSSettings.ExternalInternetSettings.NeedsAuthentication)
            oWriter.WriteLine("EXTERNALINTERNETSERVERNAME=" & _GPSReceiver.DGPSSettings.ExternalInternetSettings.NTRIPServerName)
            oWriter.WriteLine("EXTERNALINTERNETPASSWORD=" & _GPSReceiver.DGPSSettings.ExternalInternetSettings.Password)
            oWriter.WriteLine("EXTERNALINTERNETPORTID=" & _GPSReceiver.DGPSSettings.ExternalInternetSettings.PortID)
            oWriter.WriteLine("EXTERNALINTERNETSENDNMEA=" & _GPSReceiver.DGPSSettings.ExternalInternetSettings.SendNMEA)
            oWriter.WriteLine("EXTERNALINTERNETSEREVERTYPE=" & _GPSReceiver.DGPSSettings.ExternalInternetSettings.ServerType)
            oWriter.WriteLine("EXTERNALINTERNETSOURCEBASE=" & _GPSReceiver.DGPSSettings.ExternalInternetSettings.SourceBase)
            oWriter.WriteLine("EXTERNALINTERNETSTATONID=" & _GPSReceiver.DGPSSettings.ExternalInternetSettings.StationID)
            oWriter.WriteLine("EXTERNALINTERNETURL=" & _GPSReceiver.DGPSSettings.ExternalInternetSettings.URL)
            oWriter.WriteLine("EXTERNALINTERNETUSERID=" & _GPSReceiver.DGPSSettings.ExternalInternetSettings.UserID)
            oWriter.WriteLine("EXTERNALSERIALPORTSOURCEBASE=" & _GPSReceiver.DGPSSettings.ExternalSerialPortSettings.SourceBase)
            oWriter.WriteLine("EXTERNALSERIALPORTSTATIONID=" & _GPSReceiver.DGPSSettings.ExternalSerialPortSettings.StationID)
            oWriter.WriteLine("EXTERNALSERIALPORTBAUD=" & _GPSReceiver.DGPSSettings.ExternalSerialPortSettings.BaudRate)
            oWriter.WriteLine("EXTERNALSERIALPORTDATABITS=" & _GPSReceiver.DGPSSettings.ExternalSerialPortSettings.DataBits)
            oWriter.WriteLine("EXTERNALSERIALPORTPARITY=" & _GPSReceiver.DGPSSettings.ExternalSerialPortSettings.Parity)
            oWriter.WriteLine("EXTERNALSERIALPORTSERIALPORT=" & _GPSReceiver.DGPSSettings.ExternalSerialPortSettings.SerialPort)
            oWriter.WriteLine("EXTERNALSERIAlPORTSTOPBITS=" & _GPSReceiver.DGPSSettings.ExternalSerialPortSettings.StopBits)
            oWriter.WriteLine("DGPSPOSITIONMODE=" & _GPSReceiver.DGPSSettings.PositionMode)
            oWriter.WriteLine("RTCMAGELIMIT=" & _GPSReceiver.DGPSSettings.RTCMAgeLimit)
            oWriter.WriteLine("DGPSSOURCETYPE=" & _GPSReceiver.DGPSSettings.SecondarySource)
            Dim s As String = "0"
            If _GPSReceiver.SmartSettings Then s = "1"
            oWriter.WriteLine("SMARTSETTINGS=" & s)
            oWriter.Close()

            SaveSBASSettings()

        Catch e As Exception
            MessageBox.Show("Save Settings Error: " & e.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Must run before pelritoStartTracking. Simulation is turned off first, so only a
    ''' SIMULATIONON=1 line in the settings file turns it back on. Handles are assigned before
    ''' settings are restored, so a settings error still leaves the control receiving events.
    ''' </summary>
    Public Sub pelritoLoadGPS()
        _GPSReceiver.SimulationSettings.IsSimulationEnabled = False
        TSIP_AssignHandles()
        Try
            RestoreSettings()
        Catch e As Exception
            MessageBox.Show("Error in settings: " & e.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Passes the saved coordinate-system text to the transformer. With no saved file, the
    ''' transformer keeps its defaults. Error codes not listed below pass without a message.
    ''' </summary>
    Public Sub pelritoLoadCoordTransformer()
        Dim sXform As String = ""
        Dim sFile As String

        ' Pro GPS allows 2D planar transformations, but the SDK only supports 3D transfomations?
        ' Apparently, the non-planar tranformation can place a data point in solid rock, or just too high above ground
        ' we prefer to use linked 2D trans

        ' solution - pass our planar Matrix to the SDK as a string! We also to our own snap to read data

        sFile = pelritoUtils.GetMyDaldarixFolder() & "\K-GPScoordsys.dat"
        ' A missing file returns before the StreamReader is created, so no exception is raised for
        ' it.
        If Not File.Exists(sFile) Then Exit Sub

        Dim reader As StreamReader
        reader = New StreamReader(sFile)
        sXform = reader.ReadToEnd
        reader.Close()

        Try
            Dim ccet As CoordinateTransformerErrorCode = _CoordTransformer.LoadTransformerSettings(sXform)
            If ccet = CoordinateTransformerErrorCode.kNoError Then
            ElseIf ccet = CoordinateTransformerErrorCode.kInvalidCoordinateSystemOffset Then
                MessageBox.Show("Tranformer Failed " & sXform)
            ElseIf ccet = CoordinateTransformerErrorCode.kInvalidHelmertParameter Then
                MessageBox.Show("3")
            ElseIf ccet = CoordinateTransformerErrorCode.kNoGridFiles Then
                MessageBox.Show("4")
            ElseIf ccet = CoordinateTransformerErrorCode.kNoTransformerSettings Then
                MessageBox.Show("5")
            ElseIf ccet = CoordinateTransformerErrorCode.kProGridFileError Then
                MessageBox.Show("6")
            End If
        Catch e As Exception
            MessageBox.Show("tpsLoadCoordTransformer: " & sXform)
        End Try
    End Sub


    ''' <summary>
    ''' Starts the receiver, then shows the tabs instead of the initial panel. Debug logging is
    ''' switched on only when the log file already exists, and the marker call then truncates it.
    ''' </summary>
    Public Sub pelritoStartTracking()
        StartTracking()
        PanelInit.Visible = False
        myTabContainer.Visible = True
        If File.Exists("\TSIP.txt") Then
            _bLog = True
        Else
            _bLog = False
        End If
        AddLog("***")
    End Sub

    ''' <summary>
    ''' Disconnects the external source only when the correction source is RTK. If StopTracking
    ''' reports failure, the method returns before disabling the timer, so the timeout display keeps
    ''' running.
    ''' </summary>
    Public Sub kdsStopTracking()
        If Not _GPSReceiver Is Nothing Then
            If _GPSReceiver.DGPSSettings.Source = DGPSSourceType.kRTKCorrect Then
                _GPSReceiver.DisconnectExternalSource()
            End If
            If _GPSReceiver.IsTracking Then
                If Not _GPSReceiver.StopTracking Then
                    MessageBox.Show("Failed to stop tracking GPS")
                    Exit Sub
                End If
            End If
        End If
        TimerTO.Enabled = False
    End Sub

    ''' <summary>
    ''' Undoes TSIP_AssignHandles with the stored cookie. It needs the live receiver, so it must run
    ''' before ReleaseMarshaledObjects. The flag stops a second Unadvise on repeated calls.
    ''' </summary>
    Private Sub ReleaseHandles()
        Try
            If _bHandlesAssigned Then
                Dim connectionPoint As IConnectionPoint = Nothing
                Dim connectionPointContainer As IConnectionPointContainer = CType(_GPSReceiver, IConnectionPointContainer)
                connectionPointContainer.FindConnectionPoint(GetInterfaceGuid(GetType(IGPSReceiverEvents)), connectionPoint)
                connectionPoint.Unadvise(igpsReceiverEventsCookie)
                If Marshal.IsComObject(connectionPoint) Then Marshal.ReleaseComObject(connectionPoint)
                _bHandlesAssigned = False
            End If
        Catch e As Exception
            MessageBox.Show("Err releasing iConnectionPoint: " & e.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Releases the runtime-callable wrappers of both COM objects. After this, any call through the
    ''' old references fails, which is why NullObjects runs next.
    ''' </summary>
    Private Sub ReleaseMarshaledObjects()
        Try
            If Marshal.IsComObject(_GPSReceiver) Then Marshal.ReleaseComObject(_GPSReceiver)
            If Marshal.IsComObject(_CoordTransformer) Then Marshal.ReleaseComObject(_CoordTransformer)
        Catch
            MessageBox.Show("Err releasing Marshall")
        End Try
    End Sub

    Private Sub NullObjects()
        Try
            _GPSReceiver = Nothing
            _CoordTransformer = Nothing
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Order matters: unadvise while the receiver still exists, release the wrappers, then drop the
    ''' references.
    ''' </summary>
    Private Sub ReleaseResources()
        ReleaseHandles()
        ReleaseMarshaledObjects()
        NullObjects()
    End Sub

    ''' <summary>
    ''' Closes any open SSF session before the receiver is released, because the SSF writer is
    ''' attached to it.
    ''' </summary>
    Public Sub pelritoRelease()
        TimerTO.Enabled = False
        If _gbLoggingSSF Then RecordSSFFile(False)

        ReleaseResources()
    End Sub

    ''' <summary>
    ''' The license check runs only on the first call. If it fails, that call returns False before
    ''' the timer starts. Later calls skip the check and start tracking anyway. For RTK or SBAS
    ''' correction sources, the external connection is deferred to the first position and the
    ''' byte-count link is shown.
    ''' </summary>
    Private Function StartTracking() As Boolean
        If Not _bLicenseCheckComplete Then
            _bLicenseCheckComplete = True
            If Not LicCheck() Then Exit Function
        End If
        TimerTO.Enabled = True

        If _GPSReceiver.StartTracking Then
            lnkDataBytes.Visible = False
            If _GPSReceiver.DGPSSettings.Source = DGPSSourceType.kRTKCorrect Or _GPSReceiver.DGPSSettings.Source = DGPSSourceType.kSBAS Then
                _bConnectOnNextPosition = True
                lnkDataBytes.Visible = True
            End If
            Return True
        Else
            MessageBox.Show("Failed to connect to GPS, ensure you have the correct device profile selected in the Application menu")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Counts the satellites the constellation marks as used in the solution. Satellite indices
    ''' here run from 1 to the list count. Returns 0 when no constellation information is available.
    ''' </summary>
    Private Function GetTrackedSatCount() As Integer
        Dim iCount As Integer = 0
        Dim xGPS As GPSConstellation = Nothing
        If Not _GPSReceiver.GetConstellationInformation(xGPS) Then Return 0
        Dim iNumSats As Integer = xGPS.NumberOfSatellitesInList
        For i = 1 To iNumSats
            Dim sName As String = ""
            Dim xType As GNSSType
            Dim iPRN As Short
            Dim dEl, dAz, dSNR, dAge As Double
            Dim bTracking, bUsed As Boolean
            xGPS.GetSatelliteInformation(i, xType, iPRN, dEl, dAz, dSNR, dAge, bTracking, bUsed)
            If bUsed Then iCount = iCount + 1
        Next
        Return iCount
    End Function

    ''' <summary>
    ''' Each tick counts time since the last position, since NewPosition resets both counters. On
    ''' the third silent tick, the stored fix is dropped so the pelritoRequestLast methods return
    ''' False. The labels are blanked, and eNewPosition is raised with fix 0, the used-satellite
    ''' count and accuracy 999. The reset button shows only while more than 45 ticks have passed
    ''' without a position.
    ''' </summary>
    Private Sub TimerTO_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerTO.Tick
        iTimeOutCount += 1
        _iTimeSinceGPS += 1
        If iTimeOutCount >= 3 Then
            iTimeOutCount = 0
            _positionLatest = Nothing
            Dim iTracked As Integer = GetTrackedSatCount

            If Me.Visible Then
                lblSats.Text = iTracked
                lblFix.Text = "No Fix"
                lblAcc.Text = "--"
                lblEN.Text = "--:--"
                lblZ.Text = "--"
                lblLatLng.Text = "--:--"
                lblAlt.Text = "--"
                lblTime.Text = "--"
                lblQuality.Text = "--"
            End If
            RaiseEvent eNewPosition(0, iTracked, 999)
        End If
        If _iTimeSinceGPS > 45 Then
            If Not btnReset.Visible Then btnReset.Visible = True
        Else
            If btnReset.Visible Then btnReset.Visible = False
        End If
    End Sub

    Private Sub kdsProGPS_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click

    End Sub

    ''' <summary>
    ''' Settings are saved only when the property pages report success. A cancelled dialog leaves
    ''' the file untouched.
    ''' </summary>
    Private Sub lnkSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkSettings.Click
        If Not _GPSReceiver.ShowPropertyPages() Then Exit Sub
        SaveSettings()
    End Sub

    ''' <summary>
    ''' Tracking is stopped around the simulation dialog and restarted afterwards, but only if it
    ''' was running when the dialog opened.
    ''' </summary>
    Private Sub lnkSim_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkSim.Click

        Dim bTracking As Boolean = False
        If _GPSReceiver.IsTracking Then
            _GPSReceiver.StopTracking()
            bTracking = True
        End If
        _GPSReceiver.SimulationSettings.ShowSimulationDialog()
        If bTracking Then
            _GPSReceiver.StartTracking()
        End If

    End Sub

    ' feeds latest position to main map
    ' Real PPU Snap: all GPSS start life out as WGS84 coordinates
    'to snap to the correct coord system, we fudge things a bit so that the coord tranformer in use (if any) is applied
    'just pass back the result without snapping

    Public Function pelritoRequestLastENZ(ByRef dX As Double, ByRef dY As Double, ByRef dZ As Double) As Boolean
        ' Projects the stored fix with its own altitude, not the simulation altitude the labels
        ' use. Returns False when there is no fix or the timeout has cleared it.
        If _positionLatest Is Nothing Then Return False
        Dim dPT As dPT3d = LatLngToEN(_positionLatest.Latitude, _positionLatest.Longitude, _positionLatest.Altitude)
        dX = dPT.X
        dY = dPT.Y
        dZ = dPT.Z
        Return True
    End Function

    Public Function pelritoRequestLastLatLng(ByRef dLat As Double, ByRef dLng As Double, ByRef dAlt As Double) As Boolean
        If _positionLatest Is Nothing Then Return False
        dLat = _positionLatest.Latitude
        dLng = _positionLatest.Longitude
        dAlt = _positionLatest.Altitude
        Return True
    End Function

    ''' <summary>
    ''' With bOpen True, it reuses or creates the writer, attaches it to the receiver, opens the
    ''' file and reloads the epoch count. With no name given, it uses a unique file in the temp
    ''' folder named by day and month. With bOpen False, it cancels any unfinished feature, which
    ''' discards its positions, ends the file and drops the writer. Closing when nothing is open
    ''' returns True.
    ''' </summary>
    Public Function RecordSSFFile(ByRef bOpen As Boolean, Optional ByVal sSSF As String = "") As Boolean
        If bOpen Then
            If _SSF Is Nothing Then
                _SSF = New SSFWriterClass()
            End If
            _SSF.AttachToGPSReceiverObject(_GPSReceiver)
            _SSF.EnableNotInFeatureLogging = False
            If sSSF = "" Then sSSF = pelritoUtils.MkUnique(pelritoUtils.GetTempFolder() & "\mobile" & Now.ToString("ddMMM") & ".SSF")

            ' On failure, the session state is not changed, so _gbLoggingSSF stays False and
            ' NewPosition ignores the writer.
            If Not _SSF.StartSSFFile(Path.GetDirectoryName(sSSF), Path.GetFileName(sSSF)) = SSFWriterErrorCode.kNoSSFWriterError Then Return False

            _iPPepochs = pelritoUtils.ToInt(pelritoUtils.GetConfigSetting("PPCOUNT"))
            ' A PPCOUNT setting that converts to 0 falls back to 3 epochs.
            If _iPPepochs = 0 Then _iPPepochs = 3

            _gbLoggingSSF = True
            _sOpenSSFsession = sSSF
        Else
            If _SSF Is Nothing Then Return True
            If Not _sOpenSSFsession = "" Then
                If _SSF.IsFeatureInProgress Then
                    _SSF.CancelFeature()
                End If
                If _SSF.IsSSFFileInProgress() Then
                    _SSF.EndSSFFile()
                End If
            End If
            _SSF.DetachFromGPSReceiverObject()
            _SSF = Nothing
            _gbLoggingSSF = False
            _sOpenSSFsession = ""

        End If
        Return True
    End Function

    ''' <summary>
    ''' Closes the session and forgets its job, so the next automatic point always opens a new file.
    ''' </summary>
    Private Sub ForceStopSSFSession()
        If Not _gbLoggingSSF Then Exit Sub
        RecordSSFFile(False)
        _sOpenSSFfileForJOB = ""
    End Sub

    ''' <summary>
    ''' Two reserved IDs act as commands instead of feature names. Otherwise it makes sure an SSF
    ''' session is open for the current job and starts a point feature under sID. NewPosition then
    ''' ends that feature after the configured number of epochs. Any feature already in progress is
    ''' cancelled, not saved.
    ''' </summary>
    Public Function StartAutoRecordSSFPoint(ByVal sID As String) As Boolean
        Dim bStartNewSSF As Boolean

        If sID = "STOPSESSION" Then
            ForceStopSSFSession()
            Return True
        End If

        If sID = "VRSRECONNECT" Then
            StartVRSReconnectProcess()
            Return True
        End If

        Dim sCurrentJOB As String = pelritoUtils.GetConfigSetting("CURRENTJOB")
        bStartNewSSF = False

        If _gbLoggingSSF Then
            If _SSF.IsFeatureInProgress Then _SSF.CancelFeature()
            ' A change of CURRENTJOB closes the old job's file, so each SSF file holds points from
            ' one job only.
            If Not sCurrentJOB = _sOpenSSFfileForJOB Then
                RecordSSFFile(False)
                _sOpenSSFfileForJOB = ""
                bStartNewSSF = True
            End If
        Else
            bStartNewSSF = True
        End If

        If bStartNewSSF Then
            ' The new file sits beside the job path with an .SSF extension, made unique with a
            ' timestamp.
            Dim sNewSSF As String = MkTimeStampedUnique(Path.ChangeExtension(sCurrentJOB, ".SSF"))
            RecordSSFFile(True, sNewSSF)
            _sOpenSSFfileForJOB = sCurrentJOB
        End If

        _SSF.StartFeature(FeatureType.kPoint)
        _sSSFFeatureBeingRecorded = sID
        Return True

    End Function

    ''' <summary>
    ''' Ends the automatic feature under its stored ID and plays the save sound. Returns False
    ''' without side effects if there is no session, no feature or no automatic ID.
    ''' </summary>
    Private Function SaveAutoRecordSSFPoint() As Boolean
        If Not _gbLoggingSSF Then Return False

        If Not _SSF.IsFeatureInProgress Then Return False

        If _sSSFFeatureBeingRecorded = "" Then Return False
        _SSF.EndFeature(_sSSFFeatureBeingRecorded)
        _sSSFFeatureBeingRecorded = ""
        pelritoUtils.PlaySoundFile("Save.WAV")
        Return True
    End Function

    ''' <summary>
    ''' Unlike StartAutoRecordSSFPoint, this clears _sSSFFeatureBeingRecorded. The feature
    ''' ends only on a call with bStart False and sID. Returns False when no session is open.
    ''' </summary>
    Public Function RecordSSFFeature(ByRef bStart As Boolean, ByVal bLinear As Boolean, ByVal sID As String) As Boolean
        If Not _gbLoggingSSF Then Return False

        If bStart Then
            ' Tells listeners the full epoch count remains at the start of a manual feature.
            RaiseEvent ePPupdate(_iPPepochs)
            If _SSF.IsFeatureInProgress Then _SSF.CancelFeature()
            _sSSFFeatureBeingRecorded = ""
            If bLinear Then
                _SSF.StartFeature(FeatureType.kLinear)
            Else
                _SSF.StartFeature(FeatureType.kPoint)
            End If
        Else
            RaiseEvent ePPupdate(0)
            _SSF.EndFeature(sID)
        End If

        Return True
    End Function

    Public Function pelritoRequestBrgSpeed(ByRef dBrg As Double, ByRef dSpeed As Double) As Boolean
        ' The bearing goes through asRads before it is returned. The speed is returned as the
        ' receiver gives it.
        If Not _GPSReceiver.GetCourseAndSpeed(dBrg, dSpeed) Then Return False

        dBrg = asRads(dBrg)

        Return True
    End Function

    ''' <summary>
    ''' Combines the receiver's current HDOP with the satellite count of the stored fix. Returns
    ''' False if either one is unavailable.
    ''' </summary>
    Public Function pelritoRequestSupplementraryAccuracy(ByRef iSats As Integer, ByRef dHDOP As Double) As Boolean
        If _positionLatest Is Nothing Then Return False
        If Not _GPSReceiver.GetHDOP(dHDOP) Then Return False
        iSats = _positionLatest.NumberOfSatellites
        Return True
    End Function

    Private Sub PanelInit_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PanelInit.GotFocus

    End Sub

    Private Sub lnkCoordSys_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkCoordSys.Click
        ' The chosen system is saved as XML to K-GPScoordsys.dat, the file
        ' pelritoLoadCoordTransformer loads.
        If _CoordTransformer.ShowCoordinateSystemDialog Then

            Dim sCoordSysXml As String = ""
            ' The file is written only when the settings can be read back, so a failed read keeps
            ' the previous saved system.
            If _CoordTransformer.GetTransformerSettings(sCoordSysXml) = CoordinateTransformerErrorCode.kNoError Then
                Dim sCoordFile As String = pelritoUtils.GetMyDaldarixFolder() & "\K-GPScoordsys.dat"
                pelritoUtils.WriteCompleteFile(sCoordFile, sCoordSysXml)
            End If

        End If

    End Sub

    Private Sub lblEN_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblEN.ParentChanged

    End Sub

    ''' <summary>
    ''' Makes up to two HTTP GET attempts with a 15-second request timeout and a 10-second read
    ''' timeout. It reads the body in 1024-byte chunks and decodes each chunk as UTF-8. Success sets
    ''' the retry count to zero to end the loop. After two failures, the fixed failure text is
    ''' returned.
    ''' </summary>
    Private Function getResponse(ByVal Url As String) As String
        Dim iRetryCount As Integer
        Dim sResponse As String = ""
        iRetryCount = 2

        While iRetryCount > 0
            Try
                Dim myHttpWebRequest As System.Net.HttpWebRequest = System.Net.WebRequest.Create(Url)
                myHttpWebRequest.Timeout = 15000
                myHttpWebRequest.ReadWriteTimeout = 10000

                Using myHttpWebResponse As System.Net.WebResponse = myHttpWebRequest.GetResponse()
                    Dim receiveBuffer() As Byte = New Byte(1024) {}
                    Dim sb As New System.Text.StringBuilder()
                    Using receiveStream As IO.Stream = myHttpWebResponse.GetResponseStream()

                        While True
                            Dim bytesReceived As Integer = receiveStream.Read(receiveBuffer, 0, 1024)

                            If (bytesReceived = 0) Then Exit While

                            sb.Append(System.Text.Encoding.UTF8.GetString(receiveBuffer, 0, bytesReceived))
                        End While
                        receiveStream.Close()
                        sResponse = sb.ToString
                        iRetryCount = 0
                    End Using
                End Using

            Catch ex As Exception
                sResponse = "No valid Responce"
                iRetryCount = iRetryCount - 1
            End Try
        End While
        Return sResponse

    End Function

    ''' <summary>
    ''' Cancel does nothing. No only disconnects the correction source. Yes disconnects, runs a
    ''' connectivity check tagged with a random four-digit ID and shows its reply, then sets the
    ''' flag so the next position reconnects. Random.Next excludes its upper bound, so the ID ranges
    ''' from 1000 to 9998.
    ''' </summary>
    Private Sub StartVRSReconnectProcess()
        Dim iReply As DialogResult
        iReply = MessageBox.Show("Reconnect to VRS?", "VRS Reconnect", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)

        If iReply = Windows.Forms.DialogResult.Cancel Then Exit Sub
        _GPSReceiver.DisconnectExternalSource()
        If iReply = Windows.Forms.DialogResult.No Then Exit Sub
        Dim r As New Random
        Dim sId As String = r.Next(1000, 9999)
        ' Refresh repaints the link straight away, because the blocking HTTP call that follows
        ' would otherwise delay the update.
        lnkDataBytes.Text = "????"
        lnkDataBytes.Refresh()
        MessageBox.Show(getResponse("http://ping.example/ping.php?id=" & sId), "ConectivityCheck:" & sId)
        lnkDataBytes.Text = "xxxx"
        lnkDataBytes.Refresh()

        _bConnectOnNextPosition = True
        Return

    End Sub

    Private Sub lnkDataBytes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkDataBytes.Click
        StartVRSReconnectProcess()
    End Sub

    ''' <summary>
    ''' Treats a release in the outer tenth of the control's width as a swipe to the neighbouring
    ''' tab. For example, with Width 240 the hot zone is 24, so X below 24 moves back and X above
    ''' 216 moves forward. Tab numbers are 1-based and SelectedIndex is 0-based. The first and last
    ''' tabs do not wrap.
    ''' </summary>
    Private Sub MoveTab(ByVal iCurrentTab As Integer, ByVal X As Integer)
        Dim iDir As Integer = 0
        Dim iHotPoint As Integer = Width / 10
        If X < iHotPoint Then
            iDir = -1
        ElseIf X > Width - iHotPoint Then
            iDir = 1
        Else
            Exit Sub
        End If
        If iCurrentTab = 1 And iDir = -1 Then Exit Sub
        If iCurrentTab = 4 And iDir = 1 Then Exit Sub
        myTabContainer.SelectedIndex = iCurrentTab - 1 + iDir
    End Sub
    Private Sub TabPage1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TabPage1.MouseUp
        MoveTab(1, e.X)
    End Sub
    Private Sub TabPage2_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TabPage2.MouseUp
        MoveTab(2, e.X)
    End Sub
    Private Sub TabPage3_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TabPage3.MouseUp
        MoveTab(4, e.X)
    End Sub
    Private Sub TabPage4_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TabPage4.MouseUp
        MoveTab(3, e.X)
    End Sub

    ''' <summary>
    ''' Any non-empty path turns on the per-epoch track log in NewPosition. An empty string turns it
    ''' off.
    ''' </summary>
    Public Sub pelritoStartTracklog(ByVal sFile As String)
        _sTrackLog = sFile
    End Sub

    Private Sub lnkReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Stops the receiver, resets it, waits two seconds and restarts tracking. The tick counter is
    ''' cleared so the button stays hidden until the next long gap.
    ''' </summary>
    Private Sub ResetProcess()
        Dim iReply As MsgBoxResult
        iReply = MsgBox("The GPS has been inactive for more than 30secs." & Environment.NewLine & Environment.NewLine & "Reset GPS Receiver?", MsgBoxStyle.OkCancel, "Pro GPS")
        ' Any answer but OK leaves the receiver alone.
        If iReply <> MsgBoxResult.Ok Then Exit Sub

        _GPSReceiver.StopTracking()
        _GPSReceiver.ResetGPSReceiver()
        pelritoUtils.pauseForSecs(2)
        MsgBox("Reset OK", MsgBoxStyle.OkOnly, "Pro GPS")
        _iTimeSinceGPS = 0
        btnReset.Visible = False

        _GPSReceiver.StartTracking()

    End Sub

    Private Sub btnReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReset.Click
        ResetProcess()
    End Sub
End Class

Imports System.Net
Imports PFTGPSReceiver
Imports pelrito

''' <summary>One test for each job of the control, driven as its host drives it.</summary>
Public Class JobTests
    ''' <summary>
    ''' Receive the ByRef results of the pelritoRequest and ENToLatLng calls. Each test overwrites
    ''' the values it reads.
    ''' </summary>
    Private lat, lng, alt, x, y, z As Double

    <Fact> Sub ShowControl()
        Using h As New Host
            ' Before any load call, the init panel shows, the tab control is hidden, and the
            ' picture holds a 48 by 48 image.
            Assert.True(h.Find(Of Panel)("PanelInit").Visible)
            Assert.Equal("Initialising Pro GPS..", h.Text("Label4"))
            Assert.Equal(New Size(48, 48), h.Find(Of PictureBox)("picGPS").Image.Size)
            Dim tabs As TabControl = h.Find(Of TabControl)("myTabContainer")
            Assert.False(tabs.Visible)
            Assert.Equal({"ENZ", "LL", "Xtra", "TabPage3"}, tabs.TabPages.Cast(Of TabPage).Select(Function(p) p.Text))
        End Using
    End Sub

    <Fact> Sub LoadGps_AppliesSettingsAndHooksEvents()
        ' SBASMODE is written as the number of kCustomTracking. K-sbas.txt gives per-satellite
        ' tracking states: satellite 120 state 1, satellite 124 state 0.
        Files(Sim & "MINELEV=30" & vbLf & "SBASMODE=" & CInt(SBASTrackingMode.kCustomTracking), sbas:="SBAS120=1" & vbLf & "SBAS124=0")
        Using h As New Host
            h.Gps.pelritoLoadGPS()
            Assert.Equal(30.0, h.Receiver.MinimumElevationAngleMask)
            ' No port is written in the settings file, yet loading leaves the receiver on COM3.
            Assert.Equal("COM3", h.Receiver.CommPort)
            Assert.Equal({"120=1", "124=0"}, h.Receiver.DGPSSettings.IntegratedSBASSettings.CustomTrackingState.Select(Function(s) s.SatelliteNumber & "=" & s.TrackingState))
            ' Tracking is started on the receiver directly, bypassing pelritoStartTracking and its
            ' licence check. A position still arrives, so loading alone is enough to hook the
            ' position event.
            h.Receiver.StartTracking()
            Assert.True(h.Positions(1))
            ' With MINELEV=30 the fix reports 5 satellites. The tests see 6 with no mask and 3
            ' with MINELEV=50.
            Assert.Equal(5.0, h.Fixes(0)(1))
            ' No dialog was shown, so the settings and SBAS files were read without error.
            Assert.Empty(h.Dialogs.Seen)
        End Using
    End Sub

    <Fact> Sub LoadCoordinateSystem_ShowsEN()
        Files(Sim, Xml(Utm30))
        Using h As Host = New Host().Start()
            ' lblEN holds the easting and the northing separated by a colon; each is rounded to
            ' two places before the comparison.
            Assert.Equal({699330.98, 5710142.07}, h.Text("lblEN").Split(":"c).Select(Function(v) Math.Round(CDbl(v), 2)))
        End Using
    End Sub

    <Fact> Sub StartTracking_FirstCallChecksLicence()
        Files(Sim)
        Using h As New Host
            h.Gps.pelritoLoadGPS()
            h.Gps.pelritoStartTracking()
            ' Single also fails if any other dialog appeared besides the licence warning.
            Assert.Contains("is not licensed (no licence)", h.Dialogs.Seen.Single())
            ' Pumps for a second and a half and then expects no fix, showing the first call does
            ' not start tracking.
            Pump(1.5)
            Assert.Empty(h.Fixes)
            h.Gps.pelritoStartTracking()
            Assert.True(h.Positions(1))
            Assert.True(h.Find(Of TabControl)("myTabContainer").Visible)
            Assert.False(h.Find(Of Panel)("PanelInit").Visible)
            ' _TimerTO is the timer whose tick handler drives the timeout checked in
            ' Timeout_BlanksLabels_ThenOffersReset.
            Assert.True(CType(Field(h.Gps, "_TimerTO"), Timer).Enabled)
            ' The second start call adds no dialog.
            Assert.Single(h.Dialogs.Seen)
        End Using
    End Sub

    <Fact> Sub LivePositionDisplay()
        ' DIFSOURCE holds the number of the kSBAS source type. With it set, an external correction
        ' source is connected once tracking runs.
        Files(Sim & "DIFSOURCE=" & CInt(DGPSSourceType.kSBAS), Xml(Utm30))
        Using h As Host = New Host().Start(2)
            ' Expected label texts paired by position with the control names in the second array.
            Assert.Equal({"Auto", "6", "3.3m", "35.000", "0.0° 0.0m/s", "51.507200:-0.127600", "35.000", "1.3hdop", "-1b"},
                         {"lblFix", "lblSats", "lblAcc", "lblZ", "lblSpeedBrg", "lblLatLng", "lblAlt", "lblQuality", "lnkDataBytes"}.Select(AddressOf h.Text))
            Assert.StartsWith("699330.98", h.Text("lblEN"))
            Assert.Matches("^\d\d/\d\d/\d{4} \d\d:\d\d:\d\d$", h.Text("lblTime"))
            ' The last fix has fix type 1, shown as "Auto", and 6 satellites. Its accuracy is 8 /
            ' 6 * 2.5 ≈ 3.33, which lblAcc shows as "3.3m".
            Assert.Equal({1.0, 6.0, 8 / 6 * 2.5}, h.Fixes.Last)
            Assert.True(h.Receiver.IsExternalSourceConnected)
        End Using
    End Sub

    <Fact> Sub Timeout_BlanksLabels_ThenOffersReset()
        Files(Sim)
        Using h As Host = New Host().Start()
            ' Real positions are stopped, so only the positions fed below reach the control.
            h.Gps.kdsStopTracking()
            ' The control implements the receiver's event interface, so positions can be fed
            ' straight into it.
            Dim sink As IGPSReceiverEvents = h.Gps
            Dim reset As Button = h.Find(Of Button)("btnReset")
            sink.NewPosition(New GPSPosition With {.Latitude = 51, .NumberOfSatellites = 6})
            For tick As Integer = 1 To 46
                ' Calls the tick handler directly, one call per tick, with no sender.
                Call_(h.Gps, "TimerTO_Tick", Nothing, EventArgs.Empty)
                ' By the third tick without a new position, the labels are blanked and a no-fix
                ' position is raised: fix type 0, satellites kept at 6, accuracy 999.
                If tick = 3 Then
                    Assert.Equal({"No Fix", "--", "--:--", "--"}, {h.Text("lblFix"), h.Text("lblAcc"), h.Text("lblEN"), h.Text("lblTime")})
                    Assert.Equal({0.0, 6.0, 999.0}, h.Fixes.Last)
                    ' Once the fix has timed out, the last latitude and longitude are no longer
                    ' returned.
                    Assert.False(h.Gps.pelritoRequestLastLatLng(lat, lng, alt))
                End If
                ' The reset button stays hidden through tick 45 and shows from tick 46.
                Assert.Equal(tick > 45, reset.Visible)
            Next
            ' A fresh position restarts the count, so the next tick hides the reset button again.
            sink.NewPosition(New GPSPosition)
            Call_(h.Gps, "TimerTO_Tick", Nothing, EventArgs.Empty)
            Assert.False(reset.Visible)
        End Using
    End Sub

    <Fact> Sub ResetButton()
        Files(Sim)
        Using h As Host = New Host().Start()
            ' Only the first dialog of this reset gets Cancel; every later dialog defaults to OK.
            h.Dialogs.Answers.Enqueue(DialogResult.Cancel)
            h.Raise("btnReset")
            ' The first reset adds one dialog after the licence warning, and the receiver keeps
            ' tracking.
            Assert.Equal(2, h.Dialogs.Seen.Count)
            Assert.True(h.Receiver.IsTracking)
            h.Raise("btnReset")
            ' On the second reset all dialogs get OK. The inactivity prompt is the third dialog
            ' seen and "Reset OK" is the last, after which tracking continues and positions still
            ' arrive.
            Assert.StartsWith("Pro GPS|The GPS has been inactive", h.Dialogs.Seen(2))
            Assert.Equal("Pro GPS|Reset OK", h.Dialogs.Seen.Last)
            Assert.True(h.Receiver.IsTracking)
            Assert.True(h.Positions(1))
        End Using
    End Sub

    <Fact> Sub StopTracking()
        ' RTK correction source, so an external source connects once tracking starts.
        Files(Sim & "DIFSOURCE=" & CInt(DGPSSourceType.kRTKCorrect))
        Using h As Host = New Host().Start()
            Assert.True(h.Receiver.IsExternalSourceConnected)
            ' Stopping tracking also disconnects the correction source and disables the timeout
            ' timer.
            h.Gps.kdsStopTracking()
            Assert.False(h.Receiver.IsExternalSourceConnected)
            Assert.False(h.Receiver.IsTracking)
            Assert.False(CType(Field(h.Gps, "_TimerTO"), Timer).Enabled)
        End Using
    End Sub

    <Fact> Sub Release()
        Files(Sim)
        Dim ssf As String = TempFile("release.ssf")
        Using h As Host = New Host().Start()
            ' Kept in a variable so the receiver can still be checked and stopped after the
            ' control has released it.
            Dim receiver As GPSReceiverClass = h.Receiver
            Assert.True(h.Gps.RecordSSFFile(True, ssf))
            h.Gps.pelritoRelease()
            ' Tells Host.Dispose not to release a second time.
            h.Released = True
            Dim count As Integer = h.Fixes.Count
            Pump(2.5)
            ' The receiver still tracks after release, but no further positions reach the host and
            ' no new dialog appears.
            Assert.True(receiver.IsTracking)
            Assert.Equal(count, h.Fixes.Count)
            Assert.Single(h.Dialogs.Seen)
            ' The session file holds only the line naming it; no positions were written into it.
            Assert.Equal("SSF,release.ssf", File.ReadAllText(ssf).Trim)
            ' The test stops the receiver itself, since it was still tracking after release.
            receiver.StopTracking()
        End Using
    End Sub

    <Fact> Sub LastPosition()
        Files(Sim, Xml(Utm30))
        Using h As New Host
            ' Both requests return False until a position has arrived.
            Assert.False(h.Gps.pelritoRequestLastENZ(x, y, z))
            Assert.False(h.Gps.pelritoRequestLastLatLng(lat, lng, alt))
            h.Start()
            Assert.True(h.Gps.pelritoRequestLastENZ(x, y, z))
            ' The grid values are rounded to two places; the height 35 is the simulated altitude.
            Assert.Equal({699330.98, 5710142.07, 35}, {x, y, z}.Select(Function(v) Math.Round(v, 2)))
            Assert.True(h.Gps.pelritoRequestLastLatLng(lat, lng, alt))
            Assert.Equal({51.5072, -0.1276, 35}, {lat, lng, alt}.Select(Function(v) Math.Round(v, 7)))
        End Using
    End Sub

    <Fact> Sub GridToWgs84()
        Files(Sim, Xml(Utm30))
        Using h As New Host
            h.Gps.pelritoLoadCoordTransformer()
            ' The height passes through unchanged, 12 in and 12 out, and the grid values convert
            ' back to the simulated latitude and longitude.
            Assert.True(h.Gps.ENToLatLng(699330.98, 5710142.07, 12, lat, lng, alt))
            Assert.Equal({51.5072, -0.1276, 12}, {lat, lng, alt}.Select(Function(v) Math.Round(v, 6)))
        End Using
    End Sub

    <Fact> Sub BearingAndSpeed()
        ' With SIMULATIONRADS set, two positions give a bearing in radians between 0 and 2π and a
        ' speed between 2.5 and 4.5 m/s.
        Files(Sim & "SIMULATIONRADS=20")
        Using h As New Host
            Assert.False(h.Gps.pelritoRequestBrgSpeed(x, y))
            h.Start(2)
            Assert.True(h.Gps.pelritoRequestBrgSpeed(x, y))
            Assert.InRange(x, 0, 2 * Math.PI)
            Assert.InRange(y, 2.5, 4.5)
            ' lblSpeedBrg shows the bearing converted to degrees and the speed, each to one
            ' decimal place.
            Assert.Equal((x * 180 / Math.PI).ToString("0.0") & "° " & y.ToString("0.0") & "m/s", h.Text("lblSpeedBrg"))
        End Using
    End Sub

    <Fact> Sub AccuracyExtras()
        ' An elevation mask of 50 leaves 3 satellites, against 6 with no mask.
        Files(Sim & "MINELEV=50")
        Using h As New Host
            Dim sats As Integer
            Assert.False(h.Gps.pelritoRequestSupplementraryAccuracy(sats, x))
            h.Start()
            Assert.True(h.Gps.pelritoRequestSupplementraryAccuracy(sats, x))
            Assert.Equal(3, sats)
            Assert.Equal(8 / 3, x, 6)
        End Using
    End Sub

    <Fact> Sub TrackLog()
        Files(Sim, Xml(Utm30))
        Dim log As String = TempFile("track.log")
        Using h As Host = New Host().Start()
            ' A path starts the track log and an empty path stops it. The one extra position after
            ' stopping shows that nothing more is written, so two positions give two lines.
            h.Gps.pelritoStartTracklog(log)
            Assert.True(h.Positions(2))
            h.Gps.pelritoStartTracklog("")
            Assert.True(h.Positions(1))
            Dim lines As String() = File.ReadAllLines(log)
            Assert.Equal(2, lines.Length)
            ' Each line is a GGA sentence with the simulated position, fix type 1 and 6
            ' satellites, followed by the grid easting, northing and height to three decimal
            ' places.
            Assert.Matches("^\$GPGGA,\d{6}\.00,51\.5072000,N,0\.1276000,W,1,6,3\.3\d*,50\.00,M,10\.00,M,,\*40,699330\.984,5710142\.067,35\.000$", lines(0))
        End Using
    End Sub

    <Fact> Sub SsfSession()
        Files(Sim)
        Dim named As String = TempFile("session.ssf")
        ' The file expected when no name is given: "mobile", the day and month abbreviation, and
        ' .SSF, in the temp folder.
        Dim byDefault As String = TempFile("mobile" & Now.ToString("ddMMM") & ".SSF")
        Using h As New Host
            Assert.True(h.Gps.RecordSSFFile(True, named))
            Assert.True(h.Gps.RecordSSFFile(False))
            ' The named file holds only the line naming it, since no tracking runs in this test.
            Assert.Equal("SSF,session.ssf", File.ReadAllText(named).Trim)
            Assert.True(h.Gps.RecordSSFFile(True))
            Assert.True(h.Gps.RecordSSFFile(False))
            Assert.True(File.Exists(byDefault))
        End Using
    End Sub

    <Fact> Sub AutoRecordedPoint_OneFilePerJob()
        ' The ticks make the folder name unique for each run.
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "jobs" & Now.Ticks)).FullName
        ' CURRENTJOB names the job file. Session files appear beside it, named after the job, e.g.
        ' Site_*.SSF for Site.job.
        Files(Sim, config:="PPCOUNT=3" & vbLf & "CURRENTJOB=" & Path.Combine(folder, "Site.job"))
        Using h As Host = New Host().Start()
            Assert.True(h.Gps.StartAutoRecordSSFPoint("TREE1"))
            Assert.True(WaitFor(Function() h.Countdown.Contains(0), 8))
            ' With PPCOUNT=3 the countdown reports 2, 1, 0, then 0 once more.
            Assert.Equal({2, 1, 0, 0}, h.Countdown)
            ' Switching the job between points sends the next point to a new file for Other.job,
            ' and the Site file ends with END.
            File.WriteAllText(Daldarix("K-config.txt"), "CURRENTJOB=" & Path.Combine(folder, "Other.job"))
            h.Gps.StartAutoRecordSSFPoint("TREE2")
            Dim site As String() = File.ReadAllLines(Directory.GetFiles(folder, "Site_*.SSF").Single())
            ' The second line is the point feature with its name and an epoch count of 3, followed
            ' by three POSITION lines.
            Assert.Equal("FEATURE,kPoint,TREE1,3", site(1))
            Assert.Equal(3, site.Count(Function(l) l.StartsWith("POSITION,")))
            Assert.Equal("END", site.Last)
            Assert.Single(Directory.GetFiles(folder, "Other_*.SSF"))
            ' STOPSESSION ends the session, after which beginning a feature returns False.
            h.Gps.StartAutoRecordSSFPoint("STOPSESSION")
            Assert.False(h.Gps.RecordSSFFeature(True, False, ""))
        End Using
    End Sub

    <Fact> Sub ManualFeatures()
        Files(Sim)
        Dim ssf As String = TempFile("features.ssf")
        Using h As Host = New Host().Start()
            ' Without an open session file, a feature cannot begin.
            Assert.False(h.Gps.RecordSSFFeature(True, True, ""))
            Assert.True(h.Gps.RecordSSFFile(True, ssf))
            ' Beginning a linear feature reports 3 on the countdown. Ending it reports 0 and
            ' writes the name given at the end with its position count, 2 here.
            Assert.True(h.Gps.RecordSSFFeature(True, True, ""))
            Assert.Equal(3, h.Countdown.Last)
            Assert.True(h.Positions(2))
            Assert.True(h.Gps.RecordSSFFeature(False, True, "HEDGE"))
            Assert.Equal(0, h.Countdown.Last)
            ' A point begun and ended after one position is written with a count of 1.
            h.Gps.RecordSSFFeature(True, False, "")
            Assert.True(h.Positions(1))
            h.Gps.RecordSSFFeature(False, False, "POST")
            h.Gps.RecordSSFFile(False)
            Assert.Equal({"FEATURE,kLinear,HEDGE,2", "FEATURE,kPoint,POST,1"}, File.ReadAllLines(ssf).Where(Function(l) l.StartsWith("FEATURE")))
        End Using
    End Sub

    <Fact> Sub SettingsDialog_RoundTrip()
        Files(Sim)
        Dim settingsFile As String = Daldarix("K-GPSsettings.txt")
        Using h As New Host
            h.Gps.pelritoLoadGPS()
            ' Deleted after loading, so the test can see whether the dialog writes the file.
            File.Delete(settingsFile)
            h.Dialogs.Answers.Enqueue(DialogResult.Cancel)
            ' A cancelled dialog leaves the settings file unwritten.
            h.Raise("lnkSettings")
            Assert.False(File.Exists(settingsFile))
            ' When the dialog is accepted, its property grid holds the loaded receiver; the values
            ' changed here must reach the saved files.
            h.Dialogs.Prepare = Sub(dialog)
                                    Dim r As GPSReceiverClass = dialog.Controls.OfType(Of PropertyGrid).Single().SelectedObject
                                    r.MinimumElevationAngleMask = 25
                                    r.DGPSSettings.PositionMode = 2
                                    r.DGPSSettings.ExternalInternetSettings.URL = "caster.test"
                                    r.DGPSSettings.IntegratedSBASSettings.TrackingMode = SBASTrackingMode.kCustomTracking
                                    r.DGPSSettings.IntegratedSBASSettings.CustomTrackingState.Add(New SBASTrackingStateEntryClass With {.SatelliteNumber = 120, .TrackingState = 1})
                                End Sub
            h.Raise("lnkSettings")
        End Using
        Dim saved As String = File.ReadAllText(settingsFile)
        Dim sbas As String = File.ReadAllText(Daldarix("K-sbas.txt"))
        ' The settings are saved with Environment.NewLine line endings. The custom SBAS entry goes
        ' to K-sbas.txt.
        Assert.Contains("MINELEV=25" & Environment.NewLine, saved)
        Assert.Equal("SBAS120=1", sbas.Trim)
        Using h As New Host
            h.Gps.pelritoLoadGPS()
            ' Accepting the dialog without changes writes both files again with identical
            ' contents.
            h.Raise("lnkSettings")
        End Using
        Assert.Equal(saved, File.ReadAllText(settingsFile))
        Assert.Equal(sbas, File.ReadAllText(Daldarix("K-sbas.txt")))
    End Sub

    <Fact> Sub SimulationDialog_StopsTrackingAroundIt()
        Files(Sim)
        Using h As Host = New Host().Start()
            Dim trackingInDialog As Boolean = True
            ' Records whether the receiver is tracking while the dialog is open.
            h.Dialogs.Prepare = Sub(dialog) trackingInDialog = h.Receiver.IsTracking
            h.Raise("lnkSim")
            ' The simulation dialog has the caption "Simulation" and no msgbox_text.
            Assert.Equal("Simulation|", h.Dialogs.Seen.Last)
            Assert.False(trackingInDialog)
            Assert.True(h.Receiver.IsTracking)
        End Using
    End Sub

    <Fact> Sub CoordinateSystemDialog_SavesTheChoice()
        Files(Sim)
        Using h As New Host
            ' The dialog holds a single text box, filled here with the WKT. OK saves it to
            ' K-GPScoordsys.dat, which a new Host then loads and uses.
            h.Dialogs.Prepare = Sub(dialog) dialog.Controls.OfType(Of TextBox).Single().Text = Utm30
            h.Raise("lnkCoordSys")
        End Using
        Assert.Contains("UTM zone 30N", File.ReadAllText(Daldarix("K-GPScoordsys.dat")))
        Using h As New Host
            h.Gps.pelritoLoadCoordTransformer()
            h.Gps.ENToLatLng(699330.98, 5710142.07, 0, lat, lng, alt)
            Assert.Equal(51.5072, lat, 6)
        End Using
    End Sub

    <Fact> Sub VrsReconnect()
        Files(Sim & "DIFSOURCE=" & CInt(DGPSSourceType.kRTKCorrect))
        ' The connectivity check goes to a closed port on this machine.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:9")
        Using h As Host = New Host().Start()
            ' The reconnect prompt is cancelled, so the correction source stays connected.
            h.Dialogs.Answers.Enqueue(DialogResult.Cancel)
            h.Gps.StartAutoRecordSSFPoint("VRSRECONNECT")
            Assert.Equal("VRS Reconnect|Reconnect to VRS?", h.Dialogs.Seen.Last)
            Assert.True(h.Receiver.IsExternalSourceConnected)
            h.Dialogs.Answers.Enqueue(DialogResult.No)
            ' The link's prompt answered No disconnects the source. The dialogs seen so far are
            ' the licence warning, the reconnect prompt and this one.
            h.Raise("lnkDataBytes")
            Assert.False(h.Receiver.IsExternalSourceConnected)
            Assert.Equal(3, h.Dialogs.Seen.Count)
            h.Dialogs.Answers.Enqueue(DialogResult.Yes)
            ' Yes runs the connectivity check, which reports no valid response through the
            ' unreachable proxy. The source stays disconnected until the next position reconnects
            ' it.
            h.Raise("lnkDataBytes")
            Assert.Matches("^ConectivityCheck:\d{4}\|No valid Responce$", h.Dialogs.Seen.Last)
            Assert.False(h.Receiver.IsExternalSourceConnected)
            Assert.True(h.Positions(1))
            Assert.True(h.Receiver.IsExternalSourceConnected)
        End Using
    End Sub

    <Fact> Sub TabSwipe()
        Using h As New Host
            Dim tabs As TabControl = h.Find(Of TabControl)("myTabContainer")
            ' Each tuple holds a tab page, the mouse-up x, and the tab index expected afterwards.
            ' At x 239 the index moves forward until it stops at 3, at x 120 it does not change,
            ' and at x 1 it moves back until it stops at 0.
            For Each swipe In {("TabPage1", 239, 1), ("TabPage2", 239, 2), ("TabPage4", 239, 3), ("TabPage3", 239, 3), ("TabPage3", 120, 3),
                               ("TabPage3", 1, 2), ("TabPage4", 1, 1), ("TabPage2", 1, 0), ("TabPage1", 1, 0)}
                ' A left button with one click at y 10 and no wheel movement.
                h.Raise(swipe.Item1, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, swipe.Item2, 10, 0))
                Assert.Equal(swipe.Item3, tabs.SelectedIndex)
            Next
        End Using
    End Sub

    <Fact> Sub DebugLog()
        Files(Sim)
        ' A rooted path on the current drive, written first so the test can see the file replaced.
        File.WriteAllText("/TSIP.txt", "old")
        Try
            Using h As Host = New Host().Start(2)
                Dim lines As String() = File.ReadAllLines("/TSIP.txt")
                ' After two positions the log holds a "***" line and then one line per position,
                ' starting with fix type, satellites and hdop.
                Assert.Equal(3, lines.Length)
                Assert.Equal("***", lines(0))
                Assert.StartsWith("1,6,1.3", lines(1))
            End Using
        Finally
            File.Delete("/TSIP.txt")
        End Try
    End Sub
End Class

Imports PFTGPSReceiver
Imports pelrito

''' <summary>The rules and error paths that the jobs rest on.</summary>
Public Class RuleTests

    <Fact> Sub AccuracyAndFixType_Formats()
        Using h As New Host
            ' 12.3 → "12m", 3.44 → "3.4m", 1.0 → "100cm". Fix codes 0 to 3 get names, and a code
            ' outside them, such as 9, gives "No Fix".
            Assert.Equal({"12m", "3.4m", "100cm"}, {12.3, 3.44, 1.0}.Select(Function(acc) Call_(h.Gps, "FormatAccuracy", acc)))
            Assert.Equal({"No Fix", "Auto", "Diff", "RTK Flt", "No Fix"}, {0, 1, 2, 3, 9}.Select(Function(fix) Call_(h.Gps, "FixTypeDesc", fix)))
        End Using
    End Sub

    <Fact> Sub RestoreSettings_ABadLineKeepsWhatWasRead()
        ' BROKEN has no equals sign. Reading stops there: MINELEV=25 before it is kept, MINSNR=40
        ' after it is not applied, and one error dialog is shown.
        Files(Sim & "MINELEV=25" & vbLf & "BROKEN" & vbLf & "MINSNR=40")
        Using h As New Host
            h.Gps.pelritoLoadGPS()
            Assert.StartsWith("|Restore Settings Error: ", h.Dialogs.Seen.Single())
            Assert.Equal(25.0, h.Receiver.MinimumElevationAngleMask)
            Assert.NotEqual(40.0, h.Receiver.MinimumSNRMask)
        End Using
    End Sub

    <Fact> Sub RestoreSettings_NoFileIsReported()
        ' Nothing leaves the settings file absent, which load reports in a dialog.
        Files(Nothing)
        Using h As New Host
            h.Gps.pelritoLoadGPS()
            Assert.StartsWith("|Error in settings: ", h.Dialogs.Seen.Single())
        End Using
    End Sub

    <Fact> Sub CoordinateFile_ThatDoesNotLoad_IsReported()
        Files(Sim, Xml("PROJCS[nonsense]"))
        Using h As New Host
            h.Gps.pelritoLoadCoordTransformer()
            ' The failed load shows one dialog with no caption and "5" as its message.
            Assert.Equal("|5", h.Dialogs.Seen.Single())
        End Using
    End Sub

    <Fact> Sub StartTracking_WithoutSimulation_FailsToConnect()
        ' With simulation off, the second start call fails to connect to the receiver and tracking
        ' stays off.
        Files("SIMULATIONON=0")
        Using h As New Host
            h.Gps.pelritoLoadGPS()
            h.Gps.pelritoStartTracking()
            h.Gps.pelritoStartTracking()
            Assert.StartsWith("|Failed to connect to GPS", h.Dialogs.Seen.Last)
            Assert.False(h.Receiver.IsTracking)
        End Using
    End Sub

    <Fact> Sub PointEpochs_PpcountZeroFallsBackToThree()
        Files(Sim, config:="PPCOUNT=0")
        Using h As New Host
            h.Gps.pelritoLoadGPS()
            h.Gps.RecordSSFFile(True, TempFile("epochs.ssf"))
            h.Gps.RecordSSFFeature(True, False, "")
            ' With PPCOUNT=0 the countdown still starts at 3.
            Assert.Equal({3}, h.Countdown)
        End Using
    End Sub

    <Fact> Sub LargeSessionFile_IsClosedOnlyBetweenFeatures()
        Files(Sim)
        Dim ssf As String = TempFile("large.ssf")
        Using h As New Host
            h.Gps.pelritoLoadGPS()
            Dim sink As IGPSReceiverEvents = h.Gps
            h.Gps.RecordSSFFile(True, ssf)
            ' Grows the session file to 1024001 bytes with the truncate command.
            Process.Start("truncate", "-s 1024001 " & ssf).WaitForExit()
            h.Gps.RecordSSFFeature(True, True, "")
            ' Positions fed while the linear feature is open.
            For i As Integer = 1 To 31
                sink.NewPosition(New GPSPosition)
            Next
            Assert.True(h.Gps.RecordSSFFeature(False, True, "ROAD"))
            For i As Integer = 1 To 31
                sink.NewPosition(New GPSPosition)
            Next
            ' Once ROAD has ended, the oversized file no longer accepts a new feature, so
            ' beginning one returns False.
            Assert.False(h.Gps.RecordSSFFeature(True, True, ""))
        End Using
    End Sub
End Class

Imports System.Reflection
Imports PFTGPSReceiver
Imports pelrito

''' <summary>Answers every modal dialog: records its caption and message, lets the test edit it, sets the answer.</summary>
Public Class DialogAnswerer
    Implements IDisposable

    ''' <summary>
    ''' Each entry is the dialog caption, a pipe, then the value of the dialog's msgbox_text field.
    ''' When the form has no such field, Field returns Nothing, which &amp; joins as empty text.
    ''' Tests compare whole entries, e.g. "Pro GPS|Reset OK" or "Simulation|".
    ''' </summary>
    Public ReadOnly Seen As New List(Of String)
    ''' <summary>
    ''' Answers are handed out in the order dialogs are first seen. Once the queue is empty, each
    ''' further dialog gets OK.
    ''' </summary>
    Public ReadOnly Answers As New Queue(Of DialogResult)
    ''' <summary>
    ''' Runs on each new dialog before its answer is set, so a test can edit the dialog's controls
    ''' or read the control's state while it is open.
    ''' </summary>
    Public Prepare As Action(Of Form)
    ''' <summary>
    ''' A modal form stays in OpenForms until its ShowDialog returns, so without this set the next
    ''' tick would record and answer it again.
    ''' </summary>
    Private ReadOnly _answered As New HashSet(Of Form)
    ''' <summary>
    ''' A Windows Forms timer ticks on the UI thread only while messages are pumped. A modal loop
    ''' pumps them, so a test blocked inside ShowDialog still has the dialog answered within about
    ''' 100 ms.
    ''' </summary>
    Private WithEvents _timer As New Timer With {.Interval = 100, .Enabled = True}

    Private Sub Answer(sender As Object, e As EventArgs) Handles _timer.Tick
        ' ToArray snapshots the collection first, because answering a dialog closes it and changes
        ' OpenForms during the loop.
        For Each dialog As Form In Application.OpenForms.Cast(Of Form).ToArray()
            ' Non-modal forms, such as the Host window, are skipped. Add returns False for a form
            ' already answered.
            If Not dialog.Modal OrElse Not _answered.Add(dialog) Then Continue For
            Seen.Add(dialog.Text & "|" & Field(dialog, "msgbox_text"))
            If Prepare IsNot Nothing Then Prepare(dialog)
            ' Setting DialogResult on a modal form ends its ShowDialog with that value.
            dialog.DialogResult = If(Answers.Count > 0, Answers.Dequeue(), DialogResult.OK)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Dispose()
    End Sub
End Class

''' <summary>A host form holding the control, as the program that uses it makes one.</summary>
Public Class Host
    Implements IDisposable

    Public ReadOnly Window As New Form
    Public ReadOnly Gps As New ProGPS
    Public ReadOnly Dialogs As New DialogAnswerer
    ''' <summary>
    ''' Each entry holds the three values eNewPosition passes, in order. Tests read index 1 as the
    ''' satellite count and compare whole entries, such as {1.0, 6.0, 8 / 6 * 2.5}.
    ''' </summary>
    Public ReadOnly Fixes As New List(Of Double())
    ''' <summary>
    ''' Collects each ePPupdate value; with PPCOUNT=3 the tests expect 3 when a feature begins and
    ''' 2, 1, 0, 0 for an automatic point.
    ''' </summary>
    Public ReadOnly Countdown As New List(Of Integer)
    ''' <summary>
    ''' Set by a test that already called pelritoRelease, so that Dispose does not call it a second
    ''' time.
    ''' </summary>
    Public Released As Boolean

    Public Sub New()
        Window.Controls.Add(Gps)
        AddHandler Gps.eNewPosition, Sub(fix, sats, acc) Fixes.Add({fix, sats, acc})
        AddHandler Gps.ePPupdate, Sub(remain) Countdown.Add(remain)
        ' The window is shown so that the control lives on a visible form, while WaitFor's pumping
        ' lets its timers and events run.
        Window.Show()
    End Sub

    ''' <summary>Loads and starts as the host does: the first call's licence warning is answered, the second tracks.</summary>
    Public Function Start(Optional count As Integer = 1) As Host
        Gps.pelritoLoadGPS()
        Gps.pelritoLoadCoordTransformer()
        ' The first call brings up the licence warning, which Dialogs answers, and yields no
        ' positions. The second call begins tracking, as StartTracking_FirstCallChecksLicence
        ' checks.
        Gps.pelritoStartTracking()
        Gps.pelritoStartTracking()
        ' Fails the calling test unless count positions arrive within the time limit that
        ' Positions allows.
        Assert.True(Positions(count))
        Return Me
    End Function

    ''' <summary>Pumps messages until n more positions have arrived.</summary>
    Public Function Positions(n As Integer) As Boolean
        ' Counting from the current total means positions already received do not count toward n.
        Dim target As Integer = Fixes.Count + n
        ' Allows 1.5 seconds per position plus 3 seconds, e.g. 7.5 seconds for n = 3.
        Return WaitFor(Function() Fixes.Count >= target, n * 1.5 + 3)
    End Function

    Public ReadOnly Property Receiver As GPSReceiverClass
        Get
            ' Reads the control's non-public receiver field by reflection.
            Return CType(Field(Gps, "_GPSReceiver"), GPSReceiverClass)
        End Get
    End Property

    Public Function Find(Of T As Control)(name As String) As T
        ' Searches all nested controls. Indexing with 0 throws when no control has the name, and
        ' takes the first match when several do.
        Return CType(Gps.Controls.Find(name, True)(0), T)
    End Function

    Public Function Text(name As String) As String
        Return Find(Of Control)(name).Text
    End Function

    ''' <summary>Raises a control's event as a user's click or tap does.</summary>
    Public Sub Raise(name As String, Optional method As String = "OnClick", Optional args As EventArgs = Nothing)
        ' Invokes the control's own On method, OnClick by default, by reflection so its handlers
        ' run as they would on a real click. EventArgs.Empty is passed when no args are given.
        Call_(Find(Of Control)(name), method, If(args, EventArgs.Empty))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops tracking, even when a test has already stopped it. Then it releases the control
        ' unless the test did so, and disposes the dialog timer and the window last.
        Gps.kdsStopTracking()
        If Not Released Then Gps.pelritoRelease()
        Dialogs.Dispose()
        Window.Dispose()
    End Sub
End Class

Public Module Harness
    ''' <summary>
    ''' Settings lines separated by line feeds. The string ends with one, so tests can append
    ''' further KEY=value lines directly.
    ''' </summary>
    Public Const Sim As String = "SIMULATIONON=1" & vbLf & "SIMULATIONLAT=51.5072" & vbLf & "SIMULATIONLNG=-0.1276" & vbLf & "SIMULATIONALT=35" & vbLf
    ''' <summary>
    ''' A WKT transverse Mercator grid definition. The tests expect the simulated latitude and
    ''' longitude to come out at about 699330.98 east and 5710142.07 north in it.
    ''' </summary>
    Public Const Utm30 As String = "PROJCS[""WGS 84 / UTM zone 30N"",GEOGCS[""WGS 84"",DATUM[""WGS_1984"",SPHEROID[""WGS 84"",6378137,298.257223563]]," &
        "PRIMEM[""Greenwich"",0],UNIT[""degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""latitude_of_origin"",0]," &
        "PARAMETER[""central_meridian"",-3],PARAMETER[""scale_factor"",0.9996],PARAMETER[""false_easting"",500000],PARAMETER[""false_northing"",0],UNIT[""metre"",1]]"

    Public Function Xml(wkt As String) As String
        Return "<CoordinateSystem>" & wkt & "</CoordinateSystem>"
    End Function

    Public Function TempFile(name As String) As String
        Dim sFile As String = Path.Combine(Path.GetTempPath(), name)
        ' Removes any file left by an earlier run; File.Delete does nothing when the file is
        ' absent.
        File.Delete(sFile)
        Return sFile
    End Function

    Public Function Daldarix(name As String) As String
        Return Path.Combine(GetMyDaldarixFolder(), name)
    End Function

    ''' <summary>Writes the Daldarix files a test needs; Nothing leaves a file out.</summary>
    Public Sub Files(settings As String, Optional coordsys As String = Nothing, Optional config As String = "PPCOUNT=3", Optional sbas As String = Nothing)
        ' Maps each file name to its contents. The default config, PPCOUNT=3, is what the tests
        ' count as three epochs per point.
        Dim contents As New Dictionary(Of String, String) From {
            {"K-GPSsettings.txt", settings}, {"K-GPScoordsys.dat", coordsys}, {"K-config.txt", config}, {"K-sbas.txt", sbas}}
        For Each pair In contents
            File.Delete(Daldarix(pair.Key))
            ' Every file is deleted first, so a Nothing value leaves that file absent rather than
            ' stale.
            If pair.Value IsNot Nothing Then File.WriteAllText(Daldarix(pair.Key), pair.Value)
        Next
    End Sub

    Public Function WaitFor(condition As Func(Of Boolean), seconds As Double) As Boolean
        Dim deadline As Date = Now.AddSeconds(seconds)
        ' The condition is tested before each wait, so WaitFor returns at once when it already
        ' holds. Otherwise it pumps messages every 20 ms until the deadline passes.
        Do Until condition() OrElse Now > deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        ' Evaluated once more after the deadline, so a condition that became true during the last
        ' pump still counts.
        Return condition()
    End Function

    Public Sub Pump(seconds As Double)
        ' A condition that never holds turns WaitFor into a fixed-length message pump.
        WaitFor(Function() False, seconds)
    End Sub

    Private Const Members As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance

    Public Function Field(target As Object, name As String) As Object
        ' Looks on the runtime type of target, for instance fields only. Returns Nothing, rather
        ' than throwing, when no field by that name is found.
        Dim info As FieldInfo = target.GetType().GetField(name, Members)
        Return If(info Is Nothing, Nothing, info.GetValue(target))
    End Function

    ''' <summary>Calls a member that no public path reaches.</summary>
    Public Function Call_(target As Object, name As String, ParamArray args As Object()) As Object
        ' Looks the method up by name alone, so the name must pick out a single method on the
        ' runtime type. The arguments are passed positionally.
        Return target.GetType().GetMethod(name, Members).Invoke(target, args)
    End Function
End Module

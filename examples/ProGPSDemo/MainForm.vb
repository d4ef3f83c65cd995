''' <summary>The host's part: a form that loads, starts and releases the control.</summary>
Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to the control's eNewPosition event and the
    ''' button's Click event.
    ''' </summary>
    Private WithEvents _gps As New pelrito.ProGPS
    Private WithEvents _startButton As New Button With {.Text = "Start tracking", .Dock = DockStyle.Bottom}

    <STAThread>
    Shared Sub Main()
        Application.Run(New MainForm)
    End Sub

    Public Sub New()
        Text = "ProGPS demo"
        ' The client area takes the control's own size plus 30 pixels of height, which leaves room
        ' for the button docked along the bottom.
        ClientSize = New Drawing.Size(_gps.Width, _gps.Height + 30)
        Controls.Add(_gps)
        Controls.Add(_startButton)
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        _gps.pelritoLoadGPS()
        _gps.pelritoLoadCoordTransformer()
        _gps.pelritoStartTracking()
    End Sub

    ''' <summary>The first pelritoStartTracking only runs the licence check; this calls it again.</summary>
    Private Sub StartButton_Click(sender As Object, e As EventArgs) Handles _startButton.Click
        _gps.pelritoStartTracking()
    End Sub

    Private Sub Gps_eNewPosition(iFixType As Integer, iSats As Integer, dAcc As Double) Handles _gps.eNewPosition
        ' dAcc goes through the current culture's default number format, so all of its digits are
        ' shown in the title.
        Text = String.Format("Fix {0}, {1} sats, {2}", iFixType, iSats, dAcc)
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' FormClosing runs before the form disposes its controls, so the control still exists for
        ' these two calls.
        _gps.kdsStopTracking()
        _gps.pelritoRelease()
    End Sub
End Class

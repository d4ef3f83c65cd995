Imports System.Globalization
Imports System.IO
Imports System.Reflection

''' <summary>
''' The program's folders, settings, files and conversions. The Daldarix folder beside the program
''' holds its data files; the Resources folder beside it holds images and sounds.
''' </summary>
Public Module pelritoUtils

    ''' <summary>The folder the program runs from, with no trailing separator.</summary>
    Public Function getAppPath() As String
        Return Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
    End Function

    Public Function GetMyDaldarixFolder() As String
        Dim sFolder As String = Path.Combine(getAppPath(), "Daldarix")
        Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    ''' <summary>The value of the KEY=VALUE line in K-config.txt; "" when the file or key is missing.</summary>
    Public Function GetConfigSetting(ByVal sKey As String) As String
        Dim sFile As String = Path.Combine(GetMyDaldarixFolder(), "K-config.txt")
        If Not File.Exists(sFile) Then Return ""
        For Each sLine As String In File.ReadAllLines(sFile)
            Dim iEquals As Integer = sLine.IndexOf("="c)
            If iEquals > 0 AndAlso String.Equals(sLine.Substring(0, iEquals).Trim, sKey, StringComparison.OrdinalIgnoreCase) Then
                Return sLine.Substring(iEquals + 1).Trim
            End If
        Next
        Return ""
    End Function

    Public Function GetMyMobileResourcesFile(ByVal sName As String) As String
        Return Path.Combine(getAppPath(), "Resources", sName)
    End Function

    ''' <summary>A missing file or no sound device is no error.</summary>
    Public Sub PlaySoundFile(ByVal sName As String)
        Try
            Dim oPlayer As New Media.SoundPlayer(GetMyMobileResourcesFile(sName))
            oPlayer.Play()
        Catch
        End Try
    End Sub

    ''' <summary>Starts the program when it exists; returns whether it started.</summary>
    Public Function StartNewApp(ByVal sExe As String, ByVal sArgs As String, ByVal bShowWindow As Boolean, ByVal bWaitForIdle As Boolean, ByVal bWaitForExit As Boolean) As Boolean
        If Not File.Exists(sExe) Then Return False
        Dim oProcess As Process
        Try
            oProcess = Process.Start(New ProcessStartInfo(sExe, sArgs) With {.UseShellExecute = False, .CreateNoWindow = Not bShowWindow})
        Catch
            Return False
        End Try
        Try
            If bWaitForIdle Then oProcess.WaitForInputIdle(5000)
        Catch ' a program with no window has no idle state to wait for
        End Try
        If bWaitForExit Then oProcess.WaitForExit()
        Return True
    End Function

    ''' <summary>Waits, keeping the UI responsive.</summary>
    Public Sub pauseForSecs(ByVal dSecs As Double)
        Dim dtEnd As Date = Now.AddSeconds(dSecs)
        Do While Now < dtEnd
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>The whole number in a string or number; 0 when there is none.</summary>
    Public Function ToInt(ByVal oValue As Object) As Integer
        Dim dValue As Double
        If Not Double.TryParse(Convert.ToString(oValue), dValue) Then Return 0
        Return CInt(Math.Truncate(dValue))
    End Function

    ''' <summary>The 0-based field of the line; "" past the end.</summary>
    Public Function getCSVField(ByVal iIndex As Integer, ByVal sLine As String, ByVal sSeparator As String) As String
        Dim sFields() As String = sLine.Split(New String() {sSeparator}, StringSplitOptions.None)
        If iIndex < sFields.Length Then Return sFields(iIndex)
        Return ""
    End Function

    Public Function ReadAllLines(ByVal sFile As String) As List(Of String)
        Return New List(Of String)(File.ReadAllLines(sFile))
    End Function

    Public Sub WriteCompleteFile(ByVal sFile As String, ByVal sText As String)
        File.WriteAllText(sFile, sText)
    End Sub

    ''' <summary>Bytes; 0 when the file is missing.</summary>
    Public Function GetFileLength(ByVal sFile As String) As Long
        If Not File.Exists(sFile) Then Return 0
        Return New FileInfo(sFile).Length
    End Function

    Public Function GetTempFolder() As String
        Return Path.GetTempPath().TrimEnd(Path.DirectorySeparatorChar)
    End Function

    ''' <summary>The text inserted before the file's extension.</summary>
    Private Function BeforeExtension(ByVal sFile As String, ByVal sText As String) As String
        Dim sExt As String = Path.GetExtension(sFile)
        Return sFile.Substring(0, sFile.Length - sExt.Length) & sText & sExt
    End Function

    ''' <summary>The name itself when no such file exists, else the first free name with a counter.</summary>
    Public Function MkUnique(ByVal sFile As String) As String
        Dim iCount As Integer = 1
        Dim sUnique As String = sFile
        Do While File.Exists(sUnique)
            sUnique = BeforeExtension(sFile, "_" & iCount)
            iCount += 1
        Loop
        Return sUnique
    End Function

    ''' <summary>The name with a date-and-time stamp, made unique; "" stays "".</summary>
    Public Function MkTimeStampedUnique(ByVal sFile As String) As String
        If sFile = "" Then Return ""
        Return MkUnique(BeforeExtension(sFile, "_" & Now.ToString("yyyyMMdd_HHmmss")))
    End Function

    ''' <summary>The program's one display format for dates.</summary>
    Public Function StandardDate(ByVal dtDate As Date, ByVal bWithTime As Boolean) As String
        Return dtDate.ToString(If(bWithTime, "dd/MM/yyyy HH:mm:ss", "dd/MM/yyyy"), CultureInfo.InvariantCulture)
    End Function

    Public Function asRads(ByVal dDegrees As Double) As Double
        Return dDegrees * Math.PI / 180
    End Function

End Module

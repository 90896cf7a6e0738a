''' <summary>
''' One test a job, then the rules they rest on. The program runs as it is started for real,
''' mono EacService.exe in the test output folder, with EacRecorder.ini, the kernel32 stand-in and
''' the recorder stand-in beside it; the tests watch state.my, the ini and the recorder's log.
''' </summary>
Public Class JobTests
    Implements IDisposable

    Private Shared ReadOnly Days As String() = {"DIMANCHE", "LUNDI", "MARDI", "MERCREDI", "JEUDI", "VENDREDI", "SAMEDI"}
    Private ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly IniPath As String = Path.Combine(Folder, "EacRecorder.ini")
    Private ReadOnly StatePath As String = Path.Combine(Folder, "state.my")
    Private ReadOnly LogPath As String = Path.Combine(Folder, "EacRecorder.log")
    Private Service As Process

    Public Sub New()
        System.IO.File.Delete(LogPath)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Service IsNot Nothing AndAlso Not Service.HasExited Then Service.Kill()
        Service?.WaitForExit()
    End Sub

    ''' <summary>
    ''' Writes EacRecorder.ini with every key the program reads. Every slot is set to the
    ''' current hour and minute; the sections named are Active=1, the others Active=0.
    ''' </summary>
    Private Sub WriteIni(actif As Integer, mode As Integer, restart As Integer, ParamArray active As String())
        Dim text As String = $"[GENERAL]{vbLf}Actif={actif}{vbLf}ModeSemaine={mode}{vbLf}DossierSys={vbLf}Restart={restart}{vbLf}"
        For Each day In Days
            For n = 1 To 6
                Dim section = $"{day}-PLAGE{n}"
                text &= $"[{section}]{vbLf}Active={If(active.Contains(section), 1, 0)}{vbLf}Heure={Now.Hour}{vbLf}Minutes={Now.Minute}{vbLf}"
            Next
        Next
        ' Written over in place and cut to length after, never emptied first: the program reads the
        ' file as soon as the watcher sees a write, and an empty read would throw.
        Dim bytes = System.Text.Encoding.ASCII.GetBytes(text)
        Using file As New FileStream(IniPath, FileMode.OpenOrCreate)
            file.Write(bytes, 0, bytes.Length)
            file.SetLength(bytes.Length)
        End Using
    End Sub

    ''' <summary>
    ''' Starts the program with no state.my left from an earlier start. With daysAhead, its clock
    ''' runs that many days ahead, through libfaketime.
    ''' </summary>
    Private Sub StartProgram(Optional daysAhead As Integer = 0)
        System.IO.File.Delete(StatePath)
        Dim start As New ProcessStartInfo("mono", "EacService.exe") With {.WorkingDirectory = Folder, .UseShellExecute = False}
        If daysAhead > 0 Then
            start.EnvironmentVariables("LD_PRELOAD") = "/usr/lib/x86_64-linux-gnu/faketime/libfaketime.so.1"
            start.EnvironmentVariables("FAKETIME") = $"+{daysAhead}d"
        End If
        Service = Process.Start(start)
    End Sub

    ''' <summary>Starts the program and waits until it reports Started.</summary>
    Private Sub StartService(Optional daysAhead As Integer = 0)
        StartProgram(daysAhead)
        Assert.True(WaitUntil(Function() Contents(StatePath).Contains("Service=Started"), 15))
    End Sub

    Private Shared Function WaitUntil(done As Func(Of Boolean), seconds As Double) As Boolean
        Dim limit = Now.AddSeconds(seconds)
        Do Until done() OrElse Now > limit
            Threading.Thread.Sleep(100)
        Loop
        Return done()
    End Function

    Private Shared Function Contents(file As String) As String
        Return If(System.IO.File.Exists(file), System.IO.File.ReadAllText(file), "")
    End Function

    Private Function Launches() As String()
        Return Contents(LogPath).Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>Leaves time for slots set to this minute to be seen by the 5 s loop.</summary>
    Private Shared Sub WaitForFreshMinute()
        If Now.Second > 35 Then Threading.Thread.Sleep((61 - Now.Second) * 1000)
    End Sub

    <Fact>
    Public Sub StartActiveReportsStartedAndKeepsRunning()
        WriteIni(1, 1, 0)
        StartService()
        Assert.False(Service.WaitForExit(3000))
    End Sub

    <Fact>
    Public Sub StartInactiveSchedulesNothingAndEndsAboutTwoSecondsLater()
        WriteIni(0, 1, 0)
        Dim started = Now
        StartProgram()
        Assert.True(Service.WaitForExit(10000))
        Assert.True((Now - started).TotalSeconds >= 2)
        Assert.False(System.IO.File.Exists(StatePath))
    End Sub

    <Fact>
    Public Sub WeeklySlotOfTodayLaunchesTheRecorderOnce()
        WaitForFreshMinute()
        Dim today = Days(Now.DayOfWeek)
        WriteIni(1, 1, 0, today & "-PLAGE3")
        StartService()
        Assert.True(WaitUntil(Function() Launches().Length > 0, 10))
        Assert.Equal({$"/jour{today.ToLower()} /plage3"}, Launches())
        ' The next tick still matches the minute, but the 61 s lock launches nothing more.
        Threading.Thread.Sleep(6000)
        Assert.Single(Launches())
        ' Saturday too, with the program's clock moved to the coming Saturday.
        Service.Kill()
        Service.WaitForExit()
        System.IO.File.Delete(LogPath)
        WaitForFreshMinute()
        WriteIni(1, 1, 0, "SAMEDI-PLAGE3")
        StartService(DayOfWeek.Saturday - Now.DayOfWeek)
        Assert.True(WaitUntil(Function() Launches().Length > 0, 10))
        Assert.Equal({"/joursamedi /plage3"}, Launches())
    End Sub

    <Fact>
    Public Sub DailySlotOfMondayLaunchesOnAnyDay()
        WaitForFreshMinute()
        WriteIni(1, 0, 0, "LUNDI-PLAGE5")
        StartService()
        Assert.True(WaitUntil(Function() Launches().Length > 0, 10))
        Assert.Equal({"/jourlundi /plage5"}, Launches())
    End Sub

    <Fact>
    Public Sub OnlyActiveSlotsOfTheModesDaysLaunch()
        WaitForFreshMinute()
        ' Weekly: an active slot of another day, and today's slots with Active=0, all set to now.
        WriteIni(1, 1, 0, Days((Now.DayOfWeek + 1) Mod 7) & "-PLAGE1")
        StartService()
        Threading.Thread.Sleep(6000)
        Service.Kill()
        Service.WaitForExit()
        ' Daily: only the LUNDI slots count, so today's active slot is passed over unless today is Monday.
        If Now.DayOfWeek <> DayOfWeek.Monday Then
            WriteIni(1, 0, 0, Days(Now.DayOfWeek) & "-PLAGE1")
            StartService()
            Threading.Thread.Sleep(6000)
        End If
        Assert.Empty(Launches())
    End Sub

    <Fact>
    Public Sub RestartRequestResetsTheFlagAndReloadsFiveSecondsLater()
        WaitForFreshMinute()
        WriteIni(1, 1, 0)
        StartService()
        WriteIni(1, 1, 1, Days(Now.DayOfWeek) & "-PLAGE4")
        Assert.True(WaitUntil(Function() Contents(StatePath).Contains("Service=Restart"), 5))
        Assert.Contains("Restart=0", Contents(IniPath))
        Assert.True(WaitUntil(Function() Contents(StatePath).Contains("Service=Started"), 8))
        Assert.True(WaitUntil(Function() Launches().Length > 0, 8))
        Assert.EndsWith(" /plage4", Launches().Single())
    End Sub

    <Fact>
    Public Sub StopRequestReportsStoppedAndExits()
        WriteIni(1, 1, 0)
        StartService()
        WriteIni(0, 1, 0)
        Assert.True(Service.WaitForExit(5000))
        Assert.Contains("Service=Stopped", Contents(StatePath))
    End Sub

    ''' <summary>
    ''' LireLANG is a public call with no caller in the program, so the test calls it on a Form1 of
    ''' its own. Form1 looks for language.lng in Application.StartupPath, the test host's folder.
    ''' </summary>
    <Fact>
    Public Sub LireLANGReadsTheLanguageFileOrGivesEmpty()
        Dim lang = Path.Combine(Application.StartupPath, "language.lng")
        Using form As New Form1()
            Try
                System.IO.File.WriteAllText(lang, $"[MENU]{vbLf}Quit=Quitter{vbLf}")
                Assert.Equal("Quitter", form.LireLANG("MENU", "Quit"))
                Assert.Equal("", form.LireLANG("MENU", "Open"))
            Finally
                System.IO.File.Delete(lang)
            End Try
            Assert.Equal("", form.LireLANG("MENU", "Quit"))
        End Using
    End Sub
End Class

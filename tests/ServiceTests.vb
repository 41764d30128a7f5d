' Tests of Service1's jobs, run in a new working folder each, where the service's Windows paths
' are plain file names. IM_SERV.EXE and the web API are the stand-ins from stubs/.
Public Class ServiceTests
    Implements IDisposable

    ''' <summary>
    ''' Service1 reads this settings file, and a due run rewrites it. Each test writes it through
    ''' Settings, so its single line decides what a tick does.
    ''' </summary>
    Const SettingsFile As String = "c:\cntr_dir\imsservice.txt"
    Const LogFile As String = "C:\cntr_dir\imsLogfile.txt"
    ''' <summary>
    ''' The shared constructor sets this to a loopback port that was free at startup, and every
    ''' Settings line carries it as field 9.
    ''' </summary>
    Shared ReadOnly ApiUrl As String
    ''' <summary>
    ''' All test instances share this folder because the web API stub runs once per process, so the
    ''' constructor empties it before each test.
    ''' </summary>
    Shared ReadOnly Received As String = Path.Combine(Path.GetTempPath(), "ims-received-" & Guid.NewGuid().ToString("N"))
    ReadOnly PreviousFolder As String = Directory.GetCurrentDirectory()
    ''' <summary>
    ''' Each test instance gets its own working folder, so imserv.txt and the relative paths in the
    ''' settings start out absent.
    ''' </summary>
    ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "ims-" & Guid.NewGuid().ToString("N"))
    ReadOnly Service As New Service1()

    ''' <summary>
    ''' Binding port 0 lets the OS choose a free port, and stopping the probe releases it so the
    ''' stub can listen there.
    ''' </summary>
    Shared Sub New()
        Dim probe As New TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        ApiUrl = "http://127.0.0.1:" & CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Directory.CreateDirectory(Received)
        Dim api As MethodInfo = Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WebApi.exe")).GetType("ImsService.WebApi").GetMethod("Main")
        ' The stub's Main loops forever, so it runs on a background thread that does not keep the
        ' test process alive. The password holds "=", "&" and "+", so login only succeeds if the
        ' service form-encodes it, since the stub splits the body on those characters.
        Dim server As New Thread(Sub() api.Invoke(Nothing, New Object() {New String() {ApiUrl, "user", "p=ss&w+rd", Received}}))
        server.IsBackground = True
        server.Start()
        ' This pause gives the listener time to start before the first test posts to it.
        Thread.Sleep(500)
    End Sub

    Sub New()
        ' The "out" subfolder matches field 13 of the settings line, which names "out/" as the
        ' folder of the files to upload.
        Directory.CreateDirectory(Path.Combine(Folder, "out"))
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "IM_SERV.exe"), Path.Combine(Folder, "IM_SERV.EXE"))
        Directory.SetCurrentDirectory(Folder)
        For Each stored As String In Directory.GetFiles(Received)
            File.Delete(stored)
        Next
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        ' The old working directory is restored first, so the folder being deleted is no longer
        ' current.
        Directory.SetCurrentDirectory(PreviousFolder)
        Service.Dispose()
        Directory.Delete(Folder, True)
    End Sub

    Private Function Settings(day As String, password As String, files As String) As String
        ' The fields are separated by "|". Field 0 holds the run day, 11 the password, 12 the
        ' "~"-separated file list, and 1 and 18 the timestamps that a due run rewrites.
        Dim line As String = "ims=" & day & "|20201101|" & Folder & "|a|b|c|3|B1|10|" & ApiUrl & "|user|" & password & "|" & files & "|out/|e|f|g|h|20201101000000|Y,N,Y,N,N,Y"
        File.WriteAllText(SettingsFile, line & vbCrLf)
        Return line
    End Function

    Private Function Invoke(name As String, ParamArray args() As Object) As Object
        ' Reflection reaches Service1's private instance methods. Exceptions come back wrapped in
        ' TargetInvocationException, and ByRef results are written back into args.
        Return GetType(Service1).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Service, args)
    End Function

    ''' <summary>
    ''' Calling myProcess directly runs one tick at once instead of waiting for the timer.
    ''' </summary>
    Private Sub StartAndTick()
        Invoke("OnStart", New Object() {New String() {}})
        Invoke("myProcess")
    End Sub

    <Fact>
    Sub StartLogsTheSettingsAndStartsTheScheduler()
        Dim line As String = Settings("20201201", "p=ss&w+rd", "PB1011220.json")
        Invoke("OnStart", New Object() {New String() {}})
        Dim log As String = File.ReadAllText(LogFile)
        Assert.Contains("onstart", log)
        Assert.Contains(line, log)
        Assert.Contains("SchedulerProcess start", log)
    End Sub

    <Fact>
    Sub StartWithoutSettingsFileThrows()
        Dim thrown = Assert.Throws(Of TargetInvocationException)(Sub() Invoke("OnStart", New Object() {New String() {}}))
        Assert.IsType(Of FileNotFoundException)(thrown.InnerException)
    End Sub

    <Fact>
    Sub DueTickExportsUploadsAndMovesTheScheduleOn()
        ' Each file prefix maps to the endpoint the stub must store that file under. For example,
        ' "SAS" maps to stockandsale.
        Dim prefixes As New Dictionary(Of String, String) From {
            {"P", "productmaster"}, {"C", "customermaster"}, {"M", "pricedata"}, {"SAS", "stockandsale"}, {"S", "transactionmaster"}}
        For Each prefix As String In prefixes.Keys
            File.WriteAllText(Path.Combine(Folder, "out", prefix & "B1011220.json"), "{""file"":""" & prefix & """}")
        Next
        Dim line As String = Settings("20201201", "p=ss&w+rd", String.Join("~", prefixes.Keys.Select(Function(p) p & "B1011220.json")))
        StartAndTick()

        ' The ImServ stub logs the arguments it got, so this checks that the service passed the
        ' whole settings line.
        Assert.Equal(line, File.ReadAllText("imserv.txt").Trim())
        For Each prefix As String In prefixes.Keys
            Dim stored() As String = Directory.GetFiles(Received, prefixes(prefix) & "*.json")
            Assert.Single(stored)
            Assert.Equal("{""file"":""" & prefix & """}", File.ReadAllText(stored(0)))
        Next
        Dim fields() As String = File.ReadAllLines(SettingsFile).Single().Split("|"c)
        Assert.Equal("ims=20201202000000", fields(0))
        Assert.Equal("20201201000000", fields(1))
        Assert.Equal("SASB1021220.json~CB1021220.json~IB1021220.json", fields(12))
        Assert.Equal("20201201000000", fields(18))
    End Sub

    <Fact>
    Sub TickThatIsNotDueRunsNothing()
        ' Both today's date and a value that is not a date must count as not due.
        For Each day As String In {Now.ToString("yyyyMMdd"), "Next20201201"}
            Dim line As String = Settings(day, "p=ss&w+rd", "PB1011220.json")
            File.WriteAllText(Path.Combine(Folder, "out", "PB1011220.json"), "{}")
            StartAndTick()
            Assert.False(File.Exists("imserv.txt"))
            Assert.Empty(Directory.GetFiles(Received))
            Assert.Equal(line, File.ReadAllText(SettingsFile).Trim())
        Next
    End Sub

    <Fact>
    Sub TickWithBrokenSettingsKeepsTheTimerRunning()
        Settings(Now.ToString("yyyyMMdd"), "p=ss&w+rd", "PB1011220.json")
        Invoke("OnStart", New Object() {New String() {}})
        ' An empty settings file makes the next tick fail inside myProcess.
        File.WriteAllText(SettingsFile, "")
        Invoke("myTimer_Elapsed", Nothing, EventArgs.Empty)
        Assert.Contains("error in myProcess", File.ReadAllText(LogFile))
        Settings("20201201", "p=ss&w+rd", "PB1011220.json")
        Dim timer As Timers.Timer = GetType(Service1).GetField("myTimer", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Service)
        Dim ticked As New ManualResetEvent(False)
        AddHandler timer.Elapsed, Sub() ticked.Set()
        ' One short, non-repeating interval makes the timer fire soon. Valid, due settings are
        ' already in place, so an export proves the timer survived the earlier error.
        timer.AutoReset = False
        timer.Interval = 100
        Assert.True(ticked.WaitOne(20000))
        Assert.True(File.Exists("imserv.txt"))
    End Sub

    <Fact>
    Sub MissingFileIsLoggedAndKeepsTheSchedule()
        Dim line As String = Settings("20201201", "p=ss&w+rd", "PB1011220.json")
        StartAndTick()
        Assert.Contains("file not exists out/PB1011220.json", File.ReadAllText(LogFile))
        ' A missing file leaves the settings line unchanged, so the same run is retried on a later
        ' tick.
        Assert.Equal(line, File.ReadAllText(SettingsFile).Trim())
    End Sub

    <Fact>
    Sub WrongPasswordStoresNothingAndKeepsTheSchedule()
        File.WriteAllText(Path.Combine(Folder, "out", "PB1011220.json"), "{}")
        Dim line As String = Settings("20201201", "wrong", "PB1011220.json")
        StartAndTick()
        Dim log As String = File.ReadAllText(LogFile)
        Assert.Contains("token error", log)
        Assert.Contains("Upload failed", log)
        Assert.Empty(Directory.GetFiles(Received))
        Assert.Equal(line, File.ReadAllText(SettingsFile).Trim())
    End Sub

    ''' <summary>
    ''' Each row traces one case. For example, with period "2" and last date 20261122, the next date
    ''' is 20261130, and the two ByRef outputs become 20261101 and 20261123. With the unknown period
    ''' "9", the result is "" and both outputs keep their inputs.
    ''' </summary>
    <Theory>
    <InlineData("0", "20261110000000", "20261130000000", "20261101000000", "20261101000000")>
    <InlineData("0", "20261130000000", "20261231000000", "20261201000000", "20261201000000")>
    <InlineData("1", "20261130000000", "20261215000000", "20261201000000", "20261201000000")>
    <InlineData("1", "20261115000000", "20261130000000", "20261101000000", "20261116000000")>
    <InlineData("1", "20261103000000", "20261115000000", "20261101000000", "20261101000000")>
    <InlineData("2", "20261130000000", "20261207000000", "20261201000000", "20261201000000")>
    <InlineData("2", "20261122000000", "20261130000000", "20261101000000", "20261123000000")>
    <InlineData("2", "20261115000000", "20261122000000", "20261101000000", "20261116000000")>
    <InlineData("2", "20261107000000", "20261115000000", "20261101000000", "20261108000000")>
    <InlineData("2", "20261203000000", "20261207000000", "20261201000000", "20261201000000")>
    <InlineData("3", "20261231000000", "20270101000000", "20270101000000", "20270101000000")>
    <InlineData("9", "20261231000000", "", "prev", "trans")>
    Sub NextDateByPeriodFollowsThePeriod(period As String, lastdate As String, nextdate As String, prevtime As String, transtime As String)
        Dim args() As Object = {"prev", "trans", lastdate, period, 10}
        Assert.Equal(nextdate, Invoke("NextDateByPeriod", args))
        ' These read the ByRef outputs that Invoke copied back into args.
        Assert.Equal(prevtime, args(0))
        Assert.Equal(transtime, args(1))
    End Sub

    <Fact>
    Sub StringWriteLineAppendsOrReplaces()
        ' True appends a line to the file; False replaces the whole file with the one line.
        Service.StringWriteLine("log.txt", "one", True)
        Service.StringWriteLine("log.txt", "two", True)
        Assert.Equal({"one", "two"}, File.ReadAllLines("log.txt"))
        Service.StringWriteLine("log.txt", "three", False)
        Assert.Equal({"three"}, File.ReadAllLines("log.txt"))
    End Sub
End Class

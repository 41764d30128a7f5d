' Runs as a Windows service that checks a settings file every ten minutes and does the daily
' export when the stored run day is earlier than today. When due, it runs an export program, posts
' each listed JSON file to a web API with a bearer token, and, if any upload succeeds, writes the
' advanced schedule and new file names back. OnStart reads the settings and calls
' SchedulerProcess, which starts a timer whose Elapsed handler calls myProcess. The settings line
' has the form key=field|field|..., and myProcess and NextDateByPeriod work on those fields by
' position. StringWriteLine writes both the appended log and, with AddLast False, the rewritten
' settings file.
Imports System.Configuration
Imports System.ServiceProcess
Imports System.IO
Imports System.Timers
Imports System.Reflection


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Path of the log that every step appends to; it is assigned in OnStart before the timer is
    ''' created.
    ''' </summary>
    Dim Logfile As String = ""
    Dim ServiceType As String = ""


    ''' <summary>
    ''' Timer: SchedulerProcess sets it up, and myProcess detaches and reattaches its Elapsed
    ''' handler around each run.
    ''' </summary>
    Dim myTimer As New System.Timers.Timer
    Dim paramfile As String = "c:\cntr_dir\imsservice.txt"
    ''' <summary>
    ''' Interval in minutes; OnStart loads it from field 8, but SchedulerProcess sets it to 10
    ''' before using it.
    ''' </summary>
    Dim mtime As Integer = 1
    ''' <summary>
    ''' A missing settings file, a first line without '=', or fewer than nine '|' fields throws out
    ''' of OnStart, so the service fails to start.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Logfile = "C:\cntr_dir\imsLogfile.txt"

        StringWriteLine(Logfile, "onstart " & Now.ToLocalTime.ToString, True)
        paramfile = "c:\cntr_dir\imsservice.txt"

        Dim mStringList As List(Of String)
        Dim mmsg As String()
        Dim mmsg1 As String()

        Dim mmodule As String
        mStringList = (File.ReadAllLines(paramfile)).ToList

        StringWriteLine(Logfile, mStringList(0) & " " & Now.ToLocalTime.ToString, True)

        ' Splits on every '='; element 1 is the '|' field list and element 0 is the key, and
        ' myProcess later rejoins them with '='.
        mmsg = mStringList(0).Split("=")
        StringWriteLine(Logfile, mmsg(1) & " " & Now.ToLocalTime.ToString, True)


        mmsg1 = mmsg(1).Split("|")
        mmodule = mmsg(0).Trim.ToLower
        StringWriteLine(Logfile, mmodule & " " & Now.ToLocalTime.ToString, True)

        StringWriteLine(Logfile, mmsg1(8) & " " & Now.ToLocalTime.ToString, True)

        ' Implicit String-to-Integer conversion; a non-numeric field 8 throws InvalidCastException
        ' here.
        mtime = mmsg1(8)
        StringWriteLine(Logfile, mStringList(0) & " " & Now.ToLocalTime.ToString, True)

        SchedulerProcess()
    End Sub
    Sub New()
        ' This call is required by the Component Designer.
        InitializeComponent()
    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso (components IsNot Nothing) Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "Service1"
    End Sub


    Public Sub SchedulerProcess()

        Try

            StringWriteLine(Logfile, "SchedulerProcess start", True)


            ' Interval is 60000 ms × 10 = 600000 ms, ten minutes, whatever value OnStart read.
            mtime = 10
            myTimer.Interval = 60000 * mtime
            myTimer.Start()
            ' Hook up the Elapsed event for the timer.
            myTimer.AutoReset = True
            ' AutoReset is True, so Elapsed repeats every interval; the handler added here is the
            ' one myProcess removes and adds back.
            AddHandler myTimer.Elapsed, AddressOf Me.myTimer_Elapsed
            myTimer.Enabled = True


        Catch ex As Exception
            StringWriteLine(Logfile, ex.Message & "  in SchedulerProcess", True)
            ' On a setup failure it asks the Service Control Manager to stop the service
            ' registered under this name.
            Using sc As ServiceController = New ServiceController("DASerice")
                sc.[Stop]()
            End Using
        End Try
        StringWriteLine(Logfile, "SchedulerProcess ending", True)

    End Sub
    ''' <summary>
    ''' Elapsed is raised on a thread-pool thread; VB's relaxed delegate conversion lets this
    ''' handler take EventArgs instead of ElapsedEventArgs.
    ''' </summary>
    Private Sub myTimer_Elapsed(obj As Object, e As EventArgs)
        StringWriteLine(Logfile, "timer starts  " & Now.ToLocalTime.ToString, True)
        Try
            myProcess()
        Catch ex As Exception
            ' myProcess stopped before adding back the handler that it removed; without it no later
            ' tick would run.
            StringWriteLine(Logfile, ex.Message & " error in myProcess " & Now.ToLocalTime.ToString, True)
            AddHandler myTimer.Elapsed, AddressOf Me.myTimer_Elapsed
        End Try
        StringWriteLine(Logfile, "timer ends  " & Now.ToLocalTime.ToString, True)
    End Sub
    ''' <summary>
    ''' Does one scheduled check: it compares today with field 0, and when due, runs the export,
    ''' uploads the files and advances the schedule in the settings file.
    ''' </summary>
    Private Sub myProcess()

        ' Local copy of the path that hides the class field of the same name.
        Dim paramfile As String = "c:\cntr_dir\imsservice.txt"

        StringWriteLine(Logfile, "myProcess starts  " & Now.ToLocalTime.ToString, True)
        ' With the handler detached, ticks that arrive during a long export or upload run no
        ' second copy of this method; the handler is added back at the end.
        RemoveHandler myTimer.Elapsed, AddressOf Me.myTimer_Elapsed

        Dim uploadsuccess As Boolean = False
        Dim mStringList As List(Of String)
        Dim mmsg As String()
        Dim mmsg1 As String()
        Dim mparam As String

        mStringList = (File.ReadAllLines(paramfile)).ToList


        mmsg = Split(mStringList(0), "=", 2)
        mmsg1 = mmsg(1).Split("|")
        mparam = mmsg(0).Trim.ToLower

        Dim mspan As TimeSpan = TimeSpan.FromDays(1)

        ' Local mtime hides the field and holds the current time as a 14-digit yyyyMMddHHmmss
        ' string.
        Dim mtime = Now.ToLocalTime.ToString("yyyyMMddHHmmss")
        Dim mpretime As String = Now.ToLocalTime.ToString("yyyyMMddHHmmss")

        ' While field 0 starts with "Next", mpretime stays equal to now, so the day test below is
        ' false and nothing runs.
        If mmsg1(0).StartsWith("Next") = False Then

            ' Pads a yyyyMMdd field to 14 digits; only the first 8 are compared.
            mpretime = Left(mmsg1(0) & "000000", 14)
        End If
        StringWriteLine(Logfile, "process second line" & mStringList(0) & " " & Now.ToLocalTime.ToString, True)

        Dim mappfolder As String = mmsg1(2)

        ' Both sides are fixed-width yyyyMMdd digit strings, so string order matches calendar
        ' order; the run happens only when today is a later day than the stored one.
        If Left(mtime, 8) > Left(mpretime, 8) Then
            StringWriteLine(Logfile, "case  param " & mStringList(0) & " " & Now.ToLocalTime.ToString, True)

            Dim exe_path As String = mappfolder & "\IM_SERV.EXE"

            ' The whole first settings line is passed to the export program as its command-line
            ' text.
            Dim mprevsetting As String = mStringList(0)

            ' Field 6 is passed to NextDateByPeriod in the position that selects the period
            ' branch.
            Dim muploadperiod As String = mmsg1(6)
            Dim mrepeat As Integer = CInt(mmsg1(8))
            Dim mFinished As Boolean = False

            StringWriteLine(Logfile, "old mparam " & mprevsetting, True)
            Try

                Dim startInfo As New ProcessStartInfo()

                startInfo.FileName = exe_path
                startInfo.Arguments = mprevsetting

                startInfo.WindowStyle = ProcessWindowStyle.Hidden
                StringWriteLine(Logfile, "process im_serv starts " & Now.ToLocalTime.ToString, True)
                Dim exe_process As Process = Process.Start(startInfo)
                ' Blocks this timer thread until the export program exits; its exit code is not
                ' examined.
                exe_process.WaitForExit()
                exe_process.Close()
                exe_process.Dispose()
                StringWriteLine(Logfile, vbCrLf & "process im_serv ends " & Now.ToLocalTime.ToString, True)

                ' Set only when the process started and was waited on without throwing.
                mFinished = True
            Catch ex As Exception
                StringWriteLine(Logfile, ex.Message & " error in processing awacs  module " & mparam & " " & Now.ToLocalTime.ToString, True)

            End Try


            If mFinished Then

                ' Field 12 lists file names separated by '~'; field 13 is joined to each name
                ' as-is, so it must end with a path separator.
                Dim mfiles As String() = mmsg1(12).Split("~")
                Dim mAwacsPath As String = mmsg1(13).Trim
                Dim apiurl As String = mmsg1(9).Trim

                Dim username As String = mmsg1(10).Trim
                Dim password As String = mmsg1(11).Trim

                StringWriteLine(Logfile, "file uploading " & mmsg1(12) & " Starts " & Now.ToLocalTime.ToString, True)
                For x As Integer = 0 To mfiles.Count - 1

                    Dim filename As String = mAwacsPath & mfiles(x).Trim

                    If File.Exists(filename) = False Then
                        StringWriteLine(Logfile, "file not exists " & filename, True)
                    Else

                        ' Token stays empty if the login below fails, and the upload then goes out
                        ' with a bare "bearer " header.
                        Dim token As String = ""
                        StringWriteLine(Logfile, "get token  " & filename, True)
                        Using wc As New System.Net.WebClient()
                            Try
                                wc.Headers(System.Net.HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
                                ' Logs in again for each file by posting form-encoded credentials
                                ' to apiurl/token.
                                token = wc.UploadString(apiurl & "/token", "username=" & System.Net.WebUtility.UrlEncode(username) & "&password=" & System.Net.WebUtility.UrlEncode(password) & "&grant_type=password")
                                StringWriteLine(Logfile, "tokenvalue received", True)

                            Catch ex As Exception
                                StringWriteLine(Logfile, "token error " & vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & "token failed " & mfiles(x) & vbCrLf & vbCrLf & token, True)

                            End Try
                        End Using


                        Dim mendpoint As String
                        ' Picks the endpoint from the file-name prefix, with later rules
                        ' overriding earlier ones: "SAS..." gives stockandsale, another name
                        ' starting with S gives transactionmaster, and P, C and M give product,
                        ' customer and price endpoints.
                        mendpoint = IIf(Left(mfiles(x), 1).ToUpper = "P", "api/productmaster", "")
                        mendpoint = IIf(Left(mfiles(x), 1).ToUpper = "C", "api/customermaster", mendpoint)
                        mendpoint = IIf(Left(mfiles(x), 1).ToUpper = "M", "api/pricedata", mendpoint)
                        mendpoint = IIf(Left(mfiles(x), 3).ToUpper = "SAS", "api/stockandsale", mendpoint)
                        ' Runs only when nothing matched above, so a "SAS" name keeps
                        ' stockandsale; with an unknown prefix mendpoint stays empty and the post goes to
                        ' apiurl plus "/".
                        If mendpoint.Length = 0 Then mendpoint = IIf(Left(mfiles(x), 1).ToUpper = "S", "api/transactionmaster", mendpoint)

                        Dim mformfield As String
                        mformfield = IIf(Left(mfiles(x), 1).ToUpper = "P", "", "")
                        mformfield = IIf(Left(mfiles(x), 1).ToUpper = "C", "customer", mformfield)
                        mformfield = IIf(Left(mfiles(x), 1).ToUpper = "M", "", mformfield)
                        mformfield = IIf(Left(mfiles(x), 3).ToUpper = "SAS", "stockandsale", mformfield)
                        If mformfield.Length = 0 Then mformfield = IIf(Left(mfiles(x), 1).ToUpper = "S", "", mformfield)
                        ' mformfield is always empty here, so the request body is the raw file text.
                        mformfield = ""


                        Dim mcontent As String = File.ReadAllText(mAwacsPath & mfiles(x))
                        Dim minput As String = IIf(mformfield.Length > 0, mformfield & "=" & mcontent, mcontent)
                        Dim murl As String = apiurl & "/" & mendpoint

                        Dim responseString As String = ""

                        Using wc As New System.Net.WebClient()
                            Dim sa() As String = token.Split(",")
                            ' Takes the text before the first comma and strips quotes, braces, the
                            ' key name and colons; for
                            ' {"access_token":"abc","token_type":"bearer"} this gives abc, so
                            ' access_token must be the first property.
                            Dim tk As String = sa(0).Replace("""", "").Replace("{", "").Replace("access_token", "").Replace(":", "")

                            wc.Headers(System.Net.HttpRequestHeader.Authorization) = "bearer " & tk

                            wc.Headers(System.Net.HttpRequestHeader.ContentType) = "application/json"

                            Try
                                StringWriteLine(Logfile, "uploading " & mfiles(x), True)
                                ' UploadString sends a POST; a non-success status raises a
                                ' WebException, which is caught and logged per file.
                                responseString = wc.UploadString(murl, minput)
                                StringWriteLine(Logfile, responseString & mfiles(x), True)
                                ' One successful file out of any number is enough to advance the
                                ' schedule.
                                uploadsuccess = True
                            Catch ex As Exception
                                StringWriteLine(Logfile, murl & vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & "Upload failed " & mfiles(x) & vbCrLf & vbCrLf & responseString, True)
                            End Try

                        End Using
                    End If
                Next


                StringWriteLine(Logfile, paramfile & " elapsed myprocess", True)

                If uploadsuccess Then

                    Try
                        StringWriteLine(Logfile, "start setting next iawacsddp time " & Now.ToLocalTime.ToString, True)
                        ' Field 1 padded to 14 digits; passed ByRef, so NextDateByPeriod
                        ' overwrites both of these.
                        Dim mprevtime = Left(mmsg1(1) & "00000000", 14)
                        Dim mtranstime = Left(mmsg1(1) & "00000000", 14)
                        Dim mlasttime As String = Left(mmsg1(0) & "000000", 14)

                        StringWriteLine(Logfile, "line no 147 " & Now.ToLocalTime.ToString, True)

                        StringWriteLine(Logfile, "line no 149 " & Now.ToLocalTime.ToString, True)
                        ' By position, field 0 padded is parsed as the last date, field 6 chooses
                        ' the period branch, and field 8 fills the last parameter.
                        Dim nextdate As String = NextDateByPeriod(mprevtime, mtranstime, mlasttime, muploadperiod, mrepeat)
                        StringWriteLine(Logfile, "line no 151 " & Now.ToLocalTime.ToString, True)


                        mmsg1(1) = mprevtime
                        mmsg1(0) = nextdate
                        ' Field 18 receives the adjusted transaction start, so the line needs at
                        ' least 20 fields; a shorter one throws into the catch and leaves the file
                        ' unchanged.
                        mmsg1(18) = mtranstime

                        Dim mmodule() As String
                        ' Field 19 holds comma-separated Y/N flags whose positions match the
                        ' prefixes in Awacsmodule.
                        mmodule = mmsg1(19).Split(",")

                        StringWriteLine(Logfile, "line no 155 " & mprevtime & " " & nextdate & " " & mtranstime & " " & Now.ToLocalTime.ToString, True)

                        'add modify file name

                        Dim Awacsmodule() As String = {"SAS", "P", "C", "S", "M", "I"}
                        Dim BatchID As String = mmsg1(7)
                        Dim Comb As String = ""
                        For x As Integer = 0 To mmodule.Count - 1
                            If mmodule(x) = "Y" Then
                                ' Name is prefix + batch ID + ddMMyy taken from nextdate; flags
                                ' "Y,N,Y" with batch B1 give "SASB1ddMMyy.json~CB1ddMMyy.json".
                                Dim newname As String = Awacsmodule(x) & BatchID & Mid(nextdate, 7, 2) & Mid(nextdate, 5, 2) & Mid(nextdate, 3, 2) & ".json"
                                Comb = Comb & IIf(Comb.Length = 0, "", "~") & newname
                            End If
                        Next
                        mmsg1(12) = Comb
                        StringWriteLine(Logfile, "line no 162 " & Comb & " " & Now.ToLocalTime.ToString, True)

                        Dim mstr As String = Join(mmsg1, "|")

                        mmsg(1) = mstr
                        mStringList(0) = Join(mmsg, "=")

                        ' AddLast False recreates the settings file, so it afterwards holds only
                        ' this one rebuilt line.
                        StringWriteLine(paramfile, mStringList(0), False)

                        StringWriteLine(Logfile, "ending next iawacsddp time " & vbCrLf & mStringList(0) & vbCrLf & " " & Now.ToLocalTime.ToString, True)
                    Catch ex As Exception
                        StringWriteLine(Logfile, ex.Message & " error in setting next date " & mparam & " " & Now.ToLocalTime.ToString, True)

                    End Try

                End If



            End If
        End If


        StringWriteLine(Logfile, "exit myprocess", True)
        ' Restores the Elapsed handler removed at the start so the next tick runs again.
        AddHandler myTimer.Elapsed, AddressOf Me.myTimer_Elapsed

    End Sub
    ''' <summary>
    ''' Opens a TCP connection to the given host and port and returns "Y" if it connects or "N" on
    ''' any exception.
    ''' </summary>
    Function CheckInternetConnection(Optional ByVal mPortNo As Short = 80) As String
        Try
            Dim tc As New Net.Sockets.TcpClient("www.google.com", mPortNo)
            tc.Close()
            Return "Y"                '//success
        Catch ex As Exception
            Return "N"                 '//failure
        End Try
    End Function
    Protected Overrides Sub OnStop()
    End Sub
    ''' <summary>
    ''' Opens in Append mode only when AddLast is True and the file already exists; otherwise Create
    ''' makes or truncates it. Any exception is swallowed, so a failed write never stops the caller.
    ''' </summary>
    Public Sub StringWriteLine(ByVal TxtFile As String, ByVal TxtString As String, Optional ByVal AddLast As Boolean = True)
        Try
            Dim FS As FileStream

            Dim FileHandlingType As System.IO.FileMode = FileMode.Create
            If AddLast = True And File.Exists(TxtFile) = True Then
                FileHandlingType = FileMode.Append
                FS = New FileStream(TxtFile, FileHandlingType, FileAccess.Write)

            Else
                FS = New FileStream(TxtFile, FileHandlingType, FileAccess.ReadWrite)
            End If
            Dim SR As New StreamWriter(FS)

            SR.WriteLine(TxtString)

            SR.Flush()
            SR.Close()
            FS.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Works out the next run date as yyyyMMdd000000 from lastdate for period "0" (monthly), "1"
    ''' (half-monthly), "2" (weekly quarters) or "3" (daily), and sets PrevTime and TransTime ByRef
    ''' to the start of the covered range.
    ''' </summary>
    Private Function NextDateByPeriod(ByRef PrevTime As String, ByRef TransTime As String, ByRef lastdate As String, ByVal UploadPeriod As String, ByVal mRepeat As Integer) As String
        Dim lastnextdate As String = ""
        If UploadPeriod = "0" Then  'month adjustment
            Dim todate As Date = Date.ParseExact(lastdate, "yyyyMMddHHmmss", Nothing)
            ' Right(Month + 100, 2) zero-pads the month (3 → 103 → "03"); frmdate is the 15th of
            ' lastdate's month.
            Dim frmdate As Date = Date.ParseExact(todate.Year & Microsoft.VisualBasic.Right(todate.Month + 100, 2) & "15000000", "yyyyMMddHHmmss", Nothing)
            ' Adding 30 days to the 15th always lands in the next month, and its 1st minus one day
            ' is the last day of lastdate's month.
            frmdate = frmdate.Add(TimeSpan.FromDays(30))
            Dim tempdate As Date = Date.ParseExact(frmdate.Year & Microsoft.VisualBasic.Right(frmdate.Month + 100, 2) & "01000000", "yyyyMMddHHmmss", Nothing)
            tempdate = tempdate - TimeSpan.FromDays(1)
            ' If lastdate already is that month end at midnight, it moves 30 more days and takes
            ' the end of the following month instead.
            If tempdate = todate Then
                frmdate = frmdate.Add(TimeSpan.FromDays(30))

                tempdate = Date.ParseExact(frmdate.Year & Microsoft.VisualBasic.Right(frmdate.Month + 100, 2) & "01000000", "yyyyMMddHHmmss", Nothing)
                tempdate = tempdate - TimeSpan.FromDays(1)
            End If
            lastnextdate = Left(tempdate.ToString("yyyyMMddHHmmss"), 8) & "000000"
            ' PrevTime and TransTime both become the 1st of the result's month.
            PrevTime = Left(lastnextdate, 6) & "01000000"
            TransTime = Left(lastnextdate, 6) & "01000000"

        End If

        ' Half-monthly: a month-end lastdate goes to the 15th of the next month, a day of 15 or
        ' more goes to the month end with TransTime on the 16th, and a day below 15 goes to the
        ' 15th with TransTime on the 1st.
        If UploadPeriod = "1" Then  'month adjustment
            Dim todate As Date = Date.ParseExact(lastdate, "yyyyMMddHHmmss", Nothing)
            Dim frmdate As Date = Date.ParseExact(todate.Year & Microsoft.VisualBasic.Right(todate.Month + 100, 2) & "15000000", "yyyyMMddHHmmss", Nothing)
            frmdate = frmdate.Add(TimeSpan.FromDays(30))
            Dim tempdate As Date = Date.ParseExact(frmdate.Year & Microsoft.VisualBasic.Right(frmdate.Month + 100, 2) & "01000000", "yyyyMMddHHmmss", Nothing)
            tempdate = tempdate - TimeSpan.FromDays(1)
            ' Day number of the month end, always 28 to 31, so concatenating it still gives two
            ' digits.
            Dim mday As Integer = tempdate.Day
            Dim Adjusttime As String = "01"

            If tempdate = todate Then
                tempdate = Date.ParseExact(frmdate.Year & Microsoft.VisualBasic.Right(frmdate.Month + 100, 2) & "15000000", "yyyyMMddHHmmss", Nothing)


            Else
                frmdate = Date.ParseExact(todate.Year & Microsoft.VisualBasic.Right(todate.Month + 100, 2) & "15000000", "yyyyMMddHHmmss", Nothing)

                If todate.Day >= 15 Then
                    Adjusttime = "16"
                    tempdate = Date.ParseExact(frmdate.Year & Microsoft.VisualBasic.Right(frmdate.Month + 100, 2) & mday & "000000", "yyyyMMddHHmmss", Nothing)

                Else
                    tempdate = Date.ParseExact(frmdate.Year & Microsoft.VisualBasic.Right(frmdate.Month + 100, 2) & "15000000", "yyyyMMddHHmmss", Nothing)

                End If
            End If

            lastnextdate = Left(tempdate.ToString("yyyyMMddHHmmss"), 8) & "000000"
            PrevTime = Left(lastnextdate, 6) & "01000000"
            TransTime = Left(lastnextdate, 6) & Adjusttime & "000000"

        End If

        ' Weekly quarters: a month-end lastdate goes to the next month's 7th; otherwise days above
        ' 21 go to month end (TransTime 23rd), 15–21 to the 22nd (16th), and 7–14 to the 15th
        ' (8th).
        If UploadPeriod = "2" Then  'month adjustment
            Dim todate As Date = Date.ParseExact(lastdate, "yyyyMMddHHmmss", Nothing)
            Dim frmdate As Date = Date.ParseExact(todate.Year & Microsoft.VisualBasic.Right(todate.Month + 100, 2) & "15000000", "yyyyMMddHHmmss", Nothing)
            frmdate = frmdate.Add(TimeSpan.FromDays(30))
            Dim tempdate As Date = Date.ParseExact(frmdate.Year & Microsoft.VisualBasic.Right(frmdate.Month + 100, 2) & "01000000", "yyyyMMddHHmmss", Nothing)
            tempdate = tempdate - TimeSpan.FromDays(1)
            Dim mday As Integer = tempdate.Day
            Dim Adjusttime As String = "01"

            If tempdate = todate Then
                tempdate = Date.ParseExact(frmdate.Year & Microsoft.VisualBasic.Right(frmdate.Month + 100, 2) & "07000000", "yyyyMMddHHmmss", Nothing)


            Else
                frmdate = Date.ParseExact(todate.Year & Microsoft.VisualBasic.Right(todate.Month + 100, 2) & "15000000", "yyyyMMddHHmmss", Nothing)

                ' Select Case True takes the first true condition, so the thresholds are checked
                ' from the highest down; for example, day 18 matches only "> 14".
                Select Case True
                    Case todate.Day > 21
                        Adjusttime = "23"
                        tempdate = Date.ParseExact(frmdate.Year & Microsoft.VisualBasic.Right(frmdate.Month + 100, 2) & mday & "000000", "yyyyMMddHHmmss", Nothing)
                    Case todate.Day > 14
                        tempdate = Date.ParseExact(frmdate.Year & Microsoft.VisualBasic.Right(frmdate.Month + 100, 2) & 22 & "000000", "yyyyMMddHHmmss", Nothing)
                        Adjusttime = "16"
                    Case todate.Day > 6
                        tempdate = Date.ParseExact(frmdate.Year & Microsoft.VisualBasic.Right(frmdate.Month + 100, 2) & 15 & "000000", "yyyyMMddHHmmss", Nothing)
                        Adjusttime = "08"
                    Case Else
                        tempdate = Date.ParseExact(frmdate.Year & Microsoft.VisualBasic.Right(frmdate.Month + 100, 2) & "07" & "000000", "yyyyMMddHHmmss", Nothing)
                        Adjusttime = "01"

                End Select



            End If

            lastnextdate = Left(tempdate.ToString("yyyyMMddHHmmss"), 8) & "000000"
            PrevTime = Left(lastnextdate, 6) & "01000000"
            TransTime = Left(lastnextdate, 6) & Adjusttime & "000000"

        End If

        ' Daily: one day after lastdate at midnight, with PrevTime and TransTime on the 1st of
        ' that month.
        If UploadPeriod = "3" Then

            lastnextdate = Left(Date.ParseExact(lastdate, "yyyyMMddHHmmss", Nothing).Add(TimeSpan.FromDays(1)).ToString("yyyyMMddHHmmss"), 8) & "000000"
            PrevTime = Left(lastnextdate, 6) & "01000000"
            TransTime = PrevTime

        End If


        ' With any other period value, this returns an empty string and leaves PrevTime and
        ' TransTime as they were passed in.
        Return lastnextdate

    End Function

End Class

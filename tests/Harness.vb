'Plays the dealer program's part: starts Starcomm.exe with a mode and its arguments, each start with folders
'of its own, on an Xvfb display that it starts, beside the stand-ins (SQL Server, CARFAX VIN decode, and a
'real FTP server), and answers its message boxes as a user would.
<SetUpFixture> Public Class Harness
    Public Shared ReadOnly Bin As String = IO.Path.GetDirectoryName(GetType(Harness).Assembly.Location)
    Public Shared ReadOnly Root As String = IO.Path.Combine(IO.Path.GetTempPath(), "starcomm-tests-" & Process.GetCurrentProcess().Id)
    Public Shared FtpFolder As String
    Private Shared ReadOnly Services As New List(Of Process)

    <OneTimeSetUp> Public Sub StartServices()
        Dim repo As String = Bin
        While Not IO.Directory.Exists(IO.Path.Combine(repo, "src", "sql"))
            repo = IO.Path.GetDirectoryName(repo)
        End While
        Dim display As Process = Service("Xvfb", "-displayfd 1 -noreset -screen 0 1024x768x24 -nolisten tcp")
        Environment.SetEnvironmentVariable("DISPLAY", ":" & display.StandardOutput.ReadLine())
        Dim standIns As Process = Service("mono", Quote(IO.Path.Combine(Bin, "StandIns.exe")) & " " & Quote(IO.Path.Combine(repo, "src", "sql")) & " " & Quote(NewFolder("sql")))
        Assert.AreEqual("ready", standIns.StandardOutput.ReadLine())
        FtpFolder = NewFolder("ftp")
        Service("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p 21 -w -d " & Quote(FtpFolder) & " -u YOUR_FTP_USER -P YOUR_FTP_PASSWORD")
        Eventually(Function()
                       Try
                           Using ftp As New Net.Sockets.TcpClient("127.0.0.1", 21)
                               Return True
                           End Using
                       Catch ex As Net.Sockets.SocketException
                           Return False
                       End Try
                   End Function)
    End Sub

    <OneTimeTearDown> Public Sub StopServices()
        For Each service As Process In Services
            If Not service.HasExited Then service.Kill()
        Next
        IO.Directory.Delete(Root, True)
    End Sub

    Private Shared Function Service(ByVal program As String, ByVal arguments As String) As Process
        Dim info As New ProcessStartInfo(program, arguments)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Services.Add(Process.Start(info))
        Return Services(Services.Count - 1)
    End Function

    Public Shared Function Quote(ByVal text As String) As String
        Return """" & text & """"
    End Function

    Public Shared Function NewFolder(ByVal kind As String) As String
        Return IO.Directory.CreateDirectory(IO.Path.Combine(Root, kind & "-" & Guid.NewGuid().ToString("N"))).FullName & "/"
    End Function

    'Waits up to 20 seconds for a condition.
    Public Shared Function Eventually(ByVal condition As Func(Of Boolean)) As Boolean
        Dim clock As Stopwatch = Stopwatch.StartNew()
        While clock.ElapsedMilliseconds < 20000
            If condition() Then Return True
            Threading.Thread.Sleep(200)
        End While
        Return False
    End Function

    Public Shared Function XDoTool(ByVal arguments As String) As String
        Dim info As New ProcessStartInfo("xdotool", arguments)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using tool As Process = Process.Start(info)
            Dim output As String = tool.StandardOutput.ReadToEnd().Trim()
            tool.WaitForExit()
            Return output
        End Using
    End Function

    'The dealer's details as the dealer program leaves them for the CARFAX jobs.
    Public Shared Sub CompanyInfo(ByVal folder As String)
        IO.File.WriteAllText(folder & "CARFAXCompinfo.txt", String.Join(vbTab, "Main Street Motors", "555-010-0100", "12 Main Street", _
                                                                        "Springfield", "IL", "62701", "4411") & vbCrLf)
    End Sub

    Public Shared Sub Insert(ByVal table As String, ByVal columns As String, ParamArray values As Object())
        Dim names(values.Length - 1) As String
        For i As Integer = 0 To values.Length - 1
            names(i) = "@p" & i
        Next
        ServiceManager("INSERT INTO " & table & " (" & columns & ") VALUES (" & String.Join(", ", names) & ")", values)
    End Sub

    'The ServiceManager database that SMinfo.ini names, reached as Star Comm reaches it.
    Public Shared Function ServiceManager(ByVal sql As String, ParamArray values As Object()) As DataTable
        Using connection As New SqlClient.SqlConnection("Data Source=127.0.0.1\SMSQL;database=ServiceManager;uid=sm;pwd=sm")
            Dim command As New SqlClient.SqlCommand(sql, connection)
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim table As New DataTable()
            connection.Open()
            table.Load(command.ExecuteReader())
            Return table
        End Using
    End Function
End Class

'One start of Starcomm.exe as the dealer program makes it: the exe in a folder of its own, another as the working folder.
Public Class Job
    Public ReadOnly App As String = Harness.NewFolder("app")
    Public ReadOnly Work As String = Harness.NewFolder("work")
    Private Program As Process

    Public Sub New()
        For Each file As String In {"Starcomm.exe", "Starcomm.exe.config"}
            IO.File.Copy(IO.Path.Combine(Harness.Bin, file), App & file)
        Next
    End Sub

    Public Sub Start(ParamArray arguments As String())
        Dim info As New ProcessStartInfo("mono", Harness.Quote(App & "Starcomm.exe") & " " & String.Join(" ", arguments))
        info.UseShellExecute = False
        info.WorkingDirectory = Work
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Program = Process.Start(info)
    End Sub

    'The browser's stand-in: an executable at the URL's path in the working folder, where Mono looks first; it records the URL.
    Public Sub Browser(ByVal url As String)
        Dim path As String = Work & url
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        IO.File.WriteAllText(path, "#!/bin/sh" & vbLf & "echo ""$0"" >> browser.log" & vbLf)
        Executable(path)
    End Sub

    Public Shared Sub Executable(ByVal path As String)
        Process.Start("chmod", "+x " & Harness.Quote(path)).WaitForExit()
    End Sub

    'The X window with exactly that title, or "".
    Private Shared Function Find(ByVal title As String) As String
        Return Harness.XDoTool("search --name " & Harness.Quote("^" & title & "$"))
    End Function

    Public Function Opened() As String
        Return If(IO.File.Exists(Work & "browser.log"), IO.File.ReadAllText(Work & "browser.log").Trim(), "")
    End Function

    Public Function Window(ByVal title As String) As String
        Dim found As String = ""
        Harness.Eventually(Function()
                               found = Find(title)
                               Return found <> ""
                           End Function)
        Return found.Split(ControlChars.Lf)(0)
    End Function

    'Answers the message box with that title as a user would, again while it stays open.
    Public Sub Answer(ByVal title As String)
        Dim found As String = Window(title)
        Assert.AreNotEqual("", found, "no window """ & title & """")
        Harness.Eventually(Function()
                               Harness.XDoTool("windowfocus " & found & " key Return")
                               Threading.Thread.Sleep(300)
                               Return Find(title) = ""
                           End Function)
    End Sub

    Public Sub Ends()
        If Not Program.WaitForExit(30000) Then
            Program.Kill()
            Assert.Fail("Starcomm.exe did not end")
        End If
    End Sub

    Public Sub Kill()
        If Not Program.HasExited Then Program.Kill()
    End Sub
End Class

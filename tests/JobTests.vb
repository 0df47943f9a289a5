'One test a job, each started as the dealer program starts Starcomm.exe.
Public Class JobTests
    ''' <summary>
    ''' Shared by every test in the class; NewJob replaces it before each one, so no test sees
    ''' another test's job.
    ''' </summary>
    Private Job As Job

    <SetUp> Public Sub NewJob()
        Job = New Job()
    End Sub

    <TearDown> Public Sub EndJob()
        ' Runs after each test, whether it passed or failed, so a job still running when an
        ' assertion throws is stopped before the next test makes its own.
        Job.Kill()
    End Sub

    Private Function Opened() As String
        ' Removes every occurrence of the work folder path from what the job opened, so a result
        ' naming a file in that folder matches whatever folder this run uses; a plain URL passes
        ' through unchanged.
        Return Job.Opened().Replace(Job.Work, "")
    End Function

    ''' <summary>
    ''' Each case gives a command line and the exact page it must open, and that page is also handed
    ''' to Browser before Start; e.g. "3 4411" must put the serial 4411 into both Serial and DMV of
    ''' the help URL.
    ''' </summary>
    <TestCase("2 4411 http://www.vendorhost.example/update.aspx RALNEZO", "http://www.vendorhost.example/update.aspx")>
    <TestCase("3 4411", "http://www.vendorhost.example/LiveHelp/LiveHelp.aspx?Serial=4411&DMV=4411")>
    <TestCase("4 4411", "http://www.vendorhost.example?Serial=4411&DMV=4411&FromPS=Yes&UrlJump=quickhelp.aspx")>
    <TestCase("9 http://www.vendorhost.example/signup.aspx", "http://www.vendorhost.example/signup.aspx")>
    <TestCase("16 http://www.vendorhost.example/assist.aspx", "http://www.vendorhost.example/assist.aspx")>
    <TestCase("21 4411 125.50", "https://www.fnicentral.com/MerchSvc/4411/Default.aspx?paymt=125.50")>
    Public Sub OpensTheWebPage(ByVal command As String, ByVal url As String)
        Job.Browser(url)
        Job.Start(command)
        Job.Ends()
        Assert.AreEqual(url, Opened())
    End Sub

    ''' <summary>
    ''' Both modes must open the same portal and write a trace that joins the mode twice with the
    ''' method label; e.g. mode 100 gives "Load-args(0)=100-case100-Internet test method 1-".
    ''' </summary>
    <TestCase("100", "Internet test method 1-")>
    <TestCase("101", "Internet test method 2-")>
    Public Sub InternetTestOpensThePortalAndWritesItsTrace(ByVal mode As String, ByVal method As String)
        Job.Browser("http://www.dealerportal.example")
        Job.Start(mode)
        Job.Ends()
        Assert.AreEqual("http://www.dealerportal.example", Opened())
        Assert.AreEqual("Load-args(0)=" & mode & "-case" & mode & "-" & method, IO.File.ReadAllText(Job.Work & "dcscomm-test.txt"))
    End Sub

    <Test> Public Sub PurchaseOpensTheSiteForThePhoneAndAnswersTheDealerProgram()
        Job.Browser("http://www.vendorhost.example/purchase.aspx?Phone=5550100")
        ' The expected page is the base page given as the sixth argument, with the phone from the
        ' second argument appended as Phone=5550100.
        Job.Start("1", "5550100", "MainStreetMotors", "Pat", Job.App, "http://www.vendorhost.example/purchase.aspx", "RALNEZO")
        ' Answer gets the title of the window the job raises before it can end; every test that
        ' expects a dialog uses this order: Start, Answer, Ends.
        Job.Answer("Star Service Manager")
        Job.Ends()
        Assert.AreEqual("http://www.vendorhost.example/purchase.aspx?Phone=5550100", Opened())
        ' dcscomm.in in the app folder holds tab-separated fields and ends with a single space:
        ' here status 1, the phone, then a blank.
        Assert.AreEqual("1" & vbTab & "5550100" & vbTab & " ", IO.File.ReadAllText(Job.App & "dcscomm.in"))
    End Sub

    <Test> Public Sub RelicenseAnswersTheDealerProgramAndOpensTheSite()
        Job.Browser("http://www.vendorhost.example/relicense.aspx")
        Job.Start("5", "4411", "http://www.vendorhost.example/relicense.aspx", "RALNEZO", "5.1", Job.App)
        Job.Answer("Star Service Manager")
        Job.Ends()
        ' Mode 5 writes status 4, not 5, with the serial in the second field.
        Assert.AreEqual("4" & vbTab & "4411" & vbTab & " ", IO.File.ReadAllText(Job.App & "dcscomm.in"))
        Assert.AreEqual("http://www.vendorhost.example/relicense.aspx", Opened())
    End Sub

    ''' <summary>
    ''' Mode 6 is keyed by a phone and mode 7 by a serial, but a refusal leaves the same answer in
    ''' both cases: status 3 and two blank fields.
    ''' </summary>
    <TestCase("6", "5550100")>
    <TestCase("7", "4411")>
    Public Sub LicenceServerRefusesTheDealer(ByVal mode As String, ByVal key As String)
        Job.Start(mode, key, "HDD1", Job.App)
        Job.Answer("Error")
        Job.Ends()
        Assert.AreEqual("3" & vbTab & " " & vbTab & " ", IO.File.ReadAllText(Job.App & "dcscomm.in"))
    End Sub

    <Test> Public Sub RelicenseScreenAsksTheLicenceServerForTheTypedSerial()
        Job.Start()
        Dim screen As String = Job.Window("Relicense Star Parts & Service")
        Assert.AreNotEqual("", screen)
        ' Tab moves to the serial field and 4411 is typed; the next call tabs on and presses
        ' space. Each call names the window, so the keys go to that window.
        Harness.XDoTool("windowfocus " & screen & " key Tab type 4411")
        Harness.XDoTool("windowfocus " & screen & " key Tab space")
        Job.Answer("Error")
        Job.Ends()
        ' This answer is read from the work folder, not from Job.App as in the other refusal
        ' tests.
        Assert.AreEqual("3" & vbTab & " " & vbTab & " ", IO.File.ReadAllText(Job.Work & "dcscomm.in"))
    End Sub

    ''' <summary>
    ''' There is no assertion: the test passes if the job raises the Error window and then ends.
    ''' </summary>
    <Test> Public Sub RegisterComputerFindsNoDealerOnTheLicenceServer()
        Job.Start("14", "4411", "HDD1", Job.App)
        Job.Answer("Error")
        Job.Ends()
    End Sub

    <Test> Public Sub PresentedByInfoIsWrittenFromTheDemoFile()
        IO.File.WriteAllText(Job.Work & "ps_demo.xml", "<demo><snum>4411</snum><sname>Main Street Motors</sname><sdescrip>Used cars</sdescrip>" & _
                             "<sphone>555-010-0100</sphone><swebsite>www.mainstreet.example</swebsite></demo>")
        ' Both folders are passed with their trailing slash trimmed.
        Job.Start("17", Job.Work.TrimEnd("/"c), Job.App.TrimEnd("/"c))
        Job.Ends()
        ' Phone and website each appear twice, and the last field is empty, so the text ends with
        ' a tab.
        Assert.AreEqual(String.Join(vbTab, "4411", "Main Street Motors", "Used cars", "555-010-0100", "555-010-0100", _
                                    "www.mainstreet.example", "www.mainstreet.example", ""), IO.File.ReadAllText(Job.App & "STARCOMP.IN"))
    End Sub

    <Test> Public Sub CopyLbrWaitsForStarToEnd()
        IO.File.WriteAllText(Job.Work & "new.lbr", "library")
        ' A copy of /bin/sleep named star, started with 4, keeps a process called star running for
        ' about four seconds.
        IO.File.Copy("/bin/sleep", Job.Work & "star")
        Job.Executable(Job.Work & "star")
        Dim star As Process = Process.Start(Job.Work & "star", "4")
        Job.Start("15", Job.Work & "new.lbr", Job.Work & "star.lbr")
        ' After 2.5 s, still inside those four seconds, the copy must not exist yet; once star
        ' exits, the job must complete it.
        Threading.Thread.Sleep(2500)
        Assert.IsFalse(IO.File.Exists(Job.Work & "star.lbr"), "copied while star runs")
        star.WaitForExit()
        Job.Ends()
        Assert.AreEqual("library", IO.File.ReadAllText(Job.Work & "star.lbr"))
    End Sub

    ''' <summary>
    ''' These modes only have to open a window with the given title; nothing is answered and Ends is
    ''' not called, so the job is stopped by EndJob.
    ''' </summary>
    <TestCase("10", "CARFAX End User License Agreement")>
    <TestCase("11", "Calendar")>
    Public Sub WindowOpens(ByVal mode As String, ByVal title As String)
        Job.Start(mode)
        Assert.AreNotEqual("", Job.Window(title))
    End Sub

    <TestCase(True)>
    <TestCase(False)>
    Public Sub CarfaxLicenceCheckRefusesTheVinDecode(ByVal agreed As Boolean)
        Harness.CompanyInfo(Job.Work)
        IO.Directory.CreateDirectory(Job.Work & "carfax")
        ' With or without carfax.ok, the job must show Error and write no .txt into the app
        ' folder, and it must leave the agreement file as it found it.
        If agreed Then IO.File.WriteAllText(Job.Work & "carfax/carfax.ok", "agreed")
        Job.Start("8", "1G1JC52F747100001", Job.App, Job.Work)
        Job.Answer("Error")
        Job.Ends()
        Assert.AreEqual(agreed, IO.File.Exists(Job.Work & "carfax/carfax.ok"))
        Assert.IsEmpty(IO.Directory.GetFiles(Job.App, "*.txt"))
    End Sub

    <Test> Public Sub RepairOrdersAreSentToCarfax()
        Harness.CompanyInfo(Job.Work)
        ' Two tab-separated repair orders; the second description contains double quotes.
        IO.File.WriteAllText(Job.Work & "ro.txt", _
            String.Join(vbTab, "M1", "12/01/2026", "HONDA", "ACCORD", "2007", "45,123", "JHMCM565X7C000001", "OIL", "Oil change", "T1", "APC1") & vbCrLf & _
            String.Join(vbTab, "M1", "12/02/2026", "FORD", "F150", "2000", "98,765", "1FTRX18L3YNA00001", "BRK", "Brakes ""front""", "T2", "APC2") & vbCrLf)
        Job.Start("12", Job.Work, "ro.txt")
        Job.Answer("Data Sent")
        Job.Ends()
        ' No argument carries 4411, yet the file name must start with it; the first matching file
        ' is taken.
        Dim sent As String = IO.Directory.GetFiles(Job.Work, "4411_RO_*.txt")(0)
        Dim facility As String = """Main Street Motors""|""555-010-0100""|""12 Main Street""|""""|""Springfield""|""IL""|""62701""|""4411""|"
        Dim lines As String() = IO.File.ReadAllLines(sent)
        Assert.AreEqual(3, lines.Length)
        StringAssert.StartsWith("VIN|RO_DATE|ODOMETER|ro_Number|", lines(0))
        ' Only the digits after the odometer's comma are kept, so 45,123 becomes 123 and 98,765
        ' becomes 765; double quotes inside a field become spaces, so Brakes "front" becomes
        ' Brakes  front .
        Assert.AreEqual("""12/01/2026""|""HONDA""|""ACCORD""|""2007""|""123""|""JHMCM565X7C000001""|" & facility & _
                        """OIL""|""Oil change""|""T1""|""""|""APC1""|""""|""""|""""|""""|""""|"" ""|""RALNEZO""", lines(1))
        Assert.AreEqual("""12/02/2026""|""FORD""|""F150""|""2000""|""765""|""1FTRX18L3YNA00001""|" & facility & _
                        """BRK""|""Brakes  front ""|""T2""|""""|""APC2""|""""|""""|""""|""""|""""|"" ""|""RALNEZO""", lines(2))
        ' The copy in the harness FTP folder must match the local file byte for byte.
        CollectionAssert.AreEqual(IO.File.ReadAllBytes(sent), IO.File.ReadAllBytes(IO.Path.Combine(Harness.FtpFolder, IO.Path.GetFileName(sent))))
    End Sub
End Class

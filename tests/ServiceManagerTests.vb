'The Service Manager jobs, on the database that SMinfo.ini beside the exe names.
Public Class ServiceManagerTests
    Private Job As Job

    <SetUp> Public Sub NewJob()
        Job = New Job()
        ' The five lines are read by the job; ImportThatCannotReachTheDatabaseKeepsItsFiles
        ' changes only the third line, to Nowhere, to break the connection.
        IO.File.WriteAllLines(Job.App & "SMinfo.ini", {"127.0.0.1", "SMSQL", "ServiceManager", "sm", "sm"})
        ' The three tables are emptied before each test, so later row counts see only what that
        ' test inserted or the job wrote.
        For Each table As String In {"SMexport", "SMimport", "SMgetready"}
            Harness.ServiceManager("DELETE FROM " & table)
        Next
    End Sub

    <TearDown> Public Sub EndJob()
        Job.Kill()
    End Sub

    Private Function Written(ByVal pattern As String) As String()
        ' Reads every app-folder file that matches the pattern; if none match, the result is an
        ' empty array.
        Return Array.ConvertAll(IO.Directory.GetFiles(Job.App, pattern), Function(file) IO.File.ReadAllText(file))
    End Function

    <Test> Public Sub ExportWritesVehiclesAndCustomersAndEmptiesTheTable()
        Dim vehicle As String = "stock, caryear, carmake, carfullmodel, engine, body, odometer, vin, license, carcomm, color, cyl, action, oldstock, lname"
        Harness.Insert("SMexport", vehicle, "S1", "2007", "HONDA", "ACCORD EX", "2.4L", "Sedan", 45123, "JHMCM565X7C000001", "ABC123", "Clean", "Blue", "4", "NEW", "S0", "")
        ' S3 sets only stock and odometer, yet its .ama line still has all fourteen fields, the
        ' rest as empty quotes.
        Harness.Insert("SMexport", "stock, odometer", "S3", 7)
        ' S2, the only row with a last name, goes to .ams instead of .ama: customer fields come
        ' first and ssn last, and action and oldstock are left out.
        Harness.Insert("SMexport", vehicle & ", fname, adr_no, adr_stn, zip, city, state, h_phone, w_phone, custcomm, ssn", "S2", "2000", "FORD", "F150 XLT", "4.6L", "Pickup", 98765, _
                       "1FTRX18L3YNA00001", "XYZ789", "Dent", "Red", "8", "SOLD", "", "Smith", "Pat", "12", "Main Street", "62701", "Springfield", "IL", "5550100", "5550101", "Regular", "000-00-0000")
        Job.Start("18", "4411")
        Job.Ends()
        ' AreEquivalent is used because the two .ama files need not be read back in insert order.
        CollectionAssert.AreEquivalent({"""S1"",""2007"",""HONDA"",""ACCORD EX"",""2.4L"",""Sedan"",""45123"",""JHMCM565X7C000001"",""ABC123"",""Clean"",""Blue"",""4"",""NEW"",""S0""", _
                                        """S3"","""","""","""","""","""",""7"","""","""","""","""","""","""","""""}, Written("*.ama"))
        CollectionAssert.AreEqual({"""Smith"",""Pat"",""12"",""Main Street"",""62701"",""Springfield"",""IL"",""5550100"",""5550101"",""Regular""," & _
                                   """S2"",""2000"",""FORD"",""F150 XLT"",""4.6L"",""Pickup"",""98765"",""1FTRX18L3YNA00001"",""XYZ789"",""Dent"",""Red"",""8"",""000-00-0000"""}, Written("*.ams"))
        Assert.AreEqual(0, Harness.ServiceManager("SELECT * FROM SMexport").Rows.Count)
    End Sub

    <Test> Public Sub ExportWithoutSMinfoSaysSoAndWritesNothing()
        IO.File.Delete(Job.App & "SMinfo.ini")
        Job.Start("18", "4411")
        Job.Answer("Star Service Manager")
        Job.Ends()
        ' The pattern *.am? covers both .ama and .ams.
        Assert.IsEmpty(Written("*.am?"))
    End Sub

    <Test> Public Sub ImportSavesEachRepairOrderAndDeletesItsFile()
        ' Each .ege file is one comma-separated line in the order the query reads it back: stock,
        ' RO number, amount, date, sequence, description.
        IO.File.WriteAllText(Job.App & "a.ege", """S1"",""RO100"",125.50,""2026-12-01"",""01"",""Oil change""" & vbCrLf)
        IO.File.WriteAllText(Job.App & "b.ege", """S2"",""RO101"",80,""2026-12-02"",""02"",""Brakes""" & vbCrLf)
        Job.Start("19", "4411")
        Job.Ends()
        Dim rows As DataRowCollection = Harness.ServiceManager("SELECT stock_no, ronum, roamt, rodate, roseq, rodescr FROM SMimport ORDER BY ronum").Rows
        Assert.AreEqual(2, rows.Count)
        ' 125.50 must come back as the decimal 125.5, and the ISO text as a Date.
        CollectionAssert.AreEqual(New Object() {"S1", "RO100", 125.5D, New Date(2026, 12, 1), "01", "Oil change"}, rows(0).ItemArray)
        CollectionAssert.AreEqual(New Object() {"S2", "RO101", 80D, New Date(2026, 12, 2), "02", "Brakes"}, rows(1).ItemArray)
        Assert.IsEmpty(IO.Directory.GetFiles(Job.App, "*.ege"))
    End Sub

    <Test> Public Sub ImportThatCannotReachTheDatabaseKeepsItsFiles()
        IO.File.WriteAllLines(Job.App & "SMinfo.ini", {"127.0.0.1", "SMSQL", "Nowhere", "sm", "sm"})
        IO.File.WriteAllText(Job.App & "a.ege", """S1"",""RO100"",125.50,""2026-12-01"",""01"",""Oil change""" & vbCrLf)
        Job.Start("19", "4411")
        Job.Answer("Star Service Manager")
        Job.Ends()
        Assert.IsTrue(IO.File.Exists(Job.App & "a.ege"))
    End Sub

    <Test> Public Sub ImportWithABadDateSavesNothing()
        ' someday is not a date, so no row may be saved; what happens to the file is not checked.
        IO.File.WriteAllText(Job.App & "a.ege", """S1"",""RO100"",125.50,""someday"",""01"",""Oil change""" & vbCrLf)
        Job.Start("19", "4411")
        Job.Answer("Star Service Manager")
        Job.Ends()
        Assert.AreEqual(0, Harness.ServiceManager("SELECT * FROM SMimport").Rows.Count)
    End Sub

    <Test> Public Sub GetReadiesAreWrittenAndTheTableEmptied()
        Harness.Insert("SMgetready", "dor, stock, license, egrreqby, egrworkreq", New Date(2026, 12, 1), "S1", "ABC123", "Pat", "Detail")
        Job.Start("20", "4411")
        Job.Ends()
        ' The date is written in this machine's short date format, so the expected text is built
        ' with ToShortDateString; the line ends with a newline.
        CollectionAssert.AreEqual({"""" & New Date(2026, 12, 1).ToShortDateString() & """,""S1"",""ABC123"",""Pat"",""Detail""" & Environment.NewLine}, Written("*.egr"))
        Assert.AreEqual(0, Harness.ServiceManager("SELECT * FROM SMgetready").Rows.Count)
    End Sub
End Class

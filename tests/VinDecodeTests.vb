'The VIN decode (mode 8) behind the CARFAX licence check, where a licensed dealer goes on: the form made as the program makes it, without
'its Load (whose command line would be the test runner's), its panels hidden as Load hides them, then what its own code calls.
Public Class VinDecodeTests
    ''' <summary>
    ''' Reaches private and public instance members alike, because the tests drive the form's own
    ''' handlers and controls by name.
    ''' </summary>
    Private Const Flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public
    Private Comm As Starcomm.frmRALNEZOComm
    Private Save As String

    <SetUp> Public Sub ShowForm()
        Comm = New Starcomm.frmRALNEZOComm()
        ' The delegate is rebuilt from the same method and the same instance, since only an equal
        ' delegate is removed; one with any other target would leave the handler attached.
        GetType(System.Windows.Forms.Form).GetEvent("Load").RemoveEventHandler(Comm, [Delegate].CreateDelegate(GetType(EventHandler), Comm, GetType(Starcomm.frmRALNEZOComm).GetMethod("frmRALNEZOComm_Load", Flags)))
        Comm.Show()
        For Each panel As String In {"rtbAgreement", "rtbFirstDownload", "grpWhichTrans"}
            Member(Of Control)(panel).Visible = False
        Next
        ' Saved files are read as Save & vin & ".txt", so this folder path must end with a
        ' separator.
        Save = Harness.NewFolder("save")
    End Sub

    <TearDown> Public Sub CloseForm()
        Comm.Dispose()
    End Sub

    Private Function Member(Of T)(ByVal name As String) As T
        ' Looks for a property first, then a field; a name that is neither makes GetField return
        ' Nothing, and the call throws.
        Dim [property] As Reflection.PropertyInfo = GetType(Starcomm.frmRALNEZOComm).GetProperty(name, Flags)
        Return If([property] IsNot Nothing, [property].GetValue(Comm), GetType(Starcomm.frmRALNEZOComm).GetField(name, Flags).GetValue(Comm))
    End Function

    Private Sub Run(ByVal method As String, ParamArray arguments As Object())
        ' Any exception the invoked method throws reaches the test wrapped in a
        ' TargetInvocationException.
        GetType(Starcomm.frmRALNEZOComm).GetMethod(method, Flags).Invoke(Comm, arguments)
    End Sub

    Private Sub Click(ByVal button As String)
        ' PerformClick raises Click only when the button is visible and enabled.
        Member(Of Button)(button).PerformClick()
    End Sub

    Private Function Grid() As DataGridView
        Return Member(Of DataGridView)("dgvCars")
    End Function

    Private Function Cells(ByVal row As Integer) As String()
        ' Returns one row's seven columns in the order the saved summary lists them after the VIN.
        Return Array.ConvertAll({"Year", "Make", "Series", "SubModel", "Engine", "Trans", "Body"}, Function(column) CStr(Grid().Rows(row).Cells(column).Value))
    End Function

    <Test> Public Sub DecodedVehicleIsListedAndOkSavesItsSummary()
        Run("RunVin", "1G1JC52F747100001", Save)
        CollectionAssert.AreEqual({"2004", "CHEVROLET", "CAVALIER", "LS", "2.2L L4 DOHC", "4 speed automatic", "Sedan 4 Dr."}, Cells(0))
        StringAssert.StartsWith("SubModel: LS" & vbCrLf & "year-model:   2004", Member(Of TextBox)("txtResults").Text)
        Click("btnOk")
        ' With one trim and one transmission, Ok saves at once: the seven columns, plus a last
        ' field, L61, that Cells does not read.
        Assert.AreEqual("1G1JC52F747100001,2004,CHEVROLET,CAVALIER,LS,2.2L L4 DOHC,4 speed automatic,Sedan 4 Dr.,L61", IO.File.ReadAllText(Save & "1G1JC52F747100001.txt"))
    End Sub

    <Test> Public Sub SelectedTrimShowsItsDetailsAndOffersItsTransmissions()
        Run("RunVin", "1FTRX18L3YNA00001", Save)
        Assert.AreEqual(2, Grid().Rows.Count)
        Grid().Rows(1).Selected = True
        ' Selecting a row does not raise CellClick, so the handler is called directly for row 1.
        Run("dgvCars_CellClick", Grid(), New DataGridViewCellEventArgs(0, 1))
        StringAssert.StartsWith("SubModel: XLT", Member(Of TextBox)("txtResults").Text)
        ' This trim has two transmissions, so Ok shows the choice instead of saving.
        Click("btnOk")
        Assert.IsTrue(Member(Of GroupBox)("grpWhichTrans").Visible)
        Assert.AreEqual("4 speed automatic w/overdrive", Member(Of RadioButton)("rbTrans1").Text)
        Assert.AreEqual("5 speed manual w/overdrive", Member(Of RadioButton)("rbTrans2").Text)
    End Sub

    <Test> Public Sub ChosenTransmissionIsSaved()
        Run("RunVin", "JHMCM565X7C000001", Save)
        Click("btnOk")
        Assert.AreEqual("Choose Which Transmission", Member(Of GroupBox)("grpWhichTrans").Text)
        Assert.IsTrue(Member(Of GroupBox)("grpWhichTrans").Visible)
        CollectionAssert.AreEqual({"5 Speed automatic", "5 speed manual", "5 Speed automatic w/overdrive"}, _
                                  Array.ConvertAll({"rbTrans1", "rbTrans2", "rbTrans3"}, Function(name) Member(Of RadioButton)(name).Text))
        ' btnTransOK must write the checked radio's text, here the third one, in the transmission
        ' column.
        Member(Of RadioButton)("rbTrans3").Checked = True
        Click("btnTransOK")
        Assert.AreEqual("JHMCM565X7C000001,2007,HONDA,ACCORD,EX,2.4L L4 DOHC,5 Speed automatic w/overdrive,Sedan,K24A", IO.File.ReadAllText(Save & "JHMCM565X7C000001.txt"))
    End Sub

    <Test> Public Sub FailureIsShown()
        Run("RunVin", "1G1JC52F747100002", Save)
        ' A VIN that differs only in its last digit fails: the error text replaces the results,
        ' and the grid stays empty.
        Assert.AreEqual("Error 800: Invalid VIN", Member(Of TextBox)("txtResults").Text)
        Assert.AreEqual(0, Grid().Rows.Count)
    End Sub

    <Test> Public Sub AgreeingWritesCarfaxOkThenTheVinIsDecoded()
        Dim shop As String = Harness.NewFolder("shop")
        IO.Directory.CreateDirectory(shop & "carfax")
        Harness.CompanyInfo(shop)
        ' Sets by reflection the four fields this path reads: shop folder, agreement file, VIN and
        ' save folder.
        For Each field As String() In {New String() {"PSPath2", shop}, New String() {"AgreementOKFile", shop & "carfax\carfax.ok"}, _
                                       New String() {"PSVin", "1G1JC52F747100001"}, New String() {"PSSavePath", Save}}
            GetType(Starcomm.frmRALNEZOComm).GetField(field(0), Flags).SetValue(Comm, field(1))
        Next
        Run("ShowAgreement")
        Assert.AreEqual("CARFAX End User License Agreement", Comm.Text)
        StringAssert.Contains("CARFAX", Member(Of RichTextBox)("rtbAgreement").Text)
        ' The first Ok accepts the agreement and writes the file, after which the note is shown;
        ' the second Ok decodes the VIN set in PSVin.
        Click("btnOk")
        Assert.IsTrue(IO.File.Exists(shop & "carfax/carfax.ok"))
        Assert.AreEqual("Please Note", Comm.Text)
        Assert.IsTrue(Member(Of RichTextBox)("rtbFirstDownload").Visible)
        Click("btnOk")
        Assert.AreEqual("Results for VIN: 1G1JC52F747100001", Comm.Text)
        Assert.AreEqual("CAVALIER", Cells(0)(2))
    End Sub
End Class

Imports System.Data.SqlClient
Imports System.Xml
Imports Utilities.FTP

Public Class frmRALNEZOComm
    ''' <summary>
    ''' When True, ProcessCARFAX still writes the export file but skips the FTP upload and its
    ''' confirmation message.
    ''' </summary>
    Private TESTONLY As Boolean = False
    ''' <summary>
    ''' Plain value record for a shop's identity. It is filled from the first line of the
    ''' tab-separated company info file, or from sales-company query results. Being a Structure,
    ''' each local copy is independent and starts with every field Nothing.
    ''' </summary>
    Public Structure Shoptype
        Public Name As String
        Public Address1 As String
        Public Address2 As String
        Public City As String
        Public STATE As String
        Public ZIP As String
        Public Phone As String
        Public SerialNo As String
        ''' <summary>
        ''' Joins the two address parts with one space even when Address2 is empty, so "12 Main" and
        ''' "" give "12 Main ".
        ''' </summary>
        Public Function CombineAdderss() As String
            Return Me.Address1 + " " + Me.Address2
        End Function
    End Structure

    ''' <summary>
    ''' One flag for the whole form, shared by RunVin and btnOK_Click. 1 means the base transmission
    ''' applies; 0 means optional transmissions differ and the user may have to choose. It is not
    ''' reset per trim, so it holds whatever the last processed trim left.
    ''' </summary>
    Dim WhichTrans As Integer = 0

    ''' <summary>
    ''' Used by ReadInSQL and WriteHDD calls throughout this form. VoidCheck instead builds its own
    ''' local connection string.
    ''' </summary>
    Dim ConnectionString As String = "Data Source = www.vendorhost.example,1800;database=dcsonline;uid=YOUR_DB_USER;pwd=YOUR_DB_PASSWORD;"
    ''' <summary>
    ''' Breadcrumb text appended during Load and the test routines. It is only written to disk by
    ''' command cases 100 and 101.
    ''' </summary>
    Dim TraceString As String = ""

    ''' <summary>
    ''' Results holds the detail text per decoded trim, indexed from 0 like the grid rows. Summary
    ''' holds the comma-separated output line per trim, indexed from 1 like the grid's Number
    ''' column. Both have seven slots.
    ''' </summary>
    Dim Results(6) As String
    Dim Summary(6) As String

    ''' <summary>
    ''' Output path for the chosen trim summary, set by RunVin as SavePath &amp; VIN &amp; ".txt"
    ''' and written by btnOK_Click or btnTransOK_Click.
    ''' </summary>
    Dim VINSaveFile As String
    ''' <summary>
    ''' Path of the marker file whose existence means the agreement was accepted. It is set only by
    ''' command case 8 and written by CheckForCarfax and btnOK_Click.
    ''' </summary>
    Private AgreementOKFile As String
    Dim testing As Boolean = True

    ''' <summary>
    ''' PSSavePath and PSVin park the VIN request while the agreement screen is shown. PSPath2 is
    ''' the shop directory prefix where the company info file is read.
    ''' </summary>
    Dim PSSavePath As String = ""
    Dim PSPath2 As String = ""
    Dim PSVin As String = ""
    ''' <summary>
    ''' Hides every optional panel first, then reads the command line and dispatches on the first
    ''' token; most called routines end the process themselves. When no first token is given, the
    ''' form switches to the relicense layout, whose OK button later calls VerifyLicenseStatus.
    ''' </summary>
    Private Sub frmRALNEZOComm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        TraceString &= "Load-"

        Me.lblCustName.Visible = False
        Me.lblCustPhone.Visible = False
        Me.txtCustName.Visible = False
        Me.txtCustPhone.Visible = False
        Me.btnRelicCancel.Visible = False
        Me.btnRelicOK.Visible = False

        Me.lblChoose.Visible = False
        Me.rtbAgreement.Visible = False
        Me.grpWhichTrans.Visible = False
        Me.txtVin.Visible = False
        Me.btnCheckVin.Visible = False
        Me.rtbFirstDownload.Visible = False
        Me.mcCalendar.Visible = False

        ' The returned array always has 11 slots, so tokens that were not supplied arrive as
        ' Nothing rather than shortening the array.
        Dim args() As String = GetCommandLineArgs()
        TraceString &= "args(0)=" & args(0) & "-"
        ' An empty command line leaves args(0) as an empty string (Splitit stores the empty
        ' trailing field), which selects the relicense layout in the Else branch.
        If args(0).Length > 0 Then
            ' args(0) is a String matched against Integer Case labels, so the token is converted
            ' to a number first. A token such as "08" still matches Case 8, and a non-numeric
            ' token raises a conversion error.
            Select Case args(0)
                Case 1
                    If args.Length >= 2 Then
                        ' Purchase expects phone, company name, contact name, reply directory,
                        ' website and company abbreviation, in that order.
                        Purchase(args(1), args(2), args(3), args(4), args(5), args(6))
                    End If
                Case 2
                    If args.Length >= 2 Then
                        CheckForUpdates(args(1), args(2), args(3))
                    End If
                Case 3
                    If args.Length >= 2 Then LiveOnlineHelp(args(1))
                Case 4
                    If args.Length >= 2 Then Knowlegebase(args(1))
                Case 5
                    If args.Length >= 2 Then Relicense(args(1), args(2), args(3), args(4), args(5))
                Case 6
                    ' Cases 6 and 7 pass the same token as both phone and serial. The action
                    ' number decides which one VerifyLicenseStatus filters on: 6 looks up by
                    ' phone, 7 by control number.
                    If args.Length >= 2 Then VerifyLicenseStatus(6, args(1), args(1), args(2), args(3))
                Case 7
                    If args.Length >= 2 Then VerifyLicenseStatus(7, args(1), args(1), args(2), args(3))
                Case 8 ' run vin - called from PS - process following params:(vin, savepath, shoppath, version)
                    ' VIN decode requested by the caller with (vin, savepath, shoppath). If the
                    ' marker file exists, entitlement is checked and the VIN decoded at once.
                    ' Otherwise the VIN and save path are parked so btnOK_Click can call RunVin
                    ' after the agreement and notice screens.
                    PSVin = ""
                    PSSavePath = ""
                    ' PSPath2 is joined to file names by plain concatenation, so the shop path
                    ' argument must end with a path separator.
                    PSPath2 = args(3).Trim
                    Me.AgreementOKFile = args(3).Trim & "carfax\carfax.ok"
                    If Dir(AgreementOKFile) <> "" Then 'File Exists
                        If Me.CheckForCarfax(True) = True Then
                            RunVin(args(1), args(2))
                        Else
                            Application.Exit()
                        End If
                    Else
                        PSVin = args(1)
                        PSSavePath = args(2)
                        If Me.CheckForCarfax(False) = True Then
                            ShowAgreement()
                        Else
                            ' CheckForCarfax writes the marker file as its first step even when it
                            ' returns False, so the marker is deleted here. Without this, the next
                            ' run would take the marker-exists branch and skip the agreement
                            ' screen.
                            Kill(Me.AgreementOKFile)
                            Application.Exit()
                        End If
                    End If
                Case 9 'show web page - for PS, DB sign up
                    'args(1) contains the url to show
                    If args.Length >= 2 Then
                        ' Passing a URL to Process.Start opens it with the shell's default
                        ' handler.
                        Process.Start(args(1))
                        Application.Exit()
                    End If
                Case 10
                    ShowAgreement()
                Case 11
                    ShowCalendar()
                Case 12
                    ProcessCARFAX(args(1), args(2))
                Case 13

                Case 14
                    If args.Length >= 2 Then WriteHDD(args(1), args(2), args(3))
                Case 15
                    If args.Length >= 2 Then Me.CopyLBR(args(1), args(2))
                    Application.Exit()
                Case 16
                    RemoteAssistance(args(1))
                    Application.Exit()
                Case 17
                    GetPresentedByInfo(args(1), args(2))
                    Application.Exit()

                Case 18 'service manager - export
                    SMexport(args(1))

                Case 19 'service manager - import
                    SMimport(args(1))

                Case 20 'service manager - get readies
                    SMgetready(args(1))

                Case 21 'paysafe
                    If args.Length >= 3 Then Paysafe(args(1), CDec(args(2)))

                ' Diagnostic cases: each opens a test page and then dumps TraceString to a file in
                ' the current directory. For case 100 the file reads
                ' "Load-args(0)=100-case100-Internet test method 1-".
                Case 100
                    TraceString &= "case100-"
                    test()
                    IO.File.WriteAllText(CurDir() & "\dcscomm-test.txt", Me.TraceString)
                    Application.Exit()
                Case 101
                    TraceString &= "case101-"
                    test2()
                    IO.File.WriteAllText(CurDir() & "\dcscomm-test.txt", Me.TraceString)
                    Application.Exit()
            End Select
        Else
            ' Relicense layout: only the name and phone inputs and their two buttons stay visible,
            ' in a 300 by 300 window.
            btnRelicCancel.Visible = True
            btnRelicOK.Visible = True
            Me.lblCustName.Visible = True
            Me.lblCustPhone.Visible = True
            Me.txtCustName.Visible = True
            Me.txtCustPhone.Visible = True
            Me.dgvCars.Visible = False
            Me.rtbFirstDownload.Visible = False
            Me.rtbAgreement.Visible = False
            Me.txtVin.Visible = False
            Me.txtResults.Visible = False
            Me.btnOk.Visible = False
            Me.btnCancel.Visible = False
            Me.Text = "Relicense Star Parts & Service"
            Me.Width = 300
            Me.Height = 300
        End If

    End Sub

    ''' <summary>
    ''' Appends a marker to TraceString and opens a fixed test page through the shell; test2 does
    ''' the same with the fully qualified Process class.
    ''' </summary>
    Sub test()
        Dim str As String = ""

        TraceString &= "Internet test method 1-"
        str = "http://www.dealerportal.example"
        Process.Start(str)
    End Sub
    Sub test2()
        Dim str As String = ""

        TraceString &= "Internet test method 2-"
        str = "http://www.dealerportal.example"
        System.Diagnostics.Process.Start(str)

    End Sub
    ''' <summary>
    ''' Splits the raw command line into at most 11 tokens, with space as delimiter and double quote
    ''' as grouping qualifier. Command() returns the text after the executable path. The fixed array
    ''' is returned whether or not every slot was filled.
    ''' </summary>
    Public Function GetCommandLineArgs() As String()
        Dim delimiter As String = " "
        Dim qualifier As String = Chr(34)

        Dim MyLine As String = Command()
        Dim AllFields(10) As String

        Call Me.Splitit(MyLine, delimiter, qualifier, AllFields)
        Return AllFields
    End Function
    ''' <summary>
    ''' Walks the line one character at a time and toggles a quoted state on each qualifier.
    ''' Delimiters inside quotes stay in the field, and the quote characters themselves are dropped.
    ''' Example: 8 "1ABC 2" C:\out\ becomes "8", "1ABC 2", "C:\out\". Two adjacent spaces produce an
    ''' empty field between them.
    ''' </summary>
    Sub Splitit(ByVal CurrLine As String, _
                ByVal Delimiter As String, _
                ByVal Qualifier As String, _
                ByRef AllFields() As String)


        ' Any exception, including running past the last array slot on a line with more tokens, is
        ' swallowed. The fields filled so far remain in the caller's array.
        Try

            Dim CurrChar As Char
            Dim Ctr As Integer = 0
            Dim Field As String = ""
            Dim NxtFieldNum As Integer = 0
            Dim QFlag As Integer

            For Ctr = 1 To Len(CurrLine)
                CurrChar = Mid(CurrLine, Ctr, 1)
                If QFlag = 0 And CurrChar = Delimiter Then
                    AllFields(NxtFieldNum) = Field
                    NxtFieldNum = NxtFieldNum + 1
                    Field = ""
                ElseIf CurrChar = Qualifier Then
                    If QFlag = 1 Then QFlag = 0 Else QFlag = 1
                Else
                    Field = Field & CurrChar
                End If
            Next
            ' Stores the final field, which has no delimiter after it to trigger the store inside
            ' the loop.
            If AllFields.Length >= NxtFieldNum Then
                AllFields(NxtFieldNum) = Field
            End If

        Catch ex As Exception
        Finally

        End Try

    End Sub
    Private Sub RemoteAssistance(ByVal address As String)
        Process.Start(address)
        Application.Exit()
    End Sub
    ''' <summary>
    ''' Ensures a tab-separated starcomp.in exists. When it is absent, the file is first seeded from
    ''' ps_demo.xml if present, then overwritten with a fuller record and header line if the dealer
    ''' and its sales company are found online. An existing starcomp.in in ReadPath makes the
    ''' routine do nothing. SavePath defaults to ReadPath through the "NotPassed" sentinel.
    ''' </summary>
    Private Sub GetPresentedByInfo(ByVal ReadPath As String, Optional ByVal SavePath As String = "NotPassed")
        If SavePath = "NotPassed" Then
            SavePath = ReadPath
        End If

        Dim sqldataadapter As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        Dim xmldoc As New XmlDocument
        Dim MyXmlNodes As XmlNodeList
        Dim str As String = ""
        Dim compabbr As String = ""
        Dim CompRec As Shoptype
        Dim RowCount As Integer
        Dim RemoteAccess As String = ""
        Dim supportphone As String = ""
        Dim supportemail As String = ""
        Dim ShopEmail As String = ""
        Dim SignupSite As String = ""
        Dim SupportSite As String = ""
        Dim RelicSite As String = ""
        ' This serial literal is the lookup key when ps_demo.xml is missing or has no snum
        ' element.
        Dim cust_serial As String = "9106"
        Dim cust_name As String = ""
        Dim cust_descrip As String = ""
        Dim cust_phone As String = ""
        Dim cust_website As String = ""
        Dim sql As String

        If Dir(ReadPath + "starcomp.in") <> "" Then
            'File Exists do nothing
        Else
            'File needs to be created
            If Dir(ReadPath + "\ps_demo.xml") <> "" Then
                ' Clearing the resolver stops the loader from fetching external DTDs or entities
                ' referenced by the file.
                xmldoc.XmlResolver = Nothing
                xmldoc.Load(ReadPath + "\ps_demo.xml")
                ' Each value takes only the first element with that tag. A missing tag leaves the
                ' default: empty, or the serial literal above.
                MyXmlNodes = xmldoc.GetElementsByTagName("snum")
                If MyXmlNodes.Count >= 1 Then
                    cust_serial = MyXmlNodes(0).InnerText
                End If
                MyXmlNodes = xmldoc.GetElementsByTagName("sname")
                If MyXmlNodes.Count >= 1 Then
                    cust_name = MyXmlNodes(0).InnerText
                End If
                MyXmlNodes = xmldoc.GetElementsByTagName("sdescrip")
                If MyXmlNodes.Count >= 1 Then
                    cust_descrip = MyXmlNodes(0).InnerText
                End If
                MyXmlNodes = xmldoc.GetElementsByTagName("sphone")
                If MyXmlNodes.Count >= 1 Then
                    cust_phone = MyXmlNodes(0).InnerText
                End If
                MyXmlNodes = xmldoc.GetElementsByTagName("swebsite")
                If MyXmlNodes.Count >= 1 Then
                    cust_website = MyXmlNodes(0).InnerText
                End If
                ' Seed record of seven tab-terminated fields: serial, name and description, then
                ' phone and website each written twice. It is replaced below only if both online
                ' lookups find a row.
                str = cust_serial & vbTab & cust_name & vbTab & _
            cust_descrip & vbTab & _
            cust_phone & vbTab & _
            cust_phone & vbTab & _
            cust_website & vbTab & _
            cust_website & vbTab
                IO.File.WriteAllText(SavePath + "\STARCOMP.IN", str)
            End If
            'look up data from the Internet
            sql = "SELECT * FROM s_dealers WHERE control_no=@control_no"
            ds.Clear()
            ' The lookup runs even when ps_demo.xml was absent, using the default serial.
            ReadInSQL(sqldataadapter, ds, "s_dealers", Me.ConnectionString, sql, New SqlParameter() {New SqlParameter("@control_no", cust_serial)})
            ' Rows.Count is an Integer, so the IsDBNull test passes and RowCount simply takes the
            ' row count.
            If IsDBNull(ds.Tables("s_dealers").Rows.Count) = False Then
                RowCount = ds.Tables("s_dealers").Rows.Count
            End If
            If RowCount > 0 Then 'rec found in database

                ' The dealer's salesman column holds the sales-company abbreviation used as the
                ' key of the next query. DataRow column lookup by name ignores case.
                If Not IsDBNull(ds.Tables("s_dealers").Rows(0).Item("saLesmn")) Then compabbr = ds.Tables("s_dealers").Rows(0).Item("saLesmn")

                sql = "SELECT * FROM sales_company  WHERE sco_abbrv=@sco_abbrv"
                ' The same adapter and DataSet are reused; Fill adds a sales_company table
                ' alongside s_dealers.
                Call ReadInSQL(sqldataadapter, ds, "sales_company", Me.ConnectionString, sql, New SqlParameter() {New SqlParameter("@sco_abbrv", compabbr.Trim)})
                If IsDBNull(ds.Tables("sales_company").Rows.Count) = False Then
                    RowCount = ds.Tables("sales_company").Rows.Count
                End If
                ' RowCount now holds the second query's count, so the file is rewritten only when
                ' the sales-company row exists. Otherwise any seeded file stays as it is.
                If RowCount > 0 Then
                    If Not IsDBNull(ds.Tables("sales_company").Rows(0).Item("sco_name")) Then cust_name = ds.Tables("sales_company").Rows(0).Item("sco_name")
                    If Not IsDBNull(ds.Tables("sales_company").Rows(0).Item("sco_abbrv")) Then cust_descrip = ds.Tables("sales_company").Rows(0).Item("sco_abbrv")
                    If Not IsDBNull(ds.Tables("sales_company").Rows(0).Item("sco_phone")) Then cust_phone = ds.Tables("sales_company").Rows(0).Item("sco_phone")
                    If Not IsDBNull(ds.Tables("sales_company").Rows(0).Item("sco_supportphone")) Then supportphone = ds.Tables("sales_company").Rows(0).Item("sco_supportphone")
                    If Not IsDBNull(ds.Tables("sales_company").Rows(0).Item("sco_supportemail")) Then supportemail = ds.Tables("sales_company").Rows(0).Item("sco_supportemail")
                    If Not IsDBNull(ds.Tables("sales_company").Rows(0).Item("sco_email")) Then ShopEmail = ds.Tables("sales_company").Rows(0).Item("sco_email")
                    If Not IsDBNull(ds.Tables("sales_company").Rows(0).Item("sco_website")) Then cust_website = ds.Tables("sales_company").Rows(0).Item("sco_website")
                    If Not IsDBNull(ds.Tables("sales_company").Rows(0).Item("sco_signupsite")) Then SignupSite = ds.Tables("sales_company").Rows(0).Item("sco_signupsite")
                    If Not IsDBNull(ds.Tables("sales_company").Rows(0).Item("sco_suppsite")) Then SupportSite = ds.Tables("sales_company").Rows(0).Item("sco_suppsite")
                    If Not IsDBNull(ds.Tables("sales_company").Rows(0).Item("sco_relicsite")) Then RelicSite = ds.Tables("sales_company").Rows(0).Item("sco_relicsite")
                    If Not IsDBNull(ds.Tables("sales_company").Rows(0).Item("sco_address")) Then CompRec.Address1 = ds.Tables("sales_company").Rows(0).Item("sco_address")
                    If Not IsDBNull(ds.Tables("sales_company").Rows(0).Item("sco_city")) Then CompRec.City = ds.Tables("sales_company").Rows(0).Item("sco_city")
                    If Not IsDBNull(ds.Tables("sales_company").Rows(0).Item("sco_state")) Then CompRec.STATE = ds.Tables("sales_company").Rows(0).Item("sco_state")
                    If Not IsDBNull(ds.Tables("sales_company").Rows(0).Item("sco_zip")) Then CompRec.ZIP = ds.Tables("sales_company").Rows(0).Item("sco_zip")
                    If Not IsDBNull(ds.Tables("sales_company").Rows(0).Item("sco_remote")) Then RemoteAccess = ds.Tables("sales_company").Rows(0).Item("sco_remote")

                    ' Data line of 21 tab-separated fields plus a trailing tab and CR LF. Support
                    ' phone, website and the three site links appear twice because the layout
                    ' repeats them.
                    str = cust_serial & vbTab & cust_name & vbTab & _
                        cust_descrip & vbTab & _
                        cust_phone & vbTab & _
                        supportphone & vbTab & _
                        cust_website & vbTab & _
                        SupportSite & vbTab & _
                        SignupSite & vbTab & _
                        RelicSite & vbTab & _
                        RemoteAccess & vbTab & _
                        supportemail & vbTab & _
                        ShopEmail & vbTab & _
                        supportphone & vbTab & _
                        cust_website & vbTab & _
                        SignupSite & vbTab & _
                        SupportSite & vbTab & _
                        RelicSite & vbTab & _
                        CompRec.Address1 & vbTab & _
                        CompRec.City & vbTab & _
                        CompRec.STATE & vbTab & _
                        CompRec.ZIP & vbTab & _
                        vbCr & vbLf
                    ' A header line of 21 column names follows the data line, so a reader takes
                    ' the first line as the data.
                    str &= "SWSerNo" & vbTab & "SName" & vbTab & "SName2" & vbTab & "sphone" & vbTab & "supportphone" & vbTab & _
                            "swebsite" & vbTab & "SupportSite" & vbTab & "SignupSite" & vbTab & "RelicSite" & vbTab & _
                            "RemoteSite" & vbTab & "semail" & vbTab & "supportemail" & vbTab & _
                            "supportphone" & vbTab & "swebsite" & vbTab & "SignupSite" & vbTab & "SupportSite" & vbTab & "RelicSite" & vbTab & "address" & vbTab & "City" & vbTab & "State" & vbTab & "Zip"

                    ' Windows file names compare without case, so this lower-case name replaces
                    ' the STARCOMP.IN seeded above.
                    IO.File.WriteAllText(SavePath & "\starcomp.in", str)
                End If ' rowcnt>0
            End If 'database rec found
        End If '"dir(savepath & "starcomp.in") 
    End Sub
    ''' <summary>
    ''' Tells the user to finish on the web, then opens the purchase page with the trimmed phone as
    ''' a query parameter. It then leaves a reply for the calling program in dcscomm.in: code 1, the
    ''' phone and a blank field, e.g. "1&lt;TAB&gt;12345&lt;TAB&gt; ". Thedir falls back to the
    ''' current directory when empty.
    ''' </summary>
    Private Sub Purchase(ByVal phone As String, ByVal compname As String, ByVal Name As String, ByVal Thedir As String, ByVal website As String, ByVal CompAbbr As String)
        Dim url As String = ""
        Dim response As String = ""

        If Thedir = "" Then
            Thedir = CurDir()
        End If

        If Mid(CompAbbr, 1, 3).ToUpper = "RALNEZO" Then
            url = website & "?Phone=" & Trim(phone)
        Else
            url = website & "?Phone=" & Trim(phone)
        End If

        ' The message box is modal, so the browser is only launched after the user dismisses it.
        CompTransMsg()

        Process.Start(url)

        response = "1" & vbTab & Trim(phone)
        response &= vbTab & " "
        IO.File.WriteAllText(Thedir & "\dcscomm.in", response)
        'return back to calling program
        Application.Exit()

    End Sub
    ''' <summary>
    ''' Opens an update URL carrying the trimmed serial and an Update flag when the abbreviation
    ''' test matches, otherwise the bare website. The process then exits.
    ''' </summary>
    Private Sub CheckForUpdates(ByVal serial As String, ByVal website As String, ByVal CompanyAbbr As String)
        Dim url As String = ""

        If Mid(CompanyAbbr, 1, 3).ToUpper = "RALNEZO" Then
            url = website & "?Serial=" & Trim(serial) & "&Update=4"
        Else
            url = website
        End If

        Process.Start(url)
        Application.Exit()
    End Sub
    ''' <summary>
    ''' Sends the trimmed serial in both query parameters of the live help page, then exits.
    ''' </summary>
    Private Sub LiveOnlineHelp(ByVal serial As String)
        Dim url As String = ""
        url = "http://www.vendorhost.example/LiveHelp/LiveHelp.aspx?Serial=" & Trim(serial) & "&DMV=" & Trim(serial)
        Process.Start(url)
        Application.Exit()
    End Sub
    ''' <summary>
    ''' Opens the knowledge base with the serial in both parameters plus flags selecting the
    ''' quick-help page, then exits.
    ''' </summary>
    Private Sub Knowlegebase(ByVal serial As String)
        Dim url As String = ""
        url = "http://www.vendorhost.example?Serial=" & Trim(serial) & _
            "&DMV=" & Trim(serial) & "&FromPS=Yes&UrlJump=quickhelp.aspx"

        Process.Start(url)
        Application.Exit()

    End Sub
    ''' <summary>
    ''' Shows the web-transaction message, then writes reply code 4 with the untrimmed serial, e.g.
    ''' "4&lt;TAB&gt;serial&lt;TAB&gt; ", to dcscomm.in. The reply is written before the browser is
    ''' launched. Inside this method the parameter named Dir hides the Dir file function.
    ''' </summary>
    Private Sub Relicense(ByVal serial As String, ByVal website As String, ByVal CompanyAbbr As String, ByVal libver As String, ByVal Dir As String)
        Dim url As String = ""
        Dim response As String = ""

        CompTransMsg()

        If Mid(CompanyAbbr, 1, 3).ToUpper = "RALNEZO" Then
            url = website & "?Serial=" & Trim(serial)
        Else
            url = website
        End If

        ' Unlike Purchase, the serial here is written as received, without trimming.
        response = "4" & vbTab & serial
        response &= vbTab & " "

        IO.File.WriteAllText(Dir & "\dcscomm.in", response)

        Process.Start(url)

        Application.Exit()

    End Sub

    ''' <summary>
    ''' Opens the payment page for the serial and amount, then exits.
    ''' </summary>
    Private Sub Paysafe(ByVal serial As String, ByVal amount As Decimal)
        Dim url As String = "https://www.fnicentral.com/MerchSvc/"
        ' amount.ToString uses the current culture, so 12.5 becomes "12.5" where the decimal
        ' separator is a dot and "12,5" where it is a comma.
        url &= serial & "/Default.aspx?paymt=" & amount.ToString

        Process.Start(url)
        Application.Exit()

    End Sub

    ''' <summary>
    ''' Finds the dealer by phone (action 6) or control number (action 7). For a licensed dealer it
    ''' builds a tab-separated code-2 reply: identity fields, control number, user count, lock date,
    ''' add-on flags, payment and purchase types, active flag, authorized computer IDs padded with
    ''' blanks, then alternate-name records. Failures show a message and use code 3. The reply ends
    ''' up in dcscomm.in in TheDir.
    ''' </summary>
    Private Sub VerifyLicenseStatus(ByVal Action As Integer, ByVal phone As String, ByVal serial As String, ByVal hddSerial As String, Optional ByVal TheDir As String = "")
        Dim arcust_id As Integer
        Dim url As String = ""
        Dim Active As Boolean
        Dim i As Integer
        Dim reply As String = ""
        Dim sql As String = ""
        Dim SupportPayType As String
        Dim PurchaseType As String
        Dim AddOns As String
        Dim sqldataadapter As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        Dim MaxUsers As Integer = 0
        Dim dealerParams As SqlParameter() = Nothing

        ' -1 marks that no customer id has been found; the success branch only runs once the
        ' lookup replaced it.
        arcust_id = -1
        PurchaseType = ""
        SupportPayType = ""
        AddOns = ""

        If TheDir = "" Then
            TheDir = CurDir()
        End If

        'first check if they are approved to purchase this software - look up in ralnezo sql server tables
        'match on the control_no in s_dealers with control_no from s_dealer_sw and with the appropriate product
        If Action = 6 Then
            sql = "SELECT company, address1, city, state, zip, phone, control_no, usersps, SupportPay_Type, purch_type, " & _
                    " lockdate, arcust_id, active "
            sql &= "FROM s_dealers "
            sql &= "WHERE phone=@phone"
            ' Each query gets a freshly built parameter array because a SqlParameter can belong to
            ' only one command.
            dealerParams = New SqlParameter() {New SqlParameter("@phone", Trim(phone))}
        ElseIf Action = 7 Then
            sql = "SELECT company, address1, city, state, zip, phone, control_no, usersps, SupportPay_Type, " & _
                    " purch_type, lockdate, arcust_id, active "
            sql &= "FROM s_dealers "
            sql &= "WHERE control_no=@control_no"
            dealerParams = New SqlParameter() {New SqlParameter("@control_no", Trim(serial))}
        End If

        ds.Clear()
        ReadInSQL(sqldataadapter, ds, "s_dealers", Me.ConnectionString, sql, dealerParams)

        ' When several rows match, for example a phone shared by two dealers, only the first row
        ' is used.
        If ds.Tables("s_dealers").Rows.Count >= 1 Then '1 rec found
            If Not IsDBNull(ds.Tables("s_dealers").Rows(0).Item("arcust_id")) Then
                ' Val parses leading digits of the value's text, so a non-numeric customer id
                ' becomes 0 rather than raising.
                arcust_id = Val(ds.Tables("s_dealers").Rows(0).Item("arcust_id"))
            End If
            If Not IsDBNull(ds.Tables("s_dealers").Rows(0).Item("usersps")) Then
                MaxUsers = Val(ds.Tables("s_dealers").Rows(0).Item("usersps"))
            End If
            If Not IsDBNull(ds.Tables("s_dealers").Rows(0).Item("purch_type")) Then
                PurchaseType = ds.Tables("s_dealers").Rows(0).Item("purch_type")
            End If
            If Not IsDBNull(ds.Tables("s_dealers").Rows(0).Item("SupportPay_Type")) Then
                SupportPayType = ds.Tables("s_dealers").Rows(0).Item("SupportPay_Type")
            End If
            If Not IsDBNull(ds.Tables("s_dealers").Rows(0).Item("Active")) Then
                ' Active stays False when the column is null.
                Active = ds.Tables("s_dealers").Rows(0).Item("active")
            End If
        End If
            ' Both conditions are required: a dealer row and at least one licensed user. A row
            ' whose usersps is 0 or null goes to the outer Else and is reported as not found.
            If ds.Tables("s_dealers").Rows.Count > 0 And MaxUsers > 0 Then
                'Check if an ACH Voided check has been mailed.

                If VoidCheck(arcust_id, SupportPayType) = False Then
                    ' For ACH payers without a recorded voided check, the code-3 reply is written
                    ' to the current directory at once and the voided-check page is opened.
                    ' Setting reply to "3" also keeps the success branch below from running.
                    MsgBox("Before your software can be activated you must first fax a copy of a voided check.", MsgBoxStyle.Critical, _
                   "Voided Check")
                    reply = "3"
                    reply &= vbTab & " "
                    IO.File.WriteAllText(CurDir() & "\dcscomm.in", reply)
                    url = "http://www.dealerportal.example/purchase/VoidCheckOnly.aspx"
                    Process.Start(url)

                End If

                ' Entered only when a customer id was read and the voided-check step did not fail.
                If arcust_id > -1 And reply <> "3" Then 'arcust_id wasn't updated
                    'check for alt names
                    sql = "SELECT * FROM dealers_altnames WHERE arcust_id=" & arcust_id.ToString & " AND " & _
                    "alt_software='PS' ORDER BY alt_name"
                    Dim ds2 As New DataSet
                    ' arcust_id is an Integer, so its text in the SQL consists only of digits and
                    ' an optional minus sign.
                    ReadInSQL(sqldataadapter, ds2, "dealers_altnames", Me.ConnectionString, sql)
                    If ds2.Tables("dealers_altnames").Rows.Count > 0 Then
                        With ds2.Tables("dealers_altnames").Rows(0)
                            ' A null lock date is replaced in the in-memory row only, so Format
                            ' below has a date to print; nothing is written back to the server.
                            If IsDBNull(ds.Tables("s_dealers").Rows(0).Item("lockdate")) Then
                                ds.Tables("s_dealers").Rows(0).Item("lockdate") = CDate("1/1/1900")
                            End If
                            ' The first PS alternate name (ordered by alt_name) supplies name,
                            ' address and phone. Control number, user count and lock date still
                            ' come from the dealer row. Example:
                            ' 2<TAB>Name<TAB>Addr<TAB>City<TAB>ST<TAB>Zip<TAB>Phone<TAB>Ctl<TAB>3<TAB>lock
                            ' date as MM/dd/yyyy.
                            reply = "2" & vbTab & .Item("alt_name").ToString.Trim & vbTab & .Item("alt_address").ToString.Trim & vbTab & .Item("alt_city").ToString.Trim & vbTab
                            reply &= .Item("alt_state").ToString.Trim & vbTab & .Item("alt_zip").ToString.Trim & vbTab & .Item("alt_phone").ToString.Trim & vbTab
                            reply &= ds.Tables("s_dealers").Rows(0).Item("control_no").ToString.Trim & vbTab & MaxUsers & vbTab & Format(ds.Tables("s_dealers").Rows(0).Item("lockdate"), "MM/dd/yyyy")

                        End With
                    Else
                        'no alt names were used
                        With ds.Tables("s_dealers").Rows(0)
                            If IsDBNull(.Item("lockdate")) Then
                                .Item("lockdate") = CDate("1/1/1900")
                            End If
                            ' Same ten-field layout as the alternate-name case, taken from the
                            ' dealer row itself.
                            reply = "2" & vbTab & .Item("company").ToString.Trim & vbTab & .Item("address1").ToString.Trim & vbTab & .Item("city").ToString.Trim & vbTab
                            reply &= .Item("state").ToString.Trim & vbTab & .Item("zip").ToString.Trim & vbTab & .Item("phone").ToString.Trim & vbTab
                            reply &= .Item("control_no").ToString.Trim & vbTab & MaxUsers & vbTab & Format(.Item("lockdate"), "MM/dd/yyyy")
                        End With
                    End If

                    'now check if they are allowed to run other Booster Software (these will be put in as "addons" for the PS install)

                    sql = "SELECT * FROM dealer_sw WHERE arcust_id=" & arcust_id
                    ' Clear removes rows from every table but keeps the tables, and Fill then adds
                    ' a dealer_sw table to the same DataSet.
                    ds.Clear()
                    ReadInSQL(sqldataadapter, ds, "dealer_sw", Me.ConnectionString, sql)
                    ' Nothing converts to 0 in an Integer comparison, so this test and the next
                    ' both amount to requiring at least one row.
                    If ds.Tables("dealer_sw").Rows.Count <> Nothing Then
                        If ds.Tables("dealer_sw").Rows.Count > 0 Then
                            With ds.Tables("dealer_sw").Rows(0)
                                ' Add-on flags are built only when one of these two flags is set.
                                ' After the leading "1", each position is "1" or "0"; for example
                                ' ps_invt set and ps_cs clear begin the string "110".
                                If .Item("lorenpart") = True Or .Item("ps_ro") = True Then
                                    AddOns = "1"
                                    AddOns &= IIf(.Item("ps_invt"), "1", "0")
                                    AddOns &= IIf(.Item("ps_cs"), "1", "0")
                                    AddOns &= IIf(.Item("ps_ar"), "1", "0")
                                    AddOns &= IIf(.Item("ps_ap"), "1", "0")
                                    AddOns &= IIf(.Item("ps_labor_jc"), "1", "0")
                                    AddOns &= IIf(.Item("ps_qb"), "1", "0")
                                    ' With two string operands, + concatenates like &, so the
                                    ' lorenpart flag follows the six module flags.
                                    AddOns += IIf(.Item("lorenpart"), "1", "0")
                                    'not assosiated with hidden addons - not used but must be passed
                                    AddOns &= "0"
                                    ' ps_mspf is compared as a number, so any positive value sets
                                    ' this position.
                                    AddOns &= IIf(.Item("ps_mspf") > 0, "1", "0")
                                    AddOns &= "0000000"
                                Else
                                    AddOns = "0000000000000000"
                                End If
                            End With
                            ' These four fields are appended only when a dealer_sw row exists.
                            ' Without one, the reply goes straight from the lock date to the
                            ' computer IDs.
                            reply &= vbTab & AddOns.Trim
                            reply &= vbTab & SupportPayType.Trim
                            reply &= vbTab & PurchaseType.Trim
                            reply &= vbTab & IIf(Active = True, "1", "0")

                        End If
                    End If

                    '''''************Add the Lockout Code here
                    sql = "SELECT * FROM prolocks WHERE arcust_id=" & CStr(arcust_id) & "AND program_type='PS'"
                    ' The query already restricts to PS; the loop re-checks program_type and also
                    ' requires the authorized flag before emitting an ID.
                    ds.Clear()
                    ReadInSQL(sqldataadapter, ds, "prolocks", Me.ConnectionString, sql)
                    ' The table was filled under the name prolocks. DataSet table lookup falls
                    ' back to a case-insensitive match, so PROLOCKS finds it.
                    If ds.Tables("PROLOCKS").Rows.Count > 0 Then
                        For i = 0 To ds.Tables("PROLOCKS").Rows.Count - 1
                            If ds.Tables("PROLOCKS").Rows(i).Item("program_type") = "PS" And _
                                ds.Tables("PROLOCKS").Rows(i).Item("authorized") = True Then
                                reply &= vbTab & ds.Tables("PROLOCKS").Rows(i).Item("ComputerID").ToString.Trim
                            End If
                        Next
                    End If
                    'return empty tab space
                    For i = 1 To 23 - ds.Tables("PROLOCKS").Rows.Count
                        ' Padding subtracts every returned row, authorized or not. With 3 rows of
                        ' which 2 are authorized, the reply gets 2 IDs followed by 20 blank
                        ' fields.
                        reply &= vbTab & " "
                    Next
                    ' A tab and CR LF end the license line; any alternate-name records follow in
                    ' the same string.
                    reply &= vbTab & vbCrLf

                    'now add alt names (if any)
                    sql = "SELECT * FROM dealers_altnames WHERE arcust_id=" & arcust_id
                    ds.Clear()
                    ReadInSQL(sqldataadapter, ds, "dealers_altnames", Me.ConnectionString, sql)
                    If ds.Tables("dealers_altnames").Rows.Count > 0 Then
                        For i = 0 To ds.Tables("dealers_altnames").Rows.Count - 1
                            ' Only PS alternate names are copied. Each contributes ten
                            ' tab-separated fields, in the order commented below.
                            If ds.Tables("dealers_altnames").Rows(i).Item("alt_software").ToString.ToUpper = "PS" Then
                                reply &= ds.Tables("dealers_altnames").Rows(i).Item("alt_name").ToString.Trim  'company name
                                reply &= vbTab & ds.Tables("dealers_altnames").Rows(i).Item("alt_address").ToString.Trim  'company address
                                reply &= vbTab & ds.Tables("dealers_altnames").Rows(i).Item("alt_city").ToString.Trim  'company city
                                reply &= vbTab & ds.Tables("dealers_altnames").Rows(i).Item("alt_state").ToString.Trim  'company state
                                reply &= vbTab & ds.Tables("dealers_altnames").Rows(i).Item("alt_zip").ToString.Trim  'company zip
                                reply &= vbTab & ds.Tables("dealers_altnames").Rows(i).Item("alt_phone").ToString.Trim  'company phone
                                reply &= vbTab & ds.Tables("dealers_altnames").Rows(i).Item("alt_fax").ToString.Trim  'company fax
                                reply &= vbTab & ds.Tables("dealers_altnames").Rows(i).Item("alt_dlnum").ToString.Trim  'company DL Number
                                reply &= vbTab & ds.Tables("dealers_altnames").Rows(i).Item("alt_email").ToString.Trim  'company E_mail
                                reply &= vbTab & ds.Tables("dealers_altnames").Rows(i).Item("alt_primary").ToString.Trim  'is the company the primary broker

                            End If
                        Next
                    End If


                Else
                    'their record wasnt found on our database - don't let them run the software

                    MsgBox("Your record wasnt found on our database.", MsgBoxStyle.Critical, _
                           "Error")
                    ' Reached when no customer id was read or the voided-check step failed. The
                    ' reply is reset to code 3 and written to the current directory.
                    reply = "3"
                    reply &= vbTab & " "
                    IO.File.WriteAllText(CurDir() & "\dcscomm.in", reply)
                End If
            Else ' RowCount >0
                'their record wasnt found on our database - don't let them run the software

                MsgBox("Your record wasnt found on our database.", MsgBoxStyle.Critical, _
                       "Error")
                ' Dealer row missing or no licensed users: same code-3 reply written to the
                ' current directory.
                reply = "3"
                reply &= vbTab & " "
                IO.File.WriteAllText(CurDir() & "\dcscomm.in", reply)
            End If 'rowcount>0

            ' Runs on every path. One more blank field is appended and the reply is written to
            ' TheDir, which replaces the current-directory copy when TheDir defaulted to it. A
            ' failure therefore ends as "3<TAB> <TAB> ".
            reply &= vbTab & " "
            IO.File.WriteAllText(TheDir & "\dcscomm.in", reply)

        Application.Exit()

    End Sub
    ''' <summary>
    ''' Registers NewHDD as an authorized PS seat for the dealer whose control number is Serial.
    ''' This happens only when the ID is not already authorized and the dealer's user count exceeds
    ''' the number of PS lock rows. Any exception is shown in a message box; the Finally block
    ''' closes the connection and exits the process in every case.
    ''' </summary>
    Private Sub WriteHDD(ByVal Serial As String, ByVal NewHDD As String, Optional ByVal TheDir As String = "")

        Dim sql As String = ""
        Dim sqldataadapter As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        Dim arcust_id As Integer = 0
        Dim i As Integer
        Dim MaxUsers As Integer = 0
        Dim errmsg As String
        Dim hddfound As Boolean = False
        Dim ThisComputer As String
        Dim sqlcomm As SqlCommand
        Dim sqlcnn As New SqlConnection

        Try
            If TheDir = "" Then
                TheDir = CurDir()
            End If

            ' The machine name is stored with the new lock row; if the variable is missing, an
            ' empty string is sent instead.
            ThisComputer = Environment.GetEnvironmentVariable("COMPUTERNAME")

            'first check if they are approved to purchase this software - look up in ralnezo sql server tables
            'match on the control_no in s_dealers with control_no from s_dealer_sw and with the appropriate product
            sql = "SELECT company, address1, city, state, zip, phone, control_no, usersps, SupportPay_Type, lockdate, arcust_id "
            sql &= "FROM s_dealers "
            sql &= "WHERE control_no=@control_no"
            ds.Clear()
            ReadInSQL(sqldataadapter, ds, "s_dealers", Me.ConnectionString, sql, New SqlParameter() {New SqlParameter("@control_no", Trim(Serial))})

            ' Rows(0) is read without a count check, so an unknown control number raises here and
            ' lands in the Catch.
            If Not IsDBNull(ds.Tables("s_dealers").Rows(0).Item("arcust_id")) Then
                arcust_id = Val(ds.Tables("s_dealers").Rows(0).Item("arcust_id"))
            End If

            If Not IsDBNull(ds.Tables("s_dealers").Rows(0).Item("usersps")) Then
                MaxUsers = Val(ds.Tables("s_dealers").Rows(0).Item("usersps"))
            End If

            ' arcust_id stays 0 when the column is null.
            sql = "SELECT * FROM prolocks WHERE arcust_id=" & CStr(arcust_id) & "AND program_type='PS'"
            ds.Clear()
            hddfound = False
            ReadInSQL(sqldataadapter, ds, "prolocks", Me.ConnectionString, sql)
            ' hddfound becomes True only for a row whose trimmed ComputerID equals the trimmed
            ' NewHDD and whose authorized flag is set.
            If ds.Tables("PROLOCKS").Rows.Count > 0 Then

                For i = 0 To ds.Tables("PROLOCKS").Rows.Count - 1
                    If ds.Tables("PROLOCKS").Rows(i).Item("ComputerID").ToString.Trim = NewHDD.Trim And _
                                  ds.Tables("PROLOCKS").Rows(i).Item("authorized") = True Then
                        hddfound = True
                    End If
                Next
            End If

            ' Counts all PS lock rows, authorized or not. Example: usersps 3 with two rows and an
            ' unseen ID inserts a third row; with three rows, nothing is added.
            If CInt(MaxUsers) > CInt(ds.Tables("PROLOCKS").Rows.Count) AndAlso hddfound = False Then ' Add another HDD to the database
                sqlcnn.ConnectionString = ConnectionString
                sqlcnn.Open()
                sql = "INSERT INTO prolocks " & _
                      "( arcust_id,ComputerID,program_type, prolocknum,Authorized,fileserver,computername )" & _
                      " VALUES (" & arcust_id & ",@ComputerID,'PS',0,1,0,@computername)"
                sqlcomm = sqlcnn.CreateCommand
                sqlcomm.CommandText = sql
                ' If(x, "") substitutes an empty string for Nothing, so both parameters carry a
                ' value.
                sqlcomm.Parameters.AddWithValue("@ComputerID", If(NewHDD, ""))
                sqlcomm.Parameters.AddWithValue("@computername", If(ThisComputer, ""))
                sqldataadapter.InsertCommand = New SqlCommand(sql, sqlcnn)
                sqlcomm.ExecuteNonQuery()

            End If

        Catch sqlexc As Exception
            errmsg = "WriteHDD:" & sqlexc.Message & vbCrLf & "SOURCE:" & sqlexc.Source & vbCrLf & "SQL:" & sql _
            & vbCrLf & "Stack=" & sqlexc.StackTrace & vbCrLf & "target=" & sqlexc.TargetSite.ToString
            MsgBox(errmsg, MsgBoxStyle.OkOnly, "Error")
        Finally
            'clean up here
            sqlcnn.Close()
            Application.Exit()
        End Try
    End Sub
    ''' <summary>
    ''' Hides the decode controls, waits until StillRunning reports False, then copies the file,
    ''' overwriting any existing target.
    ''' </summary>
    Private Sub CopyLBR(ByVal CopyFrom As String, ByVal CopyTo As String)
        Me.grpWhichTrans.Visible = False
        Me.dgvCars.Visible = False
        Me.btnCancel.Visible = False
        Me.btnCheckVin.Visible = False
        Me.btnOk.Visible = False

        ' This empty loop polls the process list continuously, with no delay, until the condition
        ' holds.
        Do
        Loop Until StillRunning() = False

        IO.File.Copy(CopyFrom, CopyTo, True)

    End Sub
    ''' <summary>
    ''' True only when exactly one process named star is running. Zero matches, or two or more, both
    ''' return False.
    ''' </summary>
    Private Function StillRunning() As Boolean
        Dim processes As Process() = Process.GetProcessesByName("star")
        If processes.Length = 1 Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Modal prompt shared by Purchase and Relicense, shown before the browser opens.
    ''' </summary>
    Private Sub CompTransMsg()
        MsgBox("Complete your transaction on the internet, then restart the program", MsgBoxStyle.OkOnly, "Star Service Manager")
    End Sub

    ''' <summary>
    ''' Checks only that SMinfo.ini exists in the program directory, not its contents; SMconnection
    ''' reads the lines later.
    ''' </summary>
    Private Function SMsqltest() As Boolean
        Dim dirname As String
        Dim retval As Boolean = False

        dirname = System.Windows.Forms.Application.StartupPath

        If IO.File.Exists(dirname & "\SMinfo.ini") Then
            retval = True
        End If

        Return retval

    End Function
    ''' <summary>
    ''' Reads every SMexport row from the database named in SMinfo.ini. Each row goes to its own
    ''' randomly named file in the program directory: .ama for vehicle-only rows, .ams for rows with
    ''' a customer last name. All SMexport rows are then deleted and the process exits.
    ''' </summary>
    Private Sub SMexport(ByVal Serial As String)
        Dim Gdirname As String
        Dim Ghasinfo As Boolean

        Gdirname = System.Windows.Forms.Application.StartupPath
        Ghasinfo = SMsqltest()

        Dim sql As String = ""

        If Ghasinfo = False Then
            MsgBox("SMinfo.ini is missing. Could not check for new vehicles. Please call 555.010.0199 for assistance.", MsgBoxStyle.OkOnly, "Star Service Manager")
            Application.Exit()
            Exit Sub
        End If


        ' SMconnection returns an unopened connection; Fill opens and closes it as needed.
        Dim conn As SqlConnection = SMconnection(Serial)

        ' set up the data adapter
        sql = "SELECT * FROM SMexport"
        Dim da As SqlDataAdapter

        Dim myData As New DataTable()

        da = New SqlDataAdapter(sql, conn)

        Try
            ' Fill opens the closed connection itself and closes it again, so the Close that
            ' follows has nothing left to do on success.
            da.Fill(myData)
            conn.Close()

        Catch ex As Exception
            conn.Close()
            MsgBox("Invalid connection. Could not check for new vehicles. Please call 555.010.0199 for assistance.", MsgBoxStyle.OkOnly, "Star Service Manager")
            Application.Exit()
            Exit Sub

        End Try

        Dim myrow As DataRow
        Dim LName As String
        Dim Line As String
        Dim miles As Integer

        Dim CustLine As String
        Dim SaveFile As String

        Dim milesStr As String


        CustLine = ""


        For Each myrow In myData.Rows

            LName = myrow("lname").ToString
            Line = ""
            CustLine = ""
            ' A blank or null last name marks a vehicle-only record. Those files end with action
            ' and oldstock, while customer files start with ten customer fields and end with ssn.
            If String.IsNullOrEmpty(LName) Then

                ' Each field is trimmed, wrapped in double quotes and comma-separated, giving one
                ' line such as "A12","2015","MAKE",...
                Line &= Chr(34) & myrow("stock").ToString.Trim & Chr(34) & ","
                Line &= Chr(34) & myrow("caryear").ToString.Trim & Chr(34) & ","
                Line &= Chr(34) & myrow("carmake").ToString.Trim & Chr(34) & ","
                Line &= Chr(34) & myrow("carfullmodel").ToString.Trim & Chr(34) & ","
                Line &= Chr(34) & myrow("engine").ToString.Trim & Chr(34) & ","
                Line &= Chr(34) & myrow("body").ToString.Trim & Chr(34) & ","

                ' CInt raises on a null odometer and rounds a fractional one to even, so 12.5
                ' becomes 12.
                miles = CInt(myrow("odometer"))

                milesStr = miles.ToString.Trim
                Line &= Chr(34) & milesStr & Chr(34) & ","


                Line &= Chr(34) & myrow("vin").ToString.Trim & Chr(34) & ","
                Line &= Chr(34) & myrow("license").ToString.Trim & Chr(34) & ","
                Line &= Chr(34) & myrow("carcomm").ToString.Trim & Chr(34) & ","
                Line &= Chr(34) & myrow("color").ToString.Trim & Chr(34) & ","
                Line &= Chr(34) & myrow("cyl").ToString.Trim & Chr(34) & ","
                Line &= Chr(34) & myrow("action").ToString.Trim & Chr(34) & ","
                Line &= Chr(34) & myrow("oldstock").ToString.Trim & Chr(34)

                ' GetRandomFileName returns an 8.3 style name such as abcd1234.xyz; removing the
                ' dot leaves an 11-character stem for the new file.
                SaveFile = System.IO.Path.GetRandomFileName()
                SaveFile = SaveFile.Replace(".", "")
                SaveFile = Gdirname & "\" & SaveFile & ".ama"

                System.IO.File.WriteAllText(SaveFile, Line)

            Else

                CustLine &= Chr(34) & myrow("lname").ToString.Trim & Chr(34) & ","
                CustLine &= Chr(34) & myrow("fname").ToString.Trim & Chr(34) & ","
                CustLine &= Chr(34) & myrow("adr_no").ToString.Trim & Chr(34) & ","
                CustLine &= Chr(34) & myrow("adr_stn").ToString.Trim & Chr(34) & ","
                CustLine &= Chr(34) & myrow("zip").ToString.Trim & Chr(34) & ","
                CustLine &= Chr(34) & myrow("city").ToString.Trim & Chr(34) & ","
                CustLine &= Chr(34) & myrow("state").ToString.Trim & Chr(34) & ","
                CustLine &= Chr(34) & myrow("h_phone").ToString.Trim & Chr(34) & ","
                CustLine &= Chr(34) & myrow("w_phone").ToString.Trim & Chr(34) & ","
                CustLine &= Chr(34) & myrow("custcomm").ToString.Trim & Chr(34) & ","

                CustLine &= Chr(34) & myrow("stock").ToString.Trim & Chr(34) & ","
                CustLine &= Chr(34) & myrow("caryear").ToString.Trim & Chr(34) & ","
                CustLine &= Chr(34) & myrow("carmake").ToString.Trim & Chr(34) & ","
                CustLine &= Chr(34) & myrow("carfullmodel").ToString.Trim & Chr(34) & ","
                CustLine &= Chr(34) & myrow("engine").ToString.Trim & Chr(34) & ","
                CustLine &= Chr(34) & myrow("body").ToString.Trim & Chr(34) & ","

                miles = CInt(myrow("odometer"))

                milesStr = miles.ToString.Trim
                CustLine &= Chr(34) & milesStr & Chr(34) & ","


                CustLine &= Chr(34) & myrow("vin").ToString.Trim & Chr(34) & ","
                CustLine &= Chr(34) & myrow("license").ToString.Trim & Chr(34) & ","
                CustLine &= Chr(34) & myrow("carcomm").ToString.Trim & Chr(34) & ","
                CustLine &= Chr(34) & myrow("color").ToString.Trim & Chr(34) & ","
                CustLine &= Chr(34) & myrow("cyl").ToString.Trim & Chr(34) & ","
                CustLine &= Chr(34) & myrow("ssn").ToString.Trim & Chr(34)

                SaveFile = System.IO.Path.GetRandomFileName()
                SaveFile = SaveFile.Replace(".", "")
                SaveFile = Gdirname & "\" & SaveFile & ".ams"
                System.IO.File.WriteAllText(SaveFile, CustLine)

            End If

        Next

        ' The table is emptied only after every file has been written. A failure here is ignored,
        ' and the rows remain in the table.
        sql = "DELETE FROM SMexport"
        Dim cmdDel As New SqlCommand(sql, conn)

        Try
            conn.Open()
            cmdDel.ExecuteNonQuery()
            conn.Close()
        Catch ex As Exception
            conn.Close()
        End Try

        Application.Exit()

    End Sub


    ''' <summary>
    ''' Reads the first line of every .ege file in the program directory into an in-memory table and
    ''' inserts all rows into SMimport. The files are deleted only after every insert succeeds. A
    ''' parse error in any file stops the import before the database is touched, with a message
    ''' naming the field that failed.
    ''' </summary>
    Private Sub SMimport(ByVal Serial As String)


        Dim Gdirname As String
        Dim Ghasinfo As Boolean

        Gdirname = System.Windows.Forms.Application.StartupPath
        Ghasinfo = SMsqltest()

        Dim sql As String = ""

        If Ghasinfo = False Then
            MsgBox("SMinfo.ini is missing. RO not saved to Sales. Please call 555.010.0199 for assistance.", MsgBoxStyle.OkOnly, "Star Service Manager")
            Application.Exit()
            Exit Sub
        End If

        Dim files As String()
        Dim file As String
        Dim fields As String()
        Dim filedata As String
        Dim delimStr = ","
        Dim delimiter As Char() = delimStr.ToCharArray()
        Dim myrow As DataRow
        Dim mydt As DataTable

        Dim dcol As DataColumn

        Dim sr As System.IO.StreamReader = Nothing
        Dim SaveCtr As Integer


        Dim cmd As SqlCommand
        Dim rodate As DateTime
        Dim mystring As String
        Dim berror As Boolean


        ' get all .ege files in the Star directory 

        files = System.IO.Directory.GetFiles(Gdirname, "*.ege", IO.SearchOption.TopDirectoryOnly)

        'create datatable (in memory)
        mydt = New DataTable()
        ' Typed columns make the row assignments do the conversion: roamt rejects text that is not
        ' a decimal, and rodate holds a DateTime.
        dcol = New DataColumn()
        dcol.ColumnName = "stock_no"
        dcol.DataType = Type.GetType("System.String")
        mydt.Columns.Add(dcol)
        dcol = New DataColumn()
        dcol.ColumnName = "ronum"
        dcol.DataType = Type.GetType("System.String")
        mydt.Columns.Add(dcol)
        dcol = New DataColumn()
        dcol.ColumnName = "roamt"
        dcol.DataType = Type.GetType("System.Decimal")
        mydt.Columns.Add(dcol)
        dcol = New DataColumn()
        dcol.ColumnName = "rodate"
        dcol.DataType = Type.GetType("System.DateTime")
        mydt.Columns.Add(dcol)
        dcol = New DataColumn()
        dcol.ColumnName = "roseq"
        dcol.DataType = Type.GetType("System.String")
        mydt.Columns.Add(dcol)
        dcol = New DataColumn()
        dcol.ColumnName = "rodescr"
        dcol.DataType = Type.GetType("System.String")
        mydt.Columns.Add(dcol)


        ' berror records whether parsing failed, so the message selection below can run after the
        ' Try has ended.
        berror = False

        Try

            ' SaveCtr is reset for each file, so after a failure it names the field reached in the
            ' failing file.
            For Each file In files

                SaveCtr = 0
                sr = New System.IO.StreamReader(file)

                filedata = sr.ReadLine()
                ' A plain comma split with no quote handling, so a comma inside a quoted field
                ' shifts every later field. Quotes are stripped from each field separately
                ' afterwards. A file with no lines makes filedata Nothing and fails here with
                ' SaveCtr 0.
                fields = filedata.Split(delimiter)

                myrow = mydt.NewRow


                mystring = fields(0)
                mystring = mystring.Replace(Chr(34), "")
                myrow.Item("stock_no") = mystring
                SaveCtr = 1

                mystring = fields(1)
                mystring = mystring.Replace(Chr(34), "")
                myrow.Item("ronum") = mystring
                SaveCtr = 2

                ' roamt is not stripped of quotes. An amount written with quotes around 12.50
                ' fails here with SaveCtr 2 (Bad RO amount), while a bare 12.50 converts.
                myrow.Item("roamt") = fields(2)
                SaveCtr = 3

                mystring = fields(3)
                mystring = mystring.Replace(Chr(34), "")
                ' Convert.ToDateTime parses with the current culture's date order.
                rodate = Convert.ToDateTime(mystring)
                myrow.Item("rodate") = rodate
                SaveCtr = 4

                mystring = fields(4)
                mystring = mystring.Replace(Chr(34), "")
                myrow.Item("roseq") = mystring
                SaveCtr = 5

                mystring = fields(5)
                mystring = mystring.Replace(Chr(34), "")
                myrow.Item("rodescr") = mystring

                mydt.Rows.Add(myrow)

                ' The reader is closed here on success; the Catch closes it when parsing fails
                ' midway.
                sr.Close()

            Next

        Catch ex As Exception

            If sr IsNot Nothing Then sr.Close()
            berror = True

        End Try

        ' SaveCtr holds the number of fields already stored. A line with only four fields fails
        ' when reading fields(4) with SaveCtr 4, which reports a bad sequence number.
        If berror = True Then

            Select Case SaveCtr
                Case 0
                    MsgBox("Bad stock #. RO not saved to Sales. Please call 555.010.0199 for assistance.", MsgBoxStyle.OkOnly, "Star Service Manager")
                    Application.Exit()
                    Exit Sub
                Case 1
                    MsgBox("Bad RO #. RO not saved to Sales. Please call 555.010.0199 for assistance.", MsgBoxStyle.OkOnly, "Star Service Manager")
                    Application.Exit()
                    Exit Sub
                Case 2
                    MsgBox("Bad RO amount. RO not saved to Sales. Please call 555.010.0199 for assistance.", MsgBoxStyle.OkOnly, "Star Service Manager")
                    Application.Exit()
                    Exit Sub
                Case 3
                    MsgBox("Bad RO Date. RO not saved to Sales. Please call 555.010.0199 for assistance.", MsgBoxStyle.OkOnly, "Star Service Manager")
                    Application.Exit()
                    Exit Sub
                Case 4
                    MsgBox("Bad RO Seq #. RO not saved to Sales. Please call 555.010.0199 for assistance.", MsgBoxStyle.OkOnly, "Star Service Manager")
                    Application.Exit()
                    Exit Sub
                Case 5
                    MsgBox("Bad RO description. RO not saved to Sales. Please call 555.010.0199 for assistance.", MsgBoxStyle.OkOnly, "Star Service Manager")
                    Application.Exit()
                    Exit Sub
            End Select
        End If

        Dim conn As SqlConnection = SMconnection(Serial)

        ' write to SQL
        Try
            ' One open connection serves every insert, and no transaction wraps them.
            conn.Open()
            For Each myrow In mydt.Rows
                sql = "INSERT SMimport (stock_no, ronum, roamt, rodate, roseq, rodescr) " & _
                      "VALUES (@stock_no, @ronum, @roamt, @rodate, @roseq, @rodescr)"
                cmd = New SqlCommand(sql, conn)
                ' Sizes are stock_no 17, ronum 10, roseq 2 as fixed char and rodescr 50. For these
                ' types, ADO.NET sends at most the declared size, so longer values are cut.
                cmd.Parameters.Add("@stock_no", SqlDbType.VarChar, 17).Value = myrow.Item("stock_no").ToString.Trim
                cmd.Parameters.Add("@ronum", SqlDbType.VarChar, 10).Value = myrow.Item("ronum").ToString.Trim
                cmd.Parameters.Add("@roamt", SqlDbType.Decimal).Value = myrow.Item("roamt")
                cmd.Parameters.Add("@rodate", SqlDbType.Date).Value = myrow.Item("rodate")
                cmd.Parameters.Add("@roseq", SqlDbType.Char, 2).Value = myrow.Item("roseq").ToString.Trim
                cmd.Parameters.Add("@rodescr", SqlDbType.VarChar, 50).Value = myrow.Item("rodescr").ToString.Trim

                cmd.ExecuteNonQuery()

            Next

            conn.Close()
            ' Files are deleted only when the whole insert loop finished without error; otherwise
            ' they stay in the directory.
            For Each file In files
                System.IO.File.Delete(file)
            Next

        Catch ex As Exception
            conn.Close()
            MsgBox("Invalid connection. Could not save RO to sales. Please call 555.010.0199 for assistance.", MsgBoxStyle.OkOnly, "Star Service Manager")
        End Try

        Application.Exit()

    End Sub
    ''' <summary>
    ''' Copies every SMgetready row into its own .egr file, then empties the table and exits. Each
    ''' file is one quoted CSV line with date, stock, license, requester and requested work. A
    ''' failed read exits without any message.
    ''' </summary>
    Private Sub SMgetready(ByVal Serial As String)

        Dim Gdirname As String
        Dim Ghasinfo As Boolean

        Gdirname = System.Windows.Forms.Application.StartupPath

        Ghasinfo = SMsqltest()


        Dim sql As String = ""

        If Ghasinfo = False Then
            MsgBox("SMinfo.ini is missing. Cannot access Get Readies. Please call 555.010.0199 for assistance.", MsgBoxStyle.OkOnly, "Star Service Manager")
            Application.Exit()
            Exit Sub
        End If


        Dim conn As SqlConnection = SMconnection(Serial)

        ' set up the data adapter
        sql = "SELECT * FROM SMgetready"
        Dim da As SqlDataAdapter

        Dim myData As New DataTable()

        da = New SqlDataAdapter(sql, conn)

        Try
            ' Fill opens and closes the connection itself; the Catch exits silently on failure.
            da.Fill(myData)
            conn.Close()

        Catch ex As Exception
            conn.Close()

            Application.Exit()
            Exit Sub

        End Try


        Dim myrow As DataRow
        Dim WriteLine As String
        Dim SaveFile As String
        Dim myDate As Date
        Dim egrdate As String

        For Each myrow In myData.Rows

            ' Assigning dor to a Date raises when the column is null. ToShortDateString then
            ' formats the value in the current culture.
            myDate = myrow("dor")
            egrdate = myDate.ToShortDateString

            WriteLine = ""
            WriteLine &= Chr(34) & egrdate & Chr(34) & ","
            WriteLine &= Chr(34) & myrow("stock").ToString.Trim & Chr(34) & ","
            WriteLine &= Chr(34) & myrow("license").ToString.Trim & Chr(34) & ","
            WriteLine &= Chr(34) & myrow("egrreqby").ToString.Trim & Chr(34) & ","
            WriteLine &= Chr(34) & myrow("egrworkreq").ToString.Trim & Chr(34)
            ' Unlike the export files, each .egr line ends with a newline.
            WriteLine += Environment.NewLine

            SaveFile = System.IO.Path.GetRandomFileName()
            SaveFile = SaveFile.Replace(".", "")
            SaveFile = Gdirname & "\" & SaveFile & ".egr"

            System.IO.File.WriteAllText(SaveFile, WriteLine)

        Next

        ' Rows are deleted only after every file is written; a failed delete is ignored.
        sql = "DELETE FROM SMgetready"
        Dim cmdDel As New SqlCommand(sql, conn)

        Try
            conn.Open()
            cmdDel.ExecuteNonQuery()
            conn.Close()
        Catch ex As Exception
            conn.Close()
        End Try

        Application.Exit()

    End Sub
    ''' <summary>
    ''' Builds an unopened connection from the first five lines of SMinfo.ini: server, instance,
    ''' database, user id and password. Lines SRV, SQLEXPRESS, shopdb, u1, p1 give "Data
    ''' Source=SRV\SQLEXPRESS;database=shopdb;uid=u1;pwd=p1; Max Pool Size=500;". A file with fewer
    ''' than five lines raises an index error.
    ''' </summary>
    Public Shared Function SMconnection(ByVal Serial As String) As Data.SqlClient.SqlConnection

        Dim mystr() As String
        Dim mystring As String
        Dim dirname As String

        dirname = System.Windows.Forms.Application.StartupPath

        mystr = System.IO.File.ReadAllLines(dirname & "\SMinfo.ini")

        mystring = "Data Source=" & mystr(0) & "\" & mystr(1) & ";database=" & mystr(2) & ";uid=" & mystr(3) & ";pwd=" & mystr(4) & "; Max Pool Size=500;"

        Return New Data.SqlClient.SqlConnection(mystring)

    End Function


    ''' <summary>
    ''' Decodes a VIN through the remote decode service and fills dgvCars with one row per trim
    ''' element. Results and Summary get matching text, and VINSaveFile is set for the button that
    ''' writes the chosen summary. Reply codes above 500 put an error text into Results(0) instead
    ''' of rows.
    ''' </summary>
    Private Sub RunVin(ByVal VIN As String, ByVal SavePath As String)
        Dim myuid As String = "YOUR_CARFAX_UID"

        Dim retcode As Integer = 0
        Dim trimStr As String = ""

        Dim url As String
        Dim xMLDoc As New XmlDocument
        Dim XMLNodeList As XmlNodeList
        Dim CurrentNode As XmlNode
        Dim i As Integer
        Dim submodel As String
        Dim count As Integer
        Dim resultText As String
        Dim year As String
        Dim make As String
        Dim series As String
        Dim engine As String
        Dim engineNumber As String
        Dim transmission As String
        Dim transmissionOption1 As String
        Dim transmissionOption2 As String
        Dim body As String

        resultText = ""
        year = ""
        make = ""
        series = ""
        submodel = ""
        engine = ""
        transmission = ""
        engineNumber = ""
        transmissionOption2 = ""
        transmissionOption1 = ""
        body = ""


        ' The trimmed VIN is kept in txtVin, which btnTransOK_Click later reads back for the
        ' summary line.
        VIN = VIN.Trim
        Me.txtVin.Text = VIN

        SavePath = SavePath.Trim

        ' The Number column stays hidden; it carries the 1-based key into Summary for each row.
        Me.dgvCars.Columns.Add("Year", "Year")
        Me.dgvCars.Columns.Add("Make", "Make")
        Me.dgvCars.Columns.Add("Series", "Model")
        Me.dgvCars.Columns.Add("SubModel", "Sub Model")
        Me.dgvCars.Columns.Add("Engine", "Engine")
        Me.dgvCars.Columns.Add("Trans", "Transmission")
        Me.dgvCars.Columns.Add("TransOpt1", "Trans Opt #1")
        Me.dgvCars.Columns.Add("TransOpt2", "Trans Opt #2")
        Me.dgvCars.Columns.Add("Body", "Body")
        Me.dgvCars.Columns.Add("Number", "Number")
        Me.dgvCars.Columns.Add("EngNum", "Engine Number")
        Me.dgvCars.Columns("Number").Visible = False

        Me.dgvCars.Columns("Year").Width = 40
        Me.dgvCars.Columns("Make").Width = 80
        Me.dgvCars.Columns("Series").Width = 80
        Me.dgvCars.Columns("SubModel").Width = 70
        Me.dgvCars.Columns("Engine").Width = 125
        Me.dgvCars.Columns("Trans").Width = 145
        Me.dgvCars.Columns("Body").Width = 100

        Me.dgvCars.AllowUserToAddRows = False
        Me.dgvCars.AllowUserToDeleteRows = False
        Me.dgvCars.AllowUserToOrderColumns = True
        Me.dgvCars.ReadOnly = True
        Me.dgvCars.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        Me.dgvCars.MultiSelect = False
        Me.dgvCars.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
        Me.dgvCars.AllowUserToResizeRows = False
        Me.dgvCars.BackgroundColor = Color.LightGray
        Me.dgvCars.BorderStyle = BorderStyle.Fixed3D
        Me.dgvCars.DefaultCellStyle.NullValue = "-------"
        Me.dgvCars.DefaultCellStyle.WrapMode = DataGridViewTriState.[True]
        Me.dgvCars.RowHeadersWidth = 35
        Me.dgvCars.RowHeadersDefaultCellStyle.SelectionBackColor = Color.Empty
        Me.dgvCars.AlternatingRowsDefaultCellStyle.BackColor = Color.Beige
        Me.dgvCars.RowsDefaultCellStyle.BackColor = Color.Coral


        Me.dgvCars.Refresh()
        ' SavePath is joined without a separator, so it must end with one: "C:\out\" and VIN
        ' "1ABC" give "C:\out\1ABC.txt". An older result file for the same VIN is deleted before
        ' the lookup.
        Me.VINSaveFile = SavePath.Trim & VIN & ".txt"
        If Dir(VINSaveFile) <> "" Then 'file exists
            'kill the old txt file in the save path directory because this program will eventually return a txt file with the same data as the xml file
            Kill(SavePath.Trim & VIN & ".txt")
        End If

        Me.Refresh()

        'method to run: /?UID=[your uid]&VIN=[the vin to decode]&REQUEST=[request to make]
        url = "http://socket.carfax.com:8080/?UID=" & myuid & "&VIN=" & VIN & "&REQUEST=VDX"

        Dim response As String
        ' The reply text is expected to begin with a three-digit status code.
        response = EasyHttp.Send(url, "", EasyHttp.HTTPMethod.HTTP_GET, "")

        ' CInt raises if the first three characters are not numeric.
        retcode = CInt(Mid(response, 1, 3))

        ' 500 is this service's success code. Codes below 500 match neither branch, and the form
        ' shows no result.
        If retcode = 500 Then 'success
            ' Drops the first five characters (the code plus two more) and keeps the XML that
            ' follows.
            trimStr = Mid(response, 6)


            'save to file
            If My.Computer.FileSystem.DirectoryExists(SavePath) = False Then
                My.Computer.FileSystem.CreateDirectory(SavePath)
            End If

            ' The XML is round-tripped through a file in SavePath, whose directory is created if
            ' missing, and the file is deleted once loaded.
            IO.File.WriteAllText(SavePath & VIN.Trim & ".xml", trimStr)
            ' Clearing the resolver keeps Load from fetching any external DTD or entity named in
            ' the reply.
            xMLDoc.XmlResolver = Nothing
            xMLDoc.Load(SavePath & VIN.Trim & ".xml")

            'kill the xml file because this program will eventually create a txt file with the same data 
            If Dir(SavePath & VIN.Trim & ".xml") <> "" Then 'file exists
                Kill(SavePath & VIN.Trim & ".xml")
            End If

            ' Each trim element directly under the root becomes one grid row. The choose label
            ' shows only when there are two or more.
            XMLNodeList = xMLDoc.SelectNodes("/carfax-vin-decode/trim")

            If XMLNodeList.Count > 1 Then
                Me.lblChoose.Visible = True
            Else
                Me.lblChoose.Visible = False
            End If

            txtResults.Text = ""
            resultText = ""

            count = 0
            For Each CurrentNode In XMLNodeList
                ' Every trim element must carry a submodel attribute; GetNamedItem returns Nothing
                ' otherwise, and .Value then raises.
                submodel = CurrentNode.Attributes.GetNamedItem("submodel").Value
                resultText &= "***************************************************************************" & vbCrLf & vbCrLf
                resultText &= "Submodel: " & submodel & vbCrLf & " Details: " & vbCrLf

                ' Results(count) starts with the submodel line, and count is still the zero-based
                ' grid row here.
                Results(count) = "SubModel: " & submodel & vbCrLf

                For i = 0 To CurrentNode.ChildNodes.Count - 1
                    If CurrentNode.ChildNodes.Item(i).LocalName = "year-model" Then year = CurrentNode.ChildNodes.Item(i).InnerText
                    If CurrentNode.ChildNodes.Item(i).LocalName = "series-name" Then series = CurrentNode.ChildNodes.Item(i).InnerText
                    If CurrentNode.ChildNodes.Item(i).LocalName = "make-name" Then make = CurrentNode.ChildNodes.Item(i).InnerText
                    If CurrentNode.ChildNodes.Item(i).LocalName = "engine-information" Then engine = CurrentNode.ChildNodes.Item(i).InnerText
                    If CurrentNode.ChildNodes.Item(i).LocalName = "its-eng-name" Then engineNumber = CurrentNode.ChildNodes.Item(i).InnerText
                    If CurrentNode.ChildNodes.Item(i).LocalName = "transmission" Then
                        transmission = CurrentNode.ChildNodes.Item(i).InnerText
                        transmission = DecodeTrans(transmission)
                        ' The base transmission sets WhichTrans to 1, and a non-empty option sets
                        ' it to 0. The equality check below resets it to 1 when the base equals
                        ' option 1. An empty option becomes "NONE" instead.
                        WhichTrans = 1
                    End If
                    If CurrentNode.ChildNodes.Item(i).LocalName = "optional-transmission-1" Then
                        transmissionOption1 = CurrentNode.ChildNodes.Item(i).InnerText
                        If transmissionOption1 <> "" Then
                            transmissionOption1 = DecodeTrans(transmissionOption1)
                            WhichTrans = 0
                        Else
                            transmissionOption1 = "NONE"
                        End If
                    End If
                    If CurrentNode.ChildNodes.Item(i).LocalName = "optional-transmission-2" Then
                        transmissionOption2 = CurrentNode.ChildNodes.Item(i).InnerText
                        If transmissionOption2 <> "" Then
                            transmissionOption2 = DecodeTrans(transmissionOption2)
                            WhichTrans = 0
                        Else
                            transmissionOption2 = "NONE"
                        End If
                    End If
                    ' Runs after every child element, not only the transmission ones, comparing
                    ' the decoded texts without case.
                    If transmission.ToUpper.Trim = transmissionOption1.ToUpper.Trim Then WhichTrans = 1
                    If CurrentNode.ChildNodes.Item(i).LocalName = "body-type" Then
                        body = CurrentNode.ChildNodes.Item(i).InnerText
                        body = DecodeBody(body)

                    End If
                    ' Only children with text are listed. Each adds a line "name:   value" to the
                    ' detail text shown in txtResults.
                    If CurrentNode.ChildNodes.Item(i).InnerText <> "" Then
                        Results(count) &= CurrentNode.ChildNodes.Item(i).LocalName & ":   "
                        Results(count) &= CurrentNode.ChildNodes.Item(i).InnerText
                        Results(count) &= vbCrLf
                    End If

                Next
                Me.dgvCars.Rows.Add()

                Me.dgvCars.Rows(count).Cells("year").Value = year
                Me.dgvCars.Rows(count).Cells("make").Value = make
                Me.dgvCars.Rows(count).Cells("Series").Value = series
                Me.dgvCars.Rows(count).Cells("Submodel").Value = submodel
                Me.dgvCars.Rows(count).Cells("Engine").Value = engine
                Me.dgvCars.Rows(count).Cells("trans").Value = transmission
                Me.dgvCars.Rows(count).Cells("transOpt1").Value = transmissionOption1
                Me.dgvCars.Rows(count).Cells("transOpt2").Value = transmissionOption2
                Me.dgvCars.Rows(count).Cells("body").Value = body
                ' Number is 1-based: the first row gets 1. It keys Summary, and subtracting 1
                ' gives back the grid row.
                Me.dgvCars.Rows(count).Cells("number").Value = count + 1
                Me.dgvCars.Rows(count).Cells("Engnum").Value = engineNumber

                count += 1

                ' count was incremented before this line, so the first trim's summary lands in
                ' Summary(1) while its details sit in Results(0). Two trims fill Results(0..1) and
                ' Summary(1..2).
                Summary(count) = VIN & "," & year & "," & make & "," & series & "," & submodel & "," & _
                engine & "," & transmission & "," & body & "," & engineNumber
            Next

            Me.Text = "Results for VIN: " & VIN
            ' Shows the first trim's details, matching the row the grid selects first.
            selectResults(0)

        ElseIf retcode > 500 Then  'else fail



            ' Codes not listed leave Results(0) as it was, so the text box shows that earlier
            ' value, which is empty on a first run.
            Select Case retcode
                Case 600
                    Results(0) = "Error " & retcode & ": No Data available"
                Case 800
                    Results(0) = "Error " & retcode & ": Invalid VIN"
                Case 900
                    Results(0) = "Error " & retcode & ": Service Unavailable"
                Case 901
                    Results(0) = "Error " & retcode & ": Transaction Error"
                Case 903
                    Results(0) = "Error " & retcode & ": Denied due to Account Status"
                Case 904
                    Results(0) = "Error " & retcode & ": Security Violation: Invalid IP Address used"
                Case 905
                    Results(0) = "Error " & retcode & ": Username/password cannot be authenticated or code supplied is not valid"
            End Select
            selectResults(0)


        End If

    End Sub
    ''' <summary>
    ''' Shows Results(Curr) with the caret at the start, so the box displays from the top. Curr is a
    ''' zero-based grid row index.
    ''' </summary>
    Private Sub selectResults(ByVal Curr As Integer)
        txtResults.Text = Results(Curr)
        txtResults.SelectionStart = 0
        txtResults.SelectionLength = 0

    End Sub
    ''' <summary>
    ''' All three grid handlers show the first selected row's details. FullRowSelect with
    ''' MultiSelect off keeps the selection to one row.
    ''' </summary>
    Private Sub dgvCars_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvCars.CellClick
        selectResults(Me.dgvCars.SelectedRows(0).Index)
    End Sub

    Private Sub dgvCars_CellContentClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvCars.CellContentClick
        selectResults(Me.dgvCars.SelectedRows(0).Index)
    End Sub

    Private Sub dgvCars_RowHeaderMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles dgvCars.RowHeaderMouseClick
        selectResults(Me.dgvCars.SelectedRows(0).Index)
    End Sub

    ''' <summary>
    ''' A three-step button whose meaning depends on which panel is visible. With the agreement
    ''' shown, it records acceptance and shows the notice. With the notice shown, it restores the
    ''' decode layout and runs the parked VIN. With neither shown, it accepts the selected trim,
    ''' either writing its summary or first asking which transmission applies.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Dim Index As Integer
        Dim Comp As Shoptype
        Dim tval As String()
        Dim tvar As String

        If Not Me.rtbAgreement.Visible And Not Me.rtbFirstDownload.Visible Then
            Index = Me.dgvCars.SelectedRows(0).Index
            Dim trans As String = Me.dgvCars.Rows(Index).Cells("trans").Value.ToString.Trim
            Dim transOpt1 As String = Me.dgvCars.Rows(Index).Cells("transOpt1").Value.ToString.Trim
            Dim transOpt2 As String = Me.dgvCars.Rows(Index).Cells("transOpt2").Value.ToString.Trim
            ' The transmission chooser appears only when WhichTrans is 0, at least one option is
            ' not NONE, and the base differs from option 1. Otherwise the selected trim's summary
            ' is written directly.
            If WhichTrans = 0 And (transOpt1.ToUpper <> "NONE" Or transOpt2.ToUpper <> "NONE") And trans <> transOpt1 Then
                Me.txtResults.Visible = False
                Me.dgvCars.Visible = False
                Me.btnCancel.Visible = False
                Me.btnOk.Visible = False
                Me.grpWhichTrans.Visible = True

                ' Centres the group over the text box's width, 50 pixels above its top. A width of
                ' 600 and a group of 300 give a left of 150.
                Me.grpWhichTrans.Top = Me.txtResults.Top - 50
                Me.grpWhichTrans.Left = (Me.txtResults.Width / 2) - (Me.grpWhichTrans.Width / 2)
                Me.rbTrans1.Text = trans
                Me.rbTrans2.Text = transOpt1
                Me.rbTrans3.Text = transOpt2
                If Me.rbTrans3.Text.Trim.ToUpper = "NONE" Then Me.rbTrans3.Visible = False

            Else
                ' The Number cell is 1-based, like Summary, so row 0 writes Summary(1).
                Index = Me.dgvCars.SelectedRows(0).Cells("Number").Value
                IO.File.WriteAllText(Me.VINSaveFile, Me.Summary(Index))
                Application.Exit()
            End If

        ElseIf Me.rtbAgreement.Visible = True Then 'if the agreement is showing make sure carfax.ok is written and get the dealer info
            ' Acceptance stores the current long date in the marker file, so later runs take the
            ' marker-exists path. The company info file must then exist with at least seven
            ' tab-separated fields on its first line, or the read below raises.
            System.IO.File.WriteAllText(Me.AgreementOKFile, Now.ToLongDateString)
            tval = IO.File.ReadAllLines(PSPath2 & "CARFAXCompinfo.txt")
            tvar = tval(0)
            tval = tvar.Split(vbTab)
            Comp.Name = tval(0).Trim
            Comp.Phone = tval(1).Trim
            Comp.Address1 = Mid(tval(2), 1, 60).Trim
            Comp.Address2 = Mid(tval(2), 60, 120).Trim
            Comp.City = tval(3).Trim
            Comp.STATE = tval(4).Trim
            Comp.ZIP = tval(5).Trim
            Comp.SerialNo = tval(6).Trim

            ' Swaps the agreement for the notice panel. The button text changes to match the next
            ' step.
            Me.rtbAgreement.Visible = False
            Me.rtbFirstDownload.Visible = True
            Me.rtbFirstDownload.Top = Me.dgvCars.Top
            Me.rtbFirstDownload.Left = Me.dgvCars.Left
            Me.rtbFirstDownload.Height = 250
            Me.Height = 350
            Me.Text = "Please Note"
            Me.btnOk.Text = "I Understand"
            Me.btnCancel.Visible = False
            Me.Refresh()

        ElseIf Me.rtbAgreement.Visible = False And Me.rtbFirstDownload.Visible = True Then
            ' Moves both panels off-screen and hides them, then restores the decode layout at full
            ' height.
            Me.btnOk.Text = "OK"
            Me.btnCancel.Visible = True
            Me.txtResults.Visible = True
            Me.rtbAgreement.Top = 1000
            Me.rtbFirstDownload.Top = 1000
            Me.rtbAgreement.Visible = False
            Me.rtbFirstDownload.Visible = False
            Me.dgvCars.Visible = True
            Me.Height = 571
            Me.Refresh()
            ' PSVin and PSSavePath were stored by command case 8 before the agreement was shown.
            RunVin(Me.PSVin, Me.PSSavePath)
        End If


    End Sub

    ''' <summary>
    ''' Cancel at any step ends the process without writing an output file.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Application.Exit()
    End Sub

    Private Sub SendSignupStatus()

    End Sub


    ''' <summary>
    ''' Maps a one-letter transmission code to text after trimming and upper-casing it, so " j"
    ''' gives "4 speed automatic w/overdrive". An unmatched code returns "CODE=" plus the original
    ''' untrimmed text, e.g. "Z" gives "CODE=Z".
    ''' </summary>
    Public Function DecodeTrans(ByVal TransCode As String) As String
        Dim retVal As String = "CODE=" & TransCode
        Select Case TransCode.Trim.ToUpper

            Case "A"
                retVal = "3 speed manual"
            Case "B"
                retVal = "4 speed manual"
            Case "C"
                retVal = "4 speed manual w/overdrive"
            Case "D"
                retVal = "5 speed manual"
            Case "E"
                retVal = "5 speed manual w/overdrive"
            Case "F"
                retVal = "6 speed manual"
            Case "G"
                retVal = "3 speed automatic"
            Case "H"
                retVal = "3 speed automatic w/overdrive"
            Case "I"
                retVal = "4 speed automatic"
            Case "J"
                retVal = "4 speed automatic w/overdrive"
            Case "K"
                retVal = "4 speed automatic w/electronic overdrive"
            Case "L"
                retVal = "ECVT automatic"
            Case "M"
                retVal = "Unknown / other manual"
            Case "N"
                retVal = "Unknown / other automatic"
            Case "O"
                retVal = "Unknown / other "
            Case "P"
                retVal = "5 Speed automatic"
            Case "Q"
                retVal = "5 Speed automatic w/overdrive"
            Case "R"
                retVal = "6 Speed automatic"
        End Select
        Return retVal
    End Function
    ''' <summary>
    ''' Maps a body-style code to text after trimming and upper-casing. An unmatched code is
    ''' returned exactly as received, untrimmed.
    ''' </summary>
    Public Function DecodeBody(ByVal BodyCode As String) As String
        Dim retVal As String = BodyCode

        Select Case BodyCode.Trim.ToUpper
            Case "AC"
                retVal = "Auto Carrier"
            Case "AM"
                retVal = "Ambulance"
            Case "AR"
                retVal = "Armored Truck"
            Case "AT"
                retVal = "All terrain"
            Case "BU"
                retVal = "Bus"
            Case "CB"
                retVal = "Chassis And Cab"
            Case "CC"
                retVal = "Conventional Cab"
            Case "CG"
                retVal = "Cargo Van"
            Case "CH"
                retVal = "Crew Chassis"
            Case "CL"
                retVal = "Club Chassis"
            Case "CM"
                retVal = "Concrete or Transit Mixer"
            Case "CP"
                retVal = "Coupe"
            Case "CR"
                retVal = "Crane"
            Case "CS"
                retVal = "Super Cab / Chassis Pickup"
            Case "CU"
                retVal = "Custom Pickup"
            Case "CV"
                retVal = "Convertible"
            Case "CW"
                retVal = "Crew Pickup"
            Case "CY"
                retVal = "Cargo Cutaway"
            Case "C4"
                retVal = "Coupe 4 Dr."
            Case "DP"
                retVal = "Dump"
            Case "DS"
                retVal = "Tractor Truck (diesel)"
            Case "EC"
                retVal = "Extended Cargo Van"
            Case "EN"
                retVal = "Enduro"
            Case "ES"
                retVal = "Extended Sport Van"
            Case "EV"
                retVal = "Ext Van"
            Case "EW"
                retVal = "Extended Window Van"
            Case "FB"
                retVal = "Flat - bed Or Platform"
            Case "FC"
                retVal = "Forward Control"
            Case "FT"
                retVal = "Fire Truck"
            Case "GG"
                retVal = "Garbage Or Refuse"
            Case "GL"
                retVal = "Gliders"
            Case "GN"
                retVal = "Grain"
            Case "HO"
                retVal = "Hopper"
            Case "HB"
                retVal = "Hatchback"
            Case "HR"
                retVal = "Hearse"
            Case "HT"
                retVal = "Hardtop"
            Case "IC"
                retVal = "Incomplete Chassis"
            Case "IE"
                retVal = "Incomplete Ext Van"
            Case "IN"
                retVal = "Incomplete Passenger"
            Case "LB"
                retVal = "Lift back"
            Case "LG"
                retVal = "Logger"
            Case "LL"
                retVal = "Suburban & Carry All"
            Case "LM"
                retVal = "Limousine"
            Case "MH"
                retVal = "Motorized Home"
            Case "MP"
                retVal = "Multi - purpose"
            Case "MV"
                retVal = "Maxi Van"
            Case "MY"
                retVal = "Motorized Cutaway"
            Case "MK"
                retVal = "Mini Bike"
            Case "MM"
                retVal = "Mini Moto Cross"
            Case "MR"
                retVal = "Mini Road/Trail"
            Case "MS"
                retVal = "Motor Scooter"
            Case "MX"
                retVal = "Moto Cross"
            ' Select Case stops at the first matching label. For MY, NB and PK, which appear
            ' twice, the earlier entry decides the result.
            Case "MY"
                retVal = "Mini Cycle"
            Case "NB"
                retVal = "Notchback"
            Case "PK"
                retVal = "Pickup"
            Case "NB"
                retVal = "Notchback"
            Case "PC"
                retVal = "Club Cab Pickup"
            Case "PD"
                retVal = "Parcel Delivery"
            Case "PK"
                retVal = "Pickup"
            Case "PM"
                retVal = "Pickup with Camper"
            Case "PN"
                retVal = "Panel"
            Case "PS"
                retVal = "Super Cab Pickup"
            Case "P2"
                retVal = "2 Passenger Low Speed"
            Case "P4"
                retVal = "4 Passenger Low Speed"
            Case "RD"
                retVal = "Roadster"
            Case "RC"
                retVal = "Racer"
            Case "RS"
                retVal = "Road/Street"
            Case "RT"
                retVal = "Road/Trail"
            Case "SB"
                retVal = "Sport Hatchback"
            Case "SC"
                retVal = "Sport Coupe"
            Case "SD"
                retVal = "Sedan"
            Case "SN"
                retVal = "Step Van"
            Case "SP"
                retVal = "Sport Pickup"
            Case "ST"
                retVal = "Stake Or Rack"
            Case "SV"
                retVal = "Sport Van"
            Case "SW"
                retVal = "Station Wagon"
            Case "S1"
                retVal = "One Seat"
            Case "S2"
                retVal = "Two Seat"
            Case "T"
                retVal = "Dirt"
            Case "TB"
                retVal = "Tilt Cab"
            Case "TL"
                retVal = "Tilt Tandem"
            Case "TM"
                retVal = "Tandem"
            Case "TN"
                retVal = "Tank"
            Case "TR"
                retVal = "Tractor Truck (Gasoline)"
            Case "UT"
                retVal = "Utility"
            Case "VC"
                retVal = "Van Camper"
            Case "VD"
                retVal = "Display Van"
            Case "VN"
                retVal = "Van"
            Case "VT"
                retVal = "Vanette"
            Case "VW"
                retVal = "Window Van"
            Case "WK"
                retVal = "Tow Truck Wrecker"
            Case "WW"
                retVal = "Wide Wheel Wagon"
            Case "XT"
                retVal = "Travelall"
            Case "YY"
                retVal = "Cutaway"
            Case "2D"
                retVal = "Sedan 2 Dr."
            Case "2F"
                retVal = "Formal Hardtop 2 Dr."
            ' The label includes the parenthesised text, so only the input 2H(81-03) in any case
            ' matches it. A bare 2H falls through and is returned unchanged.
            Case "2H(81-03)"
                retVal = "Hatchback 2 Dr."
            Case "2L"
                retVal = "Lift back 3 Dr."
            Case "2P"
                retVal = "Pillard Hardtop 2 Dr."
            Case "2T"
                retVal = "Hardtop 2 Dr."
            Case "2W"
                retVal = "Wagon 2 Dr"
            Case "3B"
                retVal = "3 Door Extended Cab / Chassis"
            Case "3C"
                retVal = "3 Door Extended Cab Pickup"
            Case "3D"
                retVal = "Runabout 3 Dr."
            Case "3P"
                retVal = "Coupe 3 Dr."
            Case "4B"
                retVal = "4 Door Extended Cab / Chassis"
            Case "4C"
                retVal = "4 Door Extended Cab Pickup"
            Case "4D"
                retVal = "Sedan 4 Dr."
            Case "4H(81-03)"
                retVal = "Hatchback 4 Dr."
            Case "4L"
                retVal = "Lift back 5 Dr."
            Case "4P"
                retVal = "Pillard Hardtop 4 Dr."
            Case "4T"
                retVal = "Hardtop 4 Dr."
            Case "4W"
                retVal = "Wagon 4 Dr."
            Case "5D"
                retVal = "Sedan 5 Dr."
            Case "8V"
                retVal = "8 Passenger Sport Van"
        End Select

        Return retVal

    End Function

    ''' <summary>
    ''' Reports whether the dealer in the company info file has the ps_carfax flag set in its
    ''' dealer_sw row. The agreement marker is written before any check. The serial comes from field
    ''' 6 of the file's first line and finds the dealer by control number. bCarfaxFile only chooses
    ''' which message explains a False result; a missing dealer_sw row returns False with no
    ''' message.
    ''' </summary>
    Public Function CheckForCarfax(ByVal bCarfaxFile As Boolean) As Boolean
        ' Writing the marker first is why the case-8 caller deletes it when this returns False.
        IO.File.WriteAllText(Me.AgreementOKFile, Now.ToLongDateString)
        Dim tval As String()
        Dim tvar As String
        ' PSPath2 must already be set, which only command case 8 does before calling here.
        tval = IO.File.ReadAllLines(PSPath2 & "CARFAXCompinfo.txt")
        tvar = tval(0)
        tval = tvar.Split(vbTab)
        Dim Comp As Shoptype
        Comp.Name = tval(0).Trim
        Comp.Phone = tval(1).Trim
        Comp.Address1 = Mid(tval(2), 1, 60).Trim
        Comp.Address2 = Mid(tval(2), 60, 120).Trim
        Comp.City = tval(3).Trim
        Comp.STATE = tval(4).Trim
        Comp.ZIP = tval(5).Trim
        Comp.SerialNo = tval(6).Trim

        Dim sql As String = ""
        Dim sqlda As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        Dim arcust_id As Integer = -1
        ' Assigning to the function name sets the return value, so every branch that does not
        ' reach the flag read returns False.
        CheckForCarfax = False

        sql = "SELECT company, address1, city, state, zip, phone, control_no, usersps, SupportPay_Type, " & _
            " purch_type, lockdate, arcust_id, active "
        sql &= "FROM s_dealers "
        sql &= "WHERE control_no=@control_no"
        ds.Clear()
        ReadInSQL(sqlda, ds, "s_dealers", Me.ConnectionString, sql, New SqlParameter() {New SqlParameter("@control_no", Comp.SerialNo)})

        If ds.Tables("s_dealers").Rows.Count >= 1 Then '1 rec found
            If Not IsDBNull(ds.Tables("s_dealers").Rows(0).Item("arcust_id")) Then
                arcust_id = Val(ds.Tables("s_dealers").Rows(0).Item("arcust_id"))
            End If

            ' A customer id that stayed -1 means the dealer row had no id, which gets its own
            ' message.
            If arcust_id > -1 Then 'arcust_id wasn't updated
                'now check if they are allowed to run Carfax Software 
                sql = "SELECT * FROM dealer_sw WHERE arcust_id=" & arcust_id
                ds.Clear()
                ReadInSQL(sqlda, ds, "dealer_sw", Me.ConnectionString, sql)
                ' Nothing converts to 0 in an Integer comparison, so this test and the next both
                ' just require at least one row.
                If ds.Tables("dealer_sw").Rows.Count <> Nothing Then
                    If ds.Tables("dealer_sw").Rows.Count > 0 Then
                        ' The column value is converted to Boolean on assignment, which raises for
                        ' a null flag.
                        CheckForCarfax = ds.Tables("dealer_sw").Rows(0).Item("ps_carfax")
                        If CheckForCarfax = False Then
                            If bCarfaxFile = True Then
                                MsgBox("Your CarFax VIN decoder is no longer active. Please call 555-010-0199 to determine your CarFax status.", MsgBoxStyle.Critical, "Error")
                            Else
                                MsgBox("You have not yet signed up for the CarFax module. Please call 555-010-0199 to learn more.", MsgBoxStyle.Critical, "Error")
                            End If
                        End If
                    End If
                End If

            Else
                'their record wasnt found on our database - don't let them run the software
                MsgBox("Your module record wasnt found in our database to determine your CarFax status.", MsgBoxStyle.Critical, "Error")
            End If 'rowcount>0
        Else ' RowCount >0
            'their record wasnt found on our database - don't let them run the software
            MsgBox("Your record wasnt found in our database to determine your CarFax status.", MsgBoxStyle.Critical, "Error")
        End If 'rowcount>0

        Return CheckForCarfax

    End Function

    ''' <summary>
    ''' Switches to the agreement view. btnOK_Click checks rtbAgreement.Visible to know that the
    ''' next click means acceptance.
    ''' </summary>
    Private Sub ShowAgreement()
        Me.btnOk.Text = "I Agree"
        Me.rtbAgreement.Visible = True
        Me.rtbFirstDownload.Visible = False
        Me.txtResults.Visible = False
        Me.rtbAgreement.Top = Me.dgvCars.Top
        Me.rtbAgreement.Left = Me.dgvCars.Left
        Me.rtbAgreement.Height = 450
        Me.Height = 350
        Me.Text = "CARFAX End User License Agreement"

    End Sub
    ''' <summary>
    ''' Runs SQL, with optional parameters, on a new connection built from the given string. The
    ''' results are filled into a table named FilNam in ds, alongside any tables already there.
    ''' Errors are caught and kept only in a local message, so callers learn of a failure through an
    ''' absent or empty table. The connection is closed on every path.
    ''' </summary>
    Private Sub ReadInSQL(ByRef sqlda As SqlClient.SqlDataAdapter, ByRef ds As DataSet, _
                          ByVal FilNam As String, ByVal SQLconnect As String, ByVal SQL As String, _
                          Optional ByVal SQLParams As SqlParameter() = Nothing)
        'copies whole filename into dataset (ds)
        Dim sqlcnn As New SqlConnection
        Dim errmsg As String = ""
        Dim sqlcmd As New SqlCommand

        Try

            sqlcnn.ConnectionString = SQLconnect
            sqlcnn.Open()
            sqlcmd = sqlcnn.CreateCommand
            sqlcmd.CommandText = SQL
            ' A SqlParameter can belong to only one command, so callers build a fresh array for
            ' each call.
            If SQLParams IsNot Nothing Then sqlcmd.Parameters.AddRange(SQLParams)
            sqlda.SelectCommand = sqlcmd
            ' Fill with a table name adds rows to that table, creating it on first use.
            sqlda.Fill(ds, FilNam)
        Catch sqlexc As Exception
            errmsg = "ReadInSQL:" & sqlexc.Message & vbCrLf & "SOURCE:" & sqlexc.Source & vbCrLf
        Finally
            sqlcnn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Non-ACH pay types return True at once. For ACH, the first Install_Checklist row for the
    ''' customer decides through icl_check. With no row, the function ends without a Return and
    ''' yields False, the Boolean default.
    ''' </summary>
    Public Function VoidCheck(ByVal arcust_id As Integer, ByVal SupportPayType As String) As Boolean
        Dim ds As New DataSet()
        Dim ConnectionString As String = ""
        Dim sqlda As New SqlClient.SqlDataAdapter
        Dim sql As String

        ConnectionString = _
            "Data Source = www.vendorhost.example,1800;database=dcsonline;uid=YOUR_DB_USER;pwd=YOUR_DB_PASSWORD;"

        ' SupportPayType is trimmed, but the comparison is case-sensitive: only an upper-case ACH
        ' takes this branch.
        If Trim(SupportPayType) = "ACH" Then
            ds.Clear()
            sql = "SELECT * FROM Install_Checklist WHERE arcust_id=" & arcust_id
            ReadInSQL(sqlda, ds, "Install_Checklist", ConnectionString, sql)
            If ds.Tables("Install_Checklist").Rows.Count > 0 Then
                If ds.Tables("Install_Checklist").Rows(0).Item("icl_check") Then
                    Return True
                Else
                    Return False
                End If
            End If
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Decodes the typed VIN with C:\ as save path, so the chosen summary goes to
    ''' C:\&lt;VIN&gt;.txt.
    ''' </summary>
    Private Sub btnCheckVin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCheckVin.Click
        btnCancel.Visible = True
        btnOk.Visible = True
        rtbAgreement.Visible = False
        RunVin(txtVin.Text, "c:\")

        txtVin.Visible = False
        btnCheckVin.Visible = False


    End Sub
    ''' <summary>
    ''' Leaves only the calendar control and the Cancel button in view.
    ''' </summary>
    Private Sub ShowCalendar()
        Me.dgvCars.Visible = False
        Me.txtResults.Visible = False
        Me.btnOk.Visible = False
        Me.mcCalendar.Visible = True
        Me.Text = "Calendar"
    End Sub


    ''' <summary>
    ''' Converts a tab-separated repair-order export (TheFile in Filepath) into a pipe-delimited,
    ''' fully quoted file named after the dealer serial and the current time. Every row gets the
    ''' dealer's identity from the company info file. The file is uploaded by FTP unless TESTONLY is
    ''' set, then the process exits. Filepath is used as a prefix, so it needs a trailing separator.
    ''' </summary>
    Private Sub ProcessCARFAX(ByVal Filepath As String, ByVal TheFile As String)
        Dim mystr() As String
        Dim myfields() As String
        Dim mystring As String
        Dim file As System.IO.TextWriter
        Dim out_file As String
        Dim result As Boolean = False
        Dim separator As String
        Dim quote As String
        Dim Mgmt_type As String
        Dim odometer As String
        Dim transmiss As String
        Dim items As Integer
        Dim myrec As Shoptype
        Dim FTPFileName As String = ""

        ' The separator is quote-pipe-quote, and each row also opens and closes with a quote, so
        ' every field comes out quoted: "a"|"b"|"c".
        separator = Chr(34) & "|" & Chr(34)
        quote = Chr(34)
        odometer = ""
        transmiss = " "
        Mgmt_type = " "

        mystr = IO.File.ReadAllLines(Filepath & "CARFAXCompinfo.txt")
        mystring = mystr(0)
        myfields = mystring.Split(vbTab)
        myrec.Name = myfields(0).Trim
        myrec.Phone = myfields(1).Trim
        myrec.Address1 = Mid(myfields(2), 1, 60).Trim
        myrec.Address2 = Mid(myfields(2), 60, 120).Trim
        myrec.City = myfields(3).Trim
        myrec.STATE = myfields(4).Trim
        myrec.ZIP = myfields(5).Trim
        myrec.SerialNo = myfields(6).Trim


        ' hh is the 12-hour clock, so a run at the same clock time in the morning and afternoon of
        ' one day gives the same file name.
        FTPFileName = myrec.SerialNo & "_RO_" & Format(Now, "MMddyyyy_hhmmss") & ".txt"
        mystr = IO.File.ReadAllLines(Filepath & TheFile)
        ' items is the last index, so the loop covers every line. Each line needs at least 11
        ' tab-separated fields; a shorter line raises before any upload.
        items = UBound(mystr)

        file = IO.File.CreateText(Filepath & FTPFileName)
        ' Header row of 26 pipe-separated column names, written unquoted.
        out_file = "VIN|RO_DATE|ODOMETER|ro_Number|VEHICLE_PLATE_STATE|VEHICLE_PLATE_NUMBER|" & _
            "SERRVICE_FACILITY_NAME|SERRVICE_FACILITY_PHONE_NUMBER|SERRVICE_FACILITY_ADDR|" & _
            "SERRVICE_FACILITY_ADDR2|SERRVICE_FACILITY_CITY|SERRVICE_FACILITY_STATE_PROVINCE|" & _
            "SERRVICE_FACILITY_ZIP_POSTAL_CODE|INTERNAL_SERVICE_FACILITY_ID|" & _
            "VEHICLE_MAKE|VEHICLE_MODEL|VEHICLE_YEAR|SERVICE_OP_CODE|" & _
            "SERVICE_OP_CODE_DESCRIPTION|COMMENT_CORRECTION|ENGINE|TRANSMISSION|" & _
            "SUB_MODEL|VEHICLE_TRIM|CARFAX_LOCATION_COMP_CODE|MGMT_SYSTEM"

        file.WriteLine(out_file)

        For ctr = 0 To items
            mystring = mystr(ctr)
            myfields = mystring.Split(vbTab)

            ' Keeps up to three characters after the first comma: "12,345" gives "345". With no
            ' comma, InStr returns 0, so the first three characters are kept: "98765" gives "987".
            odometer = Mid(myfields(5), InStr(myfields(5), ",") + 1, 3).Trim

            ' myfields(0), Membership Number
            ' myfields(1), Job Closed Date
            ' myfields(2), Vehicle Make
            ' myfields(3), Vehicle Model
            ' myfields(4), Vehicle Year
            ' myfields(5), Odometer
            ' myfields(6), VIN
            ' myfields(7), Work Performed Unit code
            ' myfields(8), Work Performed Unit Description
            ' myfields(9), Temporary Repair Codes
            ' myfields(10), APC CAPS OP Codes

            out_file = quote & ReplaceNTrim(myfields(1)) & separator
            out_file &= ReplaceNTrim(myfields(2)) & separator
            out_file &= ReplaceNTrim(myfields(3)) & separator
            out_file &= ReplaceNTrim(myfields(4)) & separator
            out_file &= ReplaceNTrim(odometer) & separator
            out_file &= ReplaceNTrim(myfields(6)) & separator
            out_file &= ReplaceNTrim(myrec.Name) & separator & ReplaceNTrim(myrec.Phone) & separator & _
                ReplaceNTrim(myrec.Address1) & separator & ReplaceNTrim(myrec.Address2) & separator
            out_file &= ReplaceNTrim(myrec.City) & separator & ReplaceNTrim(myrec.STATE) & separator & _
                ReplaceNTrim(myrec.ZIP) & separator & ReplaceNTrim(myrec.SerialNo) & separator
            out_file &= ReplaceNTrim(myfields(7)) & separator & ReplaceNTrim(myfields(8)) & separator & _
                ReplaceNTrim(myfields(9)) & separator & separator & ReplaceNTrim(myfields(10)) & separator & _
                ReplaceNTrim(transmiss) & separator & "" & separator
            ' Each output row has 26 fields, matching the header count. They are six input-derived
            ' fields, eight dealer fields, three more input fields, a blank, input field 10, the
            ' transmission, four blanks, the management type and a constant last field.
            out_file &= "" & separator & "" & separator & "" & separator & Mgmt_type & separator & "RALNEZO" & quote

            file.WriteLine(out_file)

        Next

        file.Flush()
        file.Close()

        ' The generated file stays in Filepath whether or not it is uploaded.
        If TESTONLY = False Then
            Dim ftp As FTPclient = New FTPclient("ftp.CARFAX.com", "YOUR_FTP_USER", "YOUR_FTP_PASSWORD")
            result = ftp.Upload(Filepath & FTPFileName, FTPFileName)

            ' The confirmation appears after the upload call whatever result it returned.
            MsgBox("Data Sent to CARFAX", MsgBoxStyle.OkOnly, "Data Sent")
        End If

        Application.Exit()

    End Sub

    ''' <summary>
    ''' Trims first, then turns each double quote into a space, so the result can still start or end
    ''' with spaces: the text "x" with its surrounding quotes becomes " x ", and ab"c becomes "ab
    ''' c".
    ''' </summary>
    Private Function ReplaceNTrim(ByVal data As String) As String
        Dim myString1 As String = Chr(34)
        Dim myString2 As String = " "

        data = data.Trim
        data = data.Replace(myString1, myString2)
        Return data
    End Function

    ''' <summary>
    ''' Writes a timestamped test file to C:\test.txt, uploads it by FTP, reports completion and
    ''' exits.
    ''' </summary>
    Private Sub FTPTEST()
        Dim file As System.IO.TextWriter

        Dim result As Boolean = False


        file = IO.File.CreateText("c:\test.txt")
        file.WriteLine("Testing " & Now.ToLongDateString & " " & Now.ToLongTimeString)
        file.Flush()
        file.Close()

        Dim ftp As FTPclient = New FTPclient("ftp://www.vendorhost.example:6924", "YOUR_FTP_USER", "YOUR_FTP_PASSWORD")

        result = ftp.Upload("c:\test.txt", "test.txt")
        MsgBox("FTP Test Complete. File c:\test.txt has been sent to www.vendorhost.example.")
        Application.Exit()

    End Sub

    ''' <summary>
    ''' Writes the summary with the transmission picked in the chooser. The base transmission is
    ''' used when neither option button is checked. The grid row is Number minus 1, while Summary
    ''' keeps the 1-based slot; Number 2 means row 1 and Summary(2).
    ''' </summary>
    Private Sub btnTransOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTransOK.Click
        Dim Index As Integer
        Dim trans As String = ""
        Index = Me.dgvCars.SelectedRows(0).Cells("Number").Value - 1

        trans = Me.dgvCars.Rows(Index).Cells("trans").Value.ToString.Trim
        If Me.rbTrans2.Checked = True Then trans = Me.dgvCars.Rows(Index).Cells("transOpt1").Value.ToString.Trim
        If Me.rbTrans3.Checked = True Then trans = Me.dgvCars.Rows(Index).Cells("transOpt2").Value.ToString.Trim
        ' The VIN is read back from txtVin, which RunVin set to the trimmed VIN.
        Me.Summary(Index + 1) = Me.txtVin.Text & "," & Me.dgvCars.Rows(Index).Cells("year").Value.ToString.Trim & "," & Me.dgvCars.Rows(Index).Cells("make").Value.ToString.Trim & "," & Me.dgvCars.Rows(Index).Cells("Series").Value.ToString.Trim & "," & _
            Me.dgvCars.Rows(Index).Cells("Submodel").Value.ToString.Trim & "," & Me.dgvCars.Rows(Index).Cells("Engine").Value.ToString.Trim & "," & _
                    trans & "," & Me.dgvCars.Rows(Index).Cells("body").Value.ToString.Trim & "," & Me.dgvCars.Rows(Index).Cells("Engnum").Value.ToString.Trim

        IO.File.WriteAllText(Me.VINSaveFile, Me.Summary(Index + 1))
        Application.Exit()
    End Sub

    Private Sub btnTransCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTransCancel.Click
        Application.Exit()
    End Sub

    Private Sub btnRelicCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRelicCancel.Click
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Calls VerifyLicenseStatus with action 7 and the phone box text as both phone and serial.
    ''' Action 7 filters on control number, and the empty directory argument makes the reply go to
    ''' the current directory.
    ''' </summary>
    Private Sub btnRelicOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRelicOK.Click

        VerifyLicenseStatus(7, Me.txtCustPhone.Text, Me.txtCustPhone.Text, "", "")

    End Sub
End Class

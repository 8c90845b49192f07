Imports System.Collections.Specialized
Imports System.IO
Imports System.Text.RegularExpressions
Imports BQClassLibrary
Imports Xunit

' Project history, messages, file upload and invoice templates, over HTTP, behind the licence check.
Public Class WebSuitePageTests
    Implements IClassFixture(Of StandIn)

    Private ReadOnly db As StandIn
    ''' <summary>
    ''' Folder under the fixture's run folder where uploaded files land; the upload test reads and
    ''' pre-creates files here.
    ''' </summary>
    Private ReadOnly LinkedFiles As String

    Public Sub New(ByVal fixture As StandIn)
        db = fixture
        LinkedFiles = Path.Combine(db.RunFolder, "site", "LinkedFiles")
        ' The constructor runs before every test, so an existing WebUsers row means the fixture is
        ' already seeded.
        If db.Exec("SELECT COUNT(*) FROM WebUsers") > 0 Then Return
        Dim pwd = Encryption.EncryptData("demo")
        ' P1 has one invoice of 1000 (number 101) and four payments of 400, 100, 50 and 25, each
        ' with its own PayMethod. Invoice 777 belongs to P2 and must not appear in P1's history.
        ' PO-1 has nothing received, PO-2 has 4 of 10 units, and PO-3 has every unit of both its
        ' lines. VB-1 gathers a time entry and an expense of P1. EMP2 and EMP3 make up group G1.
        db.Exec("INSERT INTO WebUsers (EmployeeID, Misc1, Password) VALUES ('EMP1', 'WS', '" & pwd & "'), ('EMP3', 'WS', '" & pwd & "');" &
                "INSERT INTO Employee (EmployeeID, Status, BQUser) VALUES ('EMP1', 'Active', 0), ('EMP2', 'Active', -1), ('EMP3', 'Active', 0);" &
                "INSERT INTO EmployeeGroup (EGID, isInactive) VALUES ('G1', 0);" &
                "INSERT INTO EmployeeGroupDetail (EGID, EmployeeID) VALUES ('G1', 'EMP2'), ('G1', 'EMP3');" &
                "INSERT INTO Payment (PayID, PayDate, PayMethod) VALUES (" & Id(1) & ", '2026-02-01', '1'), (" & Id(2) & ", '2026-02-02', '3'), (" & Id(3) & ", '2026-02-03', '6'), (" & Id(4) & ", '2026-02-04', '4');" &
                "INSERT INTO TransactionTable (TransactionID, ProjectID, InvoiceDate, TransactionInvNum, TransactionInvBillAmt, PayID, TransactionPayAmtApplied) VALUES " &
                "(" & Id(11) & ", 'P1', '2026-01-15', 101, 1000, NULL, NULL), (" & Id(12) & ", 'P1', '2026-01-15', 101, NULL, " & Id(1) & ", 400), (" & Id(13) & ", 'P1', '2026-01-15', 101, NULL, " & Id(2) & ", 100), " &
                "(" & Id(14) & ", 'P1', '2026-01-15', 101, NULL, " & Id(3) & ", 50), (" & Id(15) & ", 'P1', '2026-01-15', 101, NULL, " & Id(4) & ", 25), (" & Id(16) & ", 'P2', '2026-01-15', 777, 999, NULL, NULL);" &
                "INSERT INTO PurchaseOrder (POID, PONumber, VendorID, PODate) VALUES (" & Id(21) & ", 'PO-1', 'V1', '2026-01-10'), (" & Id(22) & ", 'PO-2', 'V1', '2026-01-11'), (" & Id(23) & ", 'PO-3', 'V1', '2026-01-12');" &
                "INSERT INTO PurchaseOrderDetail (PODetailID, POID, ProjectID, Units, Rate) VALUES (" & Id(31) & ", " & Id(21) & ", 'P1', 10, 5), (" & Id(32) & ", " & Id(22) & ", 'P1', 10, 5), (" & Id(33) & ", " & Id(23) & ", 'P1', 4, 5), (" & Id(34) & ", " & Id(23) & ", 'P1', 1, 5);" &
                "INSERT INTO PurchaseOrderReceived (PODetailID, UnitsReceived) VALUES (" & Id(32) & ", 4), (" & Id(33) & ", 4), (" & Id(34) & ", 1);" &
                "INSERT INTO VendorBill (VendorBillID, BillNumber, VendorID, BillDate) VALUES (" & Id(41) & ", 'VB-1', 'V1', '2026-02-10');" &
                "INSERT INTO TimeEntry (TEID, ProjectID, TEHours, TEBillRate, TETax1, TETax2, TETax3, VendorBillID) VALUES (" & Id(51) & ", 'P1', 10, 50, 8, 0, 0, " & Id(41) & ");" &
                "INSERT INTO ExpenseLog (ELID, ProjectID, ELChgAmt, VendorBillID) VALUES (" & Id(52) & ", 'P1', 60, " & Id(41) & ");")
        ' Project P3: invoices 1001-1007 of 100 and payments of 10 on 1001-1005 (12 rows, 650); eleven more received
        ' units and vendor bills, which sort before P1's.
        db.Exec(String.Concat(Enumerable.Range(1, 11).Select(Function(n) If(n <= 7, "INSERT INTO TransactionTable (TransactionID, ProjectID, InvoiceDate, TransactionInvNum, TransactionInvBillAmt) VALUES (" & Id(90 + n) & ", 'P3', '2026-03-01', " & (1000 + n) & ", 100);", "") &
                If(n <= 5, "INSERT INTO Payment (PayID, PayDate, PayMethod) VALUES (" & Id(80 + n) & ", '2026-03-10', '1');INSERT INTO TransactionTable (TransactionID, ProjectID, InvoiceDate, TransactionInvNum, PayID, TransactionPayAmtApplied) VALUES (" & Id(100 + n) & ", 'P3', '2026-03-01', " & (1000 + n) & ", " & Id(80 + n) & ", 10);", "") &
                "INSERT INTO PurchaseOrderReceived (PODetailID, UnitsReceived) VALUES (" & Id(n) & ", 1);INSERT INTO VendorBill (VendorBillID, BillNumber, VendorID) VALUES (" & Id(n) & ", 'VB-P3-" & n & "', 'V2');" &
                "INSERT INTO ExpenseLog (ELID, ProjectID, ELChgAmt, VendorBillID) VALUES (" & Id(60 + n) & ", 'P3', 1, " & Id(n) & ");")))
        ' Creates empty template files under site/Invoices for the invoice template tests: two
        ' .rpc files and a .jpg in Standard, and one .rpc in Custom.
        For Each f In {"Standard/Classic.rpc", "Standard/Classic.jpg", "Standard/Modern.rpc", "Custom/Blue.rpc"}
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(db.RunFolder, "site", "Invoices", f)))
            File.WriteAllText(Path.Combine(db.RunFolder, "site", "Invoices", f), "")
        Next
    End Sub

    ''' <summary>
    ''' Builds a quoted, braced GUID literal with n zero-padded to twelve digits, so Id(21) gives
    ''' '{00000000-0000-0000-0000-000000000021}'. Small fixed numbers let tests point at rows they
    ''' seeded.
    ''' </summary>
    Private Shared Function Id(ByVal n As Integer) As String
        Return "'{00000000-0000-0000-0000-" & n.ToString("D12") & "}'"
    End Function

    ''' <summary>
    ''' Logs EMP1 in through TestLogin.aspx and then loads the page. Any extra query text, such as
    ''' the project ID and name, is added to the TestLogin URL, not to the page URL.
    ''' </summary>
    Private Function Session(ByVal page As String, Optional ByVal login As String = "") As WebSession
        Dim web As New WebSession(db)
        web.Get("/Mobile/TestLogin.aspx?uid=EMP1&pwd=demo" & login)
        web.Get(page)
        Return web
    End Function

    Private Shared Function Row(ByVal html As String, ByVal firstCell As String) As String
        ' Returns the first table row whose first cell is exactly firstCell. Singleline lets .*?
        ' cross line breaks, and the lazy match stops at that row's own </tr>. No match gives an
        ' empty string, so Contains checks on it fail.
        Return Regex.Match(html, "<tr>\s*<td>" & firstCell & "</td>.*?</tr>", RegexOptions.Singleline).Value
    End Function

    Private Function Count(ByVal sql As String) As Integer
        ' Callers pass the table and any WHERE clause, since the SELECT COUNT(*) FROM prefix is
        ' added here.
        Return CInt(db.Exec("SELECT COUNT(*) FROM " & sql))
    End Function

    ' Posts the compose form with Employees (or Group) chosen, the message text, the n-th check boxes ticked and a link clicked.
    Private Shared Sub Compose(ByVal web As WebSession, ByVal target As String, ByVal text As String, ByVal group As String, ByVal ParamArray ticked() As Integer)
        ' Always names the event target, so the post acts as a click on that link or radio button.
        Dim fields As New NameValueCollection From {{"Recipients", If(group = "", "radioEmployee", "radioEmployeeGroup")}, {"txtMessage", text}, {"__EVENTTARGET", target}}
        If group <> "" Then fields("ddEmployeeGroup") = group
        ' Check box names are read from the page as it is now; ticked holds zero-based positions
        ' in that order, and a position past the last box throws.
        Dim boxes = Regex.Matches(web.Html, "name=""([^""]+chkSelect)""")
        For Each n In ticked
            fields(boxes(n).Groups(1).Value) = "on"
        Next
        web.Post(fields)
    End Sub

    Private Shared Sub Upload(ByVal web As WebSession, ByVal page As String, ByVal fileName As String)
        ' Loads the upload page first so the file is posted back to it. The uploaded content is
        ' "text of" followed by the file name, which the upload test reads back.
        web.Get(page)
        web.PostFile(New NameValueCollection From {{"cmdAttach", "Attach"}}, "myFile", fileName, "text of " & fileName)
    End Sub

    ' The invoice numbers of the P3 history rows shown.
    Private Shared Function Invoices(ByVal html As String) As String
        ' Every invoice number shows on its invoice row and on its payment row, so Distinct keeps
        ' each once, in the order first seen. The pattern only takes four-digit cells starting
        ' with 10, which are P3's 1001 to 1007.
        Return String.Join(",", Regex.Matches(html, "<td>(10\d\d)</td>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).Distinct())
    End Function

    <Fact>
    Public Sub ProjectHistory_ListsInvoicesWithTheirTotal_PurchaseOrderStatus_VendorBillSums()
        Dim web = Session("/Mobile/ProjectHistory.aspx", "&ProjectID=P1&ProjectName=Alpha")
        For Each t In {"Invoice", "Payment", "Credit", "Debit", "Writeoff"}
            Assert.Matches("<td>[ .]*" & t & "</td>", web.Html)
        Next
        ' The invoice row of the history has the AliceBlue background.
        Assert.Matches("<tr style=""background-color:AliceBlue;"">\s*<td> Invoice</td>", web.Html)
        Assert.DoesNotContain("<td>777</td>", web.Html)
        ' The total is the invoice less its payments: 1000 − 400 − 100 − 50 − 25 = 425.
        Assert.EndsWith("425.00", web.Text("lblTotAmt"))
        web.Choose("rblProjectHistory", "Purchase Order")
        ' PO status comes from received against ordered units: none gives Open, 4 of 10 gives
        ' Partially Received, and all units of every line gives Closed.
        Assert.Contains("<td>Open</td>", Row(web.Html, "PO-1"))
        Assert.Contains("<td>Partially Received</td>", Row(web.Html, "PO-2"))
        Assert.Contains("<td>Closed</td>", Row(web.Html, "PO-3"))
        web.Choose("ddRows", "25") ' the purchase orders stay on screen
        Assert.Contains("<td>Closed</td>", Row(web.Html, "PO-3"))
        web.Choose("rblProjectHistory", "Vendor Bill")
        ' 600 is 10 hours at 50, which is 500, raised by the 8 percent tax to 540, plus the 60
        ' expense.
        Assert.Contains("<td>600</td>", Row(web.Html, "VB-1"))
        Assert.EndsWith("600.00", web.Text("lblTotAmt"))
    End Sub

    <Fact>
    Public Sub ProjectHistory_PagesFollowOneOrder_TheTotalIsThatOfTheRowsShown()
        Dim web = Session("/Mobile/ProjectHistory.aspx", "&ProjectID=P3&ProjectName=Gamma")
        ' Ten rows fit on the first page: invoices 1001 to 1005 and their five payments. Their
        ' total is 5 × 100 − 5 × 10 = 450.
        Assert.Equal("1001,1002,1003,1004,1005", Invoices(web.Html))
        Assert.EndsWith("450.00", web.Text("lblTotAmt"))
        web.Click("&gt;")
        Assert.Equal("1006,1007", Invoices(web.Html))
        ' The second page holds only invoices 1006 and 1007, which have no payments, so its total
        ' is 200.
        Assert.EndsWith("200.00", web.Text("lblTotAmt"))
        web.Choose("ddRows", "25")
        ' With 25 rows per page all twelve rows show: 700 invoiced less 50 paid gives 650.
        Assert.EndsWith("650.00", web.Text("lblTotAmt"))
        ' P4: six invoices with a retainer applied give twelve rows, so the pager has a second page
        db.Exec(String.Concat(Enumerable.Range(1, 6).Select(Function(n) "INSERT INTO TransactionTable (TransactionID, ProjectID, InvoiceDate, TransactionInvNum, TransactionInvBillAmt, InvRetainerAmtApplied) VALUES (" & Id(200 + n) & ", 'P4', '2026-04-01', " & (1100 + n) & ", 100, 20);")))
        ' A fresh session, so the rows-per-page choice of 25 above no longer applies.
        web = Session("/Mobile/ProjectHistory.aspx", "&ProjectID=P4&ProjectName=Delta")
        web.Click("&gt;")
        ' Each P4 invoice brings two rows. Ten rows carry invoices 1101 to 1105, so the second
        ' page shows only 1106.
        Assert.Equal("1106", String.Join(",", Regex.Matches(web.Html, "<td>(11\d\d)</td>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).Distinct()))
    End Sub

    <Fact>
    Public Sub ProjectHistory_SecondSortClickReversesTheOrder()
        Dim web = Session("/Mobile/ProjectHistory.aspx", "&ProjectID=P3&ProjectName=Gamma")
        web.Click("Amount")
        ' Notes whether a payment of -10.00 comes before an invoice of 100.00. The test does not
        ' assume which way the first click sorts, only that the second click flips it.
        Dim paymentsFirst = web.Html.IndexOf(">-10.00<") < web.Html.IndexOf(">100.00<")
        web.Click("Amount")
        Assert.NotEqual(paymentsFirst, web.Html.IndexOf(">-10.00<") < web.Html.IndexOf(">100.00<"))
    End Sub

    <Fact>
    Public Sub Message_GoesToEachChosenEmployeeOrGroupMember_WithTheFileAttachedBeforeSending()
        Dim web = Session("/Message/MessageCompose.aspx")
        ' Clicking the link-file link with nothing chosen makes the page write a window.open
        ' script for the upload page. The regex captures its path after "..", and the temporary
        ' record ID that the file is attached to.
        Compose(web, "lnkLinkFile", "", "")
        Dim attach = Regex.Match(web.Html, "window.open\('\.\.(/FileAttach/UploadFile.aspx\?ID=([^&]+)&Type=16)'")
        ' The compose form is kept because Upload replaces web.Html. It is put back with its URL
        ' so the next Compose finds the check boxes and posts to the compose page.
        Dim form = web.Html
        Upload(web, attach.Groups(1).Value, "memo.txt")
        web.Html = form : web.Url = "/Message/MessageCompose.aspx"
        Compose(web, "lnkSend", "to two", "", 2, 3) ' SUPERVISOR, EMP1, EMP2, EMP3
        Assert.Contains("Message sent successfully.", web.Html)
        ' One message per chosen recipient, and each is flagged as having linked files.
        Assert.Equal(2, Count("MessageTable WHERE Message LIKE 'to two' AND MessageTo IN ('EMP2', 'EMP3') AND HasLinkedFiles = -1"))
        ' The file is linked again to each sent message, and nothing stays linked to the temporary
        ' ID.
        Assert.Equal(2, Count("LinkedFiles INNER JOIN MessageTable ON LinkedRecordID = MessageID WHERE Description = 'File: memo.txt'"))
        Assert.Equal(0, Count("LinkedFiles WHERE LinkedRecordID = '" & attach.Groups(2).Value & "'"))
        ' Choosing the group radio button first posts back so the group list is active. The send
        ' then reaches G1's members, EMP2 and EMP3.
        Compose(web, "radioEmployeeGroup", "", "G1")
        Compose(web, "lnkSend", "to group", "G1")
        Assert.Equal(2, Count("MessageTable WHERE Message LIKE 'to group' AND MessageTo IN ('EMP2', 'EMP3')"))
    End Sub

    <Fact>
    Public Sub Message_RefusesABlankMessageAndNoRecipient()
        Dim web = Session("/Message/MessageCompose.aspx")
        ' A message of a single space with a recipient ticked counts as blank.
        Compose(web, "lnkSend", " ", "", 2)
        Assert.Contains("Cannot send a blank message", web.Html)
        Compose(web, "lnkSend", "nobody", "")
        Assert.Contains("Please select a Recipient", web.Html)
        ' Neither refused message may be stored.
        Assert.Equal(0, Count("MessageTable WHERE Message LIKE 'nobody' OR Message LIKE ' '"))
    End Sub

    <Fact>
    Public Sub Upload_SavesUnderAFreeName_LinksItToTheRecord_RefusesAFileWithoutExtension()
        Dim teid = Guid.NewGuid().ToString(), page = "/FileAttach/UploadFile.aspx?ID=" & teid & "&Type=2"
        ' A file named report.txt already exists, so the upload must pick a free name and leave
        ' this file as it was.
        File.WriteAllText(Path.Combine(LinkedFiles, "report.txt"), "taken")
        db.Exec("INSERT INTO TimeEntry (TEID, HasLinkedFiles) VALUES ('" & teid & "', 0)")
        Dim web = Session(page)
        Upload(web, page, "report.txt")
        ' The upload is saved as report1.txt, with the number added before the extension.
        Assert.Equal("text of report.txt", File.ReadAllText(Path.Combine(LinkedFiles, "report1.txt")))
        ' The link row carries the Type from the query string as EntryType, and the saved file
        ' name in its description.
        Assert.Equal("File: report1.txt", db.Exec("SELECT Description FROM LinkedFiles WHERE LinkedRecordID = '" & teid & "' AND EntryType = 2"))
        ' Saving the link also sets the time entry's HasLinkedFiles to -1.
        Assert.Equal(-1, CInt(db.Exec("SELECT HasLinkedFiles FROM TimeEntry WHERE TEID = '" & teid & "'")))
        Upload(web, page, "README")
        Assert.Contains("cannot be attached", web.Html)
        Assert.False(File.Exists(Path.Combine(LinkedFiles, "README")))
        Upload(web, page, "page.aspx")
        Assert.Contains("cannot be attached", web.Html)
        Assert.False(File.Exists(Path.Combine(LinkedFiles, "page.aspx")))
        ' The refused README and page.aspx left no link rows, so only report1.txt is linked.
        Assert.Equal(1, Count("LinkedFiles WHERE LinkedRecordID = '" & teid & "'"))
        ' A folder that cannot be written: the user is told
        db.Exec("INSERT INTO Settings (SettingName, SettingValue) VALUES ('LINKED_FILES_PATH', '" & Path.Combine(db.RunFolder, "missing") & "')")
        web = Session(page)
        ' The setting is removed once the page has loaded, so later tests in the class do not see
        ' it. The upload still has to fail, so the folder read when the page loaded is the one
        ' used for saving.
        db.Exec("DELETE FROM Settings WHERE SettingName = 'LINKED_FILES_PATH'")
        Upload(web, page, "lost.txt")
        Assert.Contains("The file could not be saved", web.Html)
    End Sub

    <Fact>
    Public Sub Upload_FlagsTheLinkedPurchaseOrder()
        ' Type=8 with PO-1's POID; the ID is given here without braces.
        Dim page = "/FileAttach/UploadFile.aspx?ID=00000000-0000-0000-0000-000000000021&Type=8"
        Upload(Session(page), page, "quote.txt")
        Assert.Equal(-1, CInt(db.Exec("SELECT HasLinkedFiles FROM PurchaseOrder WHERE POID = " & Id(21))))
    End Sub

    <Fact>
    Public Sub InvoiceTemplate_TheFolderIconShowsTheFolderTemplates()
        Dim web = Session("/Billing/InvoiceTemplate.aspx?pInvoiceFolder=&pInvoiceFile=&pTextBox=txtTemplate")
        ' Takes the __doPostBack argument of the tree node whose expand image is titled "Expand
        ' Custom". The quotes around it are HTML-encoded as &#39;.
        Dim expand = Regex.Match(web.Html, "__doPostBack\(&#39;tv&#39;,&#39;(ec\|[^&]+)&#39;\)""><img alt=""Expand Custom""").Groups(1).Value
        ' Posting that argument with tv as the event target expands the Custom folder, so its
        ' templates appear.
        web.Post(New NameValueCollection From {{"__EVENTTARGET", "tv"}, {"__EVENTARGUMENT", expand}})
        Assert.Contains(">Blue.rpc<", web.Html)
    End Sub

    <Fact>
    Public Sub InvoiceTemplate_ListsTheTemplates_PreselectsTheGivenOne_OkHandsTheChoiceBack()
        Dim web = Session("/Billing/InvoiceTemplate.aspx?pInvoiceFolder=Standard&pInvoiceFile=Modern.rpc&pTextBox=txtTemplate")
        Dim shown = Regex.Matches(web.Html, "_txt""[^>]*>([^<]*)<").Cast(Of Match).Select(Function(m) m.Groups(1).Value)
        ' The tree shows the root, both folders and the .rpc files of the open Standard folder.
        ' The .jpg is not listed, and Blue.rpc stays hidden while Custom is collapsed.
        Assert.Equal("Classic.rpc,Custom,Invoices,Modern.rpc,Standard", String.Join(",", shown.OrderBy(Function(s) s)))
        ' The preview image follows the chosen template, with .rpc swapped for .jpg.
        Assert.Contains("src=""../Invoices/Standard/Modern.jpg""", web.Html)
        web.Click("OK")
        ' OK writes a script that puts folder and file, joined by a backslash escaped for
        ' JavaScript, into the text box named by pTextBox.
        Assert.Contains("getElementById('txtTemplate').value = 'Standard\\Modern.rpc'", web.Html)
    End Sub
End Class

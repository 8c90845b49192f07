Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.OleDb

Partial Class FileAttach_UploadFile
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' On the first request, the query-string Type and ID are stored in ViewState so they survive
    ''' postbacks. The upload and flag-update code reads EntryType and LinkedRecordID from
    ''' ViewState, not from Request. The wait panel is hidden on every load, whether or not it is a
    ''' postback.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            pnlWait.Style.Item("display") = "none"
            ViewState("EntryType") = Request("Type")
            ViewState("LinkedRecordID") = Request("ID")
        Else
            pnlWait.Style.Item("display") = "none"

        End If
    End Sub
    ''' <summary>
    ''' Sets HasLinkedFiles to -1 on the parent row whose key field equals the stored record ID.
    ''' fp_UploadFile supplies the table and key field, and pDataType chooses how the ID literal is
    ''' written.
    ''' </summary>
    Private Sub fp_UpdateHasLinkedFiles(ByVal pTablename As String, ByVal pFieldname As String, ByVal pDataType As String)
        Dim lstrSQL As String = ""
        ' Single quotes are doubled so the ID stays inside its quoted literal; for example, O'Neil
        ' becomes O''Neil. LinkedRecordID must already be in ViewState from the first load,
        ' because ToString on a missing value throws.
        Dim lRecordID As String = ViewState("LinkedRecordID").ToString.Replace("'", "''")
        If pDataType.ToUpper = "GUID" Then
            Dim lGuid As Guid
            ' If a GUID key does not parse, the method returns without running any update.
            If Not Guid.TryParse(lRecordID, lGuid) Then Exit Sub
            ' The JET provider needs the {guid {...}} literal form, while other providers compare
            ' against a quoted, braced string such as '{value}'.
            If UCase(Session("gs_DataProvider")) = "JET" Then
                lstrSQL = "UPDATE " & pTablename & " SET HasLinkedFiles =-1 WHERE " & pFieldname & " = {guid {" & lRecordID & "}};"
            Else
                lstrSQL = "UPDATE " & pTablename & " SET HasLinkedFiles =-1 WHERE " & pFieldname & " = '{" & lRecordID & "}';"
            End If
        Else
            ' Non-GUID keys are compared as plain quoted strings.
            lstrSQL = "UPDATE " & pTablename & " SET HasLinkedFiles =-1 WHERE " & pFieldname & " = '" & lRecordID & "';"
        End If


        ' The statement runs on the connection held in Session("CnGlobal"), and its result is not
        ' checked here.
        gf_ExecuteQuery(Session("CnGlobal"), lstrSQL)

    End Sub
    ''' <summary>
    ''' Closes the popup and asks the opener to post back with cmdRefresh_Click as the event target.
    ''' If the opener is gone, the catch just closes the window.
    ''' </summary>
    Protected Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(FileAttach_UploadFile), "MyWin", "<script language=Javascript>window.close(); try{window.opener.__doPostBack('cmdRefresh_Click','');}catch(e){window.close();};</script>")
    End Sub
    ''' <summary>
    ''' Saves the posted file into the folder held in Session("LinkedFilePath") and refuses names
    ''' with no extension or a blocked extension. It then either records a LinkedFiles row and flags
    ''' the parent record, or, for EMAIL entries, hands the saved path back to the opener window.
    ''' </summary>
    Protected Sub fp_UploadFile()
        If myFile.PostedFile Is Nothing Then
        Else
            Dim postedFile As System.Web.HttpPostedFile = myFile.PostedFile()
            Dim FileName As String = Nothing
            Dim FilePath As String = Nothing
            Dim ext As String = Nothing
            Dim ID As String = Nothing
            Dim i As Integer
            Dim newFileName As String = ""
            ' The browser sends an empty file name when no file was chosen, so nothing is saved.
            If postedFile.FileName = "" Then
                ' do nothing. no file specified
            Else
                '*******************************
                'Upload. First save the file
                '*******************************
                FilePath = CStr(Session("LinkedFilePath"))
                ' A trailing backslash is added so that concatenating the folder and file name
                ' forms a valid path. The normalized folder is written back to the session for
                ' later uploads.
                If Not FilePath.EndsWith("\") Then
                    FilePath = FilePath & "\"
                    Session("LinkedFilePath") = FilePath
                End If

                ' GetFileName drops any client-side directory part, so only the bare name is used
                ' on the server.
                FileName = IO.Path.GetFileName(postedFile.FileName)
                newFileName = FilePath & FileName
                ext = IO.Path.GetExtension(FileName)
                ' An empty extension means the name has no dot, for example "readme".
                If ext = "" Then
                    Alert.Show("This file does not have a program associated with it and therefore cannot be attached.", "alert")
                    Exit Sub
                ElseIf fp_checkExtType(ext.TrimStart("."c)) Then
                    Alert.Show("Programs and server pages cannot be attached.", "alert")
                    Exit Sub
                Else
                    Dim pName As String = IO.Path.GetFileNameWithoutExtension(FileName)
                    ' While the target file exists, a counter is appended to the original base
                    ' name. For example, if report.pdf exists it tries report1.pdf, then
                    ' report2.pdf. Each try starts again from pName, so suffixes never stack into
                    ' names like report12.
                    Do Until IO.File.Exists(newFileName) = False
                        ID = pName
                        ext = IO.Path.GetExtension(FileName)
                        i = i + 1
                        ID = ID & CStr(i)
                        FileName = ID & ext
                        newFileName = FilePath & FileName
                    Loop
                    Try
                        ' If saving fails, control jumps to the outer catch, which shows an alert;
                        ' no database row is written.
                        postedFile.SaveAs(newFileName)

                        ' Only add to link file table if not accessing from the email front end.
                        If ViewState("EntryType") <> "EMAIL" Then
                            Dim pLinkFileID As String = Guid.NewGuid.ToString
                            Dim pProvider As String = Session("gs_DataProvider")
                            Dim pRecID As String = ViewState("LinkedRecordID")
                            Dim pEntryType As String = CStr(ViewState("EntryType"))
                            Dim pFileURL As String = newFileName
                            Dim pDescription As String = "File: " & FileName
                            Dim pLastupdated As String
                            Dim SQL As String
                            Dim SQLResult As String
                            ' The SQL provider needs the date in single quotes, while other
                            ' providers use # delimiters around the date literal.
                            If UCase(Session("gs_DataProvider")) = "SQL" Then
                                pLastupdated = "'" & MakeUSDATE(Date.UtcNow, True) & "'"
                            Else
                                pLastupdated = " #" & MakeUSDATE(Date.UtcNow, True) & "# "
                            End If
                            SQL = "INSERT INTO LinkedFiles (LinkedFileID,LinkedRecordID,EntryType,FileURL,Description,LastUpdated,EmployeeID) "
                            SQL = SQL & "VALUES ("
                            SQL = SQL & gf_AppendSQLInsertString(pLinkFileID, "GUID", pProvider) & ","
                            ' The Request value held in ViewState is compared with these numbers
                            ' at run time. The types listed here use GUID keys, which match the
                            ' GUID cases in the flag update below.
                            Select Case ViewState("EntryType")
                                Case 1, 2, 10, 16, 17, 18 ' Expense, Time, Payment, Message, Journal, Leave
                                    SQL = SQL & gf_AppendSQLInsertString(pRecID, "GUID", pProvider) & ","
                                Case Else
                                    SQL = SQL & gf_AppendSQLInsertString(pRecID, "String", pProvider) & ","
                            End Select
                            ' The entry type is stored as a number, so "3" is written unquoted.
                            SQL = SQL & gf_AppendSQLInsertString(pEntryType, "Number", pProvider) & ","
                            SQL = SQL & gf_AppendSQLInsertString(pFileURL, "String", pProvider) & ","
                            SQL = SQL & gf_AppendSQLInsertString(pDescription, "String", pProvider) & ","
                            SQL = SQL & pLastupdated & ","
                            SQL = SQL & gf_AppendSQLInsertString(CStr(Session("gs_UserID")), "String", pProvider)
                            SQL = SQL & ");"
                            Try
                                SQLResult = gf_ExecuteQuery(Session("CnGlobal"), SQL)
                                ' A result of "0" skips both the parent flag update and the event
                                ' log entry.
                                If SQLResult <> "0" Then
                                    ' Update linked file flag on applicable record.
                                    Select Case ViewState("EntryType")
                                        Case 1 ' Expense
                                            fp_UpdateHasLinkedFiles("ExpenseLog", "ELID", "GUID")
                                        Case 2 ' Time
                                            fp_UpdateHasLinkedFiles("TimeEntry", "TEID", "GUID")
                                        Case 3 ' Project
                                            fp_UpdateHasLinkedFiles("Project", "ProjectID", "String")
                                        Case 4 ' Client
                                            fp_UpdateHasLinkedFiles("Client", "ClientID", "String")
                                        Case 5 ' Employee
                                            fp_UpdateHasLinkedFiles("Employee", "EmployeeID", "String")
                                        Case 6 ' Contact
                                            fp_UpdateHasLinkedFiles("Employee", "EmployeeID", "String")
                                        Case 7 ' Vendor
                                            fp_UpdateHasLinkedFiles("VendorBill", "VendorBillID", "String")
                                        Case 8 ' PurchaseOrder
                                            fp_UpdateHasLinkedFiles("PurchaseOrder", "POID", "String")
                                        Case 9 ' Receipt
                                            fp_UpdateHasLinkedFiles("TransactionTable", "TransactionID", "String")
                                        Case 10 ' Payment
                                            fp_UpdateHasLinkedFiles("Payment", "PayID", "GUID")
                                        Case 11 ' FeeSchedule
                                            fp_UpdateHasLinkedFiles("FeeSchedule", "FSID", "String")
                                        Case 12 ' Fee Schedule expense
                                            fp_UpdateHasLinkedFiles("FeeScheduleExp", "FSExpID", "String")
                                        Case 13 ' Add from budget amounts
                                            fp_UpdateHasLinkedFiles("Budget", "BudgetID", "String")
                                        Case 14 'Add from budget rates
                                            fp_UpdateHasLinkedFiles("Budget", "BudgetID", "String")
                                        Case 15 ' Client contact
                                            fp_UpdateHasLinkedFiles("ClientContact", "CliConID", "String")
                                        Case 16 ' Message
                                            fp_UpdateHasLinkedFiles("MessageTable", "MessageID", "GUID")
                                        Case 17 ' Journal
                                            fp_UpdateHasLinkedFiles("ProjectJournal", "JournalID", "GUID")
                                        Case 18 ' Leave
                                            fp_UpdateHasLinkedFiles("PTORequests", "PTOID", "GUID")
                                        Case 19 ' Activity
                                            fp_UpdateHasLinkedFiles("Activity", "ActivityID", "String")
                                        Case 20 ' Per Diem
                                            fp_UpdateHasLinkedFiles("Expense", "ExpID", "String")
                                    End Select
                                    ' The log entry records the final file name, including any
                                    ' numeric suffix added to avoid a clash.
                                    WriteToEventLogFile(Session("gs_UserID").ToString, "Link Files", "New", FileName)
                                End If
                            Catch ex As Exception
                                ' Reaching this catch means the file stays on disk but has no
                                ' LinkedFiles row or parent flag.
                                Alert.Show("The file was saved but could not be linked: " & ex.Message, "alert")
                            End Try

                        Else
                            ' Backslashes become %2F, and the result is JavaScript-encoded so it
                            ' can sit inside a single-quoted script string. For example,
                            ' C:\Files\a.pdf becomes C:%2FFiles%2Fa.pdf.
                            Dim pFilename As String = System.Web.HttpUtility.JavaScriptStringEncode(newFileName.Replace("\", "%2F"))
                            ' Puts the saved path into the opener's AttachmentTempName field,
                            ' calls the opener's RefreshOpener, and closes the popup.
                            Page.ClientScript.RegisterClientScriptBlock(GetType(FileAttach_UploadFile), "MyWin", "<script language=Javascript>window.close(); try{ window.opener.document.getElementById('AttachmentTempName').value='" & pFilename & "';window.opener.RefreshOpener()}catch(e){window.close();};</script>")
                        End If
                    Catch ex As Exception
                        Alert.Show("The file could not be saved: " & ex.Message, "alert")
                    End Try
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' The Attach button delegates all of its work to fp_UploadFile.
    ''' </summary>
    Protected Sub cmdAttach_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAttach.Click
        fp_UploadFile()
    End Sub

    ''' <summary>
    ''' Returns True for executables, scripts, ASP.NET server files and config files. Matching is
    ''' done on the lower-cased extension, so "Report.ASPX" gives "ASPX", then "aspx", and is
    ''' blocked.
    ''' </summary>
    Private Function fp_checkExtType(ByVal pfileExt As String) As Boolean
        Select Case pfileExt.ToLower
            Case "exe", "dll", "com", "bat", "cmd", "msi", "vbs", "ps1", "sh", "aspx", "asmx", "ashx", "ascx", "asax", "axd", "svc", "config", "cshtml", "vbhtml", "asp"
                Return True
            Case Else
                Return False
        End Select
    End Function
End Class

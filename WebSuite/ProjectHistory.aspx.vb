' Shows one project's history in a single data grid, with a radio list choosing between invoice
' activity, purchase orders and vendor bills, and a running total under the grid. Page_Load checks
' the session and, on the first request, fills the invoice history. fp_FillHistoryGrid builds a
' UNION query of invoices, payments, retainers, credits, debits and write-offs, counts its rows
' for the pager and binds a sorted view of the result. The other two views come from
' GetVendorBillsAndPurchaseOrders, which rebuilds two in-memory tables that fp_MakeGridColumns
' turns into grid columns. Each bind first resets Session TotAmt, and
' grdProjectHistory_ItemDataBound adds each row's amount into it and rewrites lblTotAmt; the sort
' field lives in a page field and the sort direction in a Shared flag.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports System.Web.UI

Partial Public Class ProjectHistory
    Inherits System.Web.UI.Page

    Dim f_ds As New DataSet
    ''' <summary>
    ''' Sort expression from a SortCommand. Only that handler sets it, and a page object lasts for
    ''' one request, so on every other request it is empty and the default sort applies.
    ''' </summary>
    Dim fs_sortField As String =String.Empty
    ''' <summary>
    ''' Shared, so one direction flag serves every request and every user of this page in the
    ''' application. Each sort that uses fs_sortField flips it, so the next such sort runs the other
    ''' way.
    ''' </summary>
    Shared fb_toggle As Boolean
    ''' <summary>
    ''' Holds the PurchaseOrder and VendorBills tables, rebuilt whenever either of those views is
    ''' selected.
    ''' </summary>
    Public _dsVendorBillsAndPurchaseOrder As New DataSet
    ''' <summary>
    ''' Set by the transaction count, then set to 1000 and passed to gf_GetDataTable.
    ''' GetVendorBillsAndPurchaseOrders also passes it and gets whatever this request last stored
    ''' there, which is 0 if the history was not filled.
    ''' </summary>
    Private fi_TotalRows As Integer
    ''' <summary>
    ''' Zero unless SortCommand ran in this request. At -1, ItemDataBound adds no invoice-history
    ''' amounts to the total.
    ''' </summary>
    Private fi_SortVisited As Short = 0

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Session ID must equal the current session ID. When it is missing or belongs to another
        ' session, the timeout message is written and Response.End stops the request, so nothing
        ' below runs.
        If Session.Item("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If

        ' Setup runs only on the first request. Postbacks rely on the event handlers below to
        ' refill the grid.
        If Not Page.IsPostBack Then
            'clear out previous total
            Session.Item("TotAmt") = 0

            'display Custom Labels 
            fp_DisplayCustomLabels()

            'Display history grid
            fp_FillHistoryGrid()

            'Select first radio button as it designates invoices
            rblProjectHistory.SelectedIndex = 0

        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the grid columns from a DataTable, one BoundColumn per table column in table order.
    ''' As long as no column is captioned Sel, a cell index in ItemDataBound equals the column's
    ''' index in the table.
    ''' </summary>
    Private Sub fp_MakeGridColumns(ByVal dt As DataTable)
        'Purpose: Have to manually create the grid columns and visibility according to table definitions (captions) and turn off those columns we don't want the user to see

        Dim li_Count As Integer
        Dim li_FieldCount As Integer
        Dim lbc_NewColumn As BoundColumn

        ' Count is read once when the loop starts, and each pass removes index 0, so every
        ' existing column goes. For example, three columns take three passes.
        For li_Count = 0 To grdProjectHistory.Columns.Count - 1

            grdProjectHistory.Columns.RemoveAt(0)
        Next

        For li_FieldCount = 0 To dt.Columns.Count - 1
            ' A column captioned Sel gets no grid column, which shifts every later cell index down
            ' by one.
            If dt.Columns(li_FieldCount).Caption = "Sel" Then

            Else
                lbc_NewColumn = New BoundColumn
                lbc_NewColumn.HeaderText = dt.Columns(li_FieldCount).Caption
                lbc_NewColumn.DataField = dt.Columns(li_FieldCount).ColumnName

                ' These names are hidden in every view and are matched exactly against ColumnName,
                ' not against the caption.
                If dt.Columns(li_FieldCount).ColumnName = "ClientID" Or dt.Columns(li_FieldCount).ColumnName = "PODetailID" Or dt.Columns(li_FieldCount).ColumnName = "Units" Or dt.Columns(li_FieldCount).ColumnName = "UR" Or _
                    dt.Columns(li_FieldCount).ColumnName = "ProjectID" Then
                    lbc_NewColumn.Visible = False
                Else
                    lbc_NewColumn.Visible = True
                End If

                ' For VendorBills this second test sets Visible in both branches, so it alone
                ' decides. A name that appears only in the first list is shown again.
                If dt.TableName = "VendorBills" Then
                    If dt.Columns(li_FieldCount).ColumnName = "VendorBillID" Or dt.Columns(li_FieldCount).ColumnName = "TransactionID" Or dt.Columns(li_FieldCount).ColumnName = "TEBillStatus" Or _
                        dt.Columns(li_FieldCount).ColumnName = "ProjectID" Or dt.Columns(li_FieldCount).ColumnName = "Status" Then
                        lbc_NewColumn.Visible = False
                    Else
                        lbc_NewColumn.Visible = True
                    End If
                End If
                grdProjectHistory.Columns.Add(lbc_NewColumn)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Sets the heading and the radio item texts from session labels. The texts given to items 1
    ''' and 2 are the exact strings that rblProjectHistory_SelectedIndexChanged compares against, so
    ''' the two places must change together.
    ''' </summary>
    Private Sub fp_DisplayCustomLabels()
        'Purpose: To display lables for the objects on the screen

        Try
            'Label - Form Heading
            lblProjHistory.Text = Session.Item("gs_Project_CusLabels_0") & " History:"

            ' Appending an empty string makes a missing session entry compare as empty text, so
            ' absent labels skip the block.
            If Session.Item("gs_Project_CusLabels_0") & "" <> "" Then

                If Session.Item("ProjectID") & "" <> "" Then
                    lblProjID.Text = Session.Item("gs_Project_CusLabels_0") & " ID : " & Session.Item("ProjectID")
                End If

                If Session.Item("ProjectName") & "" <> "" Then
                    lblProjName.Text = Session.Item("gs_Project_CusLabels_0") & " Name : " & Session.Item("ProjectName")
                End If
            End If

            If Session.Item("PurchaseOrder_CustomLabel") & "" <> "" Then
                ' Item 1 is the purchase order choice and item 2 the vendor bill choice. If an
                ' index is not present it throws, and the empty Catch leaves the remaining labels
                ' unchanged.
                rblProjectHistory.Items(1).Text = Session.Item("PurchaseOrder_CustomLabel")
            End If

            If Session.Item("VNDRCustonLabel") & "" <> "" Then
                rblProjectHistory.Items(2).Text = Session.Item("VNDRCustonLabel") & " Bill"
            End If


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' PageNumber is the zero-based page to show; the default of 0 shows the first page.
    ''' </summary>
    Private Sub fp_FillHistoryGrid(Optional ByVal PageNumber As Integer = 0)
        'Purpose: Display all history for invoices associated with the project ID

        grdProjectHistory.PageSize = ddRows.SelectedValue

        ' Any failure below, in the queries or the binding, is shown in a message and the grid keeps
        ' what it showed before.
        Try
            Dim ls_ProjID As String
            Dim ls_sql As String = ""
            Dim lt_tbl As DataTable
            Dim ldv_view As DataView

            ' A missing ProjectID arrives as Nothing, which VB compares equal to an empty string,
            ' so the method returns and the grid is left as it was.
            ls_ProjID = Session.Item("ProjectID")

            If ls_ProjID = "" Then
                Exit Sub
            End If

            'quote the project ID for use inside SQL literals
            ls_ProjID = ls_ProjID.Replace("'", "''")

            'set page nuber array
            If PageNumber = 0 Then
                grdProjectHistory.CurrentPageIndex = 0
            Else
                grdProjectHistory.CurrentPageIndex = PageNumber
            End If

            'set page size
            grdProjectHistory.PageSize = ddRows.SelectedValue

            'get total number of record
            Dim lcm_Transaction As New System.Data.OleDb.OleDbCommand("Select COUNT(*) FROM TransactionTable Where TransactionTable.ProjectID = ?;", Session.Item("cnGlobal"))
            ' OleDb binds ? placeholders by position, so the parameter name plays no part in
            ' matching.
            lcm_Transaction.Parameters.AddWithValue("ProjectID", Session.Item("ProjectID"))
            If Not IsDBNull(lcm_Transaction.ExecuteScalar) Then
                fi_TotalRows = CInt(lcm_Transaction.ExecuteScalar)
            Else
                fi_TotalRows = 1

            End If
            lcm_Transaction.Dispose()
            ' This count decides whether the grid is made visible. The pager count is replaced
            ' below by the number of history rows.
            grdProjectHistory.VirtualItemCount = fi_TotalRows

            ' Visible is only ever set to True here. With no transactions, the grid keeps whatever
            ' visibility it already had.
            If fi_TotalRows > 0 Then
                grdProjectHistory.Visible = True
            End If

            ' Every UNION branch returns the same six columns: TranType, TranDate, Invoice,
            ' Amount, ProjectID and TranID. ItemDataBound reads them by position. The invoice
            ' label starts with a space and the others with a dot, so within one invoice and date
            ' the ORDER BY on TranType puts the invoice row first, because a space sorts before a
            ' dot.
            ls_sql = "SELECT ' Invoice' AS TranType, TransactionTable.InvoiceDate AS TranDate, TransactionTable.TransactionInvNum AS Invoice, "
            ls_sql += "TransactionTable.TransactionInvBillAmt AS Amount, TransactionTable.ProjectID AS ProjectID, TransactionTable.TransactionID AS TranID "
            ls_sql += "FROM TransactionTable LEFT JOIN Payment ON TransactionTable.PayID = Payment.PayID "
            ' Invoice rows are transactions not yet tied to a payment, and they carry their billed
            ' amount as a positive value.
            ls_sql += "WHERE (TransactionTable.PayID IS NULL) AND (TransactionTable.ProjectID = '" & ls_ProjID & "') "
            ls_sql += "UNION "
            ' Payments are negated so they subtract in the total. An invoice of 500 with a payment
            ' of 200 gives rows of 500 and -200 and a total of 300. Pay methods 3, 6 and 4 are
            ' excluded here because the Credit, Debit and Writeoff branches select them.
            ls_sql += "SELECT '.   Payment' AS TranType, Payment.PayDate AS TranDate, TransactionTable.TransactionInvNum AS Invoice, "
            ls_sql += "-1*TransactionTable.TransactionPayAmtApplied AS Amount, TransactionTable.ProjectID AS ProjectID, "
            ls_sql += "TransactionTable.PayID AS TranID "
            ls_sql += "FROM TransactionTable LEFT JOIN Payment ON TransactionTable.PayID = Payment.PayID "
            ls_sql += "WHERE (TransactionTable.PayID IS NOT NULL) AND (TransactionTable.ProjectID = '" & ls_ProjID & "') AND (Payment.PayMethod<>'3') AND (Payment.PayMethod<>'6') AND (Payment.PayMethod<>'4')"
            ls_sql += "UNION "
            ' Retainer Applied keeps a positive amount, so it adds to the total.
            ls_sql += "SELECT '.   Retainer Applied' AS TranType, TransactionTable.InvoiceDate AS TranDate, TransactionTable.TransactionInvNum AS Invoice, "
            ls_sql += "TransactionTable.InvRetainerAmtApplied AS Amount, TransactionTable.ProjectID AS ProjectID, TransactionTable.TransactionID AS TranID "
            ls_sql += "FROM TransactionTable LEFT JOIN Payment ON TransactionTable.PayID = Payment.PayID "
            ls_sql += "WHERE (TransactionTable.InvRetainerAmtApplied>0) AND (TransactionTable.PayID IS NULL) "
            ls_sql += "AND (TransactionTable.ProjectID = '" & ls_ProjID & "') "
            ls_sql += "UNION "
            ls_sql += "SELECT '.   Retainer Used' AS TranType, Payment.PayDate AS TranDate, TransactionTable.TransactionInvNum AS Invoice, "
            ls_sql += "TransactionTable.TransactionPayAmtApplied AS Amount, TransactionTable.ProjectID AS ProjectID, "
            ls_sql += "TransactionTable.PayID AS TranID "
            ls_sql += "FROM TransactionTable LEFT JOIN Payment ON TransactionTable.PayID = Payment.PayID "
            ' Retainer Used takes payments with PayMethod A. Those rows also pass the payment
            ' branch above, which excludes only 3, 6 and 4. The same payment therefore appears
            ' once negated and once positive, and the two cancel in the total.
            ls_sql += "WHERE (Payment.PayMethod = 'A') AND (TransactionTable.PayID IS NOT NULL) "
            ls_sql += "AND (TransactionTable.ProjectID = '" & ls_ProjID & "') "
            ls_sql += "UNION "
            ' Credit, Debit and Writeoff are negated like payments, and each selects a single
            ' PayMethod: 3, 6 and 4 respectively.
            ls_sql += "SELECT '.   Credit' AS TranType, Payment.PayDate AS TranDate, TransactionTable.TransactionInvNum AS Invoice, "
            ls_sql += "-1*TransactionTable.TransactionPayAmtApplied AS Amount, TransactionTable.ProjectID AS ProjectID, "
            ls_sql += "TransactionTable.PayID AS TranID "
            ls_sql += "FROM TransactionTable LEFT JOIN Payment ON TransactionTable.PayID = Payment.PayID "
            ls_sql += "WHERE (TransactionTable.PayID IS NOT NULL) "
            ls_sql += "AND (TransactionTable.ProjectID = '" & ls_ProjID & "') AND (Payment.PayMethod='3') "
            ls_sql += "UNION "
            ls_sql += "SELECT '.   Debit' AS TranType, Payment.PayDate AS TranDate, TransactionTable.TransactionInvNum AS Invoice, "
            ls_sql += "-1*TransactionTable.TransactionPayAmtApplied AS Amount, TransactionTable.ProjectID AS ProjectID, "
            ls_sql += "TransactionTable.PayID AS TranID "
            ls_sql += "FROM TransactionTable LEFT JOIN Payment ON TransactionTable.PayID = Payment.PayID "
            ls_sql += "WHERE (TransactionTable.PayID IS NOT NULL) "
            ls_sql += "AND (TransactionTable.ProjectID = '" & ls_ProjID & "') AND (Payment.PayMethod='6') "
            ls_sql += "UNION "
            ls_sql += "SELECT '.   Writeoff' AS TranType, Payment.PayDate AS TranDate, TransactionTable.TransactionInvNum AS Invoice, "
            ls_sql += "-1*TransactionTable.TransactionPayAmtApplied AS Amount, TransactionTable.ProjectID AS ProjectID, "
            ls_sql += "TransactionTable.PayID AS TranID "
            ls_sql += "FROM TransactionTable LEFT JOIN Payment ON TransactionTable.PayID = Payment.PayID "
            ls_sql += "WHERE (TransactionTable.PayID IS NOT NULL) "
            ls_sql += "AND (TransactionTable.ProjectID = '" & ls_ProjID & "') AND (Payment.PayMethod='4') "
            ' The pager counts the rows of the history itself: an invoice with a retainer applied
            ' gives two rows, and UNION merges equal ones.
            grdProjectHistory.VirtualItemCount = CInt(gf_ExecuteQueryScalar("SELECT COUNT(*) FROM (" & ls_sql & ") AS History;", Session.Item("cnGlobal")))
            ' Ordered as the view sorts it, so that each page is cut from the same order.
            ls_sql += "ORDER BY Invoice, TranDate, TranType;"


            lt_tbl = Nothing

            ' This value goes to gf_GetDataTable together with the page number and the page size
            ' chosen in ddRows.
            fi_TotalRows = 1000
            If Not Page.IsPostBack Then
                lt_tbl = gf_GetDataTable(CType(Session.Item("cnGlobal"), OleDbConnection), ls_sql, PageNumber, ddRows.SelectedValue, fi_TotalRows, False)
            Else
                lt_tbl = gf_GetDataTable(CType(Session.Item("cnGlobal"), OleDbConnection), ls_sql, PageNumber, ddRows.SelectedValue, fi_TotalRows, False)
            End If

            '6/29/2010 - Modified code to use page_number and page_size.
            If Not lt_tbl Is Nothing Then
                ' The view sorts the rows gf_GetDataTable returned. Its default of Invoice,
                ' TranDate matches the leading keys of the ORDER BY.
                ldv_view = New DataView(lt_tbl)

                'Handle sorting grid
                ldv_view.Sort = "Invoice, TranDate"
                ' A sort field arrives only on a SortCommand request. The direction then follows
                ' fb_toggle: with it False, a click sorts ascending and sets it True, so the next
                ' click sorts descending.
                If fs_sortField <> "" Then
                    If fb_toggle Then
                        ldv_view.Sort = fs_sortField & " DESC"
                    Else
                        ldv_view.Sort = fs_sortField
                    End If
                    'reverse direction for next time
                    fb_toggle = Not fb_toggle
                End If

                ' DataBind raises ItemDataBound for each row, which adds each amount into Session
                ' TotAmt, so the total starts again with the rows bound here.
                Session.Item("TotAmt") = 0
                grdProjectHistory.DataSource = ldv_view
                grdProjectHistory.DataBind()

            End If


        Catch ex As Exception
            Alert.Show("The history could not be shown: " & ex.Message, "alert")
        End Try

    End Sub

    ''' <summary>
    ''' Registers a script block that closes the browser window once the response loads. The handler
    ''' never reads its arguments, which is why lnkClose can pass Nothing.
    ''' </summary>
    Protected Sub cmdClose_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdClose.Click
        'Purpose: To be called after posting to put up window on screen to show that program has completed and window is closing
        MaintainScrollPositionOnPostBack = False
        Page.ClientScript.RegisterClientScriptBlock(GetType(ProjectHistory), "Close Window", "<script language=Javascript> window.close(); </script>")
    End Sub
    Protected Sub lnkClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkClose.Click
        cmdClose_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Runs for each grid item during DataBind. The two tests before the Select Case apply to every
    ''' view, not only the invoice history.
    ''' </summary>
    Protected Sub grdProjectHistory_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles grdProjectHistory.ItemDataBound
        ' ' Invoice', with its leading space, is the TranType of invoice rows from the history
        ' query; those rows get a shaded background.
        If e.Item.Cells(0).Text = " Invoice" Then
            e.Item.BackColor = Drawing.Color.AliceBlue
        End If

        ' A row whose third cell reads exactly 0 has its first cell relabeled Retainer. In the
        ' history, the third cell is the invoice number.
        If e.Item.Cells(2).Text = "0" Then
            e.Item.Cells(0).Text = "Retainer"
        End If

        ' Only item, alternating and edit rows add to the total.
        Select Case e.Item.ItemType
            Case ListItemType.Item, ListItemType.AlternatingItem, ListItemType.EditItem
                Dim tableNameStr As String = String.Empty

                ' The view's table name selects the cell holding the amount. WS is the invoice
                ' history, read at Cells(3). PurchaseOrder uses Cells(9) and VendorBills uses
                ' Cells(8), which are the Amount positions among the columns fp_MakeGridColumns
                ' built for those tables.
                If CType(grdProjectHistory.DataSource, DataView).Table.TableName = "WS" Then
                    tableNameStr = CType(grdProjectHistory.DataSource, DataView).Table.TableName
                    ' This is skipped on SortCommand requests, so a sorted rebind neither adds
                    ' into the total nor rewrites lblTotAmt.
                    If fi_SortVisited = 0 Then
                        If tableNameStr = "WS" Then
                            ' TotAmt is cleared before each bind, so it adds the amounts of the
                            ' rows shown. Cells(3) is read as the amount, the fourth column of the
                            ' history query.
                            Session.Item("TotAmt") += CDbl(e.Item.Cells(3).Text)
                            lblTotAmt.Text = "Total: " & FormatCurrency(CType(Session.Item("TotAmt"), Decimal), CInt(Session.Item("Decimal_Places")))
                        End If
                    End If
                Else
                    tableNameStr = CType(grdProjectHistory.DataSource, DataView).Table.TableName
                    If tableNameStr = "PurchaseOrder" Then
                        ' Example: two POs bound with Amounts 100 and 250 leave TotAmt at 350, and
                        ' the label shows 350 formatted with Decimal_Places digits.
                        Session.Item("TotAmt") += CDbl(e.Item.Cells(9).Text)
                        lblTotAmt.Text = "Total: " & FormatCurrency(CType(Session.Item("TotAmt"), Decimal), CInt(Session.Item("Decimal_Places")))
                    ElseIf tableNameStr = "VendorBills" Then
                        Session.Item("TotAmt") += CDbl(e.Item.Cells(8).Text)
                        lblTotAmt.Text = "Total: " & FormatCurrency(CType(Session.Item("TotAmt"), Decimal), CInt(Session.Item("Decimal_Places")))
                    End If

                End If


        End Select

    End Sub

    ''' <summary>
    ''' CurrentPageIndex is set first so it agrees with the page number passed to the refill.
    ''' </summary>
    Protected Sub grdProjectHistory_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles grdProjectHistory.PageIndexChanged
        grdProjectHistory.CurrentPageIndex = e.NewPageIndex
        fp_FillHistoryGrid(grdProjectHistory.CurrentPageIndex)
    End Sub

    Protected Sub ddRows_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddRows.SelectedIndexChanged
        ' A new page size starts again from the first page.
        grdProjectHistory.CurrentPageIndex = 0
        ' The purchase order and vendor bill views are not paged: they are shown again as they are.
        If rblProjectHistory.SelectedIndex > 0 Then
            rblProjectHistory_SelectedIndexChanged(sender, e)
        Else
            fp_FillHistoryGrid(0)
        End If
    End Sub
    Protected Sub grdProjectHistory_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles grdProjectHistory.SortCommand
        'Purpose: To sort the grid according to selected column names

        fi_SortVisited = -1
        ' The expression is the SortExpression of the clicked column.
        fs_sortField = e.SortExpression

        ' Rebinds the invoice history at the current page, where fp_FillHistoryGrid applies
        ' fs_sortField and flips fb_toggle.
        fp_FillHistoryGrid(grdProjectHistory.CurrentPageIndex)
    End Sub

    ''' <summary>
    ''' Matches the selected text against Invoices and the two labels fp_DisplayCustomLabels wrote
    ''' into the items. If the text matches none of them, the grid is left alone and only the total
    ''' label is rewritten.
    ''' </summary>
    Protected Sub rblProjectHistory_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rblProjectHistory.SelectedIndexChanged
        'event to display history based on selection

        If rblProjectHistory.Text = "Invoices" Then
            grdProjectHistory.AllowPaging = True

            'remove total from invoices for next screen
            Session.Item("TotAmt") = 0
            'fill grid with info
            fp_FillHistoryGrid(0)

        ElseIf rblProjectHistory.Text = Session("PurchaseOrder_CustomLabel") Then
            ' Purchase orders are bound as one unpaged list.
            grdProjectHistory.AllowPaging = False

            'Get the purchase orders created for projects
            GetVendorBillsAndPurchaseOrders()
            grdProjectHistory.DataSource = Nothing

            fp_MakeGridColumns(Me._dsVendorBillsAndPurchaseOrder.Tables("PurchaseOrder"))

            ' This filter is set on the table's DefaultView. The view created below is a separate
            ' DataView, so it receives the same filter again, and that view is what the grid
            ' shows.
            Me._dsVendorBillsAndPurchaseOrder.Tables("PurchaseOrder").DefaultView.RowFilter() = "ProjectID='" & Session.Item("ProjectID").ToString.Trim().Replace("'", "''") & "'"

            '6/28/2010 - Added logic for sorting.
            Session.Item("TotAmt") = 0
            If Me._dsVendorBillsAndPurchaseOrder.Tables("PurchaseOrder") IsNot Nothing Then
                Dim ldv_view As New DataView(Me._dsVendorBillsAndPurchaseOrder.Tables("PurchaseOrder"))

                'Handle sorting grid
                ldv_view.Sort = "PO Number, PO Date"
                ' The default order is PO number then date. A sort field from this request
                ' replaces it and flips fb_toggle, the same way as in fp_FillHistoryGrid.
                If fs_sortField <> "" Then
                    If fb_toggle Then
                        ldv_view.Sort = fs_sortField & " DESC"
                    Else
                        ldv_view.Sort = fs_sortField
                    End If

                    fb_toggle = Not fb_toggle
                End If
                ' The table holds the POs of every project, so the filter keeps only the current
                ' project's. Quotes in the ID are doubled so the filter expression stays valid.
                ldv_view.RowFilter = "ProjectID='" & Session.Item("ProjectID").ToString.Trim().Replace("'", "''") & "'"
                grdProjectHistory.DataSource = ldv_view
                grdProjectHistory.DataBind()
            End If

        ElseIf rblProjectHistory.Text = Session.Item("VNDRCustonLabel") & " Bill" Then
            ' Vendor bills are also bound as one unpaged list, with columns rebuilt from the
            ' VendorBills table.
            grdProjectHistory.AllowPaging = False


            'Get the vendor bills created for projects
            GetVendorBillsAndPurchaseOrders()
            grdProjectHistory.DataSource = Nothing

            fp_MakeGridColumns(Me._dsVendorBillsAndPurchaseOrder.Tables("VendorBills"))

            Me._dsVendorBillsAndPurchaseOrder.Tables("VendorBills").DefaultView.RowFilter() = "ProjectID='" & Session.Item("ProjectID").ToString.Trim().Replace("'", "''") & "'"

            '6/28/2010 - Added logic for sorting.
            Session.Item("TotAmt") = 0
            If Me._dsVendorBillsAndPurchaseOrder.Tables("VendorBills") IsNot Nothing Then
                Dim ldv_view As New DataView(Me._dsVendorBillsAndPurchaseOrder.Tables("VendorBills"))

                'Handle sorting grid
                ldv_view.Sort = "Bill Number, Bill Date"
                If fs_sortField <> "" Then
                    If fb_toggle Then
                        ldv_view.Sort = fs_sortField & " DESC"
                    Else
                        ldv_view.Sort = fs_sortField
                    End If

                    fb_toggle = Not fb_toggle
                End If
                ' The same project filter as the purchase order view. Bills of other projects stay
                ' in the table but are not shown.
                ldv_view.RowFilter = "ProjectID='" & Session.Item("ProjectID").ToString.Trim().Replace("'", "''") & "'"
                grdProjectHistory.DataSource = ldv_view
                grdProjectHistory.DataBind()
            End If
        End If
        ' Written after every branch. For Invoices, TotAmt already holds the sum added during that
        ' bind; for the other two views it holds the sum of their bound rows.
        lblTotAmt.Text = "Total: " & FormatCurrency(CType(Session.Item("TotAmt"), Decimal), CInt(Session.Item("Decimal_Places")))

    End Sub

    ''' <summary>
    ''' Rebuilds both tables from the database on every call. First it reads PO detail lines with
    ''' their received quantities and collapses them into one row per project and PO number. Then it
    ''' reads vendor bills from time entries and expense logs and collapses them into one row per
    ''' project and bill number. Callers find the results under the names PurchaseOrder and
    ''' VendorBills.
    ''' </summary>
    Private Sub GetVendorBillsAndPurchaseOrders()

        Dim lda_GetPurchaseOrderDetailData As OleDbDataAdapter
        Dim ldt_temp As DataTable
        Dim ldt_PODetailReceived As New DataTable
        Dim ldr_Row, ldr_pd As DataRow
        Dim ls_sql As String = ""
        Dim ldt_VendorBills As DataTable
        Dim ldr_VendorBills As DataRow

        'clear out all tables if they already exist
        _dsVendorBillsAndPurchaseOrder.Tables.Clear()

        '6/24/2010 - Modified purchase order querystring to include PODate, PONumber and PONumber - PODate as Description.

        '6/28/2010 - Excluded Vendor Bills which do not have PODetails associated to them. Using inner join because of this.

        'Get the Purchase Order Information
        ls_sql = "SELECT MAX(PurchaseOrder.PONumber) AS PONumber, MAX(PurchaseOrder.VendorID) AS VendorID, MAX(PurchaseOrder.ClientID) AS ClientID, MAX(PurchaseOrder.PODate) AS PODate, "

        ' Grouping is by PODetailID, so each result row is one detail line. The MAX calls carry
        ' the PO's own fields through the grouping, and Amount is that line's units times rate. On
        ' the SQL provider the ID is cast to text before MAX.
        If UCase(Session.Item("gs_DataProvider")) = "SQL" Then
            ls_sql = ls_sql & "MAX(CAST(PurchaseOrderDetail.PODetailID AS VARCHAR(100))) "
        Else
            ls_sql = ls_sql & "MAX(PurchaseOrderDetail.PODetailID) "
        End If

        ls_sql = ls_sql & "AS PODetailID, MAX(PurchaseOrderDetail.ProjectID) AS ProjectID, SUM(PurchaseOrderDetail.Units) AS Units, SUM(PurchaseOrderDetail.Units * PurchaseOrderDetail.Rate) AS Amount, "
        ' Status and UR are placeholders, filled from received quantities below.
        ls_sql = ls_sql & "'' AS Status, 0 AS UR FROM (PurchaseOrder INNER JOIN PurchaseOrderDetail ON PurchaseOrder.POID = PurchaseOrderDetail.POID) GROUP BY PurchaseOrderDetail.PODetailID"

        ldt_temp = New DataTable
        lda_GetPurchaseOrderDetailData = New OleDbDataAdapter(ls_sql, CType(Session.Item("cnGlobal"), OleDbConnection))
        lda_GetPurchaseOrderDetailData.Fill(ldt_temp)

        'add table to ds
        _dsVendorBillsAndPurchaseOrder.Tables.Add(ldt_temp)
        ' Tables(0) is the table just added, because the set was cleared at the start.
        _dsVendorBillsAndPurchaseOrder.Tables(0).TableName = "PurchaseOrder"

        ldt_temp = Nothing
        lda_GetPurchaseOrderDetailData.Dispose()

        'Get PO Details that have been received
        ls_sql = "SELECT  PODetailID, SUM(UnitsReceived) AS UR FROM PurchaseOrderReceived GROUP BY PODetailID;"

        ldt_PODetailReceived.TableName = "PurchaseOrderReceived"
        ' Sums of UnitsReceived per detail line, matched to each PO line by PODetailID below.
        ldt_PODetailReceived = gf_GetDataTable(CType(Session.Item("cnGlobal"), OleDbConnection), ls_sql, 1, fi_TotalRows, 10, True)

        '20100225 - added false because SQL table names case sensitive YES while others values are NO and field names were getting set as upper case
        _dsVendorBillsAndPurchaseOrder.CaseSensitive = False
        'Add the columns to dataset for Purchase Order status and units received
        For Each ldr_Row In _dsVendorBillsAndPurchaseOrder.Tables("PurchaseOrder").Rows
            Dim ldr_temp2 As DataRow
            Dim Total As Decimal = 0
            ' PODetailID is compared as text. A line with no received rows keeps a Total of 0.
            For Each ldr_temp2 In ldt_PODetailReceived.Select("PODetailID='" & ldr_Row("PODetailID").ToString & "'")
                Total += Decimal.Parse(ldr_temp2("UR").ToString)
            Next

            'Now set the status for the PurchaseOrder Row
            'by default if the UR is null then the status should be open
            If Total = Decimal.Zero Then
                ' Nothing received gives Open, all units received gives Closed, and fewer gives
                ' Partially Received. More received than ordered matches no branch and keeps the
                ' empty status. Example: Units 10 with 4 received gives Partially Received and UR
                ' 4.
                ldr_Row("Status") = "Open"
            ElseIf Decimal.Parse(ldr_Row("Units").ToString) = Total Then
                ldr_Row("Status") = "Closed"
            ElseIf Decimal.Parse(ldr_Row("Units").ToString) > Total Then
                ldr_Row("Status") = "Partially Received"
            End If

            ldr_Row("UR") = Total

        Next

        'Create the Purchase Order datatable
        Dim pt As New DataTable("PurchaseOrder")
        ' These column names, spaces included, are what the grid headers, the default view sort
        ' and ItemDataBound's Cells(9) for Amount depend on.
        pt.Columns.Add("PO Number", GetType(System.String))
        pt.Columns.Add("Vendor ID", GetType(System.String))
        pt.Columns.Add("Client ID", GetType(System.String))
        pt.Columns.Add("PO Date", GetType(System.DateTime))
        pt.Columns.Add("PODetailID", GetType(System.Guid))
        pt.Columns.Add("ProjectID", GetType(System.String))
        pt.Columns.Add("Units", GetType(System.Decimal))
        pt.Columns.Add("UR", GetType(System.Decimal))
        pt.Columns.Add("Status", GetType(System.String))
        pt.Columns.Add("Amount", GetType(System.Decimal))

        Dim prow As DataRow

        'Now add POs with the same PO number to the datatable as one PO
        For Each ldr_Row In _dsVendorBillsAndPurchaseOrder.Tables("PurchaseOrder").DefaultView.ToTable(True, "ProjectID", "PONumber").Rows
            ' One row per distinct ProjectID and PONumber pair. Units, received units and amount
            ' are summed over the pair's detail lines, and the other fields take the values of the
            ' last matching line. Example: lines of 5 and 3 units with 5 and 0 received give Units
            ' 8, UR 5 and Partially Received.
            prow = pt.NewRow
            ' The sums start at zero so += adds to a number rather than to DBNull.
            prow("UR") = 0
            prow("Units") = 0
            prow("Amount") = 0
            For Each ldr_pd In _dsVendorBillsAndPurchaseOrder.Tables("PurchaseOrder").Select("ProjectID='" & ldr_Row("ProjectID").ToString.Replace("'", "''") & "' AND PONumber='" & ldr_Row("PONumber").ToString.Replace("'", "''") & "'")
                prow("Units") += Decimal.Parse(ldr_pd("Units").ToString)
                prow("UR") += Decimal.Parse(ldr_pd("UR").ToString)
                prow("Amount") += Decimal.Parse(ldr_pd("Amount").ToString)

                prow("PODetailID") = ldr_pd("PODetailID")
                prow("PO Number") = ldr_pd("PONumber").ToString
                prow("Vendor ID") = ldr_pd("VendorID").ToString
                prow("Client ID") = ldr_pd("ClientID").ToString
                ' The date is assigned as text, and the DataRow converts it for the DateTime
                ' column.
                prow("PO Date") = ldr_pd("PODate").ToString
                prow("ProjectID") = ldr_pd("ProjectID").ToString

            Next

            ' The same status rule as for detail lines, applied to the summed values. A PO with
            ' more received than ordered gets no Status value.
            If Decimal.Parse(prow("UR").ToString) = Decimal.Zero Then
                prow("Status") = "Open"
            ElseIf Decimal.Parse(prow("Units").ToString) = Decimal.Parse(prow("UR").ToString) Then
                prow("Status") = "Closed"
            ElseIf Decimal.Parse(prow("Units").ToString) > Decimal.Parse(prow("UR").ToString) Then
                prow("Status") = "Partially Received"
            End If
            pt.Rows.Add(prow)

        Next

        'add the combined table
        _dsVendorBillsAndPurchaseOrder.Tables.Remove("PurchaseOrder")
        ' The summed table replaces the detail-level table under the same name, PurchaseOrder.
        _dsVendorBillsAndPurchaseOrder.Tables.Add(pt)

        'Get the Vendor Bill Information from the Time Enetry Table
        ls_sql = "SELECT "

        ' As in the PO query, the SQL provider gets IDs cast to text before MAX.
        If UCase(Session.Item("gs_DataProvider")) = "SQL" Then
            ls_sql = ls_sql & "MAX(CAST(VendorBill.VendorBillID AS VARCHAR(100))) "
        Else
            ls_sql = ls_sql & "MAX(VendorBill.VendorBillID) "
        End If
        ls_sql = ls_sql & "AS VendorBillID, MAX(VendorBill.BillNumber) AS BillNumber, MAX(VendorBill.VendorID) AS VendorID, MAX(VendorBill.BillDate) AS BillDate, MAX(VendorBill.BillDueDate) AS BillDueDate, MAX('Not Billed') AS Status, TimeEntry.ProjectID, "
        If UCase(Session.Item("gs_DataProvider")) = "SQL" Then
            ls_sql = ls_sql & "MAX(CAST(TimeEntry.TransactionID AS VARCHAR(100))) "
        Else
            ls_sql = ls_sql & "MAX(TimeEntry.TransactionID) "

        End If
        ls_sql = ls_sql & "AS TransactionID, MAX(TimeEntry.TEBillStatus) AS TEBillStatus, "
        ' For each project and bill number, Amount is hours times rate plus three tax percentages
        ' of that product, i.e. hours*rate*(1+(TETax1+TETax2+TETax3)/100). For example, 10 hours
        ' at 50 with TETax1 8 and the others 0 gives 540.
        ls_sql = ls_sql & "SUM(((TEHours * TEBillRate) + (((TEHours * TEBillRate) * TETax1) / 100) + (((TEHours * TEBillRate) * TETax2) / 100) + (((TEHours * TEBillRate) * TETax3) / 100))) AS Amount "
        ls_sql = ls_sql & "FROM VendorBill, TimeEntry WHERE VendorBill.VendorBillID = TimeEntry.VendorBillID GROUP BY ProjectID, VendorBill.BillNumber "

        ' The expense part returns the same columns, with the summed charge amount as Amount.
        ' UNION drops rows that are equal in every column, so a time row and an expense row that
        ' agree in all fields, amount included, come through once.
        ls_sql = ls_sql & "UNION SELECT "
        If UCase(Session.Item("gs_DataProvider")) = "SQL" Then
            ls_sql = ls_sql & "MAX(CAST(VendorBill.VendorBillID AS VARCHAR(100))) "
        Else
            ls_sql = ls_sql & "MAX(VendorBill.VendorBillID) "

        End If
        ls_sql = ls_sql & "AS VendorBillID, MAX(VendorBill.BillNumber) AS BillNumber, MAX(VendorBill.VendorID) AS VendorID, MAX(VendorBill.BillDate) AS BillDate, MAX(VendorBill.BillDueDate) AS BillDueDate, MAX('Not Billed') AS Status, ExpenseLog.ProjectID, "
        If UCase(Session.Item("gs_DataProvider")) = "SQL" Then
            ls_sql = ls_sql & "MAX(CAST(ExpenseLog.TransactionID AS VARCHAR(100))) "
        Else
            ls_sql = ls_sql & "MAX(ExpenseLog.TransactionID) "

        End If

        ls_sql = ls_sql & "AS TransactionID, MAX(ExpenseLog.ELBilled) AS TEBillStatus, SUM(ExpenseLog.ELChgAmt) AS Amount "
        ls_sql = ls_sql & "FROM VendorBill, ExpenseLog WHERE VendorBill.VendorBillID = ExpenseLog.VendorBillID GROUP BY ProjectID, VendorBill.BillNumber"

        ' ldt_temp can hold two rows for one project and bill, one from each source.
        ldt_temp = gf_GetDataTable(CType(Session.Item("cnGlobal"), OleDbConnection), ls_sql, 1, fi_TotalRows, 10, True)
        'Now create a datatable to conatin records and total amount of bills based on tmesheets and expense logs
        ldt_VendorBills = New DataTable("VendorBills")
        ldt_VendorBills.Columns.Add("Bill Number", GetType(System.String))
        ldt_VendorBills.Columns.Add("Vendor ID", GetType(System.String))
        ldt_VendorBills.Columns.Add("Bill Date", GetType(System.DateTime))
        ldt_VendorBills.Columns.Add("Bill Due Date", GetType(System.DateTime))
        ldt_VendorBills.Columns.Add("VendorBillID", GetType(System.Guid))
        ldt_VendorBills.Columns.Add("TransactionID", GetType(System.Guid))
        ldt_VendorBills.Columns.Add("TEBillStatus", GetType(System.String))
        ldt_VendorBills.Columns.Add("ProjectID", GetType(System.String))
        ldt_VendorBills.Columns.Add("Amount", GetType(System.Decimal))
        ldt_VendorBills.Columns.Add("Status", GetType(System.String))

        Dim ldt_BillGroupByProject As New DataTable
        ' Distinct ProjectID and BillNumber pairs. Each pair becomes one row whose Amount sums
        ' both sources; for example, time of 540 plus expenses of 60 gives 600. The ID, date and
        ' status fields come from the last matching row.
        ldt_BillGroupByProject = ldt_temp.DefaultView.ToTable(True, "ProjectID", "BillNumber")
        For Each ldr_Row In ldt_BillGroupByProject.Rows
            Dim ldr_VendorBill As DataRow
            ldr_VendorBill = ldt_VendorBills.NewRow
            Dim Total As Decimal = 0
            ' Quotes in the keys are doubled so the Select filter stays a valid expression.
            For Each ldr_VendorBills In ldt_temp.Select("ProjectID='" & ldr_Row("ProjectID").ToString.Replace("'", "''") & "' AND BillNumber='" & ldr_Row("BillNumber").ToString.Replace("'", "''") & "'")
                ldr_VendorBill("VendorBillID") = ldr_VendorBills("VendorBillID")
                ldr_VendorBill("Bill Number") = ldr_VendorBills("BillNumber")
                ldr_VendorBill("Vendor ID") = ldr_VendorBills("VendorID")
                ldr_VendorBill("Bill Date") = ldr_VendorBills("BillDate")
                ldr_VendorBill("Bill Due Date") = ldr_VendorBills("BillDueDate")

                ldr_VendorBill("TransactionID") = ldr_VendorBills("TransactionID")
                ldr_VendorBill("TEBillStatus") = ldr_VendorBills("TEBillStatus")
                Total += Decimal.Parse(ldr_VendorBills("Amount").ToString)
            Next
            ' Amount is set after the loop, so a pair with a single source row still gets that
            ' row's amount as its total.
            ldr_VendorBill("Amount") = Total
            ldr_VendorBill("ProjectID") = ldr_Row("ProjectID").ToString
            ldt_VendorBills.Rows.Add(ldr_VendorBill)
        Next
        'Add the new VendorBill string into the dataset
        _dsVendorBillsAndPurchaseOrder.Tables.Add(ldt_VendorBills)

    End Sub

End Class

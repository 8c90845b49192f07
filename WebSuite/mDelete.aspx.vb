Imports Microsoft.VisualBasic
Imports WebSuite.BQWS_TimeEntry
Imports WebSuite.BQENUMS

Partial Public Class mDelete
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    ''' <summary>
    ''' Returns the user to the viewer they came from: a Type of TIME, in any case, goes to the time
    ''' viewer, and any other Type goes to the expense viewer.
    ''' </summary>
    Protected Sub cmdNo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdNo.Click
        If Request.QueryString.Get("Type").ToUpper.Equals("TIME") Then
            Response.Redirect("mTimeViewer.aspx", True)
        Else
            Response.Redirect("mExpViewer.aspx", True)
        End If
    End Sub

    ''' <summary>
    ''' A delete runs only when the query string has values, Type is TIME or EXP in any case, and
    ''' the matching session delete flag is True. In every other case nothing is deleted, and the
    ''' page simply posts back.
    ''' </summary>
    Protected Sub cmdYes_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdYes.Click
        Dim strType As String
        strType = Request.QueryString.Get("Type")

        If Not (Request.QueryString Is Nothing) AndAlso Request.QueryString.Count > 0 Then
            If strType.ToUpper = "TIME" Then
                If Session("giTEAllowDelete") = True Then
                    Call fp_DeleteTE()
                End If
            ElseIf strType.ToUpper = "EXP" Then
                If Session("giELAllowDelete") = True Then
                    Call fp_DeleteEL()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The ID query value is turned into a Guid for the ownership count, so an ID that is not a
    ''' Guid throws there, before anything is deleted.
    ''' </summary>
    Private Sub fp_DeleteTE()
        Dim iTEDeleteID As String
        Dim lsTE As TimeEntry

        iTEDeleteID = Request.QueryString.Get("ID")
        ' Only the user's own entries are deleted here, as the viewer lists only those
        If gf_ExecuteQueryScalar("SELECT COUNT(*) FROM TimeEntry WHERE TEID = ? AND EmployeeID = ?", Session("cnGlobal"), New Guid(iTEDeleteID), Session("gs_UserID")) = "0" Then lblMessage.Text = "This entry cannot be deleted." : Exit Sub

        ' A provider of JET builds TimeEntry for Access. Any other provider value builds it for
        ' SQL.
        If Session("gs_DataProvider") = "JET" Then
            lsTE = New BQWS_TimeEntry.TimeEntry(Session("cnGlobal"), BQWS_DataBaseType.MSAccess)
        Else
            lsTE = New BQWS_TimeEntry.TimeEntry(Session("cnGlobal"), BQWS_DataBaseType.SQL)
        End If
        Call lsTE.DeleteTimeEntry(iTEDeleteID)

        ' Workflow records are removed only when the returned message equals the success text,
        ' ignoring case. The redirect to the time viewer follows whatever the outcome.
        If (lsTE.ReturnMessage.ToUpper = "DATA DELETED SUCCESSFULLY.") Then
            Call gf_DeleteFromWorkFlow(iTEDeleteID, True, Nothing, BQWS_SrvcTypes.TimeTracking)
        End If
        Response.Redirect("mTimeViewer.aspx", True)


    End Sub

    ''' <summary>
    ''' Uses the same ownership check as the time path. The row is then removed through
    ''' gf_DeleteRecord, keyed on the ELID column as a GUID, and a result of 0 counts as success.
    ''' </summary>
    Private Sub fp_DeleteEL()
        Dim iELDeleteID As String
        Dim iResult As Short

        iELDeleteID = Request.QueryString.Get("ID")
        If gf_ExecuteQueryScalar("SELECT COUNT(*) FROM ExpenseLog WHERE ELID = ? AND EmployeeID = ?", Session("cnGlobal"), New Guid(iELDeleteID), Session("gs_UserID")) = "0" Then lblMessage.Text = "This entry cannot be deleted." : Exit Sub

        iResult = gf_DeleteRecord(iELDeleteID, "GUID", "ELID", "ExpenseLog", Session("gs_DataProvider"), CType(Session("cnGlobal"), OleDb.OleDbConnection))
        ' On success, the workflow records are removed before the redirect, so they go together
        ' with the row. Any other result keeps the user on this page with the message.
        If iResult = 0 Then
            Call gf_DeleteFromWorkFlow(iELDeleteID, True, Nothing, BQWS_SrvcTypes.ExpenseLog)
            Response.Redirect("mExpViewer.aspx", True)
        Else
            lblMessage.Text = "This entry cannot be deleted."
        End If

    End Sub
End Class

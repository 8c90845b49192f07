'A message box in the browser when the page has loaded
Public Class Alert
    Public Shared Sub Show(ByVal pMessage As String, ByVal pKey As String)
        Dim pgCurrent As UI.Page = CType(HttpContext.Current.Handler, UI.Page)
        pgCurrent.ClientScript.RegisterStartupScript(GetType(Alert), pKey, "alert('" & pMessage.Replace("\", "\\").Replace("'", "\'") & "');", True)
    End Sub
End Class

Imports Microsoft.VisualBasic

Partial Class Mobile_mNavigator
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Image6 is hidden on the first request only when the session Mode is HOST. Otherwise it keeps
    ''' its visibility from the markup.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Me.Page.IsPostBack Then
            If Session("Mode") = "HOST" Then
                Me.Image6.Visible = False
            End If

        End If
    End Sub
End Class

Option Strict On
Option Explicit On

Partial Public Class Mobile_mTimeViewer

    '''<summary>
    '''form1 control.
    '''</summary>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''pnlAddEditTE control.
    '''</summary>
    Protected WithEvents pnlAddEditTE As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lnkNew control.
    '''</summary>
    Protected WithEvents lnkNew As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''lnlMemu control.
    '''</summary>
    Protected WithEvents lnlMemu As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''lnkLogout control.
    '''</summary>
    Protected WithEvents lnkLogout As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''lblPeriod control.
    '''</summary>
    Protected WithEvents lblPeriod As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddPeriod control.
    '''</summary>
    Protected WithEvents ddPeriod As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''cmdRefresh control.
    '''</summary>
    Protected WithEvents cmdRefresh As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Label4 control.
    '''</summary>
    Protected WithEvents Label4 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddApplyFilters control.
    '''</summary>
    Protected WithEvents ddApplyFilters As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''gridTE control.
    '''</summary>
    Protected WithEvents gridTE As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''lblmessage control.
    '''</summary>
    Protected WithEvents lblmessage As Global.System.Web.UI.WebControls.Label
End Class

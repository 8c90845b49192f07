' Lets a user pick an invoice template from the folders under the session's invoices path, preview
' it as an image, and send the choice back to the window that opened this page. On first load, the
' folder and file names from the query string are saved in view state. The tree then gets a root
' node and one node per subfolder, and the matching subfolder is filled and selected at once.
' Other subfolders are filled through TreeNodePopulate when expanded. OK writes the choice into
' the opener's text box named by pTextBox, and both OK and Cancel close the window.
Imports System.IO
Imports System.Web
Imports System.Web.UI.WebControls
Partial Public Class Billing_InvoiceTemplate
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each method that uses this path reads it again from Session("InvoicesPath"), so no value is
    ''' relied on across requests.
    ''' </summary>
    Dim fs_InvoiceDir As String = ""


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            ' These are kept in view state so they last across postbacks, and they are compared
            ' with real folder and file names when the tree is built.
            Me.ViewState("FolderName") = Request.QueryString("pInvoiceFolder")
            Me.ViewState("FileName") = Request.QueryString("pInvoiceFile")
            Call fp_subFillReportGrps()
        End If
        Page.MaintainScrollPositionOnPostBack = "true"
    End Sub

    Private Sub fp_subFillReportGrps()

        fs_InvoiceDir = Session("InvoicesPath")

        tv.Nodes.Clear()
        Dim Parentnode As New TreeNode
        Parentnode.Text = "Invoices"
        ' The root's value is the last segment of the invoices path, so a file's ValuePath reads
        ' like "Invoices/Std/a.rpc", which the preview later uses as a URL under "../".
        Parentnode.Value = Path.GetFileName(fs_InvoiceDir)
        Parentnode.SelectAction = TreeNodeSelectAction.SelectExpand
        tv.Nodes.Add(Parentnode)
        Try
            Dim str As String = ""
            Dim dirs As String() = Directory.GetDirectories(fs_InvoiceDir)
            For Each str In dirs

                Dim folderNode As New TreeNode

                folderNode.SelectAction = TreeNodeSelectAction.SelectExpand
                folderNode.Text = Path.GetFileName(str)
                folderNode.Value = Path.GetFileName(str)
                folderNode.Expanded = False
                ' Folders are filled only when expanded, by tv_TreeNodePopulate, unless one is
                ' preselected below.
                folderNode.PopulateOnDemand = True

                Parentnode.ChildNodes.Add(folderNode)
                ' Only the folder named by pInvoiceFolder is filled, selected and expanded during
                ' the first load.
                If Me.ViewState("FolderName") = Path.GetFileName(str) Then
                    folderNode.Selected = True
                    ' The children are filled here, so populating on demand is turned off first:
                    ' on Mono the first use of ChildNodes already raises TreeNodePopulate.
                    folderNode.PopulateOnDemand = False
                    ' This reads tv.SelectedNode, so folderNode must be marked selected before the
                    ' call.
                    fp_CustomTreeNodePopulate()
                    folderNode.Expanded = True

                End If


            Next
        Catch ex As Exception
        End Try


    End Sub

    Protected Sub tv_SelectedNodeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles tv.SelectedNodeChanged

        ' Root and folder nodes have no ".rpc" in their value path, so selecting them leaves the
        ' preview unchanged.
        If Not tv.SelectedNode.ValuePath.Contains(".rpc") Then
            Exit Sub
        End If

        Dim fs_RptName As String
        Dim node As TreeNode = tv.SelectedNode
        fs_RptName = node.ValuePath
        ' The preview image sits beside the template with the same name and a .jpg extension, for
        ' example "Invoices/Std/a.rpc" becomes "Invoices/Std/a.jpg".
        fs_RptName = fs_RptName.Replace(".rpc", ".jpg")
        ImageButton1.ImageUrl = "../" & fs_RptName
        ImageButton1.Width = "820"


        txtFind.Text = fs_RptName
        ' The path is JavaScript-encoded because it sits inside a single-quoted string, and
        ' returning false stops the image button from posting back.
        ImageButton1.OnClientClick = "javascript:var Nwnd=window.open('../" & HttpUtility.JavaScriptStringEncode(fs_RptName) & "','InvoiceTempalte','status=0,top=0,left=0,toolbar=0,scrollbars=1,resizable=1');Nwnd.focus();return false;"


    End Sub

    Protected Sub tv_TreeNodePopulate(ByVal sender As Object, ByVal e As TreeNodeEventArgs) Handles tv.TreeNodePopulate
        fs_InvoiceDir = Session("InvoicesPath")
        Try


            Dim parentNode As TreeNode = e.Node
            ' The disk path is built from the node's Text, which holds the real folder name.
            Dim fs_ChildFullPath As String = fs_InvoiceDir & ("\") & e.Node.Text
            If Directory.Exists(fs_ChildFullPath) Then
                For Each filePath As String In Directory.GetFiles(fs_ChildFullPath & ("\"), "*.rpc")
                    Dim fileNode As New TreeNode
                    fileNode.SelectAction = TreeNodeSelectAction.Select
                    fileNode.Text = Path.GetFileName(filePath)
                    ' "%" is escaped as "%25" only in Value because the value path becomes a URL,
                    ' so "a%b.rpc" gets the value "a%25b.rpc". Text keeps the real name, which is
                    ' what OK returns.
                    fileNode.Value = Path.GetFileName(filePath.Replace("%", "%25"))
                    fileNode.PopulateOnDemand = False
                    parentNode.ChildNodes.Add(fileNode)
                Next
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Fills the selected folder the same way tv_TreeNodePopulate does, and also selects the file
    ''' named by pInvoiceFile and sets the preview, so the page opens showing the earlier choice.
    ''' </summary>
    Protected Sub fp_CustomTreeNodePopulate()
        fs_InvoiceDir = Session("InvoicesPath")
        Try
            Dim parentNode As TreeNode = tv.SelectedNode
            Dim fs_ChildFullPath As String = fs_InvoiceDir & ("\") & tv.SelectedNode.Text
            If Directory.Exists(fs_ChildFullPath) Then
                For Each filePath As String In Directory.GetFiles(fs_ChildFullPath & ("\"), "*.rpc")
                    Dim fileNode As New TreeNode

                    fileNode.SelectAction = TreeNodeSelectAction.Select
                    fileNode.Text = Path.GetFileName(filePath)
                    fileNode.Value = Path.GetFileName(filePath.Replace("%", "%25"))
                    fileNode.PopulateOnDemand = False
                    parentNode.ChildNodes.Add(fileNode)


                    ' The comparison uses the real file name, not the escaped node value.
                    If Me.ViewState("FileName") = Path.GetFileName(filePath) Then
                        fileNode.Selected = True
                        ImageButton1.ImageUrl = "../" & fileNode.ValuePath.Replace(".rpc", ".jpg")
                        ImageButton1.Width = "820"
                        ImageButton1.OnClientClick = "javascript:var Nwnd=window.open('../" & HttpUtility.JavaScriptStringEncode(fileNode.ValuePath.Replace(".rpc", ".jpg")) & "','InvoiceTempalte','status=0,top=0,left=0,toolbar=0,scrollbars=1,resizable=1');Nwnd.focus();return false;"

                    End If

                Next
            End If
        Catch ex As Exception
        End Try

    End Sub

    Protected Sub cmdOk_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdOk.Click
        ' When nothing or only a folder is selected, no script is registered and the window stays
        ' open.
        If Not tv.SelectedNode Is Nothing Then
            If tv.SelectedNode.ValuePath.Contains(".rpc") Then
                ' The opener's field gets "folder\file", the file's real name from the node's text. If
                ' the opener or field is gone, the catch still closes the window.
                Page.ClientScript.RegisterClientScriptBlock(GetType(Billing_InvoiceTemplate), "Alert Message", "<script language=Javascript>" & "try{" & "window.opener.document.getElementById('" & HttpUtility.JavaScriptStringEncode(Request.QueryString("pTextBox")) & "').value = '" & HttpUtility.JavaScriptStringEncode(tv.SelectedNode.Parent.Value & "\" & tv.SelectedNode.Text) & "'" & ";" & "window.close();}catch(e){window.close();};</script>")
            End If
        End If
    End Sub

    Protected Sub lnkOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkOk.Click
        ' Both arguments are Nothing, which is fine because cmdOk_Click reads neither.
        cmdOk_Click(Nothing, Nothing)
    End Sub

    Protected Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdCancel.Click

        ' This uses the same type and key as the OK script, and each request runs at most one of
        ' the two handlers.
        Page.ClientScript.RegisterClientScriptBlock(GetType(Billing_InvoiceTemplate), "Alert Message", "<script language=Javascript> window.close(); </script>")


    End Sub

    Protected Sub lnkCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkCancel.Click
        cmdCancel_Click(Nothing, Nothing)
    End Sub

    Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' This runs on every request, and each of these controls reads the preview's current src
        ' on the client and opens it in the same named pop-up. It depends on the image rendering
        ' with the client id 'ImageButton1'.
        cmdView.Attributes.Add("onclick", "javascript:var Nwnd=window.open(document.getElementById('ImageButton1').src ,'InvoiceTempalte','status=0,top=0,left=0,toolbar=0,scrollbars=1,resizable=1');Nwnd.focus();return false;")
        lnkView.Attributes.Add("onclick", "javascript:var Nwnd=window.open(document.getElementById('ImageButton1').src ,'InvoiceTempalte','status=0,top=0,left=0,toolbar=0,scrollbars=1,resizable=1');Nwnd.focus();return false;")
    End Sub


End Class

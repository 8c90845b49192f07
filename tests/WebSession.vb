Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions

' A browser session on the web server: cookies kept, redirects followed, forms posted back with their state.
Public Class WebSession
    Private ReadOnly baseUrl As String
    Private ReadOnly cookies As New CookieContainer()
    Public Url As String
    Public Html As String

    Public Sub New(ByVal db As StandIn)
        baseUrl = "http://127.0.0.1:" & db.WebPort
    End Sub

    Private Function Send(ByVal path As String, ByVal body As String, Optional ByVal contentType As String = "application/x-www-form-urlencoded") As String
        Dim req = CType(WebRequest.Create(If(path.StartsWith("http"), path, baseUrl & path)), HttpWebRequest)
        req.CookieContainer = cookies
        If body IsNot Nothing Then
            req.Method = "POST"
            req.ContentType = contentType
            Using w As New StreamWriter(req.GetRequestStream())
                w.Write(body)
            End Using
        End If
        Using resp = req.GetResponse(), r As New StreamReader(resp.GetResponseStream())
            Url = resp.ResponseUri.AbsolutePath
            Html = r.ReadToEnd()
        End Using
        Return Html
    End Function

    Public Function [Get](ByVal path As String) As String
        Return Send(path, Nothing)
    End Function

    ' Posts the current page's form back with its hidden fields and the given fields (a button's name and value included).
    Public Function Post(ByVal fields As NameValueCollection) As String
        Dim values = FormValues(fields)
        Return Send(FormTarget(), String.Join("&", values.AllKeys.Select(Function(k) k & "=" & Uri.EscapeDataString(values(k)))))
    End Function

    ' Posts the form as multipart/form-data: its hidden fields, the given fields and one file (input name, file name, text).
    Public Function PostFile(ByVal fields As NameValueCollection, ByVal input As String, ByVal fileName As String, ByVal text As String) As String
        Dim values = FormValues(fields), b = "----bq" & Guid.NewGuid().ToString("N"), body As New Text.StringBuilder()
        For Each k As String In values.AllKeys
            body.Append("--" & b & vbCrLf & "Content-Disposition: form-data; name=""" & k & """" & vbCrLf & vbCrLf & values(k) & vbCrLf)
        Next
        body.Append("--" & b & vbCrLf & "Content-Disposition: form-data; name=""" & input & """; filename=""" & fileName & """" & vbCrLf &
                    "Content-Type: application/octet-stream" & vbCrLf & vbCrLf & text & vbCrLf & "--" & b & "--" & vbCrLf)
        Return Send(FormTarget(), body.ToString(), "multipart/form-data; boundary=" & b)
    End Function

    Private Function FormValues(ByVal fields As NameValueCollection) As NameValueCollection
        Dim values As New NameValueCollection()
        For Each m As Match In Regex.Matches(Html, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            values(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        For Each k As String In fields.AllKeys
            values(k) = fields(k)
        Next
        Return values
    End Function

    Private Function FormTarget() As String
        Dim action = Regex.Match(Html, "<form[^>]*action=""([^""]*)""").Groups(1).Value
        Return New Uri(New Uri(baseUrl & Url), WebUtility.HtmlDecode(action)).ToString()
    End Function

    ' Posts back the link (a LinkButton or a sortable header) that shows this text; the n-th one when several do.
    Public Function Click(ByVal linkText As String, Optional ByVal n As Integer = 0) As String
        Dim target = Regex.Matches(Html, "__doPostBack\(&#39;([^&]+)&#39;,&#39;&#39;\)"">" & Regex.Escape(linkText) & "</a>")(n).Groups(1).Value
        Return Post(New NameValueCollection From {{"__EVENTTARGET", target}})
    End Function

    ' Chooses a value in an auto-postback drop-down list.
    Public Function Choose(ByVal listID As String, ByVal value As String) As String
        Return Post(New NameValueCollection From {{listID, value}, {"__EVENTTARGET", listID}})
    End Function

    ' The text of the element with this id.
    Public Function Text(ByVal id As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(Html, "id=""" & id & """[^>]*>([^<]*)<").Groups(1).Value)
    End Function

    ' Opens a session behind the licence check through the test fixture page.
    Public Sub Login(ByVal uid As String, ByVal pwd As String, Optional ByVal mode As String = "")
        [Get]("/Mobile/TestLogin.aspx?uid=" & uid & "&pwd=" & pwd & "&Mode=" & mode)
    End Sub
End Class

' Online host stand-in: a plain stand-in for the outside sign-in ("online host") SOAP service that the
' client proxy BQOHost2011WebServices (BQOWSWebService/BQOHost2011WebServices/Reference.vb) calls.
' It serves SOAP 1.1, document/literal wrapped, over System.Net.HttpListener on 127.0.0.1 (any path), and
' answers only the operations the service calls, from an accounts file of its own:
'   - DBConnect with checkUserType (wire element "With userName, userPswd and checkUserType", encoded
'     as XmlConvert.EncodeLocalName does): signs a user in. One datafile: the connection (Server,
'     DbFile, DBUserID, DBPassword encrypted with BQClassLibrary.Encryption.EncryptData) and an empty
'     Message. Several datafiles: HasMultipleDB true and Message holding a DataSet's XML with one "WS"
'     row (DataFileID, DataFileName) per datafile. Unknown user or wrong password: Message says so.
'     checkUserType is read but not used.
'   - GetConnection(dbFileName): the connection of the datafile with that ID (as above).
'   - CreateNewAccount(...): checks the admin credentials, refuses an e-mail it already has, otherwise
'     appends an <Account> to the accounts file and returns "Success" with the new ID in strActID.
' Anything else gets a SOAP fault.
'
' Usage: mono OnlineHost.exe <port> <accounts file>
'
' Accounts file (XML, read again on every request; see Accounts.xml):
'   <OnlineHost>
'     <Admin UserName="..." Password="..." />            credentials CreateNewAccount must be given
'     <Account ID="1001" Email="..." CompanyName="..."     one per customer account; the other attributes
'              CRMID="" FirstName="" LastName=""           (CRMID ... Created) are only recorded
'              Phone="" Country="" Industry="" Created="">
'       <DataFile ID="1" Name="..." Server="..." Database="..." UserID="..." Password="..." />
'       <User Name="..." Password="..." />                 signs in; gets all datafiles of its account
'     </Account>
'   </OnlineHost>
' User names and e-mails compare without case; passwords with case. DataFile IDs are unique in the file.
' New accounts get the next number after the highest numeric Account ID (at least 1001), no users and
' no datafiles.
Imports System.Data
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq
Imports BQClassLibrary

Module Program
    Private Const Tns As String = "http://VelroVioOnlineHost/"
    Private Const SoapNs As String = "http://schemas.xmlsoap.org/soap/envelope/"
    ' Operation element names as Reference.vb's attributes give them (before XML name encoding).
    Private Const OpDBConnect As String = "With userName, userPswd and checkUserType"
    Private Const OpGetConnection As String = "GetConnection"
    Private Const OpCreateNewAccount As String = "CreateNewAccount"

    Private AccountsFile As String

    ' What DBConnect / GetConnection send back: the BQConnection fields this stand-in fills.
    Private Class Conn
        Public DBUserID, DBPassword, DbFile, Server, CompanyName, AccountID As String
        Public Message As String = String.Empty
        Public HasMultipleDB As Boolean
    End Class

    Function Main(ByVal args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: mono OnlineHost.exe <port> <accounts file>")
            Return 2
        End If
        AccountsFile = Path.GetFullPath(args(1))
        LoadAccounts() ' fail early on a bad file
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & Integer.Parse(args(0)) & "/")
        listener.Start()
        Console.WriteLine("Online host stand-in on http://127.0.0.1:" & args(0) & "/ (accounts " & AccountsFile & ")")
        While True
            Dim ctx = listener.GetContext()
            Try
                Handle(ctx)
            Catch ex As Exception
                Console.Error.WriteLine("error: " & ex.ToString())
                Try
                    Send(ctx, 500, Fault("soap:Server", ex.Message))
                Catch
                End Try
            End Try
        End While
        Return 0
    End Function

    Private Sub Handle(ByVal ctx As HttpListenerContext)
        If ctx.Request.HttpMethod <> "POST" Then
            Dim text = Encoding.UTF8.GetBytes("Online host stand-in: POST SOAP 1.1 requests here." & vbLf)
            ctx.Response.ContentType = "text/plain; charset=utf-8"
            ctx.Response.ContentLength64 = text.Length
            ctx.Response.OutputStream.Write(text, 0, text.Length)
            ctx.Response.Close()
            Return
        End If
        Dim doc As New XmlDocument()
        Using reader As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
            doc.LoadXml(reader.ReadToEnd())
        End Using
        Dim ns As New XmlNamespaceManager(doc.NameTable)
        ns.AddNamespace("soap", SoapNs)
        Dim op As XmlElement = Nothing
        Dim body = doc.SelectSingleNode("/soap:Envelope/soap:Body", ns)
        If body IsNot Nothing Then
            For Each n As XmlNode In body.ChildNodes
                If n.NodeType = XmlNodeType.Element Then op = CType(n, XmlElement) : Exit For
            Next
        End If
        If op Is Nothing OrElse op.NamespaceURI <> Tns Then
            Send(ctx, 500, Fault("soap:Client", "No operation in namespace " & Tns & " in the SOAP body."))
            Return
        End If
        Dim name = XmlConvert.DecodeName(op.LocalName)
        Console.WriteLine(DateTime.Now.ToString("HH:mm:ss") & " " & name)
        Select Case name
            Case OpDBConnect
                Dim c = DBConnect(Param(op, "userName"), Param(op, "userPswd"))
                Send(ctx, 200, Envelope(OpDBConnect & "Response", ConnXml(OpDBConnect & "Result", c)))
            Case OpGetConnection
                Dim c = GetConnection(Param(op, "dbFileName"))
                Send(ctx, 200, Envelope(OpGetConnection & "Response", ConnXml(OpGetConnection & "Result", c)))
            Case OpCreateNewAccount
                Dim actID As String = String.Empty
                Dim result = CreateNewAccount(op, actID)
                Send(ctx, 200, Envelope(OpCreateNewAccount & "Response",
                                        Elem(OpCreateNewAccount & "Result", result), Elem("strActID", actID)))
            Case Else
                Send(ctx, 500, Fault("soap:Client", "The online host stand-in does not answer '" & name & "'."))
        End Select
    End Sub

    ' ---- operations ----

    Private Function DBConnect(ByVal userName As String, ByVal userPswd As String) As Conn
        Dim root = LoadAccounts()
        For Each acct In root.Elements("Account")
            For Each u In acct.Elements("User")
                If String.Equals(Attr(u, "Name"), If(userName, ""), StringComparison.OrdinalIgnoreCase) Then
                    If Attr(u, "Password") <> If(userPswd, "") Then Exit For
                    Dim files = acct.Elements("DataFile").ToList()
                    If files.Count = 0 Then Return New Conn With {.Message = "No datafile is set up for this user."}
                    If files.Count = 1 Then Return ConnOf(files(0))
                    Dim ds As New DataSet("NewDataSet")
                    Dim t = ds.Tables.Add("WS")
                    t.Columns.Add("DataFileID")
                    t.Columns.Add("DataFileName")
                    For Each f In files
                        t.Rows.Add(Attr(f, "ID"), Attr(f, "Name"))
                    Next
                    Dim sw As New StringWriter()
                    ds.WriteXml(sw)
                    Return New Conn With {.HasMultipleDB = True, .Message = sw.ToString(),
                                          .CompanyName = Attr(acct, "CompanyName"), .AccountID = Attr(acct, "ID")}
                End If
            Next
        Next
        Return New Conn With {.Message = "Invalid user name or password."}
    End Function

    Private Function GetConnection(ByVal dbFileName As String) As Conn
        For Each f In LoadAccounts().Elements("Account").Elements("DataFile")
            If Attr(f, "ID") = If(dbFileName, "") Then Return ConnOf(f)
        Next
        Return New Conn With {.Message = "Datafile not found."}
    End Function

    Private Function CreateNewAccount(ByVal op As XmlElement, ByRef actID As String) As String
        Dim doc = XDocument.Load(AccountsFile, LoadOptions.PreserveWhitespace)
        Dim root = doc.Root
        Dim admin = root.Element("Admin")
        If admin Is Nothing OrElse Attr(admin, "UserName") <> If(Param(op, "strAdminUserName"), "") _
           OrElse Attr(admin, "Password") <> If(Param(op, "strAdminPassword"), "") Then
            Return "Invalid admin user name or password."
        End If
        Dim email = If(Param(op, "strEmail"), "").Trim()
        If email = "" Then Return "An e-mail address is required."
        Dim nextID = 1001
        For Each acct In root.Elements("Account")
            If String.Equals(Attr(acct, "Email"), email, StringComparison.OrdinalIgnoreCase) Then Return "An account with this e-mail already exists."
            For Each u In acct.Elements("User")
                If String.Equals(Attr(u, "Name"), email, StringComparison.OrdinalIgnoreCase) Then Return "An account with this e-mail already exists."
            Next
            Dim n As Integer
            If Integer.TryParse(Attr(acct, "ID"), n) AndAlso n >= nextID Then nextID = n + 1
        Next
        actID = nextID.ToString()
        Dim last = root.Elements("Account").LastOrDefault()
        Dim added As New XElement("Account",
            New XAttribute("ID", actID),
            New XAttribute("Email", email),
            New XAttribute("CompanyName", If(Param(op, "strCompanyName"), "")),
            New XAttribute("CRMID", If(Param(op, "strCRMID"), "")),
            New XAttribute("FirstName", If(Param(op, "strFirstName"), "")),
            New XAttribute("LastName", If(Param(op, "strlastName"), "")),
            New XAttribute("Phone", If(Param(op, "strPhone"), "")),
            New XAttribute("Country", If(Param(op, "strCountryName"), "")),
            New XAttribute("Industry", If(Param(op, "strIndustryName"), "")),
            New XAttribute("Created", DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss")))
        If last IsNot Nothing Then
            last.AddAfterSelf(New XText(vbLf & "  "), added)
        Else
            root.Add(New XText("  "), added, New XText(vbLf))
        End If
        Using w = XmlWriter.Create(AccountsFile, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False)})
            doc.Save(w)
        End Using
        Return "Success"
    End Function

    ' ---- helpers ----

    Private Function LoadAccounts() As XElement
        Return XDocument.Load(AccountsFile).Root
    End Function

    Private Function Attr(ByVal e As XElement, ByVal name As String) As String
        Dim a = e.Attribute(name)
        Return If(a Is Nothing, "", a.Value)
    End Function

    Private Function ConnOf(ByVal f As XElement) As Conn
        Dim acct = f.Parent
        Return New Conn With {
            .Server = Encryption.EncryptData(Attr(f, "Server")),
            .DbFile = Encryption.EncryptData(Attr(f, "Database")),
            .DBUserID = Encryption.EncryptData(Attr(f, "UserID")),
            .DBPassword = Encryption.EncryptData(Attr(f, "Password")),
            .CompanyName = Attr(acct, "CompanyName"),
            .AccountID = Attr(acct, "ID")}
    End Function

    ' A request parameter: the child element of the operation element with that name, or Nothing.
    Private Function Param(ByVal op As XmlElement, ByVal name As String) As String
        For Each n As XmlNode In op.ChildNodes
            If n.NodeType = XmlNodeType.Element AndAlso n.LocalName = name Then Return n.InnerText
        Next
        Return Nothing
    End Function

    ' One response element in the service namespace; Nothing leaves it out (the proxy reads Nothing).
    Private Function Elem(ByVal name As String, ByVal value As Object) As XElement
        If value Is Nothing Then Return Nothing
        Return New XElement(XName.Get(XmlConvert.EncodeLocalName(name), Tns), value)
    End Function

    ' BQConnection in the order of Reference.vb's properties: DBUserID, DBPassword, ConnectionString,
    ' DbFile, Server, Message, CompanyName, AccountID, HasMultipleDB, EP. ConnectionString and EP are
    ' never filled here and so left out.
    Private Function ConnXml(ByVal name As String, ByVal c As Conn) As XElement
        Return New XElement(XName.Get(XmlConvert.EncodeLocalName(name), Tns),
            Elem("DBUserID", c.DBUserID),
            Elem("DBPassword", c.DBPassword),
            Elem("DbFile", c.DbFile),
            Elem("Server", c.Server),
            Elem("Message", c.Message),
            Elem("CompanyName", c.CompanyName),
            Elem("AccountID", c.AccountID),
            Elem("HasMultipleDB", XmlConvert.ToString(c.HasMultipleDB)))
    End Function

    Private Function Envelope(ByVal responseName As String, ByVal ParamArray content As Object()) As String
        Dim soap As XNamespace = SoapNs
        Dim env As New XElement(soap + "Envelope",
            New XAttribute(XNamespace.Xmlns + "soap", SoapNs),
            New XAttribute(XNamespace.Xmlns + "xsi", "http://www.w3.org/2001/XMLSchema-instance"),
            New XAttribute(XNamespace.Xmlns + "xsd", "http://www.w3.org/2001/XMLSchema"),
            New XElement(soap + "Body",
                New XElement(XName.Get(XmlConvert.EncodeLocalName(responseName), Tns), content)))
        Return "<?xml version=""1.0"" encoding=""utf-8""?>" & env.ToString(SaveOptions.DisableFormatting)
    End Function

    Private Function Fault(ByVal code As String, ByVal text As String) As String
        Dim soap As XNamespace = SoapNs
        Dim env As New XElement(soap + "Envelope",
            New XAttribute(XNamespace.Xmlns + "soap", SoapNs),
            New XElement(soap + "Body",
                New XElement(soap + "Fault",
                    New XElement("faultcode", code),
                    New XElement("faultstring", text))))
        Return "<?xml version=""1.0"" encoding=""utf-8""?>" & env.ToString(SaveOptions.DisableFormatting)
    End Function

    Private Sub Send(ByVal ctx As HttpListenerContext, ByVal status As Integer, ByVal xml As String)
        Dim bytes = New UTF8Encoding(False).GetBytes(xml)
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "text/xml; charset=utf-8"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub
End Module

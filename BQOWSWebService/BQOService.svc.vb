Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web
Imports System.IO
Imports System.Text
Imports System.Web
Imports BQClassLibrary

''' <summary>
''' Implements IBQOService. ValidateUser builds a token string, and every list and save method takes
''' that token back as pTokenID. The token is split on "|]". Its first four parts rebuild a SQL
''' connection string. Its later parts carry the security flag and the time-entry and expense-log
''' security strings.
''' </summary>
Public Class BQOService
  Implements IBQOService
  Private Sub New()
  End Sub

  ''' <summary>
  ''' Returns a ValidateUser whose StatusMessage is "Successful" only when the database opened and
  ''' the user checks passed. In that case TokenString holds the seven "|]"-separated parts in the
  ''' order server, database, user, password, security flag, time-entry security and expense-log
  ''' security. Each part is URL-encoded and followed by an encoded "|]". On most failures
  ''' StatusMessage carries the reason instead.
  ''' </summary>
  Public Function ValidateUser(ByVal pUserID As String, ByVal pPassword As String, Optional ByVal pBaseUrl As String = "", Optional pDataFileID As String = "") As ValidateUser Implements IBQOService.ValidateUser
    Dim lIsSecurityOn As Boolean
    Dim lErrorString As String = "Login Failed"
    ' Both credentials are required on every path, so a missing one throws before any host call or
    ' ini read happens.
    If pUserID Is Nothing OrElse pPassword Is Nothing Then
      Throw New ArgumentNullException()
    End If

    Dim lUser As New ValidateUser
    ' An empty pBaseUrl selects the online host login. Any other value selects the ini-file
    ' configuration on this server. The value of pBaseUrl is not used beyond that test.
    If pBaseUrl = "" Then
      Dim lBQwsAuth As New BQOHost2011WebServices.BQOHost2011WebServices
      ' The host web service call is made with the credentials of the process running this
      ' service.
      lBQwsAuth.Credentials = System.Net.CredentialCache.DefaultCredentials
      Dim lCurrBQConnection As BQOHost2011WebServices.BQConnection
      lCurrBQConnection = lBQwsAuth.DBConnect(pUserID, pPassword, False)
      ' The connection is switched to another datafile only when the caller named one, the host
      ' reports several databases, and the host's own XML list contains that ID. An unlisted ID
      ' keeps the first connection, whose Message is still the list.
      If Not pDataFileID = String.Empty AndAlso lCurrBQConnection.HasMultipleDB AndAlso IsListedDataFile(lCurrBQConnection.Message, pDataFileID) Then
        lCurrBQConnection = lBQwsAuth.GetConnection(pDataFileID)
      End If

      ' An empty Message from the host means a usable connection was returned. A non-empty Message
      ' is either an error text or, for multi-database accounts, the XML datafile list.
      If lCurrBQConnection.Message.Equals(String.Empty) Then
        lUser.UserID = pUserID
        ' The first four token parts are the host's Server, DbFile, DBUserID and DBPassword
        ' values, written exactly as the host returned them. ValidateToken later passes each of
        ' them to Encryption.DecryptData.
        lUser.TokenString = HttpUtility.UrlEncode(lCurrBQConnection.Server, System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) & HttpUtility.UrlEncode(lCurrBQConnection.DbFile, System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) & HttpUtility.UrlEncode(lCurrBQConnection.DBUserID, System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) & HttpUtility.UrlEncode(lCurrBQConnection.DBPassword, System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8)
        ' The same string is run through ValidateToken with URL decoding on. The connection opened
        ' here is therefore built the same way later calls will rebuild it from the token.
        Dim lConnStr As String = ValidateToken(HttpUtility.UrlEncode(lCurrBQConnection.Server, System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) & HttpUtility.UrlEncode(lCurrBQConnection.DbFile, System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) &
                                                     HttpUtility.UrlEncode(lCurrBQConnection.DBUserID, System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) & HttpUtility.UrlEncode(lCurrBQConnection.DBPassword, System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8))
        Dim lConnx As New SqlClient.SqlConnection(lConnStr)
        Try
          ' If the database cannot be opened, the method returns at once. TokenString keeps the
          ' four connection parts and StatusMessage is not "Successful".
          lConnx.Open()
        Catch ex As Exception
          lUser.StatusMessage = "The application encountered problem when trying to open your database. "
          Return lUser
        End Try
        Dim lEmpID As String = String.Empty
        Dim lWSSecString As String
        Dim lELSecString As String

        ' In this path pUserID is looked up as an employee email. When no row matches, lEmpID is
        ' "" and the security lookups below run with an empty ID.
        lEmpID = GetEmpID(pUserID, lConnx)
        lUser.EmployeeID = HttpUtility.UrlEncode(lEmpID)
        ' With security on, the two security strings come from the employee's settings. With
        ' security off, the defaults for each entity type are used. The Activity, Expense and
        ' Project lists later read these strings back from the token.
        lIsSecurityOn = BQClassLibrary.GlobalProc.CheckIsSecurityOn(lConnx)
        If lIsSecurityOn Then
          lWSSecString = BQClassLibrary.GlobalProc.getTimeEntrySecurity(lEmpID, lConnx)
          lELSecString = BQClassLibrary.GlobalProc.getExpenseLogSecurity(lEmpID, lConnx)
        Else
          lWSSecString = BQClassLibrary.GlobalProc.getDefaultSecuritySettings(EntityType.TimeEntry)
          lELSecString = BQClassLibrary.GlobalProc.getDefaultSecuritySettings(EntityType.ExpenseLog)
        End If
        ' Convert.ToInt32 writes the flag as "1" or "0". For example, with security off the token
        ' gains "0", the encoded separator, the default time-entry string, the separator, the
        ' default expense-log string and a final separator. GetTokenArray then finds these at
        ' indexes 4, 5 and 6.
        lUser.TokenString = lUser.TokenString & Convert.ToInt32(lIsSecurityOn) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) & HttpUtility.UrlEncode(lWSSecString, System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) & HttpUtility.UrlEncode(lELSecString, System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8)
        lUser.StatusMessage = "Successful"
        lConnx.Close()
      Else
        ' Within this Else branch the Message test is always true, so the choice rests on
        ' HasMultipleDB alone. When it is set, Message is XML listing the account's datafiles.
        If Not lCurrBQConnection.Message.Equals(String.Empty) And lCurrBQConnection.HasMultipleDB = True Then
          lUser.StatusMessage = "Multiple Datafiles"
          Dim lDataStreamReader As StringReader = New StringReader(lCurrBQConnection.Message)
          Dim lds As DataSet = New DataSet()
          lds.ReadXml(lDataStreamReader)
          ' The "WS" table of the XML list becomes a JSON array in TokenString, so the client
          ' receives choices instead of a token. A caller can then send one DataFileID back
          ' through pDataFileID, where it is checked by IsListedDataFile.
          Dim strJSON As String = GetJSONString(lds.Tables("WS"))
          lUser.TokenString = strJSON
        Else
          ' For single-database accounts the host's message is passed through unchanged as the
          ' status, and TokenString stays unset.
          lUser.StatusMessage = lCurrBQConnection.Message
        End If
      End If

    Else
      ' The ini file is looked for two levels above the application folder. For example, with an
      ' ApplicationPhysicalPath of "D:\apps\site\svc\", GetParent returns "D:\apps\site\svc"
      ' because of the trailing separator, and .Parent gives "D:\apps\site". The file read is then
      ' "D:\apps\site\Setting\BQWEBIS2011.ini".
      Dim lCurrentBQInisetting As String = Directory.GetParent(System.Web.Hosting.HostingEnvironment.ApplicationPhysicalPath).Parent.FullName & "\Setting\BQWEBIS2011.ini"
      Dim lAPPSetting As String = String.Empty
      lAPPSetting = BQClassLibrary.GlobalProc.ff_GetSettings("APPSETTINGS", "BQAPPMODE", lCurrentBQInisetting)
      ' The file counts as missing datafile information when BQAPPMODE is empty or contains "NEW"
      ' in any letter case.
      If lAPPSetting = "" Or lAPPSetting.ToUpper().Contains("NEW") Then
        lUser.StatusMessage = "Error: There is no information about the datafile in ini file. File Path: " & lCurrentBQInisetting
        Return lUser
      End If

      Dim lDataProvider As String = String.Empty
      lDataProvider = BQClassLibrary.GlobalProc.ff_GetSettings("APPSETTINGS", "DataProvider", lCurrentBQInisetting)
      ' The comparison is exact and case-sensitive, so "sql" or " SQL" is also rejected.
      If Not lDataProvider.Equals("SQL") Then
        lUser.StatusMessage = "Error: This application can only work with SQL data file."
        Return lUser
      End If
      Dim lDBServer As String = BQClassLibrary.GlobalProc.ff_GetSettings("APPSETTINGS", "ServerName", lCurrentBQInisetting)
      Dim lDBName As String = BQClassLibrary.GlobalProc.ff_GetSettings("APPSETTINGS", "InitialCatalog", lCurrentBQInisetting)
      Dim lDBUserID As String = BQClassLibrary.GlobalProc.ff_GetSettings("APPSETTINGS", "UID", lCurrentBQInisetting)
      ' PWD and ProdCode are stored through BQDecrypt's format in the ini. Server, catalog and UID
      ' are read as plain text.
      Dim lDBPassword As String = GlobalProc.BQDecrypt(BQClassLibrary.GlobalProc.ff_GetSettings("APPSETTINGS", "PWD", lCurrentBQInisetting))
      Dim lProdCode As String = GlobalProc.BQDecrypt(BQClassLibrary.GlobalProc.ff_GetSettings("APPSETTINGS", "ProdCode", lCurrentBQInisetting))
      Dim lConnectionstring As String = String.Empty
      ' Here the four connection parts are encrypted with Encryption.EncryptData before
      ' URL-encoding. ValidateToken's Encryption.DecryptData reverses this when later calls
      ' rebuild the connection string.
      lUser.TokenString = HttpUtility.UrlEncode(Encryption.EncryptData(lDBServer), System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) & HttpUtility.UrlEncode(Encryption.EncryptData(lDBName), System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) & HttpUtility.UrlEncode(Encryption.EncryptData(lDBUserID), System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) & HttpUtility.UrlEncode(Encryption.EncryptData(lDBPassword), System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8)

      ' This connection is opened directly from the ini values and is not rebuilt from the token,
      ' unlike in the host path.
      lConnectionstring = "Data Source=" & lDBServer & ";" & _
                                      "Initial Catalog=" & lDBName & ";" & _
                                      "User ID=" & lDBUserID & ";Password=" & lDBPassword & ";"
      Dim lConnx As New SqlClient.SqlConnection(lConnectionstring)
      Try
        lConnx.Open()
      Catch ex As Exception
        lUser.StatusMessage = "The application encountered problem when trying to open your database. "
        ' TokenString is cleared on every failure in this path, so the encrypted connection parts
        ' are never handed back without a successful login.
        lUser.TokenString = Nothing
        Return lUser
      End Try

      Dim lMessage As String = String.Empty
      ' IsWebUser and IsValidBQPassword both receive lMessage by reference. Whichever check fails
      ' leaves its reason in lMessage, and that reason becomes the status.
      If BQClassLibrary.GlobalProc.IsWebUser(pUserID, lProdCode, lMessage, lConnx) Then
        If BQClassLibrary.GlobalProc.IsValidBQPassword(pUserID, pPassword, lMessage, lConnx) Then
          ' In this path the employee ID is the login ID itself, URL-encoded. The host path uses
          ' the ID found by email instead. The save methods URL-decode the EmployeeID they
          ' receive.
          lUser.EmployeeID = HttpUtility.UrlEncode(pUserID)
          Dim lWSSecString As String
          Dim lELSecString As String

          lIsSecurityOn = BQClassLibrary.GlobalProc.CheckIsSecurityOn(lConnx)
          If lIsSecurityOn Then
            lWSSecString = BQClassLibrary.GlobalProc.getTimeEntrySecurity(pUserID, lConnx)
            lELSecString = BQClassLibrary.GlobalProc.getExpenseLogSecurity(pUserID, lConnx)
          Else
            lWSSecString = BQClassLibrary.GlobalProc.getDefaultSecuritySettings(EntityType.TimeEntry)
            lELSecString = BQClassLibrary.GlobalProc.getDefaultSecuritySettings(EntityType.ExpenseLog)
          End If
          ' The flag and both security strings are appended in the same layout as the host path,
          ' so the list methods read indexes 4 to 6 the same way whichever path issued the token.
          lUser.TokenString = lUser.TokenString & Convert.ToInt32(lIsSecurityOn) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) & HttpUtility.UrlEncode(lWSSecString, System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) & HttpUtility.UrlEncode(lELSecString, System.Text.Encoding.UTF8) & HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8)

          lUser.StatusMessage = "Successful"

        Else
          lUser.StatusMessage = lMessage
          lUser.TokenString = Nothing
        End If

      Else
        ' A user who is not a web user gets the connection closed and an early return. A failed
        ' password falls through to the Close call after this If.
        lUser.StatusMessage = lMessage
        lUser.TokenString = Nothing
        lConnx.Close()
        Return lUser
      End If
      lConnx.Close()
    End If

    Return lUser

  End Function

  ''' <summary>
  ''' Builds a JSON array with one object per row, where every value is written as a JSON string. It
  ''' first makes a template holding one "caption" : "placeholder" pair per column. For each row it
  ''' replaces the placeholders with escaped cell values.
  ''' </summary>
  Private Function GetJSONString(ByVal Dt As DataTable) As String

    ' Create a String array dimensioned by the number of columns in the DataTable.
    Dim strarry(Dt.Columns.Count - 1) As String
    Dim StrDc As String = String.Empty
    Dim rowno As Integer
    Dim colno As Integer
    Dim strRow As String
    Dim sb As StringBuilder
    ' Gather the names of the columns in the DataTable.
    For rowno = 0 To Dt.Columns.Count - 1
      strarry(rowno) = Dt.Columns(rowno).Caption
      ' The placeholder is the caption, then the column index, then "¾". For example, columns
      ' DataFileID and Name give the template "DataFileID" : "DataFileID0¾","Name" : "Name1¾". The
      ' index keeps two similar captions from sharing a placeholder.
      StrDc = StrDc + Chr(34) + strarry(rowno) + Chr(34) + " : " + Chr(34) +
              strarry(rowno) + rowno.ToString + "¾" + Chr(34) + ","
    Next
    ' Delete last comma
    StrDc = StrDc.Substring(0, StrDc.Length - 1)

    '' Loop through the whole table and replace Columns which the array elements
    sb = New StringBuilder()
    sb.Append("[")
    ' Loop through each row in the DataTable.
    For rowno = 0 To Dt.Rows.Count - 1
      strRow = StrDc
      ' Build an opening bracket for the JSON object.
      sb.Append("{")
      ' Loop through each column in the DataTable, replacing its placeholder with the value.
      For colno = 0 To Dt.Columns.Count - 1


        ' Backslashes are doubled before quotes are escaped, so the backslash added for a quote is
        ' not doubled again. For example, a value of 7 and a value of Main turn the template above
        ' into "DataFileID" : "7","Name" : "Main".
        strRow = strRow.Replace(Dt.Columns(colno).Caption & colno.ToString + "¾", Dt.Rows(rowno).Item(colno).ToString.Replace("\", "\\").Replace(Chr(34), "\" & Chr(34)))
      Next
      ' Every object gets a trailing comma. The comma after the last object is cut off below,
      ' before the closing bracket is added.
      sb.Append(strRow + "},")
    Next

    ' Delete last comma and close off the array with a closing bracket.
    sb = New StringBuilder(sb.ToString.Substring(0, sb.ToString.Length - 1))
    sb.Append("]")
    ' Return the JSON string.
    Return sb.ToString()

  End Function

  ' Whether the datafile list that the online host sent for the signed-in user holds pDataFileID
  Private Function IsListedDataFile(ByVal pDataFileList As String, ByVal pDataFileID As String) As Boolean
    Dim lds As New DataSet()
    lds.ReadXml(New StringReader(pDataFileList))
    For Each dr As DataRow In lds.Tables("WS").Rows
      If dr("DataFileID").ToString() = pDataFileID Then Return True
    Next
    Return False
  End Function

  ' The where clause as the client sent it: Mono's UriTemplate matching cuts a query value at its first "=".
  Private Function QueryWhereClause() As String
    Return HttpUtility.ParseQueryString(WebOperationContext.Current.IncomingRequest.UriTemplateMatch.RequestUri.Query)("pwhereclause")
  End Function

  ''' <summary>
  ''' Returns the EmployeeID of the employee whose EmpEmail equals strEmail, using an open
  ''' connection that the caller owns and closes. The email is passed as a parameter, not joined
  ''' into the SQL text. Query errors are rethrown to the caller.
  ''' </summary>
  Private Function GetEmpID(ByVal strEmail As String, ByVal objConn As SqlClient.SqlConnection) As String
    Dim strReturn As String = String.Empty
    Dim LSQL As String = String.Empty
    Dim objCommand As SqlClient.SqlCommand
    Dim objResult As Object
    objCommand = New SqlClient.SqlCommand
    Try
      With objCommand
        .Connection = objConn
        .CommandType = CommandType.Text
      End With
      LSQL = "SELECT EmployeeID FROM Employee WHERE EmpEmail=@EmpEmail;"
      objCommand.CommandText = LSQL
      objCommand.Parameters.AddWithValue("@EmpEmail", strEmail)
      objResult = objCommand.ExecuteScalar()
      ' No matching row makes ExecuteScalar return Nothing, and a NULL EmployeeID returns DBNull.
      ' Both become "", so callers get a string in either case.
      If (objResult Is DBNull.Value) Or (objResult Is Nothing) Then
        strReturn = ""
      Else
        strReturn = objResult.ToString()
      End If
    Catch ex As Exception
      Throw ex
    Finally

      objCommand = Nothing
    End Try
    Return strReturn
  End Function

#Region "Activity"
  ''' <summary>
  ''' Returns one ActivityData per row. The first item's Message is "Collection Retrieved
  ''' Successfully". When nothing matches, or the database cannot be opened, the list holds a single
  ''' item whose Message is "No Records found" or "Authentication Failed". pWhereClause is not read;
  ''' the clause comes from the raw query string.
  ''' </summary>
  Public Function GetActivityList(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pWhereClause As String = "") As List(Of ActivityData) Implements IBQOService.GetActivityList
    Dim dt As DataTable = New DataTable
    Dim objAData As ActivityData
    Dim objAList As New List(Of ActivityData)
    Dim strCon As String
    ' False skips URL decoding, so the token is split exactly as it arrived in the request.
    strCon = ValidateToken(pTokenID, False)

    Dim strTokens As String() = GetTokenArray(pTokenID)
    ' Index 4 is the "0" or "1" written by ValidateUser, so "1" gives True. These values are set
    ' on Activity before the GetActivity call below, so that call runs with the token's security
    ' flag and time-entry security string.
    Activity.isSecurityOn = CDbl(strTokens(4)) = 1
    Activity.TESecurity = strTokens(5)
    Dim Conn As New SqlClient.SqlConnection(strCon)
    ' Open failures are swallowed here. A bad or incomplete token therefore shows up only as a
    ' closed connection and the "Authentication Failed" item.
    Try
      Conn.Open()
    Catch ex As Exception
    End Try

    If (Conn.State = ConnectionState.Open) Then
      dt = Activity.GetActivity(Conn, pEmployeeID, pLastUpdated, QueryWhereClause())
      If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
        For Each dr As DataRow In dt.Rows
          objAData = New ActivityData()
          objAData.ActID = (dr("ActivityID").ToString())
          objAData.ActDesc = dr("ActivityDescription").ToString()
          ' A billable value that does not parse leaves ActBillable at 0, because TryParse writes
          ' the type's default on failure.
          Integer.TryParse(dr("ActivityBillable").ToString(), objAData.ActBillable)
          objAData.Message = String.Empty
          objAList.Add(objAData)
        Next
        ' Only the first item carries the success text. Every other item's Message stays empty.
        objAList(0).Message = "Collection Retrieved Successfully"
      Else
        objAData = New ActivityData()
        objAData.Message = "No Records found"
        objAList.Add(objAData)
      End If
    Else
      ' An unopenable connection, whatever its cause, is reported with this fixed text, and no
      ' error detail is returned.
      objAData = New ActivityData()
      objAData.Message = "Authentication Failed"
      objAList.Add(objAData)

    End If
    Conn.Close()
    Return objAList
  End Function
#End Region

#Region "Expense"
  ''' <summary>
  ''' Follows the same open, query and result-message pattern as GetActivityList, using Expense and
  ''' ExpenseData.
  ''' </summary>
  Public Function GetExpenseList(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pWhereClause As String = "") As List(Of ExpenseData) Implements IBQOService.GetExpenseList
    Dim dt As DataTable = New DataTable
    Dim objEData As ExpenseData
    Dim objEList As New List(Of ExpenseData)
    Dim strCon As String
    strCon = ValidateToken(pTokenID, False)

    Dim strTokens As String() = GetTokenArray(pTokenID)
    Expense.isSecurityOn = CDbl(strTokens(4)) = 1
    ' Index 6 is the expense-log security string, which is the last part ValidateUser appends to
    ' the token.
    Expense.ELSecurity = strTokens(6)
    Dim Conn As New SqlClient.SqlConnection(strCon)
    Try
      Conn.Open()
    Catch ex As Exception
    End Try

    If (Conn.State = ConnectionState.Open) Then
      dt = Expense.GetExpense(Conn, pEmployeeID, pLastUpdated, QueryWhereClause())
      If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
        For Each dr As DataRow In dt.Rows
          objEData = New ExpenseData()
          objEData.ExpID = (dr("ExpID").ToString())
          objEData.ExpDesc = dr("ExpDescription").ToString()
          ' ExpBillable is filled with Short.TryParse, so a value outside the Short range or one
          ' that is not a number becomes 0.
          Short.TryParse(dr("ExpBillable").ToString(), objEData.ExpBillable)
          objEList.Add(objEData)
        Next
        objEList(0).Message = "Collection Retrieved Successfully"
      Else
        objEData = New ExpenseData()
        objEData.Message = "No Records Found"
        objEList.Add(objEData)
      End If

    Else
      objEData = New ExpenseData()
      objEData.Message = "Authentication Failed"
      objEList.Add(objEData)
    End If
    Conn.Close()
    Return objEList
  End Function
#End Region

#Region "Project"
  ''' <summary>
  ''' Follows the same pattern as GetActivityList, using Project and ProjectData. Project gets both
  ''' security strings because a row carries both the IsTEProj and IsELProj flags.
  ''' </summary>
  Public Function GetProjectList(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pWhereClause As String = "") As List(Of ProjectData) Implements IBQOService.GetProjectList
    Dim dt As DataTable = New DataTable
    Dim objProjData As ProjectData
    Dim objProjList As New List(Of ProjectData)
    Dim strCon As String
    strCon = ValidateToken(pTokenID, False)
    Dim strTokens As String() = GetTokenArray(pTokenID)
    ' The flag and both security strings are set on Project before GetProject runs, in the same
    ' order of steps as the Activity and Expense lists.
    Project.isSecurityOn = CDbl(strTokens(4)) = 1
    Project.TESecurity = strTokens(5)
    Project.ELSecurity = strTokens(6)
    Dim Conn As New SqlClient.SqlConnection(strCon)
    Try
      Conn.Open()
    Catch ex As Exception
    End Try

    If (Conn.State = ConnectionState.Open) Then
      dt = Project.GetProject(Conn, pEmployeeID, pLastUpdated, QueryWhereClause())
      If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
        For Each dr As DataRow In dt.Rows
          objProjData = New ProjectData()
          objProjData.ProjID = (dr("ProjectID").ToString())
          objProjData.ProjName = dr("ProjectName").ToString()
          objProjData.ClientID = dr("ClientID").ToString()
          objProjData.IsTEProj = dr("IsTEProj").ToString()
          objProjData.IsELProj = dr("IsELProj").ToString()
          objProjData.ProjStreet = dr("ProjectStreet").ToString()
          objProjData.ProjZip = dr("ProjectZip").ToString()
          objProjList.Add(objProjData)
        Next
        objProjList(0).Message = "Collection Retrieved Successfully"
      Else
        objProjData = New ProjectData()
        objProjData.Message = "No Records Found"
        objProjList.Add(objProjData)
      End If
    Else
      objProjData = New ProjectData()
      objProjData.Message = "Authentication Failed"
      objProjList.Add(objProjData)
    End If
    ' Unlike the other list methods, Close is called here only when the connection actually
    ' opened.
    If (Not Conn Is Nothing) And (Conn.State = ConnectionState.Open) Then
      Conn.Close()
    End If
    Return objProjList
  End Function
#End Region

#Region "Employee"
  ''' <summary>
  ''' Follows the same pattern as GetActivityList. Only the connection part of the token is used; no
  ''' security fields are read from it.
  ''' </summary>
  Public Function GetEmployeeList(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pWhereClause As String = "") As List(Of EmployeeData) Implements IBQOService.GetEmployeeList
    Dim dt As DataTable = New DataTable
    Dim objEmpData As EmployeeData
    Dim objEmpList As New List(Of EmployeeData)
    Dim strCon As String
    strCon = ValidateToken(pTokenID, False)
    Dim Conn As New SqlClient.SqlConnection(strCon)
    Try
      Conn.Open()
    Catch ex As Exception
    End Try

    If (Conn.State = ConnectionState.Open) Then
      dt = Employee.GetEmployee(Conn, pEmployeeID, pLastUpdated, QueryWhereClause())
      If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
        For Each dr As DataRow In dt.Rows
          objEmpData = New EmployeeData()
          objEmpData.EmpID = (dr("EmployeeID").ToString())
          objEmpData.EmpLName = dr("EmpLName").ToString()
          objEmpData.EmpFName = dr("EmpFName").ToString()
          ' Rates that are empty or do not parse come back as 0. For example, "45.50" parses to
          ' 45.5 under a culture that uses "." as its decimal separator.
          Decimal.TryParse(dr("EmpBillRate").ToString(), objEmpData.EmpBillRate)
          Decimal.TryParse(dr("EmpCostRate").ToString(), objEmpData.EmpCostRate)
          objEmpList.Add(objEmpData)
        Next
        objEmpList(0).Message = "Collection Retrieved Successfully"
      Else
        objEmpData = New EmployeeData()
        objEmpData.Message = "No Records Found"
        objEmpList.Add(objEmpData)
      End If
    Else
      objEmpData = New EmployeeData()
      objEmpData.Message = "Authentication Failed"
      objEmpList.Add(objEmpData)
    End If
    Conn.Close()
    Return objEmpList
  End Function
#End Region

#Region "Time Entry"
  ''' <summary>
  ''' Returns time entries built by TimeEntry.GetTimeEntry, with the same result-message convention
  ''' as the other list methods. Only the token's connection part is used.
  ''' </summary>
  Public Function GetTimeEntry(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pWhereClause As String = "") As List(Of TimeEntryData) Implements IBQOService.GetTimeEntry
    Dim dt As DataTable = New DataTable
    Dim objTEData As TimeEntryData
    Dim objTEList As New List(Of TimeEntryData)
    Dim strCon As String
    strCon = ValidateToken(pTokenID, False)
    Dim Conn As New SqlClient.SqlConnection(strCon)
    Try
      Conn.Open()
    Catch ex As Exception
    End Try

    If (Conn.State = ConnectionState.Open) Then
      dt = TimeEntry.GetTimeEntry(Conn, pEmployeeID, pLastUpdated, QueryWhereClause())
      If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
        For Each dr As DataRow In dt.Rows
          objTEData = New TimeEntryData()
          ' TEID, TEBill and TEOT are assigned from the raw cell value through implicit
          ' conversion, unlike the TryParse fields, which fall back to defaults.
          objTEData.TEID = dr("TEID")
          objTEData.EmployeeID = (dr("EmployeeID").ToString())
          objTEData.ProjectID = dr("ProjectID").ToString()
          objTEData.ActivityID = dr("ActivityID").ToString()
          Decimal.TryParse(dr("TEHours").ToString(), objTEData.TEHours)
          objTEData.TEDescription = dr("TEDescription").ToString()
          ' An unparsable or empty TEDate leaves the field at Date.MinValue.
          Date.TryParse(dr("TEDate").ToString(), objTEData.TEDate)
          objTEData.TEBill = dr("TEBill")
          objTEData.TEOT = dr("TEOT")
          ' IsApproved is filled from the TEPosted column.
          Integer.TryParse(dr("TEPosted").ToString(), objTEData.IsApproved)
          objTEData.TEBillStatus = dr("TEBillStatus").ToString()
          objTEList.Add(objTEData)
        Next
        objTEList(0).Message = "Collection Retrieved Successfully"
      Else

        objTEData = New TimeEntryData()
        objTEData.Message = "No Records Found"
        objTEList.Add(objTEData)

      End If
    Else
      objTEData = New TimeEntryData()
      objTEData.Message = "Authentication Failed"
      objTEList.Add(objTEData)
    End If
    Conn.Close()
    Return objTEList
  End Function

#End Region

#Region "Expense Log"
  ''' <summary>
  ''' Returns expense-log rows built by ExpenseLog.GetExpenseLog, with the same result-message
  ''' convention as the other list methods. Only the token's connection part is used.
  ''' </summary>
  Public Function GetExpenseLog(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pWhereClause As String = "") As List(Of ExpenseLogData) Implements IBQOService.GetExpenseLog
    Dim dt As DataTable = New DataTable
    Dim objELData As ExpenseLogData
    Dim objELList As New List(Of ExpenseLogData)
    Dim strCon As String
    strCon = ValidateToken(pTokenID, False)
    Dim Conn As New SqlClient.SqlConnection(strCon)
    Try
      Conn.Open()
    Catch ex As Exception
    End Try

    If (Conn.State = ConnectionState.Open) Then
      dt = ExpenseLog.GetExpenseLog(Conn, pEmployeeID, pLastUpdated, QueryWhereClause())
      If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
        For Each dr As DataRow In dt.Rows
          objELData = New ExpenseLogData()
          objELData.ELID = dr("ELID")
          ' An unparsable or empty ELDate leaves the field at DateTime.MinValue.
          DateTime.TryParse(dr("ELDate").ToString(), objELData.ELDate)
          objELData.EmployeeID = (dr("EmployeeID").ToString())
          objELData.ProjectID = dr("ProjectID").ToString()
          objELData.ExpID = dr("ExpID").ToString()
          Decimal.TryParse(dr("ELUnits").ToString(), objELData.ELUnits)
          Decimal.TryParse(dr("ELCost").ToString(), objELData.ELCost)
          Decimal.TryParse(dr("ELCostAmt").ToString(), objELData.ELCostAmt)
          Decimal.TryParse(dr("ELMarkup").ToString(), objELData.ELMarkup)
          Decimal.TryParse(dr("ELChgAmt").ToString(), objELData.ELChgAmt)
          objELData.ELDescription = dr("ELDescription").ToString()
          ' Any nonzero ELbillable value becomes True, for example 1 or -1.
          objELData.ELBillable = CInt(dr("ELbillable")) <> 0
          Integer.TryParse(dr("ELPosted").ToString(), objELData.IsApproved)
          ' The bill status sent to the client is read from the ELBilled column.
          objELData.ELBillStatus = dr("ELBilled").ToString()
          objELList.Add(objELData)
        Next
        objELList(0).Message = "Collection Retrieved Successfully"
      Else
        objELData = New ExpenseLogData()
        objELData.Message = "No Records Found"
        objELList.Add(objELData)
      End If
    Else
      objELData = New ExpenseLogData()
      objELData.Message = "Authentication Failed"
      objELList.Add(objELData)
    End If
    Conn.Close()
    Return objELList
  End Function
#End Region

#Region "Save methods"
  ''' <summary>
  ''' Applies each posted time entry in order and returns one ReturnStatus per entry it handled. A
  ''' flagged entry is deleted. An entry with a TEID is inserted when no row has that TEID, and
  ''' updated otherwise. Entries with an empty TEID produce no status, so the result can be shorter
  ''' than the input.
  ''' </summary>
  Public Function SaveTimeEntryData(ByVal pTokenID As String, ByVal pEmployeeID As String, pTimeEntryList As List(Of SaveTimeEntry)) As List(Of ReturnStatus) Implements IBQOService.SaveTimeEntryData
    Dim returnList As New List(Of ReturnStatus)
    'pTokenID is an encoded value of the strings
    Dim strCon As String
    Dim strsql As String

    strCon = ValidateToken(pTokenID, False)
    Dim Conn As New SqlClient.SqlConnection(strCon)
    Try
      Conn.Open()
    Catch ex As Exception
    End Try
    Dim cmdObject As New SqlClient.SqlCommand
    If (Conn.State = ConnectionState.Open) Then
      With cmdObject
        .Connection = Conn
        .CommandType = CommandType.Text
      End With
      ' One TimeEntry object is reused for every entry in the list. Each branch sets the fields it
      ' needs before calling Delete, Insert or Update.
      Dim lTimeEntry As New BQClassLibrary.BQTimeEntry.TimeEntry(Conn, BQClassLibrary.BQTimeEntry.DataBaseType.SQL)
      Dim strReturnMessage As String = String.Empty
      For iCnt As Integer = 0 To pTimeEntryList.Count - 1
        ' Deletion is checked first, so a flagged entry is deleted whether or not its TEID exists.
        ' The status message is whatever the library left in ReturnMessage.
        If (pTimeEntryList(iCnt).ToBeDeleted = True) Then
          lTimeEntry.TEID = pTimeEntryList(iCnt).TEID.ToString()
          lTimeEntry.DeleteTimeEntry()
          Dim lretStatus As New ReturnStatus
          lretStatus.TEID = pTimeEntryList(iCnt).TEID
          lretStatus.Message = lTimeEntry.ReturnMessage
          returnList.Add(lretStatus)
        Else
          ' The TEID existence check is parameterised, and the command is reused with its
          ' parameters cleared for each entry.
          If (Not pTimeEntryList(iCnt).TEID.ToString() = "") Then
            strsql = "SELECT Count(*) FROM TimeEntry "
            strsql = strsql & "WHERE (TEID = @TEID);"
            cmdObject.CommandText = strsql
            cmdObject.Parameters.Clear()
            cmdObject.Parameters.AddWithValue("@TEID", pTimeEntryList(iCnt).TEID.ToString())
            ' The Object returned by the count is compared with "0" through VB's late-bound
            ' conversion. A count of 0 leads to an insert, and any other count leads to an update.
            If (cmdObject.ExecuteScalar() = "0") Then
              'insert
              lTimeEntry.TEID = pTimeEntryList(iCnt).TEID.ToString()
              lTimeEntry.EmployeeID = System.Web.HttpUtility.UrlDecode(pTimeEntryList(iCnt).EmployeeID)
              lTimeEntry.ProjectID = (pTimeEntryList(iCnt).ProjectID)
              lTimeEntry.ActivityID = (pTimeEntryList(iCnt).ActivityID)
              lTimeEntry.Description = (pTimeEntryList(iCnt).TEDescription)
              lTimeEntry.TEHours = (pTimeEntryList(iCnt).TEHours)
              lTimeEntry.aHours = (pTimeEntryList(iCnt).TEHours)
              lTimeEntry.TEDate = (pTimeEntryList(iCnt).TEDate)
              lTimeEntry.Billable = pTimeEntryList(iCnt).TEBill
              lTimeEntry.IsOverTime = (pTimeEntryList(iCnt).TEOT)
              ' The employee, project and activity rows are loaded onto the TimeEntry before the
              ' insert. Single quotes in the IDs are doubled so each ID stays inside its SQL
              ' literal.
              lTimeEntry.EmployeeTable = lTimeEntry.GetDataTable(Conn, "Select Employee.* from Employee WHERE Employee.EmployeeID='" & Replace(lTimeEntry.EmployeeID, "'", "''") & "'", 0, 0, 0, True)
              lTimeEntry.ProjectTable = lTimeEntry.GetDataTable(Conn, "Select Project.* from Project WHERE Project.ProjectID='" & Replace(lTimeEntry.ProjectID, "'", "''") & "'", 0, 0, 0, True)
              lTimeEntry.ActivityTable = lTimeEntry.GetDataTable(Conn, "Select Activity.* from Activity WHERE Activity.ActivityID='" & Replace(lTimeEntry.ActivityID, "'", "''") & "'", 0, 0, 0, True)
              Dim lRetVal As Boolean = lTimeEntry.InsertTimeEntry()
              Dim lretStatus As New ReturnStatus
              lretStatus.TEID = pTimeEntryList(iCnt).TEID
              If lRetVal = True Then
                lretStatus.Message = "Inserted Successfully"
              Else
                lretStatus.Message = "Error inserting Time Entry"
              End If
              returnList.Add(lretStatus)
            Else

              lTimeEntry.TEID = pTimeEntryList(iCnt).TEID.ToString()
              ' The stored entry is loaded first, so BillStatus and aHours hold the database
              ' values before the posted values overwrite them.
              lTimeEntry.GetTimeEntryDetails("")
              Dim bUpdateAllowed As Boolean = True
              ' A stored bill status of "P", in either letter case, blocks the update. The entry
              ' then gets the billed message instead of a generic error.
              If Not String.IsNullOrEmpty(lTimeEntry.BillStatus) AndAlso lTimeEntry.BillStatus.ToUpper().Equals("P") Then
                'not allowed
                strReturnMessage = "A billed time entry cannot be updated."
                bUpdateAllowed = False
              End If
              ' The stored hours are captured here, before aHours is overwritten, and passed to
              ' UpdateTimeEntry.
              Dim ldoubOriginalHours As Double = lTimeEntry.aHours
              Dim lblnRetVal As Boolean = False
              'ready to update action
              If bUpdateAllowed Then
                lTimeEntry.EmployeeID = System.Web.HttpUtility.UrlDecode(pTimeEntryList(iCnt).EmployeeID)
                lTimeEntry.ProjectID = (pTimeEntryList(iCnt).ProjectID)
                lTimeEntry.ActivityID = (pTimeEntryList(iCnt).ActivityID)
                lTimeEntry.Description = (pTimeEntryList(iCnt).TEDescription)
                lTimeEntry.TEHours = (pTimeEntryList(iCnt).TEHours)
                lTimeEntry.aHours = (pTimeEntryList(iCnt).TEHours)
                lTimeEntry.TEDate = (pTimeEntryList(iCnt).TEDate)
                lTimeEntry.Billable = pTimeEntryList(iCnt).TEBill
                lTimeEntry.BillStatus = -1
                lTimeEntry.IsOverTime = (pTimeEntryList(iCnt).TEOT)

                lTimeEntry.EmployeeTable = lTimeEntry.GetDataTable(Conn, "Select Employee.* from Employee WHERE Employee.EmployeeID='" & Replace(lTimeEntry.EmployeeID, "'", "''") & "'", 0, 0, 0, True)
                lTimeEntry.ProjectTable = lTimeEntry.GetDataTable(Conn, "Select Project.* from Project WHERE Project.ProjectID='" & Replace(lTimeEntry.ProjectID, "'", "''") & "'", 0, 0, 0, True)
                lTimeEntry.ActivityTable = lTimeEntry.GetDataTable(Conn, "Select Activity.* from Activity WHERE Activity.ActivityID='" & Replace(lTimeEntry.ActivityID, "'", "''") & "'", 0, 0, 0, True)
                lblnRetVal = lTimeEntry.UpdateTimeEntry(ldoubOriginalHours)
              End If

              Dim lretStatus As New ReturnStatus
              lretStatus.TEID = pTimeEntryList(iCnt).TEID
              If bUpdateAllowed AndAlso lblnRetVal Then
                lretStatus.Message = "Updated Successfully"
              Else
                If Not strReturnMessage.Equals(String.Empty) Then
                  lretStatus.Message = strReturnMessage
                  ' The billed message is cleared once it has been used, so a later entry that
                  ' fails for another reason is not given the same text.
                  strReturnMessage = String.Empty
                Else
                  lretStatus.Message = "Error in updating Time Entry"
                End If
              End If
              returnList.Add(lretStatus)
            End If
          End If
        End If
      Next
    End If
    cmdObject = Nothing
    Conn.Close()
    Return returnList
  End Function

  ''' <summary>
  ''' Applies posted expense-log entries with the same delete, insert or update flow and skip rules
  ''' as SaveTimeEntryData, keyed by ELID instead of TEID.
  ''' </summary>
  Public Function SaveExpenseEntryData(ByVal pTokenID As String, ByVal pEmployeeID As String, pExpenseEntryList As List(Of SaveExpenseEntry)) As List(Of ReturnStatus) Implements IBQOService.SaveExpenseEntryData
    'pTokenID is an encoded value of the strings
    Dim returnList As New List(Of ReturnStatus)
    Dim strCon As String
    Dim strsql As String

    strCon = ValidateToken(pTokenID, False)
    Dim Conn As New SqlClient.SqlConnection(strCon)
    Try
      Conn.Open()
    Catch ex As Exception
    End Try
    Dim cmdObject As New SqlClient.SqlCommand
    If (Conn.State = ConnectionState.Open) Then
      With cmdObject
        .Connection = Conn
        .CommandType = CommandType.Text
      End With
      Dim lExpenseEntry As New BQClassLibrary.BQExpenseLog.ExpenseEntry(Conn, BQClassLibrary.BQExpenseLog.DataBaseType.SQL)
      Dim strReturnMessage As String = String.Empty
      For iCnt As Integer = 0 To pExpenseEntryList.Count - 1
        If (pExpenseEntryList(iCnt).ToBeDeleted = True) Then
          lExpenseEntry.ELID = pExpenseEntryList(iCnt).ELID.ToString()
          lExpenseEntry.DeleteExpenseEntry()
          Dim lretStatus As New ReturnStatus
          ' The ReturnStatus type has only a TEID field for the key, so the expense-log ELID is
          ' stored there.
          lretStatus.TEID = pExpenseEntryList(iCnt).ELID
          lretStatus.Message = lExpenseEntry.ReturnMessage
          returnList.Add(lretStatus)
        Else
          If (Not pExpenseEntryList(iCnt).ELID.ToString() = "") Then
            strsql = "SELECT Count(*) FROM ExpenseLog "
            strsql = strsql & " WHERE (ELID=  @ELID);"
            cmdObject.CommandText = strsql
            cmdObject.Parameters.Clear()
            cmdObject.Parameters.AddWithValue("@ELID", pExpenseEntryList(iCnt).ELID.ToString())
            ' A count of 0 leads to an insert. Any other count goes to the update path, after the
            ' billed-status check.
            If (cmdObject.ExecuteScalar() = "0") Then
              'insert
              lExpenseEntry.ELID = pExpenseEntryList(iCnt).ELID.ToString()
              lExpenseEntry.EmployeeID = System.Web.HttpUtility.UrlDecode(pExpenseEntryList(iCnt).EmployeeID)
              lExpenseEntry.ProjectID = (pExpenseEntryList(iCnt).ProjectID)
              lExpenseEntry.ExpenseID = (pExpenseEntryList(iCnt).ExpID)
              lExpenseEntry.Description = (pExpenseEntryList(iCnt).ELDescription)
              lExpenseEntry.Units = (pExpenseEntryList(iCnt).ELUnits)
              lExpenseEntry.ELDate = (pExpenseEntryList(iCnt).ELDate)
              lExpenseEntry.ELChargeAmt = (pExpenseEntryList(iCnt).ELChgAmt)
              lExpenseEntry.ELDate = (pExpenseEntryList(iCnt).ELDate)
              lExpenseEntry.ELChargeAmt = pExpenseEntryList(iCnt).ELChgAmt
              ' These TryParse calls overwrite the amounts assigned just above. VB copies the
              ' ByRef result back into each property, so a value that fails to parse ends up as 0.
              Decimal.TryParse(pExpenseEntryList(iCnt).ELUnits.ToString(), lExpenseEntry.Units)
              Decimal.TryParse(pExpenseEntryList(iCnt).ELCost.ToString(), lExpenseEntry.ELCost)
              Decimal.TryParse(pExpenseEntryList(iCnt).ELMarkup.ToString(), lExpenseEntry.Markup)
              Decimal.TryParse(pExpenseEntryList(iCnt).ELChgAmt.ToString(), lExpenseEntry.ELChargeAmt)

              lExpenseEntry.Billable = pExpenseEntryList(iCnt).ELBillable
              lExpenseEntry.EmployeeTable = lExpenseEntry.GetDataTable(Conn, "Select Employee.* from Employee WHERE Employee.EmployeeID='" & Replace(lExpenseEntry.EmployeeID, "'", "''") & "'", 0, 0, 0, True)
              lExpenseEntry.ProjectTable = lExpenseEntry.GetDataTable(Conn, "Select Project.* from Project WHERE Project.ProjectID='" & Replace(lExpenseEntry.ProjectID, "'", "''") & "'", 0, 0, 0, True)
              lExpenseEntry.ExpenseTable = lExpenseEntry.GetDataTable(Conn, "Select Expense.* from Expense WHERE Expense.ExpID='" & Replace(lExpenseEntry.ExpenseID, "'", "''") & "'", 0, 0, 0, True)
              Dim lRetVal As Boolean = lExpenseEntry.InsertExpenseLog()
              Dim lretStatus As New ReturnStatus
              lretStatus.TEID = pExpenseEntryList(iCnt).ELID
              If lRetVal = True Then
                lretStatus.Message = "Inserted Successfully"
              Else
                lretStatus.Message = "Error inserting Time Entry"
              End If
              returnList.Add(lretStatus)
            Else
              lExpenseEntry.ELID = pExpenseEntryList(iCnt).ELID.ToString()
              lExpenseEntry.GetExpenseEntryDetails("")
              Dim bUpdateAllowed As Boolean = True
              ' The block is read from ELBilled. An entry billed with "P", in either letter case,
              ' is rejected in the same way as in the time-entry save.
              If Not String.IsNullOrEmpty(lExpenseEntry.ELBilled) AndAlso lExpenseEntry.ELBilled.ToUpper().Equals("P") Then
                'not allowed
                strReturnMessage = "A billed expense entry cannot be updated."
                bUpdateAllowed = False
              End If
              Dim lblnRetVal As Boolean = False
              If bUpdateAllowed Then
                lExpenseEntry.EmployeeID = System.Web.HttpUtility.UrlDecode(pExpenseEntryList(iCnt).EmployeeID)
                lExpenseEntry.ProjectID = pExpenseEntryList(iCnt).ProjectID
                lExpenseEntry.ExpenseID = pExpenseEntryList(iCnt).ExpID
                lExpenseEntry.Description = (pExpenseEntryList(iCnt).ELDescription)
                lExpenseEntry.Units = (pExpenseEntryList(iCnt).ELUnits)
                lExpenseEntry.ELDate = (pExpenseEntryList(iCnt).ELDate)
                lExpenseEntry.ELChargeAmt = pExpenseEntryList(iCnt).ELChgAmt
                Decimal.TryParse(pExpenseEntryList(iCnt).ELUnits.ToString(), lExpenseEntry.Units)
                Decimal.TryParse(pExpenseEntryList(iCnt).ELCost.ToString(), lExpenseEntry.ELCost)
                Decimal.TryParse(pExpenseEntryList(iCnt).ELMarkup.ToString(), lExpenseEntry.Markup)
                Decimal.TryParse(pExpenseEntryList(iCnt).ELChgAmt.ToString(), lExpenseEntry.ELChargeAmt)
                lExpenseEntry.Billable = (pExpenseEntryList(iCnt).ELBillable)
                lExpenseEntry.EmployeeTable = lExpenseEntry.GetDataTable(Conn, "Select Employee.* from Employee WHERE Employee.EmployeeID='" & Replace(lExpenseEntry.EmployeeID, "'", "''") & "'", 0, 0, 0, True)
                lExpenseEntry.ProjectTable = lExpenseEntry.GetDataTable(Conn, "Select Project.* from Project WHERE Project.ProjectID='" & Replace(lExpenseEntry.ProjectID, "'", "''") & "'", 0, 0, 0, True)
                lExpenseEntry.ExpenseTable = lExpenseEntry.GetDataTable(Conn, "Select Expense.* from Expense WHERE Expense.ExpID='" & Replace(lExpenseEntry.ExpenseID, "'", "''") & "'", 0, 0, 0, True)
                lblnRetVal = lExpenseEntry.UpdateExpenseEntry()
              End If
              Dim lretStatus As New ReturnStatus
              lretStatus.TEID = pExpenseEntryList(iCnt).ELID
              If bUpdateAllowed AndAlso lblnRetVal Then
                lretStatus.Message = "Updated Successfully"
              Else
                If Not strReturnMessage.Equals(String.Empty) Then
                  lretStatus.Message = strReturnMessage
                  ' The billed message is cleared after use so it applies only to the entry that
                  ' produced it.
                  strReturnMessage = String.Empty
                Else
                  lretStatus.Message = "Error in updating Time Entry"
                End If
              End If
              returnList.Add(lretStatus)


            End If
          End If
        End If
      Next
    End If
    cmdObject = Nothing
    Conn.Close()
    Return returnList

  End Function
#End Region

#Region "Account"
  ''' <summary>
  ''' Passes the account fields to the host's CreateNewAccount, signing in with the host admin user
  ''' name and password from My.Settings. The host's message becomes the status. The host fills
  ''' lAccountID by reference.
  ''' </summary>
  Public Function CreateNewAccount(ByVal pAccount As AccountData) As ReturnStatus Implements IBQOService.CreateNewAccount
    Dim lBQwsAuth As New BQOHost2011WebServices.BQOHost2011WebServices
    Dim lAccountID As String = String.Empty
    Dim lStatus As New ReturnStatus
    lStatus.Message = lBQwsAuth.CreateNewAccount(pAccount.CRMID, pAccount.Email, pAccount.FirstName, pAccount.LastName, pAccount.CompanyName, pAccount.Phone, _
                                                 pAccount.CountryName, pAccount.IndustryName, My.Settings.HostAdminUserName, My.Settings.HostAdminPassword, lAccountID)
    ' The ID is appended only when the host returned one. For example, a message "X" and an ID
    ' "42" give "X (Account ID 42)".
    If lAccountID <> "" Then
      lStatus.Message &= " (Account ID " & lAccountID & ")"
    End If
    Return lStatus
  End Function
#End Region

#Region "Token Methods"
  ''' <summary>
  ''' Turns a token into a SQL connection string by splitting on "|]" and decrypting the first four
  ''' parts as server, database, user and password. Any failure is swallowed. For example, a token
  ''' with only two parts throws on the third index, leaving user and password as "", and the string
  ''' is still returned.
  ''' </summary>
  Private Function ValidateToken(ByVal pTokenID As String, Optional pDecode As Boolean = True) As String
    Dim lServerName As String = String.Empty
    Dim strToBeValidated() As String

    Dim lBQDb As String = String.Empty
    Dim lServerUserName As String = String.Empty
    Dim lServerPassword As String = String.Empty
    Try
      If pDecode Then
        ' Only ValidateUser keeps decoding on. The list and save methods pass False.
        pTokenID = HttpUtility.UrlDecode(pTokenID, System.Text.Encoding.UTF8)
      End If
      ' StringSplitOptions.None keeps the empty entry after the final separator. The indexes still
      ' line up because only indexes 0 to 3 are read here.
      strToBeValidated = pTokenID.Split(New String() {"|]"}, StringSplitOptions.None)
      lServerName = Encryption.DecryptData(strToBeValidated(0))
      lBQDb = Encryption.DecryptData(strToBeValidated(1))
      lServerUserName = Encryption.DecryptData(strToBeValidated(2))
      lServerPassword = Encryption.DecryptData(strToBeValidated(3))
    Catch ex As Exception
    End Try
    Return "Data Source=" & lServerName & ";" & _
                                     "Initial Catalog=" & lBQDb & ";" & _
                                     "User ID=" & lServerUserName & ";Password=" & lServerPassword & ";"
  End Function

  ''' <summary>
  ''' Splits the token into its parts for the security fields. RemoveEmptyEntries drops the empty
  ''' piece after the trailing "|]". The result is Nothing only if the split throws.
  ''' </summary>
  Private Function GetTokenArray(ByVal pTokenID As String) As String()
    Dim strToBeValidated() As String
    Try
      ' The token is split as received, without URL decoding, the same way the list methods pass
      ' it to ValidateToken.
      strToBeValidated = pTokenID.Split(New String() {"|]"}, StringSplitOptions.RemoveEmptyEntries)
      Return strToBeValidated
    Catch
      Return Nothing
    End Try

  End Function
#End Region
End Class

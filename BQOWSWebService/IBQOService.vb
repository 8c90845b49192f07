Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceModel.Web

''' <summary>
''' Empty namespace, as on the data contracts; with WebGet and WebInvoke each operation is reached
''' by the HTTP method and UriTemplate shown, not by SOAP action.
''' </summary>
<ServiceContract(Namespace:="")> _
Public Interface IBQOService
    ''' <summary>
    ''' uid, baseurl and datafileID come from the query string; pPassword has no slot in the
    ''' template, so it is read from the POST body as a bare JSON string.
    ''' </summary>
    <OperationContract()> _
    <WebInvoke(Method:="POST", UriTemplate:="ValidateUser?uid={pUserID}&baseurl={pBaseUrl}&datafileID={pDataFileID}", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json)> _
    Function ValidateUser(ByVal pUserID As String, ByVal pPassword As String, Optional ByVal pBaseUrl As String = "", Optional ByVal pDataFileID As String = "") As ValidateUser

    ''' <summary>
    ''' WebGet binds every parameter from the query string; the same tokenid, empid, lastupdated and
    ''' pwhereclause pattern repeats in each list operation below.
    ''' </summary>
    <ServiceKnownType(GetType(ActivityData))> _
   <OperationContract()> _
    <WebGet(UriTemplate:="GetActivityList?tokenid={pTokenID}&empid={pEmployeeID}&lastupdated={pLastUpdated}&pwhereclause={pWhereClause}", ResponseFormat:=WebMessageFormat.Json)> _
    Function GetActivityList(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pWhereClause As String = "") As List(Of ActivityData)

    ''' <summary>
    ''' If passed on to gf_GetListSQL, an empty lastupdated or pwhereclause adds no filter, and
    ''' lastupdated must be text that CDate can parse.
    ''' </summary>
    <OperationContract()> _
     <WebGet(UriTemplate:="GetExpenseList?tokenid={pTokenID}&empid={pEmployeeID}&lastupdated={pLastUpdated}&pwhereclause={pWhereClause}", ResponseFormat:=WebMessageFormat.Json)> _
    Function GetExpenseList(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pWhereClause As String = "") As List(Of ExpenseData)

    <OperationContract()> _
     <WebGet(UriTemplate:="GetProjectList?tokenid={pTokenID}&empid={pEmployeeID}&lastupdated={pLastUpdated}&pwhereclause={pWhereClause}", ResponseFormat:=WebMessageFormat.Json)> _
    Function GetProjectList(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pWhereClause As String = "") As List(Of ProjectData)

    <OperationContract()> _
     <WebGet(UriTemplate:="GetEmployeeList?tokenid={pTokenID}&empid={pEmployeeID}&lastupdated={pLastUpdated}&pwhereclause={pWhereClause}", ResponseFormat:=WebMessageFormat.Json)> _
    Function GetEmployeeList(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pWhereClause As String = "") As List(Of EmployeeData)

    <OperationContract()> _
   <WebGet(UriTemplate:="GetTimeEntry?tokenid={pTokenID}&empid={pEmployeeID}&lastupdated={pLastUpdated}&pwhereclause={pWhereClause}", ResponseFormat:=WebMessageFormat.Json)> _
    Function GetTimeEntry(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pWhereClause As String = "") As List(Of TimeEntryData)

    <OperationContract()> _
     <WebGet(UriTemplate:="GetExpenseLog?tokenid={pTokenID}&empid={pEmployeeID}&lastupdated={pLastUpdated}&pwhereclause={pWhereClause}", ResponseFormat:=WebMessageFormat.Json)> _
Function GetExpenseLog(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pWhereClause As String = "") As List(Of ExpenseLogData)

    ''' <summary>
    ''' tokenid and empid come from the query string; the list is the POST body, a bare JSON array
    ''' of SaveTimeEntry objects.
    ''' </summary>
    <OperationContract()> _
 <WebInvoke(Method:="POST", UriTemplate:="SaveTimeEntryData?tokenid={pTokenID}&empid={pEmployeeID}", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json)> _
     Function SaveTimeEntryData(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pTimeEntryList As List(Of SaveTimeEntry)) As List(Of ReturnStatus)

    ''' <summary>
    ''' Same binding as SaveTimeEntryData, with SaveExpenseEntry objects in the body.
    ''' </summary>
    <OperationContract()> _
    <WebInvoke(Method:="POST", UriTemplate:="SaveExpenseEntryData?tokenid={pTokenID}&empid={pEmployeeID}", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json)> _
     Function SaveExpenseEntryData(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pExpenseEntryList As List(Of SaveExpenseEntry)) As List(Of ReturnStatus)

    ''' <summary>
    ''' No query parameters and no token: the whole AccountData object is the POST body.
    ''' </summary>
    <OperationContract()> _
    <WebInvoke(Method:="POST", UriTemplate:="CreateNewAccount", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json)> _
    Function CreateNewAccount(ByVal pAccount As AccountData) As ReturnStatus
End Interface

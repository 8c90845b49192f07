Imports System.Data.SqlClient

''' <summary>
''' Holds one project's identity and address fields, plus shared security settings that GetProject
''' reads when it builds the project list.
''' </summary>
Public Class Project


    'Define new object
    Private _projid As String = String.Empty
    Private _projName As String = String.Empty
    Private _clientID As String = String.Empty
    Private _projStatus As String = String.Empty
    Private _projStreet As String = String.Empty
    Private _projZip As String = String.Empty

    ''' <summary>
    ''' Shared across every caller in the process, so TESecurity, ELSecurity and isSecurityOn must
    ''' be set before GetProject runs, and a change affects all later calls.
    ''' </summary>
    Private Shared _TESecurity As String = String.Empty
    Private Shared _ELSecurity As String = String.Empty
    ''' <summary>
    ''' Defaults to False. In that case GetProject skips both security checks and lists every
    ''' project with both flags at 1.
    ''' </summary>
    Private Shared _isSecurityOn As Boolean


    'Interface to your new object's properties
    Public Sub New()
    End Sub

    Public Sub New(ByVal projid As String)
        _projid = projid
    End Sub

    Public Property ProjID() As String
        Get
            Return _projid
        End Get
        Set(ByVal Value As String)
            _projid = Value
        End Set
    End Property

    Public Property ProjName() As String
        Get
            Return _projName
        End Get
        Set(ByVal Value As String)
            _projName = Value
        End Set
    End Property

    Public Property ClientID() As String
        Get
            Return _clientID
        End Get
        Set(ByVal Value As String)
            _clientID = Value
        End Set
    End Property

    Public Property ProjectStatus() As String
        Get
            Return _projStatus
        End Get
        Set(ByVal Value As String)
            _projStatus = Value
        End Set
    End Property

    Public Property ProjectStreet() As String
        Get
            Return _projStreet
        End Get
        Set(ByVal Value As String)
            _projStreet = Value
        End Set
    End Property

    Public Property ProjectZip() As String
        Get
            Return _projZip
        End Get
        Set(ByVal Value As String)
            _projZip = Value
        End Set
    End Property

    Public Shared Property isSecurityOn() As Boolean
        Get
            Return _isSecurityOn
        End Get
        Set(ByVal Value As Boolean)
            _isSecurityOn = Value
        End Set
    End Property

    Public Shared Property TESecurity() As String
        Get
            Return _TESecurity
        End Get
        Set(ByVal Value As String)
            _TESecurity = Value
        End Set
    End Property

    Public Shared Property ELSecurity() As String
        Get
            Return _ELSecurity
        End Get
        Set(ByVal Value As String)
            _ELSecurity = Value
        End Set
    End Property

    'Implement business rules here
    Public Shared Function GetProject(ByVal cnGlobal As SqlConnection, ByVal pEmployeeID As String, ByVal pLastUpdated As String, ByVal pWhereClause As String) As DataTable

        ' GetProject returns Project rows with IsTEProj and IsELProj flag columns. The security
        ' settings decide whether the list is limited to the employee's EmployeeControl entries
        ' with ControlType 1, or whether only one flag is raised for those entries. pLastUpdated
        ' and pWhereClause filter every query the same way.
        Dim dtblProject, dtblData As DataTable
        Dim strSQL As String
        Dim rowProject() As DataRow
        Dim objItem As Object
        Dim strProjID As String
        Dim bolShowTEProject As Boolean = True
        Dim bolShowELProject As Boolean = True
        Try
            'If Security is on, get the right to show project
            If _isSecurityOn Then
                ' Each flag stays True unless gf_SkipEmployeeControl returns False for its
                ' setting. A False means that list must be limited to the employee's own projects.
                bolShowTEProject = gf_SkipEmployeeControl(Project.TESecurity, "8")
                bolShowELProject = gf_SkipEmployeeControl(Project.ELSecurity, "10")
            End If

            strSQL = "SELECT ProjectID, ProjectName, ClientID, ProjectStreet, ProjectZip,"
            'set default value for old project list
            If bolShowTEProject And bolShowELProject Then
                ' Neither list is limited, so every returned project is marked usable for both.
                strSQL &= " 1 AS IsTEProj , 1 AS IsELProj "
            ElseIf Not bolShowTEProject And bolShowELProject Then
                ' IsTEProj starts at 0 for all rows. The second query below raises it to 1 only
                ' for the employee's assigned projects.
                strSQL &= " 0 AS IsTEProj , 1 AS IsELProj "
            ElseIf bolShowTEProject And Not bolShowELProject Then
                ' This mirrors the case above: IsELProj starts at 0, and the later query sets it
                ' to 1 for assigned projects.
                strSQL &= " 1 AS IsTEProj , 0  AS IsELProj "
            ElseIf Not bolShowTEProject And Not bolShowELProject Then
                ' Both flags are 1 here because the join below already narrows the rows to the
                ' employee's assigned projects.
                strSQL &= " 1 AS IsTEProj , 1 AS IsELProj "
            End If
            strSQL &= "FROM Project "
            'Add in join to the employee item table
            'Don't conside Prj or EL in here, because the Project List should be the same for both
            If Not bolShowTEProject And Not bolShowELProject Then
                ' Only when both lists are limited does the main query join EmployeeControl. A
                ' project then appears only if a ControlType 1 row for this employee names its
                ' ProjectID. Single quotes in the ID are doubled to keep the literal intact.
                strSQL &= "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE " & _
                            " ControlType = 1 AND EmployeeControl.EmployeeID = '" & Replace(pEmployeeID, "'", "''") & "') EC "
                strSQL &= "ON Project.ProjectID = EC.ControlID "
            End If
            If pLastUpdated <> "" Then
                ' Keeps rows changed after pLastUpdated and rows whose LastUpdated is NULL. The
                ' value is compared as written, so its format must be one the LastUpdated column
                ' accepts.
                strSQL &= "WHERE ((LastUpdated > '" & Replace(pLastUpdated, "'", "''") & "') OR (LastUpdated IS NULL)) "
            End If
            If pWhereClause <> "" Then
                ' WHERE is added only once. If the LastUpdated filter already opened it, the extra
                ' condition is joined with AND.
                If pLastUpdated = "" Then
                    strSQL &= "WHERE "
                Else
                    strSQL &= "AND "
                End If
                ' pWhereClause is inserted as written, so callers must pass a complete SQL
                ' condition on the Project columns.
                strSQL &= "(" & pWhereClause & ");"
            End If


            dtblProject = GlobalProc.gf_GetDataTableSQL(strSQL, cnGlobal)

            'Get all incremental projects
            If Not bolShowTEProject And bolShowELProject Then
                ' Fetches only the assigned ProjectIDs under the same filters, so each should
                ' already be in dtblProject. For example, with projects A, B and C and an
                ' EmployeeControl row for B, only B ends with IsTEProj = 1.
                strSQL = "SELECT ProjectID "
                strSQL &= "FROM Project "
                'Add in join to the employee item table
                strSQL &= "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE " & _
                            " ControlType = 1 AND EmployeeControl.EmployeeID = '" & Replace(pEmployeeID, "'", "''") & "') EC "
                strSQL &= "ON Project.ProjectID = EC.ControlID "
                If pLastUpdated <> "" Then
                    strSQL &= "WHERE ((LastUpdated > '" & Replace(pLastUpdated, "'", "''") & "') OR (LastUpdated IS NULL)) "
                End If
                If pWhereClause <> "" Then
                    If pLastUpdated = "" Then
                        strSQL &= "WHERE "
                    Else
                        strSQL &= "AND "
                    End If
                    strSQL &= "(" & pWhereClause & ");"
                End If

                dtblData = GlobalProc.gf_GetDataTableSQL(strSQL, cnGlobal)
                'Now find all ProjectID and update old Project list IsNew 
                If (Not dtblData Is Nothing And dtblData.Rows.Count > 0) _
                   AndAlso (Not dtblProject Is Nothing And dtblProject.Rows.Count > 0) Then
                    For Each objItem In dtblData.Rows
                        strProjID = objItem.Item("ProjectID")
                        'Look for the project in the dtblProject and Set IsTEProj to 1
                        rowProject = dtblProject.Select("ProjectID ='" & Replace(strProjID, "'", "''") & "'")
                        ' Takes the first match, since ProjectID is expected to identify one row
                        ' in dtblProject.
                        rowProject(0).Item("IsTEProj") = 1 'TRUE
                        ' AcceptChanges leaves the row Unchanged, so later callers that check row
                        ' state do not see the flag edit as a pending modification.
                        rowProject(0).AcceptChanges()
                    Next objItem
                    dtblProject.AcceptChanges()
                End If
            End If

            ' Runs the same incremental pass as above with the roles swapped, raising IsELProj for
            ' the employee's assigned projects.
            If bolShowTEProject And Not bolShowELProject Then
                strSQL = "SELECT ProjectID "
                strSQL &= "FROM Project "
                'Add in join to the employee item table
                strSQL &= "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE " & _
                          " ControlType = 1 AND EmployeeControl.EmployeeID = '" & Replace(pEmployeeID, "'", "''") & "') EC "
                strSQL &= "ON Project.ProjectID = EC.ControlID "
                If pLastUpdated <> "" Then
                    strSQL &= "WHERE ((LastUpdated > '" & Replace(pLastUpdated, "'", "''") & "') OR (LastUpdated IS NULL)) "
                End If
                If pWhereClause <> "" Then
                    If pLastUpdated = "" Then
                        strSQL &= "WHERE "
                    Else
                        strSQL &= "AND "
                    End If
                    strSQL &= "(" & pWhereClause & ");"
                End If

                dtblData = GlobalProc.gf_GetDataTableSQL(strSQL, cnGlobal)
                'Now find all ProjectID and update old Project list IsNew 
                If (Not dtblData Is Nothing And dtblData.Rows.Count > 0) _
                   AndAlso (Not dtblProject Is Nothing And dtblProject.Rows.Count > 0) Then
                    For Each objItem In dtblData.Rows
                        strProjID = objItem.Item("ProjectID")
                        'Look for the project in the dtblProject and Set IsELProj to 1
                        rowProject = dtblProject.Select("ProjectID ='" & Replace(strProjID, "'", "''") & "'")
                        rowProject(0).Item("IsELProj") = 1 'TRUE
                        rowProject(0).AcceptChanges()
                    Next objItem
                    dtblProject.AcceptChanges()
                End If
            End If

            Return dtblProject

        Catch ex As Exception
            ' Rethrows with the original stack trace, so callers handle errors from the queries or
            ' the flag updates.
            Throw
        End Try

    End Function
End Class

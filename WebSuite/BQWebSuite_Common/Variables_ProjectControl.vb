Imports System.Data.OleDb
Imports WebSuite.BQENUMS

Namespace BQWebSuite_Common
    ''' <summary>
    ''' What BL_ProjectControl and its data layer DL_ProjectControl share: the connection, the project or
    ''' employee under control, and the calling page's list and paging choices.
    ''' </summary>
    Public Class Variables_ProjectControl
        Protected _DatabaseType As BQWS_DataBaseType
        Protected _ConnectionString As String
        Protected _ProjectID As String
        Protected _EmployeeID As String
        Protected _ShowOnlyAssigned As Boolean
        Protected _ShowOnlyUnAssigned As Boolean
        ' 0 limits the project list to the session user's projects.
        Protected _ViewAllProjects As Integer
        Protected _CurrentPage As Integer
        Protected _PageSize As Integer
        Protected _GetAllRows As Boolean
        ' The last list query built.
        Protected _SqlQuery As String
        Private _Connection As OleDbConnection

        ''' <summary>
        ''' "Project" lists activities and expenses from ProjectControl for ProjectID, "Employee" from
        ''' EmployeeControl for EmployeeID.
        ''' </summary>
        Public Property ControlStatus As String

        Public Property DatabaseType() As BQWS_DataBaseType
            Get
                Return _DatabaseType
            End Get
            Set(ByVal Value As BQWS_DataBaseType)
                _DatabaseType = Value
            End Set
        End Property

        Public Property ConnectionString() As String
            Get
                Return _ConnectionString
            End Get
            Set(ByVal Value As String)
                _ConnectionString = Value
            End Set
        End Property

        Public Property ProjectID() As String
            Get
                Return _ProjectID
            End Get
            Set(ByVal Value As String)
                _ProjectID = Value
            End Set
        End Property

        Public Property EmployeeID() As String
            Get
                Return _EmployeeID
            End Get
            Set(ByVal Value As String)
                _EmployeeID = Value
            End Set
        End Property

        Public Property ShowOnlyAssigned() As Boolean
            Get
                Return _ShowOnlyAssigned
            End Get
            Set(ByVal Value As Boolean)
                _ShowOnlyAssigned = Value
            End Set
        End Property

        Public Property ShowOnlyUnAssigned() As Boolean
            Get
                Return _ShowOnlyUnAssigned
            End Get
            Set(ByVal Value As Boolean)
                _ShowOnlyUnAssigned = Value
            End Set
        End Property

        Public Property ViewAllProjects() As Integer
            Get
                Return _ViewAllProjects
            End Get
            Set(ByVal Value As Integer)
                _ViewAllProjects = Value
            End Set
        End Property

        ''' <summary>
        ''' The page to list, counted from 0; read only when GetAllRows is False.
        ''' </summary>
        Public Property CurrentPage() As Integer
            Get
                Return _CurrentPage
            End Get
            Set(ByVal Value As Integer)
                _CurrentPage = Value
            End Set
        End Property

        Public Property PageSize() As Integer
            Get
                Return _PageSize
            End Get
            Set(ByVal Value As Integer)
                _PageSize = Value
            End Set
        End Property

        Public Property GetAllRows() As Boolean
            Get
                Return _GetAllRows
            End Get
            Set(ByVal Value As Boolean)
                _GetAllRows = Value
            End Set
        End Property

        ''' <summary>
        ''' The OLE DB connection of ConnectionString, opened at the first call and kept open for the later ones.
        ''' </summary>
        Public Function GetConnection() As OleDbConnection
            If _Connection Is Nothing Then _Connection = New OleDbConnection(_ConnectionString)
            If _Connection.State <> ConnectionState.Open Then _Connection.Open()
            Return _Connection
        End Function
    End Class
End Namespace

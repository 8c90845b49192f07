Imports System.Data.OleDb
Imports WebSuite.BQENUMS
Imports WebSuite.BQWebSuite_Common

Namespace BQWebSuite_ProjectControl
    ''' <summary>
    ''' Data layer of BL_ProjectControl: runs its list queries, and stores or removes one ProjectControl row
    ''' (ProjectID, ControlType) or EmployeeControl row (EmployeeID, EControlType) per call for ControlID.
    ''' </summary>
    Public Class DL_ProjectControl
        Inherits Variables_ProjectControl

        Private _ControlID As String
        Private _Billable As Integer
        Private _EClassification As String
        Private _ControlType As BQWS_ProjectControlType
        Private _EControlType As BQWS_EmployeeControlType

        Public Property ControlID() As String
            Get
                Return _ControlID
            End Get
            Set(ByVal Value As String)
                _ControlID = Value
            End Set
        End Property

        ''' <summary>
        ''' -1 billable, 0 not.
        ''' </summary>
        Public Property Billable() As Integer
            Get
                Return _Billable
            End Get
            Set(ByVal Value As Integer)
                _Billable = Value
            End Set
        End Property

        Public Property EClassification() As String
            Get
                Return _EClassification
            End Get
            Set(ByVal Value As String)
                _EClassification = Value
            End Set
        End Property

        Public Property ControlType() As BQWS_ProjectControlType
            Get
                Return _ControlType
            End Get
            Set(ByVal Value As BQWS_ProjectControlType)
                _ControlType = Value
            End Set
        End Property

        Public Property EControlType() As BQWS_EmployeeControlType
            Get
                Return _EControlType
            End Get
            Set(ByVal Value As BQWS_EmployeeControlType)
                _EControlType = Value
            End Set
        End Property

        ''' <summary>
        ''' One page of the query's rows (pages count from 0), or every row when pGetAll is True.
        ''' </summary>
        Public Function GetDataTable(ByVal pConn As OleDbConnection, ByVal pSQL As String, ByVal pPage As Integer, ByVal pPageSize As Integer, ByVal pGetAll As Boolean) As DataTable
            Dim dtblData As New DataTable
            Using daData As New OleDbDataAdapter(pSQL, pConn)
                If pGetAll Then
                    daData.Fill(dtblData)
                Else
                    daData.Fill(pPage * pPageSize, pPageSize, dtblData)
                End If
            End Using
            Return dtblData
        End Function

        ''' <summary>
        ''' Stores ControlID with Billable and EClassification, in place of the row it may already have: the
        ''' lists read one row per project (or employee), type and item.
        ''' </summary>
        Public Sub InsertPCItem()
            DeletePCItem()
            Execute("INSERT INTO ProjectControl (ProjectID, ControlID, ControlType, Billable, Classification) VALUES (?, ?, ?, ?, ?)", _
                    _ProjectID, _ControlID, CInt(_ControlType), _Billable, If(CObj(_EClassification), DBNull.Value))
        End Sub

        Public Sub DeletePCItem()
            Execute("DELETE FROM ProjectControl WHERE ProjectID = ? AND ControlID = ? AND ControlType = ?", _ProjectID, _ControlID, CInt(_ControlType))
        End Sub

        Public Sub InsertECItem()
            DeleteECItem()
            Execute("INSERT INTO EmployeeControl (EmployeeID, ControlID, ControlType, Billable) VALUES (?, ?, ?, ?)", _
                    _EmployeeID, _ControlID, CInt(_EControlType), _Billable)
        End Sub

        Public Sub DeleteECItem()
            Execute("DELETE FROM EmployeeControl WHERE EmployeeID = ? AND ControlID = ? AND ControlType = ?", _EmployeeID, _ControlID, CInt(_EControlType))
        End Sub

        Private Function Execute(ByVal pSQL As String, ByVal ParamArray pValues() As Object) As Integer
            Return ff_Execute(GetConnection(), pSQL, pValues)
        End Function
    End Class
End Namespace

Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace LA
''' <summary>One analysis code (SSRFANV row) as a business object, as exported by
''' NCInfoList.TransferOut.</summary>
<Serializable()> _
Public Class NC
    Inherits BusinessBase(Of NC)

    ''' <summary>
    ''' Each field starts as an empty string and is set only by DataPortal_Fetch, so when no SSRFANV
    ''' row matches, every property returns an empty string and no exception is raised.
    ''' </summary>
    Private _category As String = String.Empty
    Private _code As String = String.Empty
    Private _lookup As String = String.Empty
    Private _name As String = String.Empty
    Private _prohbPost As String = String.Empty
    Private _budgetCheck As String = String.Empty
    Private _budgetStop As String = String.Empty
    Private _data1 As String = String.Empty

    Public ReadOnly Property Category() As String
        Get
            Return _category
        End Get
    End Property
    Public ReadOnly Property Code() As String
        Get
            Return _code
        End Get
    End Property
    Public ReadOnly Property LookUp() As String
        Get
            Return _lookup
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property
    Public ReadOnly Property ProhbPost() As String
        Get
            Return _prohbPost
        End Get
    End Property
    Public ReadOnly Property BudgetCheck() As String
        Get
            Return _budgetCheck
        End Get
    End Property
    Public ReadOnly Property BudgetStop() As String
        Get
            Return _budgetStop
        End Get
    End Property
    Public ReadOnly Property DataAccessGroup() As String
        Get
            Return _data1
        End Get
    End Property

    ''' <summary>
    ''' The identity joins the two lookup keys: category "T0" with code "100" gives "T0:100", and an
    ''' unmatched fetch gives ":".
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _category & ":" & _code
    End Function

    ''' <summary>
    ''' A null argument is replaced by an empty string, so the query always receives a string value
    ''' and compares against "" rather than a null.
    ''' </summary>
    Public Shared Function GetNC(ByVal Category As String, ByVal Code As String) As NC
        Return DataPortal.Fetch(Of NC)(New Criteria With {.Category = If(Category, String.Empty), .Code = If(Code, String.Empty)})
    End Function

    ''' <summary>
    ''' The private constructor leaves GetNC, through the data portal, as the way to obtain an
    ''' instance.
    ''' </summary>
    Private Sub New()
    End Sub

    <Serializable()> _
    Private Class Criteria
        Public Category As String
        Public Code As String
    End Class

    Private Sub DataPortal_Fetch(ByVal crit As Criteria)
        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm As SqlCommand = cn.CreateSQLCommand
                cm.CommandText = "SELECT * FROM SSRFANV WHERE SUN_DB=@SUN_DB AND CATEGORY=@CATEGORY AND CODE=@CODE"
                ' Rows are limited to the current business entity, so the same category and code
                ' under another entity is never returned.
                cm.Parameters.AddWithValue("@SUN_DB", velvatixContext.CurrentBECode)
                cm.Parameters.AddWithValue("@CATEGORY", crit.Category)
                cm.Parameters.AddWithValue("@CODE", crit.Code)
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    ' Only the first row is read; if the reader has none, the object keeps its
                    ' empty defaults.
                    If dr.Read Then
                        ' Every column is trimmed, so padding stored in fixed-width columns is not
                        ' carried into the properties.
                        _category = dr.GetString("CATEGORY").Trim
                        _code = dr.GetString("CODE").Trim
                        _lookup = dr.GetString("LOOKUP").Trim
                        _name = dr.GetString("NAME").Trim
                        _prohbPost = dr.GetString("PROHB_POST").Trim
                        _budgetCheck = dr.GetString("BUDGET_CHECK").Trim
                        _budgetStop = dr.GetString("BUDGET_STOP").Trim
                        _data1 = dr.GetString("DATA_1").Trim
                    End If
                End Using
            End Using
        End Using
    End Sub
End Class
End Namespace

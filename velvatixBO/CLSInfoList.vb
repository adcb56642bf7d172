' Builds by reflection the list of business classes that can be picked, then serves lookups on it.
' GetCLSInfoList scans the application's business assemblies once and keeps the result; GetCLSDic
' indexes that list by upper-case id. ContainsCode looks up through the dictionary, and a second
' overload of it acts as a validation rule. Nothing ever resets either cache, so classes loaded
' later are not seen.
Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports System.Linq
Imports System.Reflection
Imports velvatix.Helper

''' <summary>
''' the ReadOnlyListBase of CLSInfo
''' </summary>
<Serializable()> _
Public Class CLSInfoList : Inherits ReadOnlyListBase(Of CLSInfoList, CLSInfo)

#Region "DataPortal Implementation"
    ' inherits constructor from base class. private constructor here will avoid other class to create a new one
    Private Shared _list As CLSInfoList
    ''' <summary>
    ''' Index over the cached list by upper-case full type name, built on first lookup.
    ''' </summary>
    Private Shared _clsDic As Dictionary(Of String, CLSInfo)
#End Region
    ' is from ReadOnly list part of the Factory part of the class
#Region "Factory Methods"
    Public Shared Function GetMyReportDataset() As System.Collections.Generic.List(Of System.Data.DataTable)

        ' Does nothing, so the report uses the list already cached.
        InvalidateCache()
        Dim _List = CLSInfoList.GetCLSInfoList.ToList
        Dim shredder = New ObjectShredder(Of CLSInfo)()


        Dim table0 As DataTable = shredder.Shred((_List), Nothing, Nothing)

        Dim _myDatasource As New System.Collections.Generic.List(Of System.Data.DataTable)
        _myDatasource.Add(table0)
        Return _myDatasource

    End Function
    Private Sub New()
        ' require use of factory method
    End Sub

    Public Shared Function GetCLSInfo(ByVal pClsId As String) As CLSInfo
        Dim RetVal As CLSInfo = CLSInfo.EmptyCLSInfo("")
        ' On a miss the ByRef result stays an empty entry, so GetDescription then returns an empty
        ' string.
        ContainsCode(pClsId, RetVal)
        Return RetVal
    End Function
    Public Shared Function GetDescription(ByVal pClsId As String) As String
        Return GetCLSInfo(pClsId).Description
    End Function

    Public Shared Function GetCLSInfoList() As CLSInfoList
        If _list Is Nothing Then
            _list = New CLSInfoList()
            _list.RaiseListChangedEvents = False
            _list.IsReadOnly = False
            '--- going through all the BE in Business Layer
            For Each Asm As Assembly In velvatixAssemblies.GetLanletec_BO_Assemblies
                For Each cls As Type In Asm.GetTypes()
                    '--- looping thru each
                    If cls.IsClass AndAlso cls.BaseType.Name.StartsWith("BusinessBase") Then
                        ' The id is the full type name; the description is the resource text
                        ' looked up by the short class name.
                        _list.Add(CLSInfo.GetCLSInfo(cls.FullName, SatResourceProxy.ResStr(cls.Name)))
                    End If
                Next
            Next
            _list.RaiseListChangedEvents = True
            _list.IsReadOnly = True
        End If
        Return _list
    End Function
    Public Shared Sub InvalidateCache()
        ' ReadOnly collections cannot be invalidated by object status
    End Sub

#End Region
    Public Shared Function ContainsCode(ByVal pClsId As String, Optional ByRef RetInfo As CLSInfo = Nothing) As Boolean

        RetInfo = CLSInfo.EmptyCLSInfo("")
        ' Ids are upper-cased on both sides, so the lookup ignores case.
        If GetCLSDic.ContainsKey(pClsId.ToUpper) Then
            RetInfo = GetCLSDic()(pClsId.ToUpper)
            Return True
        End If
        Return False
    End Function

    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
        ' Reads the property named by the rule late-bound, so the rule works on any object with a
        ' string property.
        Dim ClsId As String = CallByName(Target, e.PropertyName, CallType.Get)
        ' An empty or missing class id passes; only a filled-in value has to exist.
        If String.IsNullOrEmpty(ClsId) Then Return True

        If ContainsCode(ClsId) Then
            Return True
        Else
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("CLS"), ClsId)
            Return False
        End If
    End Function
    Private Shared Function GetCLSDic() As Dictionary(Of String, CLSInfo)
        If _clsDic Is Nothing Then
            _clsDic = New Dictionary(Of String, CLSInfo)
            For Each cls As CLSInfo In GetCLSInfoList()
                ' Dictionary.Add throws on a duplicate key, so two full type names that differ
                ' only in case would stop the build.
                _clsDic.Add(cls.Code.ToUpper, cls)
            Next
        End If
        Return _clsDic
    End Function
End Class

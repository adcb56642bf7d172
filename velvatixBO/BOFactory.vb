' Exposes business objects by class name to generic callers through reflection. CreateSampleObj
' and GetBOType scan the business object assemblies for a class whose full name matches, ignoring
' case, and whose base type name marks it as a CSLA business or read-only object. Exists, NewBO,
' GetBO and CreateNewIfNotExists then call same-named methods on that sample instance. The
' property helpers read DataObjectFieldAttribute, readability and writability to list keys and
' fields, mostly looking up captions through SatResourceProxy. ApplyPreset writes a dictionary of
' values onto an object's writable properties.
Imports velvatix.Helper
Imports System.ComponentModel
Imports velvatix.Helper.attributes
Imports System.Reflection
Imports velvatix.Helper.attributes.velvatixList
Imports velvatix.Helper.attributes.velvatixNewBO
Imports Csla.Serialization.Mobile
Imports Csla

Public Class BOFactory

    ''' <summary>
    ''' Returns False when no matching class is found. Otherwise the class's own Exists method
    ''' decides.
    ''' </summary>
    Public Shared Function Exists(ByVal pClassName As String, ByVal id As String) As Boolean
        Dim obj As Object = CreateSampleObj(pClassName)
        If obj IsNot Nothing Then
            Return CBool(velvatixMethodCaller.CallMethod(obj, "Exists", New Object() {id}))
        End If
        Return False
    End Function


    ''' <summary>
    ''' Returns Nothing for an unknown class name. Otherwise it returns whatever the class's NewBO
    ''' returns for the id.
    ''' </summary>
    Public Shared Function NewBO(ByVal pClassName As String, ByVal id As String) As Object
        Dim obj As Object = CreateSampleObj(pClassName)
        If obj IsNot Nothing Then
            Return velvatixMethodCaller.CallMethod(obj, "NewBO", New Object() {id})
        End If
        Return Nothing
    End Function


    Public Shared Function GetBO(ByVal pClassName As String, ByVal id As String) As Object
        Dim obj As Object = CreateSampleObj(pClassName)
        If obj IsNot Nothing Then
            Return velvatixMethodCaller.CallMethod(obj, "GetBO", New Object() {id})
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses one sample instance for both calls. Exists picks the branch: when it returns True the
    ''' stored object is loaded through GetBO, otherwise NewBO builds a new one with the same id.
    ''' </summary>
    Public Shared Function CreateNewIfNotExists(ByVal pClassName As String, ByVal ObjID As String) As Object
        Dim obj As Object = CreateSampleObj(pClassName)
        Dim rslt As Object
        If Not obj Is Nothing Then
            rslt = Nothing
            If CBool(velvatixMethodCaller.CallMethod(obj, "Exists", New Object() {ObjID})) Then
                rslt = velvatixMethodCaller.CallMethod(obj, "GetBO", New Object() {ObjID})
            Else
                rslt = velvatixMethodCaller.CallMethod(obj, "NewBO", New Object() {ObjID})
            End If
            Return rslt
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The base-type check uses StartsWith because generic bases are named with an arity suffix,
    ''' such as "BusinessBase`2". Passing True to CreateInstance allows non-public constructors, so
    ''' classes with private constructors can still be created.
    ''' </summary>
    Public Shared Function CreateSampleObj(ByVal pClassName As String) As Object
        Dim obj As Object = Nothing

        For Each ass As Assembly In velvatixAssemblies.GetLanletec_BO_Assemblies()
            For Each t As Type In ass.GetTypes()
                If (t.IsClass AndAlso (t.BaseType.Name.StartsWith("BusinessBase") OrElse t.BaseType.Name.StartsWith("ReadOnlyBase") OrElse t.BaseType.Name.StartsWith("ReadOnlyListBase"))) AndAlso pClassName.ToUpper = t.FullName.ToUpper Then
                    obj = Activator.CreateInstance(t, True)
                    ' Only the inner loop is left here. The outer loop goes on to later
                    ' assemblies, so when several assemblies hold a match, the one found last is
                    ' returned.
                    Exit For
                End If
            Next
        Next
        Return obj
    End Function


    ''' <summary>
    ''' Filters the keys to primary-key properties that are also marked IsIdentity.
    ''' </summary>
    Public Shared Function GetAutoIndexedKeys(ByVal pClassName As String) As List(Of String)
        Dim oType As Type = GetBOType(pClassName)
        Return GetKeys(oType, True)
    End Function
    Public Shared Function GetKeys(ByVal pClassName As String) As List(Of String)
        Dim oType As Type = GetBOType(pClassName)
        Return GetKeys(oType)
    End Function
    ''' <summary>
    ''' The description of each key is the resource string looked up by its property name.
    ''' </summary>
    Public Shared Function GetKeyInfoList(ByVal pClassName As String) As List(Of SimpleInfo)
        Dim rslt As New List(Of SimpleInfo)
        For Each prpt In GetKeys(pClassName)
            rslt.Add(New SimpleInfo With {._Code = prpt, ._Description = SatResourceProxy.ResStr(prpt)})
        Next
        Return rslt
    End Function

    ''' <summary>
    ''' Builds a map from primary-key property name to its current value as a string, read through a
    ''' late-bound CallByName. A null object yields an empty dictionary, not an error.
    ''' </summary>
    Public Shared Function GetKeyDictionary(ByVal pObj As Object, Optional ByVal AutoIndexedOnly As Boolean = False) As Dictionary(Of String, String)
        Dim rslt As New Dictionary(Of String, String)
        If pObj Is Nothing Then Return rslt

        For Each myPropertyInfo As PropertyInfo In pObj.GetType.GetProperties


            For Each A As Object In myPropertyInfo.GetCustomAttributes(False)
                If TypeOf A Is ComponentModel.DataObjectFieldAttribute Then
                    Dim TheAttr As ComponentModel.DataObjectFieldAttribute = CType(A, ComponentModel.DataObjectFieldAttribute)
                    If TheAttr.PrimaryKey Then
                        ' DNz is called with String.Empty as the fallback value for the property
                        ' value.
                        Dim val As String = DNz(CallByName(pObj, myPropertyInfo.Name, CallType.Get), String.Empty)

                        If AutoIndexedOnly Then
                            ' With AutoIndexedOnly set, a key that is not IsIdentity is left out.
                            ' For example, Id (identity) and Branch (non-identity) give only Id.
                            If TheAttr.IsIdentity Then rslt.Add(myPropertyInfo.Name, val)
                        Else
                            rslt.Add(myPropertyInfo.Name, val)
                        End If
                    End If
                End If
            Next
        Next
        Return rslt
    End Function
    ' Returns the Primary Keys of a class as list of Strings
    Public Shared Function GetKeys(ByVal pType As Type, Optional ByVal AutoIndexedOnly As Boolean = False) As List(Of String)

        Dim rslt As New List(Of String)
        ' Unknown class names reach this method as GetType(Object) from GetBOType, which has no
        ' attributed properties, so the result is an empty list.
        For Each myPropertyInfo As PropertyInfo In pType.GetProperties


            For Each A As Object In myPropertyInfo.GetCustomAttributes(False)
                If TypeOf A Is ComponentModel.DataObjectFieldAttribute Then
                    Dim TheAttr As ComponentModel.DataObjectFieldAttribute = CType(A, ComponentModel.DataObjectFieldAttribute)
                    If TheAttr.PrimaryKey Then
                        If AutoIndexedOnly Then
                            If TheAttr.IsIdentity Then rslt.Add(myPropertyInfo.Name)
                        Else
                            rslt.Add(myPropertyInfo.Name)
                        End If
                    End If
                End If
            Next
        Next
        Return rslt
    End Function
    ''' <summary>
    ''' Matches the exact String type only. Properties of other types, including nullable ones, are
    ''' skipped.
    ''' </summary>
    Public Shared Function GetStringProperties(ByVal pType As Type) As List(Of String)
        Dim rslt As New List(Of String)
        For Each myPropertyInfo As PropertyInfo In pType.GetProperties
            If myPropertyInfo.PropertyType Is GetType(String) Then
                rslt.Add(myPropertyInfo.Name)
            End If
        Next
        Return rslt
    End Function
    Public Shared Function GetPropertyList(ByVal pType As Type) As List(Of String)

        Dim rslt As New List(Of String)
        For Each myPropertyInfo As PropertyInfo In pType.GetProperties
            If myPropertyInfo.CanRead Then
                rslt.Add(myPropertyInfo.Name)
            End If
        Next
        Return rslt
    End Function
    Public Shared Function GetPropInfoList(ByVal pType As Type) As List(Of SimpleInfo)

        Dim rslt As New List(Of SimpleInfo)
        For Each myPropertyInfo As PropertyInfo In pType.GetProperties
            If myPropertyInfo.CanRead Then
                rslt.Add(New SimpleInfo With {._Code = myPropertyInfo.Name, ._Description = SatResourceProxy.ResStr(myPropertyInfo.Name)})
            End If
        Next
        Return rslt
    End Function
    Public Shared Function GetWritableProperties(ByVal pTypeString As String) As List(Of String)
        Return GetWritableProperties(GetBOType(pTypeString))
    End Function
    Public Shared Function GetWritableProperties(ByVal pType As Type) As List(Of String)

        Dim rslt As New List(Of String)
        For Each myPropertyInfo As PropertyInfo In pType.GetProperties
            If myPropertyInfo.CanWrite Then
                rslt.Add(myPropertyInfo.Name)
            End If
        Next
        Return rslt
    End Function
    Public Shared Function GetWritableInfoList(ByVal pType As Type) As List(Of SimpleInfo)

        Dim rslt As New List(Of SimpleInfo)
        For Each myPropertyInfo As PropertyInfo In pType.GetProperties
            If myPropertyInfo.CanWrite Then
                rslt.Add(New SimpleInfo With {._Code = myPropertyInfo.Name, ._Description = SatResourceProxy.ResStr(myPropertyInfo.Name)})
            End If
        Next
        Return rslt
    End Function
    Public Shared Function GetReadonlyProperties(ByVal pTypeString As String) As List(Of String)
        Return GetReadonlyProperties(GetBOType(pTypeString))
    End Function

    ''' <summary>
    ''' Lists only properties with a getter and no setter. Properties that are write-only or
    ''' read-write are excluded.
    ''' </summary>
    Public Shared Function GetReadonlyProperties(ByVal pType As Type) As List(Of String)

        Dim rslt As New List(Of String)
        For Each myPropertyInfo As PropertyInfo In pType.GetProperties
            If myPropertyInfo.CanRead AndAlso Not myPropertyInfo.CanWrite Then
                rslt.Add(myPropertyInfo.Name)
            End If
        Next
        Return rslt
    End Function

#Region "Variables"
    Public Shared Function GetVariables(ByVal strType As String) As List(Of SimpleInfo)
        Dim pType As Type = GetBOType(strType)
        Return GetVariables(pType)
    End Function
    ''' <summary>
    ''' Flattens the property tree into dotted paths. Any property whose type name ends in "Info" is
    ''' expanded recursively, with its name as the prefix. For example, Customer of type
    ''' CustomerInfo with a Name string yields the code "Customer.Name" and the description
    ''' "System.String". Properties matching "BrokenRules" are skipped.
    ''' </summary>
    Private Shared Function GetVariables(ByVal pType As Type, Optional ByVal root As String = "") As List(Of SimpleInfo)

        Dim rslt As New List(Of SimpleInfo)
        Dim _ReturnedInfo As SimpleInfo
        Dim lstSubInfos As List(Of SimpleInfo)

        For Each myPropertyInfo As PropertyInfo In pType.GetProperties

            If Not myPropertyInfo.CanRead Then Continue For
            If myPropertyInfo.Name.MatchesRegExp("BrokenRules", True) Then Continue For
            If myPropertyInfo.PropertyType.ToString.MatchesRegExp("Info$", True) Then
                lstSubInfos = GetVariables(myPropertyInfo.PropertyType, If(String.IsNullOrEmpty(root), myPropertyInfo.Name, root & "." & myPropertyInfo.Name))
                rslt.AddRange(lstSubInfos)
            Else
                _ReturnedInfo = New SimpleInfo With {._Code = If(String.IsNullOrEmpty(root), myPropertyInfo.Name, root & "." & myPropertyInfo.Name), ._Description = myPropertyInfo.PropertyType.ToString}
                rslt.Add(_ReturnedInfo)
            End If
        Next

        Return rslt

    End Function
#End Region
    ''' <summary>
    ''' Returns one row per public method of the type: its name, its parameters joined with ","
    ''' through ConvertToParameter, its return type and its Static flag. IsSpecialName removes
    ''' property accessors, event accessors and operators.
    ''' </summary>
    Public Shared Function GetMethodInfos(ByVal pType As String) As DataTable
        Dim dt As New System.Data.DataTable(pType)
        dt.Columns.Add("Name")
        dt.Columns.Add("Parameters")
        dt.Columns.Add("ReturnType")
        dt.Columns.Add("Static")

        For Each myMethodInfo As System.Reflection.MethodInfo In GetBOType(pType).GetMethods
            If myMethodInfo.MemberType <> MemberTypes.Method Then Continue For
            If Not myMethodInfo.IsPublic Then Continue For
            If myMethodInfo.IsSpecialName Then Continue For
            Dim lparams As New List(Of String)
            For Each p As System.Reflection.ParameterInfo In myMethodInfo.GetParameters

                lparams.Add(p.ToString)
            Next

            Dim dr As DataRow = dt.NewRow
            dr.Item("Name") = myMethodInfo.Name
            dr("ReturnType") = myMethodInfo.ReturnType.ToString
            dr("Static") = myMethodInfo.IsStatic
            dr("Parameters") = lparams.ConvertToParameter("", ",", "")
            dt.Rows.Add(dr)
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Unlike CreateSampleObj, this returns at the first match, and it accepts any base type whose
    ''' name contains "ReadOnly". That includes ReadOnlyBase and ReadOnlyListBase descendants.
    ''' </summary>
    Public Shared Function CreateSampleInfoObj(ByVal pClassName As String) As Object

        For Each ass As Assembly In velvatixAssemblies.GetLanletec_BO_Assemblies()
            For Each t As Type In ass.GetTypes()
                If (t.IsClass AndAlso t.BaseType.Name.Contains("ReadOnly")) AndAlso pClassName.ToUpper = t.FullName.ToUpper Then
                    Return Activator.CreateInstance(t, True)
                End If
            Next
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Only classes derived from BusinessBase match. Any other name, including read-only classes,
    ''' resolves to GetType(Object), so the property helpers return empty or Object-only lists
    ''' rather than failing.
    ''' </summary>
    Public Shared Function GetBOType(ByVal pClassName As String) As Type

        For Each ass As Assembly In velvatixAssemblies.GetLanletec_BO_Assemblies()
            For Each t As Type In ass.GetTypes()
                If (t.IsClass AndAlso t.BaseType.Name.StartsWith("BusinessBase")) AndAlso pClassName.ToUpper = t.FullName.ToUpper Then
                    Return t
                End If
            Next
        Next
        Return GetType(Object)
    End Function

    ''' <summary>
    ''' Preset keys must be lower case, because each property name is lowered before the lookup. For
    ''' example, a property CustName is set only from the key "custname". Properties not present in
    ''' the preset keep their values.
    ''' </summary>
    Public Shared Sub ApplyPreset(ByVal _obj As Object, ByVal preset As Dictionary(Of String, String))
        If preset Is Nothing OrElse _obj Is Nothing Then Exit Sub
        Try
            Dim lst As List(Of String) = GetWritableProperties(_obj.GetType)
            For Each prpt As String In lst
                If preset.ContainsKey(prpt.ToLower) Then
                    Csla.Data.DataMapper.SetPropertyValue(_obj, prpt, preset(prpt.ToLower))
                End If
            Next
        Catch ex As Exception

            TextLogger.Log("Apply preset for object {0}-{1} failed.", _obj.GetType.ToString, _obj.ToString)
            TextLogger.Log(ex)
        End Try
    End Sub
End Class

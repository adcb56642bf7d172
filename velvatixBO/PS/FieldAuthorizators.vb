' Holds one role's editable list of field permissions and writes it back as the deny lists that
' FieldAuthorizatorInfo reads. Build finds the String and Decimal properties of business classes
' by reflection. LoadData marks an entry N wherever FieldAuthorizatorInfo currently denies reading
' or writing it, and Save stores only the N entries as compressed XML under role-based keys. The
' list remembers the entity it was created in and stops a save made from another one, and its
' IQueryWorkSheet members let it act as a worksheet whose post action calls Save.
Imports System.Xml.Linq
Imports velvatix.Helper

Namespace PS
Public Class FieldAuthorizators
    Inherits System.Collections.Generic.List(Of FieldAuthorizator)
    Implements IQueryWorkSheet

    ''' <summary>
    ''' The entity and role this list edits. The entity is fixed at construction, while LoadData
    ''' replaces the role.
    ''' </summary>
    Private _DTB As String = String.Empty, _OG As String = String.Empty
    Private Sub New()
        _DTB = Context.CurrentBECode
        _OG = UsrMan.ODInfoList.GetODInfo(Context.CurrentUserCode).RoleId
    End Sub

    Public Shared Function EmptyAuthorizators() As FieldAuthorizators
        Return New FieldAuthorizators()
    End Function

    Public Function Save() As Int32
        ' Saving from a different entity than the one captured at construction is stopped through
        ' BusinessRuleStop; LoadData never changes the captured entity.
        If Not _DTB.Equals(Context.CurrentBECode) Then
            ExceptionThower.BusinessRuleStop(velvatix.Helper.SatResourceProxy.ResStr("Editing Field Authorization is created for Business Entity {0}. You are in {1} now."), _DTB, Context.CurrentBECode)
        End If

        Dim Repository As New RFMSCRepository

        ' Only entries exactly equal to N are stored. Empty entries are left out because a missing
        ' key already means allowed.
        Dim _queryResult As List(Of FieldAuthorizator) = Me.Where(Function(_fa As FieldAuthorizator) _fa.CanRead = "N").ToList
        Dim root As XElement = <FieldsCanRead>
                                   <%= From _fa As FieldAuthorizator In _queryResult Select <fa k=<%= _fa.FieldId %> v=<%= _fa.CanRead %>></fa> %>
                               </FieldsCanRead>
        ' Uses the same key form as FieldAuthorizatorInfo's load, so this saved list is what
        ' CanRead checks for the role.
        Repository.SaveToRepository(Str.FitRight(_OG, 5, " "c) & "_CanRead", velvatix.Helper.Compressor.Compress(root.ToString), False)

        Dim _writeResult As List(Of FieldAuthorizator) = Me.Where(Function(_fa As FieldAuthorizator) _fa.CanWrite = "N").ToList
        Dim rootCW As XElement = <FieldsCanWrite>
                                     <%= From _fa As FieldAuthorizator In _writeResult Select <fa k=<%= _fa.FieldId %> v=<%= _fa.CanWrite %>></fa> %>
                                 </FieldsCanWrite>
        Repository.SaveToRepository(Str.FitRight(_OG, 5, " "c) & "_CanWrite", velvatix.Helper.Compressor.Compress(rootCW.ToString), False)

        ' The return value counts the denied entries; for example, 3 read denials and 2 write
        ' denials give 5.
        Return _queryResult.Count + _writeResult.Count
    End Function

    ''' <summary>Every String or Decimal field of the business objects, keyed by FieldId.</summary>
    Public Shared Function GetAllFields() As Dictionary(Of String, FieldAuthorizator)
        Dim all As New FieldAuthorizators
        all.Build()
        ' ToDictionary throws if two entries share a FieldId.
        Return all.ToDictionary(Function(fa) fa.FieldId)
    End Function

    Private Sub Build()
        ' Scans only the executing assembly, and only types whose immediate base type name starts
        ' with BusinessBase. A class that derives through an intermediate class is not listed.
        Dim _assembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim _dic As New Dictionary(Of String, Boolean)
        For Each _aClass As Type In _assembly.GetTypes
            If _aClass.IsClass Then
                If _aClass.BaseType IsNot Nothing AndAlso _aClass.BaseType.Name.StartsWith("BusinessBase") Then
                    For Each _property As Reflection.PropertyInfo In _aClass.GetProperties
                        If _property.PropertyType.Name.Equals("String") OrElse _property.PropertyType.Name.Equals("Decimal") Then
                            Dim _aFieldName As String = String.Format("{0}.{1}", _aClass.ToClassSchemaName, _property.Name)
                            ' Properties repeating an earlier schema-name and property pair are
                            ' skipped, so the first one found is kept.
                            If Not _dic.ContainsKey(_aFieldName) Then
                                _dic.Add(_aFieldName, False)
                                Dim _fieldAuthorizator As New FieldAuthorizator(_aClass, _property.Name, _property.CanWrite)
                                Add(_fieldAuthorizator)
                            End If
                        End If
                    Next
                End If
            End If
        Next
    End Sub

    Public Overloads Sub LoadData(ByVal pOperatorGroup As String, Optional ByVal NeedBuild As Boolean = True)
        ' The role is set before the checks below so they query this role rather than the current
        ' user's role.
        _OG = pOperatorGroup
        If NeedBuild Then
            Me.Clear()
            Me.Build()
        End If
        ' Clearing the cache first makes the checks reload from the repository even when OG is
        ' unchanged, because setting OG clears the cache only on a change.
        FieldAuthorizatorInfo.InvalidateCache()
        FieldAuthorizatorInfo.OG = pOperatorGroup
        For Each _fieldAuthorizator As FieldAuthorizator In Me
            ' Every entry ends as N or empty. A write setting of R also loads as N, because
            ' CanWrite denies on N or R.
            _fieldAuthorizator.CanRead = String.Empty
            _fieldAuthorizator.CanWrite = String.Empty
            If Not FieldAuthorizatorInfo.CanRead(_fieldAuthorizator.CheckingClass, _fieldAuthorizator.FieldName, _OG) Then
                _fieldAuthorizator.CanRead = "N"
            End If
            If Not FieldAuthorizatorInfo.CanWrite(_fieldAuthorizator.CheckingClass, _fieldAuthorizator.FieldName, _OG) Then
                _fieldAuthorizator.CanWrite = "N"
            End If
        Next
    End Sub

    Public Function SearchFor(ByVal search As String) As FieldAuthorizators
        Dim result As New FieldAuthorizators
        For Each _authorizator As FieldAuthorizator In Me
            ' A case-sensitive substring match on four texts. The result is a new list whose
            ' entity and role come from the current context.
            If _authorizator.TypeCode.Contains(search) OrElse _authorizator.TypeName.Contains(search) OrElse _authorizator.FieldName.Contains(search) OrElse _authorizator.FieldDescription.Contains(search) Then
                result.Add(_authorizator)
            End If
        Next
        Return result
    End Function

    Public Function CommandOf(ByVal shortcut As String) As String Implements IQueryWorkSheet.CommandOf
        Return velvatix.Helper.Action.CommandOf(shortcut)
    End Function

    Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
        Return String.Format(velvatix.Helper.SatResourceProxy.ResStr("For operator group: {0}"), _OG)
    End Function

    Public Function IconName() As String Implements IQueryWorkSheet.IconName
        Return "OP"
    End Function

    Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
        Return String.Empty
    End Function

    Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
        Return New String() {"Amend", "SaveQD"}
    End Function

    Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
        Return "velvatix.BO.PS.FLDA"
    End Function

    Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
        ' Posting the worksheet saves it and returns the saved entry count as an Object.
        Return Save()
    End Function

    Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll

    End Sub

End Class
End Namespace

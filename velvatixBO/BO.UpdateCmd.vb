' Applies a user-supplied string value to a named property of business objects, and creates or
' amends an object from command arguments. Each Update routine first resolves the requested field
' name to a real property by reflection, checks that the property is writable and that the caller
' holds an "<type>.Amend" permission, then writes the value through Csla's DataMapper. Failures go
' to ExceptionThower.BusinessRuleStop, which prefers an inner exception's message. UpdateObj
' routes four specific types to private routines that write to each of their line items instead of
' to the object itself. InsertUpdate finds an object by keys taken from the arguments, fetches or
' creates it, applies the arguments as a preset and saves it.
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.UsrMan

Public Class UpdateCmd

    Public Shared Sub Update(list As IEnumerable, FieldName As String, value As String)
        ' An empty field name returns silently, with nothing changed and nothing reported.
        If String.IsNullOrEmpty(FieldName) Then Return
        Dim safeFieldname As String = String.Empty
        'scan type for field type
        For Each jo As Object In list
            ' Only the first element's type is scanned, because the outer loop exits after one
            ' pass, so every element is assumed to share that type. An empty list leaves
            ' safeFieldname empty and ends in the "doesn't exists" report.
            Dim t As Type = jo.GetType()
            For Each p As PropertyInfo In t.GetProperties()
                ' FieldName is given to MatchesRegExp as the pattern, so the first property in
                ' GetProperties order whose name it matches is used. From here on the property's
                ' real name is used instead of the caller's text.
                If p.Name.MatchesRegExp(FieldName, True) Then
                    safeFieldname = p.Name
                    If p.CanWrite Then
                        If safeFieldname.MatchesRegExp("^AnalT|^AnalM", True) Then
                            ' For example, "AnalM1" becomes "M1", and the required permission
                            ' becomes "<full type name>.AmendM1" instead of the plain Amend
                            ' permission.
                            Dim perm As String = safeFieldname.Replace("Anal", String.Empty) 'M 'T
                            If Not Permission.isPermited(String.Format("{0}.Amend{1}", t, perm)) Then
                                ' The message names the field by its CATEGORYInfoList description
                                ' rather than by its property name.
                                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("You have no permission to amend '{0}'"), CATEGORYInfoList.GetDescription(safeFieldname))
                            End If
                        Else
                            If Not Permission.isPermited(String.Format("{0}.Amend", t)) Then
                                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("You have no permission to amend '{0}'"), SatResourceProxy.ResStr(safeFieldname))
                            End If
                        End If
                    Else
                        ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Property '{0}' is readonly with user command"), SatResourceProxy.ResStr(safeFieldname))
                    End If
                    Exit For
                End If
            Next
            Exit For
        Next
        If Not String.IsNullOrEmpty(safeFieldname) Then

            For Each jo As Object In list

                Try
                    ' A value in brackets, such as "[Amount]", is not written literally. It names
                    ' another property on the same element, and that property's value is copied.
                    If value.MatchesRegExp("^\[.+\]$", True) Then
                        ' Strips only the leading "[" and the trailing "]", so "[Amount]" gives
                        ' "Amount".
                        Dim valueFieldname As String = Regex.Replace(value, "^\[|\]$", String.Empty)
                        ' Read separately for each element, so each element copies its own value
                        ' rather than the first element's.
                        Dim valueFromField = CallByName(jo, valueFieldname, CallType.Get)
                        Csla.Data.DataMapper.SetPropertyValue(jo, safeFieldname, valueFromField)
                    Else
                        Csla.Data.DataMapper.SetPropertyValue(jo, safeFieldname, value)
                    End If
                Catch ex As Exception
                    ' A setter invoked by reflection surfaces its own exception as the inner one,
                    ' so that message is reported in place of the generic wrapper text.
                    If Not ex.InnerException Is Nothing Then
                        ExceptionThower.BusinessRuleStop(ex.InnerException.Message)
                    Else
                        ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Cannot set property '{0}' to value '{1}'"), safeFieldname, value)
                    End If
                End Try
            Next
        Else
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Property '{0}' doesn't exists"), FieldName)
        End If

    End Sub

    ''' <summary>
    ''' Objects of type LA.J, LA.JI, PI.M and PI.MI are handed to routines that update their lines.
    ''' Any other object has its own property set.
    ''' </summary>
    Public Shared Sub UpdateObj(obj As Object, FieldName As String, value As String)
        If String.IsNullOrEmpty(FieldName) Then Return

        If TypeOf obj Is LA.J Then
            UpdateJournal(CType(obj, LA.J), FieldName, value)
            Exit Sub
        End If
        If TypeOf obj Is LA.JI Then
            UpdateJournalImport(CType(obj, LA.JI), FieldName, value)
            Exit Sub
        End If
        If TypeOf obj Is velvatix.BO.PI.M Then
            UpdateMovement(CType(obj, PI.M), FieldName, value)
            Exit Sub
        End If
        If TypeOf obj Is velvatix.BO.PI.MI Then
            UpdateMovementImport(CType(obj, PI.MI), FieldName, value)
            Exit Sub
        End If

        Dim safeFieldname As String = String.Empty
        'scan type for field type
        For Each p As PropertyInfo In obj.GetType.GetProperties()
            ' Unlike Update, the match here is an exact, case-insensitive name comparison, and
            ' only String-typed properties qualify.
            If p.PropertyType Is GetType(String) AndAlso p.Name.Equals(FieldName, StringComparison.OrdinalIgnoreCase) Then
                safeFieldname = p.Name
                If p.CanWrite Then
                    ' The permission key is the object's full runtime type name followed by
                    ' ".Amend".
                    If Not Permission.isPermited(String.Format("{0}.Amend", obj.GetType.ToString)) Then
                        ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("You have no permission to amend '{0}'"), SatResourceProxy.ResStr(safeFieldname))
                    End If
                Else
                    ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Property '{0}' is readonly with user command"), SatResourceProxy.ResStr(safeFieldname))
                End If
                Exit For
            End If
        Next
        If Not String.IsNullOrEmpty(safeFieldname) Then

            Try
                Csla.Data.DataMapper.SetPropertyValue(obj, safeFieldname, value)
            Catch ex As Exception
                If Not ex.InnerException Is Nothing Then
                    ExceptionThower.BusinessRuleStop(ex.InnerException.Message)
                Else
                    ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Cannot set property '{0}' to value '{1}'"), safeFieldname, value)
                End If
            End Try
        Else
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Property '{0}' doesn't exists"), FieldName)
        End If
    End Sub

    ''' <summary>
    ''' Resolves the field on LA.JLine instead of on LA.J, and then writes the value to every
    ''' element of _journal.Lines.
    ''' </summary>
    Private Shared Sub UpdateJournal(_journal As LA.J, FieldName As String, value As String)
        If String.IsNullOrEmpty(FieldName) Then Return
        Dim safeFieldname As String = String.Empty
        'scan type for field type
        For Each p As PropertyInfo In GetType(LA.JLine).GetProperties()
            If p.PropertyType Is GetType(String) AndAlso p.Name.Equals(FieldName, StringComparison.OrdinalIgnoreCase) Then
                safeFieldname = p.Name
                If p.CanWrite Then
                    ' The permission comes from the container's type, not from the line type whose
                    ' property is changed.
                    If Not Permission.isPermited(String.Format("{0}.Amend", _journal.GetType())) Then
                        ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("You have no permission to amend '{0}'"), SatResourceProxy.ResStr(safeFieldname))
                    End If
                Else
                    ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Property '{0}' is readonly with user command"), SatResourceProxy.ResStr(safeFieldname))
                End If

                Exit For
            End If
        Next
        If Not String.IsNullOrEmpty(safeFieldname) Then

            ' A single Try wraps the whole loop. A failure on one line skips the remaining lines,
            ' while the lines before it keep the new value.
            Try
                For Each jv As LA.JLine In _journal.Lines
                    Csla.Data.DataMapper.SetPropertyValue(jv, safeFieldname, value)
                Next
            Catch ex As Exception
                If Not ex.InnerException Is Nothing Then
                    ExceptionThower.BusinessRuleStop(ex.InnerException.Message)
                Else
                    ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Cannot set property '{0}' to value '{1}'"), safeFieldname, value)
                End If
            End Try
        Else
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Property '{0}' doesn't exists"), FieldName)
        End If
    End Sub

    ''' <summary>
    ''' Resolves the field on LA.JILine and enumerates _journal itself as the collection of lines to
    ''' update.
    ''' </summary>
    Private Shared Sub UpdateJournalImport(_journal As LA.JI, FieldName As String, value As String)
        If String.IsNullOrEmpty(FieldName) Then Return
        Dim safeFieldname As String = String.Empty
        'scan type for field type
        For Each p As PropertyInfo In GetType(LA.JILine).GetProperties()
            If p.PropertyType Is GetType(String) AndAlso p.Name.Equals(FieldName, StringComparison.OrdinalIgnoreCase) Then
                safeFieldname = p.Name
                If p.CanWrite Then
                    ' The permission key is built from LA.J's type name, not from LA.JI.
                    If Not Permission.isPermited(String.Format("{0}.Amend", GetType(LA.J).ToString)) Then
                        ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("You have no permission to amend '{0}'"), SatResourceProxy.ResStr(safeFieldname))
                    End If
                Else
                    ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Property '{0}' is readonly with user command"), SatResourceProxy.ResStr(safeFieldname))
                End If

                Exit For
            End If
        Next
        If Not String.IsNullOrEmpty(safeFieldname) Then
            Try
                For Each jv As LA.JILine In _journal
                    Csla.Data.DataMapper.SetPropertyValue(jv, safeFieldname, value)
                Next
            Catch ex As Exception
                If Not ex.InnerException Is Nothing Then
                    ExceptionThower.BusinessRuleStop(ex.InnerException.Message)
                Else
                    ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Cannot set property '{0}' to value '{1}'"), safeFieldname, value)
                End If
            End Try
        Else
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Property '{0}' doesn't exists"), FieldName)
        End If
    End Sub

    ''' <summary>
    ''' Resolves the field on PI.MLine and writes the value to every element of _m.Mlines.
    ''' </summary>
    Private Shared Sub UpdateMovement(_m As PI.M, FieldName As String, value As String)
        If String.IsNullOrEmpty(FieldName) Then Return
        Dim safeFieldname As String = String.Empty
        'scan type for field type
        For Each p As PropertyInfo In GetType(PI.MLine).GetProperties()
            If p.PropertyType Is GetType(String) AndAlso p.Name.Equals(FieldName, StringComparison.OrdinalIgnoreCase) Then
                safeFieldname = p.Name
                If p.CanWrite Then
                    ' The permission comes from the container's runtime type.
                    If Not Permission.isPermited(String.Format("{0}.Amend", _m.GetType())) Then
                        ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("You have no permission to amend '{0}'"), SatResourceProxy.ResStr(safeFieldname))
                    End If
                Else
                    ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Property '{0}' is readonly with user command"), SatResourceProxy.ResStr(safeFieldname))
                End If

                Exit For
            End If
        Next
        If Not String.IsNullOrEmpty(safeFieldname) Then

            Try
                For Each jv As PI.MLine In _m.Mlines
                    Csla.Data.DataMapper.SetPropertyValue(jv, safeFieldname, value)
                Next
            Catch ex As Exception
                If Not ex.InnerException Is Nothing Then
                    ExceptionThower.BusinessRuleStop(ex.InnerException.Message)
                Else
                    ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Cannot set property '{0}' to value '{1}'"), safeFieldname, value)
                End If
            End Try
        Else
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Property '{0}' doesn't exists"), FieldName)
        End If
    End Sub

    ''' <summary>
    ''' Resolves the field on PI.MILine and enumerates _mi itself as its lines.
    ''' </summary>
    Private Shared Sub UpdateMovementImport(_mi As PI.MI, FieldName As String, value As String)
        If String.IsNullOrEmpty(FieldName) Then Return
        Dim safeFieldname As String = String.Empty
        'scan type for field type
        For Each p As PropertyInfo In GetType(PI.MILine).GetProperties()
            If p.PropertyType Is GetType(String) AndAlso p.Name.Equals(FieldName, StringComparison.OrdinalIgnoreCase) Then
                safeFieldname = p.Name
                If p.CanWrite Then
                    ' The permission key is built from PI.MI's type name.
                    If Not Permission.isPermited(String.Format("{0}.Amend", GetType(PI.MI).ToString)) Then
                        ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("You have no permission to amend '{0}'"), SatResourceProxy.ResStr(safeFieldname))
                    End If
                Else
                    ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Property '{0}' is readonly with user command"), SatResourceProxy.ResStr(safeFieldname))
                End If

                Exit For
            End If
        Next
        If Not String.IsNullOrEmpty(safeFieldname) Then
            Try
                For Each jv As PI.MILine In _mi
                    Csla.Data.DataMapper.SetPropertyValue(jv, safeFieldname, value)
                Next
            Catch ex As Exception
                If Not ex.InnerException Is Nothing Then
                    ExceptionThower.BusinessRuleStop(ex.InnerException.Message)
                Else
                    ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Cannot set property '{0}' to value '{1}'"), safeFieldname, value)
                End If
            End Try
        Else
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Property '{0}' doesn't exists"), FieldName)
        End If
    End Sub

    ''' <summary>
    ''' Returns True once an object has been processed, whether it was saved or its broken rules
    ''' were reported. It returns False when args is Nothing or when an exception was caught.
    ''' </summary>
    Public Shared Function InsertUpdate(args As velvatixCmdArgs) As Boolean
        Try

            ' Exit Try jumps past the whole block, so the function returns False without writing
            ' any output.
            If args Is Nothing Then Exit Try

            Dim objectType As String = args.GetFirstParameter()

            ' The sample instance serves only as a target for calling Exists, Get… and New… by
            ' name. It is then replaced by the fetched or created object.
            Dim myObj As Object = BOFactory.CreateSampleObj(objectType)

            If myObj Is Nothing Then
                ExceptionThower.BusinessRuleStop("Type {0} does not exists", objectType)
            ElseIf Not Permission.isPermited(String.Format("{0}.{1}", objectType, "Amend")) Then
                ExceptionThower.BusinessRuleStop("You have no permission to amend any record of Type {0}", objectType)
            ElseIf Not (TypeOf myObj Is Csla.Core.BusinessBase AndAlso TypeOf myObj Is Csla.Core.ISavable) Then
                ExceptionThower.BusinessRuleStop("Object of type {0} does not support Business object interface", objectType)
            Else

                Dim keys As New List(Of String)

                Dim objectKeys As List(Of String) = BOFactory.GetKeys(objectType)
                For Each key As String In objectKeys
                    ' Keys the arguments do not supply are skipped, so the key list can be shorter
                    ' than the list of object keys.
                    Dim k As String = args.GetValueByKey(key, Nothing)
                    If Not k Is Nothing Then keys.Add(k)
                Next

                Dim keyID As String = String.Empty

                ' For example, the values "01" and "A7" give keyID "01:A7". No matching keys
                ' leaves keyID empty.
                If keys.Count = 1 Then
                    keyID = keys(0)
                ElseIf keys.Count > 1 Then
                    keyID = String.Join(":", keys.ToArray)
                End If

                Dim isNew As Boolean = True

                ' Exists receives the joined keyID, while the Get and New calls below receive the
                ' separate key values.
                If CBool(velvatixMethodCaller.CallMethod(myObj, "Exists", keyID)) Then

                    TextLogger.Debug("Object type {0} with key {1} exists. Amen existing object", objectType, keyID)
                    ' The factory method name is "Get" followed by Leaf(objectType). The creation
                    ' path below uses "New" in the same way.
                    myObj = velvatixMethodCaller.CallMethod(myObj, "Get" & Leaf(objectType), keys.ToArray)

                    isNew = False

                Else

                    TextLogger.Debug("Object type {0} with key {1} do not exists. Create new object", objectType, keyID)
                    myObj = velvatixMethodCaller.CallMethod(myObj, "New" & Leaf(objectType), keys.ToArray)

                End If


                If velvatixContext.DebugMode Then TextLogger.Log("Applying preset {0}", args.GetNonEmptyDictionary.DumpToString)
                ' Runs after the object is fetched or created, so argument values override the
                ' values that were loaded.
                BOFactory.ApplyPreset(myObj, args.GetNonEmptyDictionary)

                TextLogger.Debug("Saving type {0} with key {1}", objectType, keyID)
                ' Csla's IsSavable is false when the object is invalid or has no changes. In that
                ' case nothing is saved.
                If CType(myObj, Csla.Core.BusinessBase).IsSavable Then
                    CType(myObj, Csla.Core.BusinessBase).ApplyEdit()
                    ' Save returns a new instance, which is reassigned so that auditing and
                    ' logging see the saved copy.
                    myObj = CType(myObj, Csla.Core.ISavable).Save()
                    If AuditTrail.Audit(myObj) Then
                        If isNew Then
                            ALOG.Log(myObj, "Create", "", Nothing)
                        Else
                            ALOG.Log(myObj, "Amend", "", Nothing)
                        End If
                    End If
                    TextLogger.Debug("Saved type {0} with key {1}", objectType, myObj.ToString)
                Else
                    ' Broken rules are passed back through the argument output, and the function
                    ' still returns True.
                    If CType(myObj, Csla.Core.BusinessBase).BrokenRulesCollection.Count > 0 Then args.SetOutput(CType(myObj, Csla.Core.BusinessBase).BrokenRulesCollection.ToString)
                End If
                Return True
            End If
        Catch ex As Exception
            ' The inner exception's message is preferred, both for the output and for the log.
            If Not ex.InnerException Is Nothing Then
                args.SetOutput(ex.InnerException.Message)
                TextLogger.Log(ex.InnerException)
            Else
                args.SetOutput(ex.Message)
                TextLogger.Log(ex)
            End If
        End Try
    End Function

End Class

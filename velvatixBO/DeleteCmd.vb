' Deletes one business object, given its type name and key values, from either a string dictionary
' or a command-argument object. Both overloads follow the same steps: build a sample object for
' the type, check the "Type.Delete" permission, collect key values in the order BOFactory.GetKeys
' returns them, call "Exists" on the sample object, then call "Delete" plus Leaf(TypeName), and
' log to ALOG when AuditTrail.Audit allows it. The dictionary overload lets exceptions reach its
' caller, while the command overload catches them, sets output 0 and returns the message.
Imports velvatix.Helper
Imports System.Text.RegularExpressions
Imports velvatix.UsrMan

Public Class DeleteCmd

    Public Shared Sub Delete(ByVal TypeName As String, ByVal theDic As Dictionary(Of String, String))
        ' A trailing "InfoList" or "Info" is removed, so "OrderInfoList" and "OrderInfo" both
        ' become "Order" before the type is looked up.
        TypeName = Regex.Replace(TypeName, "InfoList$|Info$", String.Empty)
        Dim sampleObj = BOFactory.CreateSampleObj(TypeName)
        If sampleObj Is Nothing Then
            ExceptionThower.BusinessRuleStop("Type {0} does not exists", TypeName)
        ElseIf Not Permission.isPermited(String.Format("{0}.{1}", TypeName, "Delete")) Then
            ExceptionThower.BusinessRuleStop("You have no permission to delete any record of Type {0}", TypeName)
        Else
            Dim vPars As New List(Of String)
            Dim keys = BOFactory.GetKeys(TypeName)
            For Each k In keys
                ' Keys missing from the dictionary are skipped, so vPars can hold fewer values
                ' than there are keys.
                Dim p = theDic.GetValueByKey(k, Nothing)
                If p IsNot Nothing Then
                    vPars.Add(p)
                End If
            Next

            ' One value is used as it is, and several are joined with ":", so values "10" and "X"
            ' give "10:X"; if no key was found, pars stays empty.
            Dim pars = String.Empty
            If vPars.Count = 1 Then
                pars = vPars(0)
            ElseIf vPars.Count > 1 Then
                pars = String.Join(":", vPars.ToArray())
            End If

            ' "Exists" gets the single joined string, but the delete method gets each key value as
            ' a separate array element.
            If CBool(velvatixMethodCaller.CallMethod(sampleObj, "Exists", pars)) Then
                velvatixMethodCaller.CallMethod(sampleObj, "Delete" & Leaf(TypeName), vPars.ToArray())
                If AuditTrail.Audit(sampleObj) Then
                    ALOG.Log(TypeName, pars, "Delete with DeleteCmd", "Delete")
                End If
            Else
                ExceptionThower.BusinessRuleStop("Object '{0}-{1}' does not exists", TypeName, pars)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns an empty string on success, and also when args is Nothing, because Exit Try skips
    ''' the work and no output is set.
    ''' </summary>
    Public Shared Function Delete(ByVal args As velvatixCmdArgs) As String
        Dim errMsg As String = String.Empty
        Try
            If args Is Nothing Then
                Exit Try
            End If

            Dim TypeName = args.GetFirstParameter()
            Dim sampleObj = BOFactory.CreateSampleObj(TypeName)
            If sampleObj Is Nothing Then
                ExceptionThower.BusinessRuleStop("Type {0} does not exists", TypeName)
            ElseIf Not Permission.isPermited(String.Format("{0}.{1}", TypeName, "Delete")) Then
                ExceptionThower.BusinessRuleStop("You have no permission to delete any record of Type {0}", TypeName)
            Else
                Dim vPars As New List(Of String)
                Dim keys = BOFactory.GetKeys(TypeName)
                For Each k In keys
                    Dim p = args.GetValueByKey(k, Nothing)
                    If p IsNot Nothing Then
                        vPars.Add(p)
                    End If
                Next

                Dim pars = String.Empty
                If vPars.Count = 1 Then
                    pars = vPars(0)
                ElseIf vPars.Count > 1 Then
                    pars = String.Join(":", vPars.ToArray())
                End If

                If CBool(velvatixMethodCaller.CallMethod(sampleObj, "Exists", pars)) Then
                    velvatixMethodCaller.CallMethod(sampleObj, "Delete" & Leaf(TypeName), vPars.ToArray())
                    If AuditTrail.Audit(sampleObj) Then
                        ALOG.Log(TypeName, pars, "Delete with DeleteCmd", "Delete")
                    End If
                    ' Output 1 marks a deletion; the catch block sets 0 for any failure.
                    args.SetOutput(1)
                Else
                    ' An ignore_error value of exactly "Y" makes a missing record a silent no-op,
                    ' and the output is left unset.
                    If Not args.GetValueByKey("ignore_error", String.Empty).Equals("Y") Then
                        ExceptionThower.BusinessRuleStop("Object '{0}' with key: '{1}' does not exists. Check your syntax: lanletec://delete?type=objType&key1=key1value&key2=keyvalue2", TypeName, pars)
                    End If
                End If
            End If
        Catch ex As Exception
            args.SetOutput(0)
            ' When an inner exception exists, its message and log entry are used instead of the
            ' outer one.
            If Not ex.InnerException Is Nothing Then
                errMsg = ex.InnerException.Message
                TextLogger.Log(ex.InnerException)
            Else
                errMsg = ex.Message
                TextLogger.Log(ex)
            End If
        End Try
        Return errMsg
    End Function
End Class

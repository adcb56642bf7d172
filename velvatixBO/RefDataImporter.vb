' Turns spreadsheet ranges or DataTable rows into business objects of the class named at
' construction and saves them one by one. Import is the main entry: class codes listed in
' TBDInfoList go to TBDInfo.Import, while any other class needs a permission check and an importer
' set up from the option dictionary. Import then fills the auto-index column, builds objects with
' ReadDataTable, passes them to TransferIn and clears the class's cached info. Before saving,
' TransferIn stops the whole batch if configured reference numbers already exist. Each object it
' saves is removed from the input list, so only unsaved objects remain.
Imports velvatix.Helper

Partial Public Class RefDataImporter
    ''' <summary>
    ''' Both flags start True, but Import overwrites them from _mode before any rows are read.
    ''' </summary>
    Public _insert As Boolean = True
    Public _update As Boolean = True
    Dim _className As String = String.Empty
    Dim _keys As List(Of String)
    Public _autoIndexColumn As String = String.Empty
    ''' <summary>
    ''' Each letter is a permission: CanInsert looks for "i" and CanUpdate for "u", so "iu" allows
    ''' both and "u" allows updates only.
    ''' </summary>
    Public _mode As String = "iu"
    ''' <summary>
    ''' Stays -1 unless the option dictionary has "start". Import parses it with CInt, which throws
    ''' on non-numeric text.
    ''' </summary>
    Public _start As Integer = -1
    Public _seed As Integer = -1
    ''' <summary>
    ''' Set by Import and passed to ALOG.Log for each saved object when the class is audited.
    ''' </summary>
    Dim _postingForm As PostingFormInfo = Nothing

    Public Sub New(ByVal pClassName As String)
        _className = pClassName
    End Sub

    '#Region "builder"
    Public Function ReadXls(ByVal xls As FlexCel.XlsAdapter.XlsFile, ByVal pNameRange As String) As List(Of Object)
        TextLogger.Log("Start reading excel file '{0}'. Name Range = '{1}'", xls.ActiveFileName, pNameRange)
        ' Reads the named range into a DataTable, then goes through the same ReadDataTable path
        ' that Import uses.
        Dim dt As DataTable = New ExcelReader(xls).ReadExcelRange(pNameRange)
        TextLogger.Log("Read excel file '{0}', {1} records, {2} columns", xls.ActiveFileName, dt.Rows.Count, dt.Columns.Count)
        Return ReadDataTable(dt)
    End Function
    '#End Region

    Private Shared Sub CheckDuplicatedReferenceEEV(ByVal sample As Object, ByVal thelist As List(Of Object))
        ' TransferIn calls all three checks for every import, and only the check whose type
        ' matches the sample object does anything.
        If sample Is Nothing OrElse thelist Is Nothing OrElse thelist.Count = 0 Then Exit Sub
        If TypeOf (sample) Is HR.EEV Then
            Dim eventtypes As String() = HR.HRBDInfo.GetHRBDInfo.EventTypesRequiredRefChecking
            ' If no event types are configured, there is nothing to check.
            If eventtypes.Count = 0 Then Exit Sub
            Dim lst As List(Of String) = New List(Of String)()
            For Each obj As HR.EEV In thelist
                ' Only objects whose event type is configured add a number, trimmed and
                ' de-duplicated, so "A1 ", "A1" and "B2" give {A1, B2}.
                If eventtypes.Contains(obj.EventType) Then
                    If Not lst.Contains(obj.DocNo.Trim) Then lst.Add(obj.DocNo.Trim)
                End If
            Next
            If lst.Count = 0 Then Exit Sub
            ' One lookup covers all numbers, and a single hit stops the whole batch before
            ' anything is saved.
            If HR.EEV.DocNo_Exists(eventtypes, lst) Then
                If lst.Count = 1 Then
                    ExceptionThower.BusinessRuleStop("Document number '{0}' exists in event types '{1}'. Revise your import data", String.Join(",", lst.ToArray), String.Join(",", eventtypes))
                Else
                    ExceptionThower.BusinessRuleStop("Atleast, one document number from '{0}' exists in event types '{1}'. Revise your import data", String.Join(",", lst.ToArray), String.Join(",", eventtypes))
                End If
            End If
        End If
    End Sub

    Private Shared Sub CheckDuplicatedReferenceTSH(ByVal sample As Object, ByVal thelist As List(Of Object))
        If sample Is Nothing OrElse thelist Is Nothing OrElse thelist.Count = 0 Then Exit Sub
        If TypeOf (sample) Is HR.TSH Then
            ' The check is skipped when the settings allow duplicate timesheet numbers. Otherwise
            ' every object in the list adds its number, with no filtering.
            If Not HR.HRBDInfo.GetHRBDInfo.AllowDuplicationOfTimeSheetNo Then
                Dim lst As List(Of String) = New List(Of String)()
                For Each obj As HR.TSH In thelist
                    If Not lst.Contains(obj.TimesheetNo.Trim) Then lst.Add(obj.TimesheetNo.Trim)
                Next
                If HR.TSH.TimeSheetNo_Exists(lst) Then
                    If lst.Count = 1 Then
                        ExceptionThower.BusinessRuleStop("TimesheetNo '{0}' exists in Lanletec. Revise your import file", lst(0))
                    Else
                        ExceptionThower.BusinessRuleStop("Atleast, one TimesheetNo from '{0}' exists in Lanletec. Revise your TimeSheetNo", String.Join(",", lst.ToArray))
                    End If
                End If
            End If
        End If
    End Sub

    Private Shared Sub CheckDuplicatedReferenceEPR(ByVal sample As Object, ByVal thelist As List(Of Object))
        If sample Is Nothing OrElse thelist Is Nothing OrElse thelist.Count = 0 Then Exit Sub
        If TypeOf (sample) Is HR.EPR Then
            ' Same pattern as the timesheet check, using transaction references.
            If Not HR.HRBDInfo.GetHRBDInfo.AllowDuplicationOfEPR Then
                Dim lst As List(Of String) = New List(Of String)()
                For Each obj As HR.EPR In thelist
                    If Not lst.Contains(obj.Treference.Trim) Then lst.Add(obj.Treference.Trim)
                Next
                If HR.EPR.Treference_Exists(lst) Then
                    If lst.Count = 1 Then
                        ExceptionThower.BusinessRuleStop("Transaction reference '{0}' exists in Lanletec. Revise your importing data", lst(0))
                    Else
                        ExceptionThower.BusinessRuleStop("Atleast, one reference from '{0}' exists in Lanletec. Revise your importing data", String.Join(",", lst.ToArray))
                    End If
                End If
            End If
        End If
    End Sub

    Public Function TransferIn(ByVal _list As List(Of Object)) As Integer
        ' The sample is used only to choose which duplicate checks apply and whether saves are
        ' audited.
        Dim smp As Object = BOFactory.CreateSampleObj(_className)
        CheckDuplicatedReferenceEEV(smp, _list)
        CheckDuplicatedReferenceTSH(smp, _list)
        CheckDuplicatedReferenceEPR(smp, _list)

        Dim audit As Boolean = AuditTrail.Audit(smp)
        ' If the list is Nothing, the function skips this block and returns the default Integer,
        ' 0.
        If Not (_list Is Nothing) Then
            TextLogger.Flush()
            Dim lstCommitted As List(Of Object) = New List(Of Object)()
            Dim lstSaved As List(Of Object) = New List(Of Object)()
            For Each o As Object In _list
                Try
                    ' An object that is not a BusinessBase fails the cast, and the error is logged
                    ' by the Catch below.
                    Dim bo As Csla.Core.BusinessBase = o
                    If bo.IsSavable Then
                        ' The pending edit is committed before the late-bound Save, which returns
                        ' the stored instance.
                        bo.ApplyEdit()
                        Dim saved As Object = o.Save()
                        TextLogger.Debug("TransferIn {0}: {1}", _className, saved.ToString)
                        lstCommitted.Add(bo)
                        lstSaved.Add(saved)
                    Else
                        ' Not savable and not dirty means nothing changed. Dirty but not savable
                        ' means broken rules, which are logged.
                        If Not bo.IsDirty Then
                            TextLogger.Debug("TransferIn {0} is not required, because object is not changed {1}", bo.ToString, Environment.NewLine)
                        Else
                            TextLogger.Log("TransferIn {0} failed {1}{2}", bo.ToString, bo.BrokenRulesCollection.ToString, Environment.NewLine)
                        End If
                    End If
                Catch ex As Exception
                    ' One failing object is logged and the loop goes on, and earlier saves stay
                    ' saved.
                    TextLogger.Log(ex.Message)
                End Try
            Next
            If lstCommitted.Count > 0 Then
                ' lstCommitted and lstSaved are filled together, so their indexes match. Removal
                ' happens after the loop because changing _list during For Each would throw.
                For i As Integer = 0 To lstCommitted.Count - 1
                    If audit Then ALOG.Log(lstSaved(i), "TransferIn", String.Empty, _postingForm)
                    _list.Remove(lstCommitted(i))
                Next

            End If
            TextLogger.Flush()
            ' For 5 objects where 2 have broken rules, this returns 3 and _list keeps the 2
            ' unsaved ones.
            Return lstCommitted.Count
        End If
    End Function

    Public Function CanInsert() As Boolean
        Return _mode.MatchesRegExp("i", True)
    End Function

    Public Function CanUpdate() As Boolean
        Return _mode.MatchesRegExp("u", True)
    End Function

    Public Shared Sub InvalidateCache(ByVal pClassName As String)
        Try
            ' Info classes are looked up by name, so "EEV" becomes "EEVInfo".
            If Not pClassName.EndsWith("Info") Then pClassName = pClassName & "Info"
            Dim o As Object = BOFactory.CreateSampleInfoObj(pClassName)
            If o Is Nothing Then Return
            If TypeOf (o) Is IInfo Then o.InvalidateCache()
        Catch ex As Exception
            ' Errors here are logged, not rethrown, so a failed invalidation does not fail the
            ' import.
            TextLogger.Log(ex)
        End Try
    End Sub

    Public Shared Function Import(ByVal ClassID As String, ByVal data As DataTable, ByVal dic As Dictionary(Of String, String)) As Integer
        Try
            TextLogger.Debug("Importing to user table {0}", ClassID)
            TextLogger.Debug("Importing dictionary:")
            TextLogger.Debug(dic)
            TextLogger.Debug("Importing data:")
            TextLogger.Debug(data)

            Dim ret As Integer
            If TBDInfoList.ContainsCode(ClassID, Nothing) Then
                ' These codes are handled entirely by TBDInfo.Import, which skips the permission
                ' check and cache invalidation below.
                ret = TBDInfo.Import(ClassID, data, dic)
            Else
                ' The permission key is the class code plus ".TransferIn", for example
                ' "EEV.TransferIn".
                If Not velvatix.UsrMan.Permission.isPermited(String.Format("{0}.{1}", ClassID, "TransferIn")) Then ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("You have no permission to perform importing {0} data"), ClassID)
                Dim itr As RefDataImporter = New RefDataImporter(ClassID)
                If dic.ContainsKey("mode") Then itr._mode = dic("mode")
                ' An explicit "key" wins. Otherwise the first auto-indexed key is used, and if
                ' there is none the column stays empty.
                If dic.ContainsKey("key") Then
                    itr._autoIndexColumn = dic("key")
                Else
                    Dim keys As List(Of String) = BOFactory.GetAutoIndexedKeys(ClassID)
                    If keys.Count > 0 Then itr._autoIndexColumn = keys(0)
                End If
                If dic.ContainsKey("start") Then itr._start = CInt(dic("start"))
                If dic.ContainsKey("seed") Then itr._seed = CInt(dic("seed"))

                ' The index is filled in the DataTable before ReadDataTable, so the built objects
                ' carry the filled values.
                itr.FillAutoIndex(data)
                itr._insert = itr.CanInsert
                itr._update = itr.CanUpdate
                itr._postingForm = PostingFormInfo.GetPostingFormInfo(dic)
                Dim lst As List(Of Object) = itr.ReadDataTable(data)
                ret = itr.TransferIn(lst)
                InvalidateCache(ClassID)
            End If

            TextLogger.Debug("Imported {0} records to {1}", ret, ClassID)
            Return ret

        Catch ex As Exception
            TextLogger.Log(ex)
            ' Errors are logged and rethrown with Throw, which keeps the original stack trace.
            Throw
        End Try
    End Function
End Class

Option Strict On
Imports System.Text.RegularExpressions
Imports velvatix.Helper
''' <summary>
''' Each public entry point splits a command path into segments, loads or creates an object from the
''' first segment, and calls the method named by each later segment on the result of the step
''' before.
''' </summary>
Public Class LanletecAPI

#Region "Public API"
    ''' <summary>
    ''' Reports its result through args.SetOutput instead of a return value. One segment lists
    ''' method information for that code. Two or more segments form a chain, where each later
    ''' segment's method is called on the previous step's result. For segments A(7) and M, the
    ''' object for code A with ID 7 is loaded and M is called on it. An empty path sets no output.
    ''' </summary>
    Public Shared Sub CallAPI(args As velvatixCmdArgs)
        Try
            Dim segmentStr As List(Of String) = GetSegments(args)
            If segmentStr.Count = 1 Then
                ' The pattern takes the leading run of characters up to the first '(', ',' or '/',
                ' so "A(7)" yields "A"; any parenthesised ID is ignored when only listing methods.
                Dim firstCode As String = Regex.Match(segmentStr(0), "[^(,\/]+").Value
                args.SetOutput(BOFactory.GetMethodInfos(firstCode))
                Return
            End If
            If segmentStr.Count > 1 Then
                Dim formerO As Object
                formerO = CreateObjectFromSegment(segmentStr(0))
                ' When CreateObjectFromSegment yields Nothing the chain never starts and no output
                ' is set.
                If formerO IsNot Nothing Then
                    For i As Integer = 1 To segmentStr.Count - 1
                        Dim latterO As Object = RunClassMethod(formerO, segmentStr(i))
                        ' A Nothing result ends the chain early and the object reached so far
                        ' becomes the output, so the remaining segments are skipped.
                        If latterO Is Nothing Then
                            args.SetOutput(formerO)
                            Return
                        End If
                        ' Primitive and Smart value results are treated as final and output
                        ' directly. String is not a primitive type, so a returned string carries
                        ' on as the target of the next segment.
                        If latterO.GetType.IsPrimitive OrElse TypeOf latterO Is SmartDate OrElse TypeOf latterO Is SmartTime OrElse TypeOf latterO Is SmartInt32 OrElse TypeOf latterO Is SmartDuration OrElse TypeOf latterO Is SmartFloat OrElse TypeOf latterO Is SmartPeriod Then
                            args.SetOutput(latterO)
                            Return
                        End If
                        formerO = latterO
                    Next
                    args.SetOutput(formerO)
                End If

            End If


        Catch ex As Exception
            ' Any failure, including a UrlCommand that Uri cannot parse in GetSegments, is handed
            ' to args as the output rather than rethrown.
            args.SetOutput(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The shortcut picks one of three routes. A shortcut starting with "api" in any case runs the
    ''' same segment chain as CallAPI, "qd" runs a query definition through RunQDUrl, and any other
    ''' shortcut is looked up through LinkSources. Nothing is returned when no route yields data or
    ''' an exception occurs.
    ''' </summary>
    Public Shared Function GetDataTable(url As String) As DataTable
        Dim args As velvatixCmdArgs = velvatixCmdArgs.NewArgsFromURLLink(url)
        Try
            If args.ShortCut.StartsWith("api", StringComparison.OrdinalIgnoreCase) Then


                Dim segmentStr As List(Of String) = GetSegments(args)
                If segmentStr.Count = 1 Then
                    Dim firstCode As String = Regex.Match(segmentStr(0), "[^(,\/]+").Value
                    Return BOFactory.GetMethodInfos(firstCode)
                End If
                If segmentStr.Count > 1 Then
                    Dim dt As DataTable = Nothing
                    Dim formerO As Object
                    formerO = CreateObjectFromSegment(segmentStr(0))
                    If formerO IsNot Nothing Then
                        For i As Integer = 1 To segmentStr.Count - 1
                            Dim latterO As Object = RunClassMethod(formerO, segmentStr(i))
                            If latterO Is Nothing Then
                                dt = List2Table.Obj2Table(formerO, "API_Table")
                                Exit For
                            End If
                            If latterO.GetType.IsPrimitive OrElse TypeOf latterO Is SmartDate OrElse TypeOf latterO Is SmartTime OrElse TypeOf latterO Is SmartInt32 OrElse TypeOf latterO Is SmartDuration OrElse TypeOf latterO Is SmartFloat OrElse TypeOf latterO Is SmartPeriod Then
                                ' A scalar result becomes a one-column table with a column named
                                ' "Value" and a single row of its ToString text, so an Integer 42
                                ' gives one row containing "42".
                                If dt Is Nothing Then dt = New DataTable("API_Table")
                                dt.Columns.Clear()
                                dt.Columns.Add("Value")
                                dt.Rows.Add(latterO.ToString)
                                Exit For
                            End If
                            formerO = latterO
                        Next
                        ' A table built inside the loop takes precedence; otherwise the loop ran
                        ' through every segment and the final object is converted.
                        If dt IsNot Nothing Then
                            Return dt
                        End If
                        If formerO IsNot Nothing Then
                            Return List2Table.Obj2Table(formerO, "API_Table")
                        End If

                    End If

                End If
            Else

                If args._shortCut.ToLower = "qd" Then
                    'for performace issue, we create a call directly to qd without prior detection of the link source
                    'This should support lengthy creteria filtering
                    'Ex: using bquery qd data#criFLD=fldname&criCMP=GT&criVL=abcasfasfasfa&criFLD=f..#criCMP=..&criVL=...    
                    'With create criteria like this, the url could be very long. We are not sure it supports many types of browsers
                    Return RunQDUrl(args)
                End If
                'For TypeHub BO only
                TextLogger.Debug("Detect data with LinkSources Detector")
                Dim objs As IEnumerable = Nothing
                ' The whole args dictionary is passed as filter input. objs is tested afterwards,
                ' and when it is still Nothing the method falls through to the log line and
                ' returns Nothing.
                LinkSources.DetectLinkSource_withFilters(args.ShortCut, objs, True, args.GetDictionary())
                If objs IsNot Nothing Then
                    Return List2Table.Obj2Table(objs, args.ShortCut)
                End If

            End If

        Catch ex As Exception
            ' The exception is recorded on args and not rethrown, so callers see only a Nothing
            ' result.
            args.SetOutput(ex)

        End Try
        TextLogger.Debug("API {0} can not return a datatable", url)
        Return Nothing
    End Function

    ''' <summary>
    ''' Follows the same three routes as GetDataTable but returns an IEnumerable. Method information
    ''' and scalar results come out as DataRow sequences via AsEnumerable. A chained object goes
    ''' through TryCast, so an object that is not enumerable becomes Nothing instead of being
    ''' converted to a table.
    ''' </summary>
    Public Shared Function GetIEnumerable(url As String) As IEnumerable
        Dim args As velvatixCmdArgs = velvatixCmdArgs.NewArgsFromURLLink(url)
        Try
            If args.ShortCut.StartsWith("api", StringComparison.OrdinalIgnoreCase) Then


                Dim segmentStr As List(Of String) = GetSegments(args)
                If segmentStr.Count = 1 Then
                    Dim firstCode As String = Regex.Match(segmentStr(0), "[^(,\/]+").Value
                    Return BOFactory.GetMethodInfos(firstCode).AsEnumerable
                End If
                If segmentStr.Count > 1 Then
                    Dim dt As DataTable = Nothing
                    Dim formerO As Object
                    formerO = CreateObjectFromSegment(segmentStr(0))
                    If formerO IsNot Nothing Then
                        For i As Integer = 1 To segmentStr.Count - 1
                            Dim latterO As Object = RunClassMethod(formerO, segmentStr(i))
                            If latterO Is Nothing Then
                                Return TryCast(formerO, IEnumerable)
                            End If
                            If latterO.GetType.IsPrimitive OrElse TypeOf latterO Is SmartDate OrElse TypeOf latterO Is SmartTime OrElse TypeOf latterO Is SmartInt32 OrElse TypeOf latterO Is SmartDuration OrElse TypeOf latterO Is SmartFloat OrElse TypeOf latterO Is SmartPeriod Then
                                If dt Is Nothing Then dt = New DataTable("API_Table")
                                dt.Columns.Clear()
                                dt.Columns.Add("Value")
                                dt.Rows.Add(latterO.ToString)
                                Exit For
                            End If
                            formerO = latterO
                        Next
                        If dt IsNot Nothing Then
                            Return dt.AsEnumerable
                        End If
                        If formerO IsNot Nothing Then
                            Return TryCast(formerO, IEnumerable)
                        End If

                    End If

                End If
            Else
                If args._shortCut.ToLower = "qd" Then
                    Return RunQDUrl(args).AsEnumerable
                End If
                'For TypeHub BO only
                Dim objs As IEnumerable = Nothing
                ' Only the entries picked out by ExtractFiltersFromDictionary are passed here,
                ' whereas GetDataTable passes the whole dictionary; objs is returned even when it
                ' stays Nothing.
                Dim cris As Dictionary(Of String, String) = args.GetDictionary.ExtractFiltersFromDictionary
                LinkSources.DetectLinkSource_withFilters(args.ShortCut, objs, True, cris)
                Return objs
            End If

        Catch ex As Exception
            args.SetOutput(ex)

        End Try
        TextLogger.Debug("API {0} can not return a datatable", url)
        Return Nothing
    End Function

#End Region
    ''' <summary>
    ''' Uri.Segments keeps the slash after each segment, so a path /A(7)/M/ gives "/", "A(7)/" and
    ''' "M/". Removing every slash and dropping the entries left empty yields "A(7)" and "M".
    ''' UrlCommand must parse as an absolute URI or the constructor throws, which the public callers
    ''' catch.
    ''' </summary>
    Private Shared Function GetSegments(args As velvatixCmdArgs) As List(Of String)
        Dim actionStr As String = args.ShortCut
        TextLogger.Debug("Run API: {0}", actionStr)
        Dim segmentStr() As String = New Uri(args.UrlCommand).Segments()
        Return segmentStr.Where(Function(str) Not String.IsNullOrEmpty(str.Replace("/", String.Empty))).Select(Function(str) str.Replace("/", String.Empty)).ToList

    End Function

    ''' <summary>
    ''' Text inside the first parentheses becomes the ID, with every '|' turned into ':', so
    ''' "A(K1|K2)" loads code A with ID "K1:K2" via GetBO. A segment without '(' gets a sample
    ''' object instead. An empty pair, as in "A()", matches nothing and passes an empty ID to GetBO
    ''' rather than taking the sample path.
    ''' </summary>
    Private Shared Function CreateObjectFromSegment(theCode As String) As Object
        Dim objCode As String = String.Empty
        Dim objID As String = Nothing
        Dim theO As Object = Nothing
        objCode = Regex.Match(theCode, "[^(,\/]+").Value
        If theCode.Contains("(") Then
            objID = Regex.Match(theCode, "(?<=\()[^\)]+").Value.Replace("|", ":")
        End If
        If objID IsNot Nothing Then
            TextLogger.Debug("Get Object {0} with id: {1}", objCode, objID)
            theO = BOFactory.GetBO(objCode, objID)
        Else
            TextLogger.Debug("Get Sample Object {0}", objCode)
            theO = BOFactory.CreateSampleObj(objCode)
        End If
        Return theO
    End Function

    ''' <summary>
    ''' The method name is the text before the first '(', ',' or backslash. The text inside the
    ''' parentheses is split on '|' into arguments, each converted in order. A value wrapped in
    ''' single quotes stays a string with every quote removed, so "'12'" is passed as text, not a
    ''' number. Otherwise isInteger selects Integer, then isNumeric selects Decimal, and anything
    ''' else is passed as raw text. Without parentheses the method gets an empty argument array.
    ''' </summary>
    Private Shared Function RunClassMethod(pObject As Object, methodStr As String) As Object
        Dim methodName As String = Regex.Match(methodStr, "[^(,\\]+").Value
        Dim paras As New List(Of Object)
        If methodStr.Contains("(") Then
            Dim allParaStr As String = Regex.Match(methodStr, "(?<=\()[^\)]+").Value
            Dim paraStrs() As String = allParaStr.Split("|"c)
            For Each pStr As String In paraStrs
                If pStr.MatchesRegExp("(?<=\').+(?=\')", True) Then
                    paras.Add(pStr.Replace("'", String.Empty))
                ElseIf pStr.isInteger Then
                    paras.Add(pStr.ToInteger)
                ElseIf pStr.isNumeric Then
                    paras.Add(pStr.ToDecimal)
                Else
                    paras.Add(pStr)
                End If
            Next
            TextLogger.Debug("Run Object method {0} with parameters: {1}", methodName, String.Join(",", paraStrs))
        End If
        TextLogger.Debug("Run Object method {0}", methodName)
        Return velvatixMethodCaller.CallMethodIfImplemented(pObject, methodName, paras.ToArray)
    End Function

    ''' <summary>
    ''' ExistsLike resolves the requested name to foundName and the QD is loaded under that name.
    ''' Every args dictionary entry is added as a filter, and the extracted table is renamed back to
    ''' the requested name. When no QD matches, an empty table named after the request is returned
    ''' rather than Nothing.
    ''' </summary>
    Private Shared Function RunQDUrl(Args As velvatixCmdArgs) As DataTable
        Dim qdName As String = Args.GetDefaultParameter
        Dim dt As New DataTable(qdName)
        Dim foundName As String = Nothing
        If BO.SQLBuilder.QD.ExistsLike(qdName, foundName) Then
            Dim qd As BO.SQLBuilder.QD = BO.SQLBuilder.QD.GetQD(foundName)
            qd.AddFilterDictionary(Args.GetDictionary)
            dt = qd.Extract("", "")
            dt.CaseSensitive = True
            dt.TableName = qdName
        End If
        Return dt
    End Function


End Class

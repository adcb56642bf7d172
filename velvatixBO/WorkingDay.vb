Imports velvatix.Helper

''' <summary>
''' Holidays are matched on month and day only, so each one repeats every year. The holiday list and
''' the weekend days are cached in shared fields on first use. The save methods write to the
''' repository and then clear the caches, so the next check reloads the saved data.
''' </summary>
Public Class WorkingDay
    ''' <summary>
    ''' _holidays holds "MMdd" keys built from the Holiday objects cached in _hld, and _weekEnd
    ''' holds the result of LoadWeekend.
    ''' </summary>
    Private Shared _holidays As List(Of String)
    Private Shared _weekEnd As List(Of DayOfWeek)
    ''' <summary>
    ''' Clears all three caches; each one is rebuilt on its next read.
    ''' </summary>
    Public Shared Sub InvalidateCache()
        _holidays = Nothing
        _weekEnd = Nothing
        _hld = Nothing
    End Sub

    Private Shared Function GetHolidays() As List(Of String)
        ' Built once from LoadHolidays. Month "03" & Day "15" gives "0315", the same text
        ' String.Format("{0:MMdd}") produces for March 15, which is what IsWorkingDay and
        ' IsHoliday look up.
        If _holidays Is Nothing Then
            _holidays = New List(Of String)
            For Each h In LoadHolidays()
                _holidays.Add(h.Month & h.Day)
            Next
        End If
        Return _holidays
    End Function

    ''' <summary>
    ''' Adds offset calendar days to Start, then steps one day at a time until IsWorkingDay is true:
    ''' forward when LaterDate is True, backward otherwise. The sign of offset chooses between
    ''' identical branches, so only LaterDate sets the direction. Example with a Saturday and Sunday
    ''' weekend: a Friday plus 1 lands on Saturday, then Sunday, and Monday is returned. The loop
    ''' ends only if at least one weekday is not in the weekend list.
    ''' </summary>
    Public Shared Function GetWorkingDay(ByVal Start As String, ByVal offset As Integer, Optional ByVal LaterDate As Boolean = True) As String
        Dim dt As Date = SmartDate.Parse(Start).Date
        'vi har redan offset dagar ifrån start dagen
        dt = dt.AddDays(offset)
        'gå till närmaste arbetsdag, senare eller tidigare enligt LaterDate
        Do Until IsWorkingDay(dt)
            If offset > 0 Then
                If LaterDate Then
                    dt = dt.AddDays(1)
                Else
                    dt = dt.AddDays(-1)
                End If
            Else
                If LaterDate Then
                    dt = dt.AddDays(1)
                Else
                    dt = dt.AddDays(-1)
                End If
            End If
        Loop
        ' Returned in the same ToSunDate text form that NonWorkingDate.TheDate uses.
        Return dt.ToSunDate
    End Function

    ''' <summary>
    ''' Parsed Holiday objects, filled by LoadHolidays and cleared by InvalidateCache.
    ''' </summary>
    Private Shared _hld As List(Of Holiday) = Nothing
    ''' <summary>
    ''' Builds a new dictionary on each call, keyed by "MMdd" with the description as value. When
    ''' two holidays share a key, the first description is kept.
    ''' </summary>
    Public Shared Function MyHolidays() As Dictionary(Of String, String)
        Dim hld As New Dictionary(Of String, String)
        For Each h In LoadHolidays()
            Dim d As String = h.Month & h.Day
            If Not hld.ContainsKey(d) Then
                hld.Add(d, h.Descriptn)
            End If
        Next
        Return hld
    End Function
    Public Shared Function GetWeekEnd() As List(Of DayOfWeek)
        If _weekEnd Is Nothing Then
            _weekEnd = LoadWeekend()
        End If
        Return _weekEnd
    End Function
    Public Shared Function IsWorkingDay(ByVal theDate As Date) As Boolean
        ' Year 1 covers Date.MinValue and any unset Date. Such dates and Date.MaxValue are never
        ' working days, and IsWeekEnd and IsHoliday also return False for them.
        If theDate.Year = 1 OrElse theDate = Date.MinValue OrElse theDate = Date.MaxValue Then Return False
        If GetWeekEnd().Contains(theDate.DayOfWeek) Then Return False
        ' December 25 formats as "1225" and is compared with the cached keys.
        If GetHolidays().Contains(String.Format("{0:MMdd}", theDate)) Then Return False
        Return True
    End Function
    Public Shared Function IsWeekEnd(ByVal theDate As Date) As Boolean
        If theDate.Year = 1 OrElse theDate = Date.MinValue OrElse theDate = Date.MaxValue Then Return False
        If GetWeekEnd().Contains(theDate.DayOfWeek) Then Return True Else Return False
    End Function
    Public Shared Function IsHoliday(ByVal theDate As Date) As Boolean
        If theDate.Year = 1 OrElse theDate = Date.MinValue OrElse theDate = Date.MaxValue Then Return False
        If GetHolidays().Contains(String.Format("{0:MMdd}", theDate)) Then Return True Else Return False
    End Function
    ''' <summary>
    ''' Helgdagar, sparade komprimerat i repository "Holidays" som xml: element h med row-element
    ''' som har attributen _month, _day och _descriptn.
    ''' </summary>
    Public Shared Function LoadHolidays() As List(Of Holiday)
        ' Once filled, the list is never rebuilt until InvalidateCache. The fallback below keeps
        ' it non-empty, so an empty repository entry is not read again on every call.
        If _hld Is Nothing Then
            _hld = New List(Of Holiday)
            Dim rep As New RFMSCRepository
            Dim raw As String = Compressor.Decompress(rep.LoadFromRepository("Holidays", False))
            If Not String.IsNullOrEmpty(raw) Then
                ' Any parse or attribute error is logged rather than thrown, and rows added before
                ' it are kept. A row missing one of the attributes makes .Trim fail on Nothing and
                ' ends the loop there.
                Try
                    Dim xeDoc As XElement
                    xeDoc = XElement.Parse(raw)
                    Using xes = xeDoc.Descendants("row").GetEnumerator
                        While xes.MoveNext
                            Dim row As XElement = xes.Current
                            Dim h As New Holiday
                            h.Day = row.@_day.Trim
                            h.Month = row.@_month.Trim
                            h.Descriptn = row.@_descriptn.Trim
                            If Not _hld.Contains(h) Then
                                _hld.Add(h)
                            End If
                        End While
                    End Using
                Catch ex As Exception
                    TextLogger.Log(ex)
                End Try
            End If
            ' When nothing could be loaded, January 1 with an empty description becomes the only
            ' holiday.
            If _hld.Count = 0 Then
                _hld.Add(New Holiday With {.Day = "01", .Month = "01"})
            End If
        End If
        Return _hld
    End Function
    ''' <summary>
    ''' Helgdagar i veckan, sparade komprimerat i repository "Weekend" som xml: element w med wk-element
    ''' som innehåller dagens nummer (0 = söndag, 6 = lördag).
    ''' Saknas de blir helgen lördag + söndag.
    ''' </summary>
    Private Shared Function LoadWeekend() As List(Of DayOfWeek)
        Dim wknd As New List(Of DayOfWeek)
        Dim rep As New RFMSCRepository
        Dim raw As String = Compressor.Decompress(rep.LoadFromRepository("Weekend", False))
        If Not String.IsNullOrEmpty(raw) Then
            Try
                Dim xeDoc As XElement
                xeDoc = XElement.Parse(raw)
                Using xes = xeDoc.Descendants("wk").GetEnumerator
                    While xes.MoveNext
                        Dim row As XElement = xes.Current
                        ' s is text. With implicit conversion it becomes a DayOfWeek in both
                        ' Contains and Add, so "6" becomes Saturday. Non-numeric text throws, and
                        ' the error is logged below.
                        Dim s As String = row.Value
                        If Not wknd.Contains(s) Then
                            wknd.Add(s)
                        End If
                    End While
                End Using
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try
        End If
        ' The Saturday and Sunday default is built fresh on each call; GetWeekEnd does the
        ' caching.
        If wknd.Count = 0 Then
            wknd.Add(DayOfWeek.Saturday)
            wknd.Add(DayOfWeek.Sunday)
        End If
        Return wknd
    End Function
    ''' <summary>
    ''' Writes an "h" element with one "row" per holiday carrying _month, _day and _descriptn, the
    ''' format LoadHolidays reads. It is then compressed and stored. Saving an empty list makes the
    ''' next load fall back to January 1.
    ''' </summary>
    Public Shared Sub SaveHolidays(ByVal thelist As List(Of Holiday))
        Dim xeDoc As New XElement("h")
        xeDoc.Add(thelist.Select(Function(h) <row _month=<%= h.Month %> _day=<%= h.Day %> _descriptn=<%= h.Descriptn %>/>))
        Dim raw As String = xeDoc.ToString()
        Dim rep As New RFMSCRepository
        rep.SaveToRepository("Holidays", Compressor.Compress(raw), False)
        InvalidateCache()
    End Sub

    Public Shared Sub SaveWeekend(ByVal thelist As List(Of DayOfWeek))
        Dim xeDoc As New XElement("w")
        ' Each day is stored as its number, so Saturday becomes <wk>6</wk>. Saving an empty list
        ' makes the next load fall back to Saturday and Sunday.
        xeDoc.Add(thelist.Select(Function(h) <wk><%= CInt(h) %></wk>))
        Dim raw As String = xeDoc.ToString()
        Dim rep As New RFMSCRepository
        rep.SaveToRepository("Weekend", Compressor.Compress(raw), False)
        InvalidateCache()
    End Sub

End Class

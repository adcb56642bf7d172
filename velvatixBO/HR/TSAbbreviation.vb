Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.BusinessRules

Namespace HR

    ''' <summary>
    ''' The timesheet abbreviations of the current business entity: velvatix_RFMSC rows of table
    ''' ABB (table codes have three characters), keyed by the abbreviation, whose data is laid out
    ''' by the ABBR schema (Qty, Unit, Ts0..Ts9, Display, colours, Descriptn, DisplayTSA,
    ''' IsInformation). Cached per entity.
    ''' </summary>
    Public NotInheritable Class TSAbbreviation

        ''' <summary>
        ''' The table code that Fetch filters on. It is compared with VELVATIX_TB, next to the
        ''' entity code in VELVATIX_DB.
        ''' </summary>
        Public Const ModuleName As String = "ABB"
        ''' <summary>
        ''' These are shared by every caller in the process. _DTB holds the entity code that _list
        ''' was loaded for. _reverseDic is built from _list, so it must be cleared whenever _list is
        ''' replaced.
        ''' </summary>
        Private Shared _list As List(Of ABBR)
        Private Shared _reverseDic As Dictionary(Of String, ABBR)
        Private Shared _DTB As String = String.Empty
        Private Shared ReadOnly _lockObj As New Object

        Private Sub New()
        End Sub

        ''' <summary>
        ''' _DTB is left as it is. A cleared _list alone is enough to make the next GetAbbrList
        ''' reload.
        ''' </summary>
        Public Shared Sub InvalidateCache()
            _list = Nothing
            _reverseDic = Nothing
        End Sub

        Public Shared Function GetAbbrList() As List(Of ABBR)
            ' A reload happens when nothing is cached or when the current entity differs from the
            ' one the list was loaded for. Switching entities therefore refetches, even if the
            ' list was loaded moments earlier.
            If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
                SyncLock _lockObj
                    _DTB = velvatixContext.CurrentBECode
                    ' Cleared before the new list is assigned. Otherwise GetReverseABBRDic would
                    ' keep returning abbreviations of the previous entity.
                    _reverseDic = Nothing
                    _list = Fetch(_DTB)
                End SyncLock
            End If
            Return _list
        End Function

        ''' <summary>
        ''' The abbreviations keyed by their activity group: one 15-character slot per level, the
        ''' level's code for levels in the HRBD group levels and blank for the others (the TsGroup
        ''' of timesheet entries). The first abbreviation of a group wins.
        ''' </summary>
        Public Shared Function GetReverseABBRDic() As Dictionary(Of String, ABBR)
            ' GetAbbrList runs before the Nothing test, so an entity switch has already cleared
            ' _reverseDic when it is checked.
            Dim list As List(Of ABBR) = GetAbbrList()
            If _reverseDic Is Nothing Then
                Dim dic As New Dictionary(Of String, ABBR)
                Dim bd As HRBDInfo = HRBDInfo.GetHRBDInfo
                For Each item As ABBR In list
                    Dim key As String = String.Empty
                    For i As Integer = 0 To 9
                        ' Each of the ten levels adds one 15-character slot, so every key is 150
                        ' characters long. Example: with only levels 0 and 2 in the group levels,
                        ' Ts0 fills slot 1, Ts2 fills slot 3, and the other eight slots are blank
                        ' whatever their Ts values hold.
                        key &= If(bd.IsInGroupLevels(i), CStr(CallByName(item, "Ts" & i, CallType.Get)), " ").FitRight(15, " "c)
                    Next
                    If Not dic.ContainsKey(key) Then dic.Add(key, item)
                Next
                _reverseDic = dic
            End If
            Return _reverseDic
        End Function

        ''' <summary>The abbreviation (case ignored), or Nothing.</summary>
        Private Shared Function Find(ByVal value As String) As ABBR
            ' A Nothing value becomes empty. The value is trimmed and upper-cased, then compared
            ' exactly with Code, so " abc " looks for "ABC".
            Dim key As String = Nz(value, String.Empty).Trim.ToUpper
            ' Each call scans the cached list, so every Get method below makes one linear search.
            Return GetAbbrList().FirstOrDefault(Function(a) a.Code = key)
        End Function

        Public Shared Function Contains(ByVal value As String) As Boolean
            Return Find(value) IsNot Nothing
        End Function

        ''' <summary>The code of level 0..9 of the abbreviation; empty when unknown.</summary>
        Public Shared Function GetTs(ByVal value As String, ByVal level As Integer) As String
            Dim item As ABBR = Find(value)
            If item Is Nothing Then Return String.Empty
            ' The level must be 0 to 9. Any other value names a property such as "Ts10" that ABBR
            ' does not have, and CallByName fails.
            Return CStr(CallByName(item, "Ts" & level, CallType.Get))
        End Function

        Public Shared Function GetQty(ByVal value As String) As Decimal
            Dim item As ABBR = Find(value)
            ' An unknown abbreviation yields 0, not an error, so callers cannot tell a missing
            ' code from a zero quantity.
            Return If(item Is Nothing, 0D, item.Qty)
        End Function

        Public Shared Function GetUnit(ByVal value As String) As String
            Dim item As ABBR = Find(value)
            Return If(item Is Nothing, String.Empty, item.Unit)
        End Function

        Public Shared Function GetDescriptn(ByVal value As String) As String
            Dim item As ABBR = Find(value)
            Return If(item Is Nothing, String.Empty, item.Descriptn)
        End Function

        Private Shared Function Fetch(ByVal dtb As String) As List(Of ABBR)
            Dim result As New List(Of ABBR)
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                ' Rows are ordered by KEY_FIELDS. This fixes the order of the list and decides
                ' which abbreviation comes first for a shared group key in GetReverseABBRDic.
                For Each row As velvatix_RFMSC In From r In ctx.DataContext.velvatix_RFMSCs _
                                                  Where r.VELVATIX_DB = dtb AndAlso r.VELVATIX_TB = ModuleName Order By r.KEY_FIELDS
                    ' A null PSM_DATA is replaced so that Field always receives a string.
                    Dim d As String = If(row.PSM_DATA, String.Empty)
                    Dim item As New ABBR
                    With item
                        .Abbreviation = row.KEY_FIELDS.Trim
                        .Qty = Nz(Field("Qty", d), 0).ToDecimal
                        .Unit = Field("Unit", d)
                        .Ts0 = Field("Ts0", d) : .Ts1 = Field("Ts1", d) : .Ts2 = Field("Ts2", d) : .Ts3 = Field("Ts3", d) : .Ts4 = Field("Ts4", d)
                        .Ts5 = Field("Ts5", d) : .Ts6 = Field("Ts6", d) : .Ts7 = Field("Ts7", d) : .Ts8 = Field("Ts8", d) : .Ts9 = Field("Ts9", d)
                        .Display = Field("Display", d)
                        .ForeColor = Field("ForeColor", d)
                        .BackColor = Field("BackColor", d)
                        .Descriptn = Field("Descriptn", d)
                        .DisplayTSA = Field("DisplayTSA", d)
                        .IsInformation = Field("IsInformation", d)
                    End With
                    result.Add(item)
                Next
            End Using
            Return result
        End Function

        Private Shared Function Field(ByVal id As String, ByVal data As String) As String
            ' The named sub-field is read out of the packed data through the schema registered for
            ' TSAbbreviation, and surrounding blanks are removed.
            Return ClassSchema(Of TSAbbreviation).GetSubData(id, data).Trim
        End Function

    End Class

End Namespace

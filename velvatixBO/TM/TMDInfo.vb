' Exposes one stored reference row as a read-only record whose settings come from an XML document
' in the row's PSM_DATA column. Instances come only from the shared factories, which TMDInfoList
' uses while loading its cached list. CreateJI builds a journal: the TML lines for this code fill
' an SJI, which is optionally shrunk. It is then turned into a JI for the posting ledger and
' filtered by the exclusion rule, and its periods are clamped into the from/to range. The linked
' QD is loaded lazily into _qd, which LinkedQD, MyQD and SaveCriteria share, and saving it clears
' the shared list cache.
Imports Csla

Namespace TM
<Serializable()> _
Partial Public Class TMDInfo
    Inherits ReadOnlyBase(Of TMDInfo)
    Implements System.IComparable
    Implements velvatix.Helper.IInfo

    Private _tmdCode As String = String.Empty
    Private _lookup As String = String.Empty
    Private _qdId As String = String.Empty
    Private _sourceLDG As String = String.Empty
    Private _sourceDTB As String = String.Empty
    Private _keyCols As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _postingLedger As String = String.Empty
    ''' <summary>
    ''' Defaults to "N", so Shrink is False when the XML cannot be read.
    ''' </summary>
    Private _shrink As String = "N"
    Private _fromPeriod As String = String.Empty
    Private _toPeriod As String = String.Empty
    Private _exclusionRule As String = String.Empty
    Private _qd As velvatix.BO.SQLBuilder.QD = Nothing

    Public ReadOnly Property TmdCode() As String
        Get
            Return _tmdCode
        End Get
    End Property
    Public ReadOnly Property QdId() As String
        Get
            Return _qdId
        End Get
    End Property
    Public ReadOnly Property SourceLDG() As String
        Get
            Return _sourceLDG
        End Get
    End Property
    Public ReadOnly Property SourceDTB() As String
        Get
            Return _sourceDTB
        End Get
    End Property
    Public ReadOnly Property KeyCols() As String
        Get
            Return _keyCols
        End Get
    End Property
    Public ReadOnly Property Descriptn() As String
        Get
            Return _descriptn
        End Get
    End Property
    Public ReadOnly Property PostingLedger() As String
        Get
            Return _postingLedger
        End Get
    End Property
    Public ReadOnly Property Shrink() As Boolean
        Get
            ' The match is exact and case-sensitive, so "y" or "Yes" yields False.
            Return _shrink.Equals("Y")
        End Get
    End Property
    Public ReadOnly Property FromPeriod() As velvatix.Helper.SmartPeriod
        Get
            ' The stored string is re-parsed on every read; nothing is cached.
            Return Helper.SmartPeriod.StringToPeriod(Me._fromPeriod)
        End Get
    End Property
    Public ReadOnly Property ToPeriod() As velvatix.Helper.SmartPeriod
        Get
            Return Helper.SmartPeriod.StringToPeriod(Me._toPeriod)
        End Get
    End Property
    Public ReadOnly Property ExclusionRule() As String
        Get
            Return Me._exclusionRule
        End Get
    End Property
    Protected Overrides Function GetIdValue() As Object
        Return _tmdCode
    End Function

    ''' <summary>
    ''' Matches trimmed code against the trimmed text of the argument, so " A1 " equals "A1".
    ''' ContainsCode relies on this to find codes, and a Nothing argument throws on ToString.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        ' Cast the Ocurrence object to a string
        Dim strObject As String = IDObject.ToString

        ' Return -1, 0 or 1, depending on whether objThis is
        ' less than, equal to, or greater than objThat.
        If _tmdCode.Trim < strObject.Trim Then
            Return -1
        ElseIf _tmdCode.Trim > strObject.Trim Then
            Return 1
        Else
            Return 0
        End If

    End Function
    ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
        Get
            Return _tmdCode
        End Get
    End Property
    ''' <summary>
    ''' Unlike Code, which is trimmed on both sides, LookUp keeps leading spaces because the
    ''' constructor only trims its end.
    ''' </summary>
    ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
        Get
            Return _lookup
        End Get
    End Property
    ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property

    ''' <summary>
    ''' Clears the shared list for every caller, not just this instance.
    ''' </summary>
    Public Sub InvalidateCache()
        TMDInfoList.InvalidateCache()
    End Sub
    Friend Shared Function GetTMDInfo(ByVal dr As velvatix_RFMSC) As TMDInfo
        Return New TMDInfo(dr)
    End Function
    ''' <summary>
    ''' Builds a record with only the code set and every other field at its default; lookups return
    ''' it when no code matches.
    ''' </summary>
    Friend Shared Function EmptyTMDInfo(Optional ByVal pTmdCode As String = "") As TMDInfo
        Dim retVal As New TMDInfo
        With retVal
            ._tmdCode = pTmdCode
        End With
        Return retVal
    End Function
    Private Sub New(ByVal _TMD As velvatix_RFMSC)
        Me._tmdCode = _TMD.KEY_FIELDS.Trim
        Me._lookup = _TMD.KEY_FIELDS.TrimEnd
        Dim thePsm As String = _TMD.PSM_DATA.TrimEnd
        ' A missing element makes Value return Nothing, so Trim throws and is caught. Fields read
        ' before it keep their parsed values, and later ones keep their defaults.
        Try
            Dim nodes = XElement.Parse(thePsm)

            Me._qdId = nodes.<_qdId>.Value.Trim
            Me._keyCols = nodes.<_keyCols>.Value.Trim
            Me._descriptn = nodes.<_descriptn>.Value.Trim
            Me._postingLedger = nodes.<_postingLedger>.Value.Trim
            Me._shrink = nodes.<_shrink>.Value.Trim
            Me._sourceDTB = nodes.<_sourceDTB>.Value.Trim
            Me._sourceLDG = nodes.<_sourceLDG>.Value.Trim
            Me._fromPeriod = nodes.<_fromPeriod>.Value.Trim
            Me._toPeriod = nodes.<_toPeriod>.Value.Trim
            Me._exclusionRule = nodes.<_exclusionRule>.Value.Trim

        Catch ex As Exception
            'Data not in XML : possible case in truancated or modified DB
        End Try
    End Sub

    Private Sub New()  ' require use of factory method
    End Sub
    Public Function LinkedQD() As velvatix.BO.SQLBuilder.QD
        Try
            ' Refetches when nothing is cached or the cached QD has no id. Any failure clears the
            ' cache, so callers get Nothing.
            If Me._qd Is Nothing OrElse String.IsNullOrEmpty(Me._qd.QdId) Then
                Me._qd = velvatix.BO.SQLBuilder.QD.GetQD(Me._qdId)
            End If
        Catch ex As Exception
            Me._qd = Nothing
        End Try
        Return Me._qd
    End Function
    Public Function MyQD() As velvatix.BO.SQLBuilder.QD
        Try
            If Me._qd Is Nothing OrElse String.IsNullOrEmpty(Me._qd.QdId) Then
                Me._qd = velvatix.BO.SQLBuilder.QD.GetQD(Me._qdId)
            End If
        Catch ex As Exception
            Me._qd = Nothing
        End Try
        ' Returns a clone so caller edits don't touch the cache, whereas LinkedQD hands out the
        ' cached instance whose changes SaveCriteria saves.
        Return If(Me._qd Is Nothing, Nothing, Me._qd.Clone)
    End Function

    Public Sub SaveCriteria()
        Try
            ' Saves only a loaded QD that reports IsSavable. Errors are logged and not rethrown,
            ' so callers cannot tell whether the save happened.
            If Not Me._qd Is Nothing AndAlso Me._qd.IsSavable Then
                Me._qd.Save()
                velvatix.BO.TM.TMDInfoList.InvalidateCache()
            End If
        Catch ex As Exception
            Helper.TextLogger.Log(ex)
        End Try
    End Sub

    Public Function CreateJI(keys As IEnumerable(Of String), Optional sourceData As DataTable = Nothing) As velvatix.BO.LA.JI
        Dim sji As New SJI
        Dim listOfTML = TMLInfoList.GetTMLInfoListByTmdCode(Me._tmdCode)
        If sourceData Is Nothing Then sourceData = Me.GetMyInterfaceable(Nothing)

        listOfTML.FillSJI(sji, keys, sourceData)

        ' Shrinking is skipped for an empty SJI even when the flag is set.
        If Me.Shrink AndAlso sji.Count > 0 Then
            sji = sji.ShrinkAndMergeImportKey()
        End If
        Dim ji = velvatix.BO.LA.JI.BuildJIFromSJI(sji, Me._postingLedger)
        ji = Me.ExcludeByRule(ji)

        ' With no range set, line periods are left as built.
        If (Me.FromPeriod.IsEmpty AndAlso Me.ToPeriod.IsEmpty) Then Return ji

        'We have to set all item's periods in that period range

        For Each jiLine As velvatix.BO.LA.JILine In ji
            ' Clamps each line's period into the range. If a line converts to 3 and the range to
            ' 5..8, Max gives 5 and Min keeps 5; a line at 10 becomes 8. An empty bound leaves
            ' that side open.
            Dim per As Integer = Helper.SmartPeriod.StringToPeriod(jiLine.Period).toSunPeriod
            If Not Me.FromPeriod.IsEmpty Then per = Math.Max(per, Me.FromPeriod.toSunPeriod)
            If Not Me.ToPeriod.IsEmpty Then per = Math.Min(per, Me.ToPeriod.toSunPeriod)
            jiLine.Period = per
        Next
        Return ji
    End Function

    ''' <summary>
    ''' Copies into a new JI with the same source and ledger only those lines for which the rule
    ''' evaluates to False. A line whose evaluation throws is kept and the error logged.
    ''' </summary>
    Private Function ExcludeByRule(ByVal pJI As velvatix.BO.LA.JI) As velvatix.BO.LA.JI
        If String.IsNullOrEmpty(Me._exclusionRule) Then Return pJI
        Dim ret As velvatix.BO.LA.JI = velvatix.BO.LA.JI.NewSystemGeneratedJIForLedger(pJI._JrnalSource, pJI.LDG)

        Dim env = New Helper.Evaluator(Helper.eParserSyntax.basic, False)

        For Each line In pJI
            ' Exposes this line's values to the evaluator, and they are removed after the test so
            ' the next line is not evaluated against them.
            env.AddEnvironmentFunctions(line)

            Try
                If Not CBool(env.Parse(Me._exclusionRule).value) Then ret.Add(line)
            Catch Ex As Exception
                ret.Add(line)
                Helper.TextLogger.Log(Ex)
            End Try
            env.RemoveEnvironmentFunctions(line)

        Next

        Return ret
    End Function
End Class
End Namespace

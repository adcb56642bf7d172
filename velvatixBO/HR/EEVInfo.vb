' Holds a read-only snapshot of one employee event line: dates, document data, codes, numeric
' values, description slots and lock flags. An instance comes from either a data-reader row
' (GetEEVInfo) or a full EEV object loaded by number (GetEEVInfo_Direct). The two Fetch_EXT
' overloads fill the extended slots (values 10–30, dates 6–15, descriptions 6–9) from those same
' two sources. The line number is the identity throughout: GetIdValue, CompareTo, IInfo.Code and
' Lock all use it. Lock state is only reported from the loaded flags; changing it goes through
' Lock, which reloads the full EEV.
Imports Csla.Data
Imports velvatix.Helper

Namespace HR
<Serializable()> _
Partial Public Class EEVInfo
    Inherits Csla.ReadOnlyBase(Of EEVInfo)
    Implements IComparable
    Implements IInfo
    Implements ILockable
    Implements IDocLink

    ''' <summary>
    ''' Key of the record, stored as text. EmptyEEVInfo assigns an Integer to it, and CompareTo
    ''' compares it numerically against an Integer.
    ''' </summary>
    Private _lineNo As String
    Private _eventType As String
    ''' <summary>
    ''' Every SmartDate field is exposed only through its Text, so callers receive formatted strings
    ''' rather than date values.
    ''' </summary>
    Private _eventDate As SmartDate
    Private _emplCode As String
    Private _docNo As String
    Private _issuedDate As SmartDate
    Private _effectiveDate As SmartDate
    Private _wrkLocation As String
    Private _assetCode As String
    Private _accntCode As String
    Private _descriptn As String
    Private _notes As String
    ''' <summary>
    ''' Slots 0–9 are exposed as Decimal through Float, while the extended slots from 10 up are
    ''' exposed as Text. Code that reads both ranges must handle the two types. Declaring 3 before 2
    ''' has no effect on behaviour.
    ''' </summary>
    Private _evValue0 As SmartFloat
    Private _evValue1 As SmartFloat
    Private _evValue3 As SmartFloat
    Private _evValue2 As SmartFloat
    Private _evValue4 As SmartFloat
    Private _evValue5 As SmartFloat
    Private _evValue6 As SmartFloat
    Private _evValue7 As SmartFloat
    Private _evValue8 As SmartFloat
    Private _evValue9 As SmartFloat
    Private _evDate1 As SmartDate
    Private _evDate2 As SmartDate
    Private _evDate3 As SmartDate
    Private _evDate4 As SmartDate
    Private _evDate5 As SmartDate
    Private _ncEv0 As String
    Private _ncEv1 As String
    Private _ncEv2 As String
    Private _ncEv3 As String
    Private _ncEv4 As String
    Private _ncEv5 As String
    Private _ncEv6 As String
    Private _ncEv7 As String
    Private _ncEv8 As String
    Private _ncEv9 As String
    Private _evDesc1 As String
    Private _evDesc2 As String
    Private _evDesc3 As String
    Private _evDesc4 As String
    Private _evDesc5 As String
    ''' <summary>
    ''' Flag text checked by isLocked, where a match on "Y" means the event is treated as released
    ''' and locked.
    ''' </summary>
    Private _locked As String
    Private _lockedBy As String
    Private _updated As SmartDate
    Private _updatedBy As String

    Public ReadOnly Property LineNo() As String
        Get
            Return _lineNo
        End Get
    End Property

    Public ReadOnly Property EventType() As String
        Get
            Return _eventType
        End Get
    End Property

    Public ReadOnly Property EventDate() As String
        Get
            Return _eventDate.Text
        End Get
    End Property

    Public ReadOnly Property EmplCode() As String
        Get
            Return _emplCode
        End Get
    End Property

    ''' <summary>
    ''' Resolved through EMPInfoList on every read. The name always follows the current employee
    ''' list, but each access repeats the lookup.
    ''' </summary>
    Public ReadOnly Property EmplName() As String
        Get
            Return EMPInfoList.GetDescription(_emplCode)
        End Get
    End Property

    Public ReadOnly Property DocNo() As String
        Get
            Return _docNo
        End Get
    End Property

    Public ReadOnly Property IssuedDate() As String
        Get
            Return _issuedDate.Text
        End Get
    End Property

    Public ReadOnly Property EffectiveDate() As String
        Get
            Return _effectiveDate.Text
        End Get
    End Property

    Public ReadOnly Property WrkLocation() As String
        Get
            Return _wrkLocation
        End Get
    End Property

    Public ReadOnly Property AssetCode() As String
        Get
            Return _assetCode
        End Get
    End Property

    Public ReadOnly Property AccntCode() As String
        Get
            Return _accntCode
        End Get
    End Property

    Public ReadOnly Property Descriptn() As String
        Get
            Return _descriptn
        End Get
    End Property

    Public ReadOnly Property Notes() As String
        Get
            Return _notes
        End Get
    End Property

    ''' <summary>
    ''' Float turns an empty SmartFloat into a Decimal, so bound grids get numbers for sorting and
    ''' summing in this range.
    ''' </summary>
    Public ReadOnly Property EvValue0() As Decimal
        Get
            Return _evValue0.Float
        End Get
    End Property

    Public ReadOnly Property EvValue1() As Decimal
        Get
            Return _evValue1.Float
        End Get
    End Property

    Public ReadOnly Property EvValue3() As Decimal
        Get
            Return _evValue3.Float
        End Get
    End Property

    Public ReadOnly Property EvValue2() As Decimal
        Get
            Return _evValue2.Float
        End Get
    End Property

    Public ReadOnly Property EvValue4() As Decimal
        Get
            Return _evValue4.Float
        End Get
    End Property

    Public ReadOnly Property EvValue5() As Decimal
        Get
            Return _evValue5.Float
        End Get
    End Property

    Public ReadOnly Property EvValue6() As Decimal
        Get
            Return _evValue6.Float
        End Get
    End Property

    Public ReadOnly Property EvValue7() As Decimal
        Get
            Return _evValue7.Float
        End Get
    End Property

    Public ReadOnly Property EvValue8() As Decimal
        Get
            Return _evValue8.Float
        End Get
    End Property

    Public ReadOnly Property EvValue9() As Decimal
        Get
            Return _evValue9.Float
        End Get
    End Property

    Public ReadOnly Property EvDate1() As String
        Get
            Return _evDate1.Text
        End Get
    End Property

    Public ReadOnly Property EvDate2() As String
        Get
            Return _evDate2.Text
        End Get
    End Property

    Public ReadOnly Property EvDate3() As String
        Get
            Return _evDate3.Text
        End Get
    End Property

    Public ReadOnly Property EvDate4() As String
        Get
            Return _evDate4.Text
        End Get
    End Property

    Public ReadOnly Property EvDate5() As String
        Get
            Return _evDate5.Text
        End Get
    End Property

    Public ReadOnly Property NcEv0() As String
        Get
            Return _ncEv0
        End Get
    End Property

    Public ReadOnly Property NcEv1() As String
        Get
            Return _ncEv1
        End Get
    End Property

    Public ReadOnly Property NcEv2() As String
        Get
            Return _ncEv2
        End Get
    End Property

    Public ReadOnly Property NcEv3() As String
        Get
            Return _ncEv3
        End Get
    End Property

    Public ReadOnly Property NcEv4() As String
        Get
            Return _ncEv4
        End Get
    End Property

    Public ReadOnly Property NcEv5() As String
        Get
            Return _ncEv5
        End Get
    End Property

    Public ReadOnly Property NcEv6() As String
        Get
            Return _ncEv6
        End Get
    End Property

    Public ReadOnly Property NcEv7() As String
        Get
            Return _ncEv7
        End Get
    End Property

    Public ReadOnly Property NcEv8() As String
        Get
            Return _ncEv8
        End Get
    End Property

    Public ReadOnly Property NcEv9() As String
        Get
            Return _ncEv9
        End Get
    End Property

    Public ReadOnly Property EvDesc1() As String
        Get
            Return _evDesc1
        End Get
    End Property

    Public ReadOnly Property EvDesc2() As String
        Get
            Return _evDesc2
        End Get
    End Property

    Public ReadOnly Property EvDesc3() As String
        Get
            Return _evDesc3
        End Get
    End Property

    Public ReadOnly Property EvDesc4() As String
        Get
            Return _evDesc4
        End Get
    End Property

    Public ReadOnly Property EvDesc5() As String
        Get
            Return _evDesc5
        End Get
    End Property

    ''' <summary>
    ''' Raw flag text; use isLocked for the yes/no decision rather than comparing this string
    ''' directly.
    ''' </summary>
    Public ReadOnly Property Locked() As String
        Get
            Return _locked
        End Get
    End Property

    Public ReadOnly Property LockedBy() As String
        Get
            Return _lockedBy
        End Get
    End Property

    ''' <summary>
    ''' Audit stamp of the last change, returned as formatted text like the other dates.
    ''' </summary>
    Public ReadOnly Property Updated() As String
        Get
            Return _updated.Text
        End Get
    End Property

    Public ReadOnly Property UpdatedBy() As String
        Get
            Return _updatedBy
        End Get
    End Property

    ''' <summary>
    ''' CSLA uses this id to tell instances apart, so two infos with the same line number count as
    ''' the same object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _lineNo
    End Function

    ''' <summary>
    ''' The argument is reduced to its trimmed text, and Nz falls back to 0, before the result lands
    ''' in an Integer. The string line number is then compared numerically, not alphabetically.
    ''' Example: _lineNo "12" against an argument whose text is "7" gives T = 7 and 12 &gt; 7, so
    ''' the result is 1; text "12" gives 0.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim T As Integer
        ' The assignment into an Integer forces a numeric conversion of the argument's text. It
        ' only works when that text is a number or falls back through Nz.
        T = Nz(IDObject.ToString.Trim(), 0)
        Return If(_lineNo < T, -1, If(_lineNo > T, 1, 0))
    End Function

    ''' <summary>
    ''' IInfo maps the generic code, lookup and description slots used by pickers and lists to line
    ''' number, employee code and description.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _lineNo
        End Get
    End Property

    ''' <summary>
    ''' The lookup is the employee code, so searches through IInfo match events by employee rather
    ''' than by line.
    ''' </summary>
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _emplCode
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property

    ''' <summary>
    ''' Clears the shared cache of EEVInfoList, so the next list request rebuilds it. This matters
    ''' after an event is saved or locked elsewhere.
    ''' </summary>
    Public Sub InvalidateCache()
        EEVInfoList.InvalidateCache()
    End Sub


    ''' <summary>
    ''' Used while reading list results: each row of the reader becomes one info object.
    ''' </summary>
    Friend Shared Function GetEEVInfo(ByVal dr As SafeDataReader) As EEVInfo
        Return New EEVInfo(dr)
    End Function

    ''' <summary>
    ''' Loads the full editable EEV by the given number and copies it into an info. The parameter,
    ''' though named as a page number, is passed straight through as the EEV key.
    ''' </summary>
    Friend Shared Function GetEEVInfo_Direct(ByVal pPageNo As Integer) As EEVInfo
        Dim r As EEV = EEV.GetEEV(pPageNo)
        Return New EEVInfo(r)
    End Function

    ''' <summary>
    ''' Placeholder carrying only a line number; every other field keeps its default. Called without
    ''' an argument, the integer 0 is stored in the string key as "0".
    ''' </summary>
    Friend Shared Function EmptyEEVInfo(Optional ByVal pLineNo As Integer = 0) As EEVInfo
        Dim e As New EEVInfo()
        With e
            ._lineNo = pLineNo
        End With
        Return e
    End Function

    ''' <summary>
    ''' MatchesRegExp with "Y" decides the lock, with True passed as its second argument. Callers
    ''' such as editors check this before allowing changes.
    ''' </summary>
    Public Function isLocked() As Boolean Implements ILockable.isLocked
        Return _locked.MatchesRegExp("Y", True)
    End Function

    ''' <summary>
    ''' Reports the stored lockedBy text as it was loaded; nothing is looked up again.
    ''' </summary>
    Public Function isLockedBy() As String Implements ILockable.isLockedBy
        Return _lockedBy
    End Function

    ''' <summary>
    ''' Event lines are not treated as part of a locked family, so this check never blocks anything.
    ''' </summary>
    Public Function isLockedsomeWhereInFamily() As Boolean Implements ILockable.isLockedsomeWhereInFamily
        Return False
    End Function

    ''' <summary>
    ''' Fixed message passed through ResStr, shown when isLocked stops an edit.
    ''' </summary>
    Public Function LockingMessage() As String Implements ILockable.LockingMessage
        Return ResStr("This event has been released, no further editing")
    End Function

    ''' <summary>
    ''' Returns True without touching stored state, so the interface call is a no-op here. The real
    ''' locking is done by Lock.
    ''' </summary>
    Public Function LockMe() As Boolean Implements ILockable.LockMe
        Return True
    End Function

    ''' <summary>
    ''' The read-only info cannot change itself, so it reloads the full EEV by LineNo and returns
    ''' the result of that object's LockMe. Because no return type is declared, the result comes
    ''' back as Object. The cached list and this instance still show the old flag until they are
    ''' refreshed, for example through InvalidateCache.
    ''' </summary>
    Public Function Lock()
        Dim fullObject As EEV = EEV.GetEEV(Me.LineNo)
        Return fullObject.LockMe()
    End Function

    Public Function LockMyFamily() As Boolean Implements ILockable.LockMyFamily
        Return True
    End Function

    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        ' Joins Leaf of this info type's full name and the employee code with "#". Linked
        ' documents therefore attach to the employee, not to a single event line.
        Return String.Format("{0}#{1}", Leaf(Me.GetType.ToString()), Me._emplCode)
    End Function

    Public Function Get_TransType() As String Implements IDocLink.Get_TransType
        ' Names the editable EEV type rather than this info type, so links made from either side
        ' report the same transaction type. The format string has no placeholders, so the text
        ' passes through unchanged.
        Return String.Format(GetType(EEV).ToString.Leaf())
    End Function

    ''' <summary>
    ''' Extended value slots, filled only by Fetch_EXT, and exposed as text unlike slots 0–9.
    ''' </summary>
    Private _evValue10 As SmartFloat
    Private _evValue11 As SmartFloat
    Private _evValue12 As SmartFloat
    Private _evValue13 As SmartFloat
    Private _evValue14 As SmartFloat
    Private _evValue15 As SmartFloat
    Private _evValue16 As SmartFloat
    Private _evValue17 As SmartFloat
    Private _evValue18 As SmartFloat
    Private _evValue19 As SmartFloat
    Private _evValue20 As SmartFloat
    Private _evValue21 As SmartFloat
    Private _evValue22 As SmartFloat
    Private _evValue23 As SmartFloat
    Private _evValue24 As SmartFloat
    Private _evValue25 As SmartFloat
    Private _evValue26 As SmartFloat
    Private _evValue27 As SmartFloat
    Private _evValue28 As SmartFloat
    Private _evValue29 As SmartFloat
    Private _evValue30 As SmartFloat
    Public ReadOnly Property EvValue10() As String
        Get
            Return _evValue10.Text
        End Get
    End Property
    Public ReadOnly Property EvValue11() As String
        Get
            Return _evValue11.Text
        End Get
    End Property
    Public ReadOnly Property EvValue12() As String
        Get
            Return _evValue12.Text
        End Get
    End Property
    Public ReadOnly Property EvValue13() As String
        Get
            Return _evValue13.Text
        End Get
    End Property
    Public ReadOnly Property EvValue14() As String
        Get
            Return _evValue14.Text
        End Get
    End Property
    Public ReadOnly Property EvValue15() As String
        Get
            Return _evValue15.Text
        End Get
    End Property
    Public ReadOnly Property EvValue16() As String
        Get
            Return _evValue16.Text
        End Get
    End Property
    Public ReadOnly Property EvValue17() As String
        Get
            Return _evValue17.Text
        End Get
    End Property
    Public ReadOnly Property EvValue18() As String
        Get
            Return _evValue18.Text
        End Get
    End Property
    Public ReadOnly Property EvValue19() As String
        Get
            Return _evValue19.Text
        End Get
    End Property
    Public ReadOnly Property EvValue20() As String
        Get
            Return _evValue20.Text
        End Get
    End Property
    Public ReadOnly Property EvValue21() As String
        Get
            Return _evValue21.Text
        End Get
    End Property
    Public ReadOnly Property EvValue22() As String
        Get
            Return _evValue22.Text
        End Get
    End Property
    Public ReadOnly Property EvValue23() As String
        Get
            Return _evValue23.Text
        End Get
    End Property
    Public ReadOnly Property EvValue24() As String
        Get
            Return _evValue24.Text
        End Get
    End Property
    Public ReadOnly Property EvValue25() As String
        Get
            Return _evValue25.Text
        End Get
    End Property
    Public ReadOnly Property EvValue26() As String
        Get
            Return _evValue26.Text
        End Get
    End Property
    Public ReadOnly Property EvValue27() As String
        Get
            Return _evValue27.Text
        End Get
    End Property
    Public ReadOnly Property EvValue28() As String
        Get
            Return _evValue28.Text
        End Get
    End Property
    Public ReadOnly Property EvValue29() As String
        Get
            Return _evValue29.Text
        End Get
    End Property
    Public ReadOnly Property EvValue30() As String
        Get
            Return _evValue30.Text
        End Get
    End Property

    ''' <summary>
    ''' Extended date slots 6–15, filled by Fetch_EXT and exposed as formatted text like dates 1–5.
    ''' </summary>
    Private _evDate6 As SmartDate
    Private _evDate7 As SmartDate
    Private _evDate8 As SmartDate
    Private _evDate9 As SmartDate
    Private _evDate10 As SmartDate
    Private _evDate11 As SmartDate
    Private _evDate12 As SmartDate
    Private _evDate13 As SmartDate
    Private _evDate14 As SmartDate
    Private _evDate15 As SmartDate
    Public ReadOnly Property EvDate6() As String
        Get
            Return _evDate6.Text
        End Get
    End Property
    Public ReadOnly Property EvDate7() As String
        Get
            Return _evDate7.Text
        End Get
    End Property
    Public ReadOnly Property EvDate8() As String
        Get
            Return _evDate8.Text
        End Get
    End Property
    Public ReadOnly Property EvDate9() As String
        Get
            Return _evDate9.Text
        End Get
    End Property
    Public ReadOnly Property EvDate10() As String
        Get
            Return _evDate10.Text
        End Get
    End Property
    Public ReadOnly Property EvDate11() As String
        Get
            Return _evDate11.Text
        End Get
    End Property
    Public ReadOnly Property EvDate12() As String
        Get
            Return _evDate12.Text
        End Get
    End Property
    Public ReadOnly Property EvDate13() As String
        Get
            Return _evDate13.Text
        End Get
    End Property
    Public ReadOnly Property EvDate14() As String
        Get
            Return _evDate14.Text
        End Get
    End Property
    Public ReadOnly Property EvDate15() As String
        Get
            Return _evDate15.Text
        End Get
    End Property

    ''' <summary>
    ''' Extended description slots 6–9. Reader values are right-trimmed before storage; values
    ''' copied from an EEV keep whatever that object holds.
    ''' </summary>
    Private _evDesc6 As String
    Private _evDesc7 As String
    Private _evDesc8 As String
    Private _evDesc9 As String
    Public ReadOnly Property EvDesc6() As String
        Get
            Return _evDesc6
        End Get
    End Property
    Public ReadOnly Property EvDesc7() As String
        Get
            Return _evDesc7
        End Get
    End Property
    Public ReadOnly Property EvDesc8() As String
        Get
            Return _evDesc8
        End Get
    End Property
    Public ReadOnly Property EvDesc9() As String
        Get
            Return _evDesc9
        End Get
    End Property

    ''' <summary>
    ''' Fills the extended slots from the current reader row, so the reader must be positioned on a
    ''' row that has every listed column. Decimals are assigned into each SmartFloat's Text, leaving
    ''' the parsing to SmartFloat.
    ''' </summary>
    Private Sub Fetch_EXT(ByVal dr As SafeDataReader)
        _evValue10.Text = dr.GetDecimal("EV_VALUE10")
        _evValue11.Text = dr.GetDecimal("EV_VALUE11")
        _evValue12.Text = dr.GetDecimal("EV_VALUE12")
        _evValue13.Text = dr.GetDecimal("EV_VALUE13")
        _evValue14.Text = dr.GetDecimal("EV_VALUE14")
        _evValue15.Text = dr.GetDecimal("EV_VALUE15")
        _evValue16.Text = dr.GetDecimal("EV_VALUE16")
        _evValue17.Text = dr.GetDecimal("EV_VALUE17")
        _evValue18.Text = dr.GetDecimal("EV_VALUE18")
        _evValue19.Text = dr.GetDecimal("EV_VALUE19")
        _evValue20.Text = dr.GetDecimal("EV_VALUE20")
        _evValue21.Text = dr.GetDecimal("EV_VALUE21")
        _evValue22.Text = dr.GetDecimal("EV_VALUE22")
        _evValue23.Text = dr.GetDecimal("EV_VALUE23")
        _evValue24.Text = dr.GetDecimal("EV_VALUE24")
        _evValue25.Text = dr.GetDecimal("EV_VALUE25")
        _evValue26.Text = dr.GetDecimal("EV_VALUE26")
        _evValue27.Text = dr.GetDecimal("EV_VALUE27")
        _evValue28.Text = dr.GetDecimal("EV_VALUE28")
        _evValue29.Text = dr.GetDecimal("EV_VALUE29")
        _evValue30.Text = dr.GetDecimal("EV_VALUE30")
        ' Date columns are read as 32-bit integers and assigned to the SmartDate's Text. The way
        ' that number becomes a date is left to SmartDate.
        _evDate6.Text = dr.GetInt32("EV_DATE6")
        _evDate7.Text = dr.GetInt32("EV_DATE7")
        _evDate8.Text = dr.GetInt32("EV_DATE8")
        _evDate9.Text = dr.GetInt32("EV_DATE9")
        _evDate10.Text = dr.GetInt32("EV_DATE10")
        _evDate11.Text = dr.GetInt32("EV_DATE11")
        _evDate12.Text = dr.GetInt32("EV_DATE12")
        _evDate13.Text = dr.GetInt32("EV_DATE13")
        _evDate14.Text = dr.GetInt32("EV_DATE14")
        _evDate15.Text = dr.GetInt32("EV_DATE15")
        ' TrimEnd drops trailing padding from the column values, so blanks don't show up in
        ' displays or affect comparisons of descriptions.
        _evDesc6 = dr.GetString("EV_DESC6").TrimEnd
        _evDesc7 = dr.GetString("EV_DESC7").TrimEnd
        _evDesc8 = dr.GetString("EV_DESC8").TrimEnd
        _evDesc9 = dr.GetString("EV_DESC9").TrimEnd
    End Sub
    ''' <summary>
    ''' Same slot set as the reader overload, copied from an already loaded EEV on the direct path.
    ''' Although named dr, the parameter is the EEV object, and its values are taken as they are,
    ''' with no trimming.
    ''' </summary>
    Private Sub Fetch_EXT(ByVal dr As EEV)
        _evValue10.Text = dr.EvValue10
        _evValue11.Text = dr.EvValue11
        _evValue12.Text = dr.EvValue12
        _evValue13.Text = dr.EvValue13
        _evValue14.Text = dr.EvValue14
        _evValue15.Text = dr.EvValue15
        _evValue16.Text = dr.EvValue16
        _evValue17.Text = dr.EvValue17
        _evValue18.Text = dr.EvValue18
        _evValue19.Text = dr.EvValue19
        _evValue20.Text = dr.EvValue20
        _evValue21.Text = dr.EvValue21
        _evValue22.Text = dr.EvValue22
        _evValue23.Text = dr.EvValue23
        _evValue24.Text = dr.EvValue24
        _evValue25.Text = dr.EvValue25
        _evValue26.Text = dr.EvValue26
        _evValue27.Text = dr.EvValue27
        _evValue28.Text = dr.EvValue28
        _evValue29.Text = dr.EvValue29
        _evValue30.Text = dr.EvValue30
        _evDate6.Text = dr.EvDate6
        _evDate7.Text = dr.EvDate7
        _evDate8.Text = dr.EvDate8
        _evDate9.Text = dr.EvDate9
        _evDate10.Text = dr.EvDate10
        _evDate11.Text = dr.EvDate11
        _evDate12.Text = dr.EvDate12
        _evDate13.Text = dr.EvDate13
        _evDate14.Text = dr.EvDate14
        _evDate15.Text = dr.EvDate15
        _evDesc6 = dr.EvDesc6
        _evDesc7 = dr.EvDesc7
        _evDesc8 = dr.EvDesc8
        _evDesc9 = dr.EvDesc9
    End Sub

End Class
End Namespace

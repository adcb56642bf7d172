' Holds one read-only commitment line keyed by PoNo and PoLine, and exposes its WBS link, dates,
' amounts, analysis codes and derived hierarchy levels. Instances come either from a data reader
' row through GetCMMInfo or as key-only placeholders through EmptyCMMInfo. GetIdValue builds a
' "poNo:line" identity in the same form that CompareTo parses, so identity and ordering agree. The
' editing guards check the period and date against LDInfo. Locking goes through LOCK, keyed by the
' WBS id, and the lock owner is kept in _cu between calls.
Imports System.Threading
Imports System.Text.RegularExpressions
Imports velvatix.Helper.extString
Imports velvatix.Helper
Imports velvatix.BO.LA
Imports velvatix.BO.PCM.extCMMInfoList

Namespace PCM
  <Serializable()> _
  Partial Public Class CMMInfo
    Inherits Csla.ReadOnlyBase(Of CMMInfo)
    Implements velvatix.Helper.IInfo, IComparable, ILockable

#Region " Properties "
    ''' <summary>
    ''' PoNo and PoLine together form the object's identity; see GetIdValue and CompareTo.
    ''' </summary>
    Private _poNo As String
    Public ReadOnly Property PoNo() As String
      Get
        Return _poNo
      End Get
    End Property
    Private _poLine As Integer
    Public ReadOnly Property PoLine() As Integer
      Get
        Return _poLine
      End Get
    End Property
    Private _wbsId As String
    Public ReadOnly Property WbsId() As String
      Get
        Return _wbsId
      End Get
    End Property
    ''' <summary>
    ''' Looks the WBS entry up in WBIInfoList on every call instead of keeping a reference, so the
    ''' result follows whatever that list currently holds for _wbsId.
    ''' </summary>
    Public Function GetWBIInfo() As WBIInfo
      Return WBIInfoList.GetWBIInfo(_wbsId)
    End Function
    ''' <summary>
    ''' Friend, so code elsewhere in the assembly can fill it after construction; BudgetCode exposes
    ''' it under a different name.
    ''' </summary>
    Friend _wbsCode As String
    Public ReadOnly Property BudgetCode() As String
      Get
        Return _wbsCode
      End Get
    End Property
    Friend _wbsName As String
    Public ReadOnly Property WbsName() As String
      Get
        Return _wbsName
      End Get
    End Property
    ''' <summary>
    ''' Dates and periods are kept as SmartDate and SmartPeriod values and exposed only as their
    ''' Text form, while the open-time checks below use the raw values.
    ''' </summary>
    Private _transDate As Helper.SmartDate
    Public ReadOnly Property TransDate() As String
      Get
        Return _transDate.Text
      End Get
    End Property
    Private _period As Helper.SmartPeriod
    Public ReadOnly Property Period() As String
      Get
        Return _period.Text
      End Get
    End Property
    Private _descriptn As String
    Public ReadOnly Property Descriptn() As String
      Get
        Return _descriptn
      End Get
    End Property
    Private _apprStatus As String
    Public ReadOnly Property ApprStatus() As String
      Get
        Return _apprStatus
      End Get
    End Property
    Private _apprDate As Helper.SmartDate
    Public ReadOnly Property ApprDate() As String
      Get
        Return _apprDate.Text
      End Get
    End Property
    Private _apprNotes As String
    Public ReadOnly Property ApprNotes() As String
      Get
        Return _apprNotes
      End Get
    End Property
    Private _apprBy As String
    Public ReadOnly Property ApprBy() As String
      Get
        Return _apprBy
      End Get
    End Property
    ''' <summary>
    ''' Numeric values are held as SmartFloat and surfaced as Decimal through its Float member.
    ''' </summary>
    Private _amount As Helper.SmartFloat
    Public ReadOnly Property Amount() As Decimal
      Get
        Return _amount.Float
      End Get
    End Property
    Private _transAmount As Helper.SmartFloat
    Public ReadOnly Property TransAmount() As Decimal
      Get
        Return _transAmount.Float
      End Get
    End Property
    Private _convCode As String
    Public ReadOnly Property ConvCode() As String
      Get
        Return _convCode
      End Get
    End Property
    Private _convRate As Decimal
    Public ReadOnly Property ConvRate() As Decimal
      Get
        Return _convRate
      End Get
    End Property
    Private _value1 As Helper.SmartFloat
    Public ReadOnly Property Value1() As Decimal
      Get
        Return _value1.Float
      End Get
    End Property
    Private _value2 As Helper.SmartFloat
    Public ReadOnly Property Value2() As Decimal
      Get
        Return _value2.Float
      End Get
    End Property
    Private _value3 As Helper.SmartFloat
    Public ReadOnly Property Value3() As Decimal
      Get
        Return _value3.Float
      End Get
    End Property
    Private _value4 As Helper.SmartFloat
    Public ReadOnly Property Value4() As Decimal
      Get
        Return _value4.Float
      End Get
    End Property
    Private _value5 As Helper.SmartFloat
    Public ReadOnly Property Value5() As Decimal
      Get
        Return _value5.Float
      End Get
    End Property
    Private _analN0 As String
    Public ReadOnly Property AnalN0() As String
      Get
        Return _analN0
      End Get
    End Property
    Private _analN1 As String
    Public ReadOnly Property AnalN1() As String
      Get
        Return _analN1
      End Get
    End Property
    Private _analN2 As String
    Public ReadOnly Property AnalN2() As String
      Get
        Return _analN2
      End Get
    End Property
    Private _analN3 As String
    Public ReadOnly Property AnalN3() As String
      Get
        Return _analN3
      End Get
    End Property
    Private _analN4 As String
    Public ReadOnly Property AnalN4() As String
      Get
        Return _analN4
      End Get
    End Property
    Private _analN5 As String
    Public ReadOnly Property AnalN5() As String
      Get
        Return _analN5
      End Get
    End Property
    Private _analN6 As String
    Public ReadOnly Property AnalN6() As String
      Get
        Return _analN6
      End Get
    End Property
    Private _analN7 As String
    Public ReadOnly Property AnalN7() As String
      Get
        Return _analN7
      End Get
    End Property
    Private _analN8 As String
    Public ReadOnly Property AnalN8() As String
      Get
        Return _analN8
      End Get
    End Property
    Private _analN9 As String
    Public ReadOnly Property AnalN9() As String
      Get
        Return _analN9
      End Get
    End Property
    Private _entryBy As String
    Public ReadOnly Property EntryBy() As String
      Get
        Return _entryBy
      End Get
    End Property
    ''' <summary>
    ''' EntryDate is a plain Integer, unlike TransDate and ApprDate, which go through SmartDate.
    ''' </summary>
    Private _entryDate As Integer
    Public ReadOnly Property EntryDate() As Integer
      Get
        Return _entryDate
      End Get
    End Property
    Private _version As String
    Public ReadOnly Property Version() As String
      Get
        Return _version
      End Get
    End Property
    Private _isCurrentVer As String
    Public ReadOnly Property IsCurrentVer() As String
      Get
        Return _isCurrentVer
      End Get
    End Property
    ''' <summary>
    ''' The W analysis fields are Friend and are never assigned in this class, so they stay Nothing
    ''' unless other code in the assembly sets them.
    ''' </summary>
    Friend _analW0 As String
    Friend _analW1 As String
    Friend _analW2 As String
    Friend _analW3 As String
    Friend _analW4 As String
    Friend _analW5 As String
    Friend _analW6 As String
    Friend _analW7 As String
    Friend _analW8 As String
    Friend _analW9 As String
    Public ReadOnly Property AnalW0() As String
      Get
        Return _analW0
      End Get
    End Property
    Public ReadOnly Property AnalW1() As String
      Get
        Return _analW1
      End Get
    End Property
    Public ReadOnly Property AnalW2() As String
      Get
        Return _analW2
      End Get
    End Property
    Public ReadOnly Property AnalW3() As String
      Get
        Return _analW3
      End Get
    End Property
    Public ReadOnly Property AnalW4() As String
      Get
        Return _analW4
      End Get
    End Property
    Public ReadOnly Property AnalW5() As String
      Get
        Return _analW5
      End Get
    End Property
    Public ReadOnly Property AnalW6() As String
      Get
        Return _analW6
      End Get
    End Property
    Public ReadOnly Property AnalW7() As String
      Get
        Return _analW7
      End Get
    End Property
    Public ReadOnly Property AnalW8() As String
      Get
        Return _analW8
      End Get
    End Property
    Public ReadOnly Property AnalW9() As String
      Get
        Return _analW9
      End Get
    End Property

#End Region

#Region " ID & Name "

    ''' <summary>
    ''' Builds the identity from the trimmed PoNo, a colon, then PoLine padded to five digits. For
    ''' example, PoNo " PO1 " with PoLine 42 gives "PO1:00042"; lines above 99999 print in full.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
      Return String.Format("{0}:{1:00000}", _poNo.Trim, _poLine)
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo

      ' The second branch takes the text before the first colon and the first branch takes each
      ' run that follows a colon, so "PO1:00042" yields the matches "PO1" and "00042".
      Dim pattern As String = "(?<=[\:])[^\:]*|^[^\:]*"
      ' The argument is compared through its string form, so it must look like GetIdValue output.
      ' A value with no colon produces only one match, and reading the second match fails.
      Dim idStr As String = IDObject.ToString()
      Dim mc As MatchCollection = Regex.Matches(idStr, pattern)
      Dim _groupId As String = mc.Item(0).Value.Trim
      ' The line part is converted to Integer, so "00042" and "42" compare as equal; a non-numeric
      ' line part fails at this conversion.
      Dim _categId As Integer = mc.Item(1).Value.Trim

      ' Orders first by trimmed PoNo using VB string comparison, then by line number. Trimming
      ' keeps space-padded keys in line with the trimmed identity string.
      If _poNo.Trim < _groupId Then
        Return -1
      ElseIf _poNo.Trim > _groupId Then
        Return 1
      Else
        If _poLine < _categId Then
          Return -1
        ElseIf _poLine > _categId Then
          Return 1
        Else
          Return 0
        End If
      End If

    End Function

    Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
      Get
        Return _poNo
      End Get
    End Property

    ''' <summary>
    ''' Returns the line number converted to its string form for the IInfo lookup value.
    ''' </summary>
    Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
      Get
        Return _poLine
      End Get
    End Property

    Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
      Get
        Return _descriptn
      End Get
    End Property

#End Region

#Region " Cache Invalidation "


    ''' <summary>
    ''' Delegates to the class-level CMMInfoList.InvalidateCache; nothing about this instance is
    ''' passed along.
    ''' </summary>
    Public Overloads Sub InvalidateCache()
      CMMInfoList.InvalidateCache()
    End Sub


#End Region

#Region " Business Rules "

    ''' <summary>
    ''' Runs the period rule before the date rule, so when both are closed the period rule is the
    ''' one raised first.
    ''' </summary>
    Public Sub CheckOpenTimeBeforeEditing()
      CheckOpenPeriodBeforeEditing()
      CheckOpenDateBeforeEditing()
    End Sub
    Private Sub CheckOpenPeriodBeforeEditing()
      If Not LDInfo.ContainsValidPeriod(_period) Then
        ' The PERIODNOTOPEN resource text is formatted with the period text as its {0} argument.
        ExceptionThower.BusinessRuleStop(String.Format(SatResourceProxy.ResStr("PERIODNOTOPEN"), _period.Text))
      End If
    End Sub
    Private Sub CheckOpenDateBeforeEditing()
      If Not LDInfo.ContainsValidDate(_transDate) Then
        ' Here the resource key is the message text itself, with {0} filled by the transaction
        ' date text.
        ExceptionThower.BusinessRuleStop(String.Format(SatResourceProxy.ResStr("Date {0} is not in the range of open date"), _transDate.Text))
      End If
    End Sub

#End Region

#Region " Get Data "

    ''' <summary>
    ''' Row factory; all field loading happens in the constructor that takes the reader.
    ''' </summary>
    Friend Shared Function GetCMMInfo(ByVal dr As Csla.Data.SafeDataReader) As CMMInfo
      Return New CMMInfo(dr)
    End Function

    ''' <summary>
    ''' Builds a placeholder that carries only the key, with every other field left at its default.
    ''' With both arguments omitted, its identity is ":00000".
    ''' </summary>
    Friend Shared Function EmptyCMMInfo(Optional ByVal pPoNo As String = "",
                                        Optional ByVal pPoLine As Integer = 0) As CMMInfo
      Dim emptyCMM As CMMInfo = New CMMInfo()
      With emptyCMM
        ._poNo = pPoNo
        ._poLine = pPoLine
      End With
      Return emptyCMM
    End Function

#End Region

#Region " ILockable Implementation "

    ''' <summary>
    ''' _cu holds the lock owner as it stands after the last LOCK call, and _lockClass is handed to
    ''' LOCK alongside it; both start as Nothing.
    ''' </summary>
    Private _cu As Object
    Private _lockClass As Object


    ''' <summary>
    ''' Reports locked only when LOCK says the WBS id is locked and the recorded owner is non-empty
    ''' and differs from the current user. A lock held by the caller therefore reads as unlocked.
    ''' </summary>
    Public Function isLocked() As Boolean Implements ILockable.isLocked
      If LOCK.IsLockedByID(_wbsId, _lockClass, _cu) AndAlso _cu <> [Context].velvatixContext.CurrentUserCode AndAlso Not String.IsNullOrEmpty(_cu) Then Return True
      Return False
    End Function

    ''' <summary>
    ''' Returns the owner held in _cu, which stays Nothing until isLocked or LockMe has run.
    ''' </summary>
    Public Function isLockedBy() As String Implements ILockable.isLockedBy
      Return _cu
    End Function

    ''' <summary>
    ''' Family locking is not done here; both family members return False.
    ''' </summary>
    Public Function isLockedsomeWhereInFamily() As Boolean Implements ILockable.isLockedsomeWhereInFamily
      Return False
    End Function

    ''' <summary>
    ''' Names the owner recorded by the last lock call, so call isLocked first for a current name.
    ''' </summary>
    Public Function LockingMessage() As String Implements ILockable.LockingMessage
      Dim _msg As String = String.Format("Commitment Line has been locked by {0}", _cu)
      Return _msg
    End Function

    Public Function LockMe() As Boolean Implements ILockable.LockMe
      ' Locks by the WBS id, not by the PoNo/PoLine key, and passes _cu and _lockClass to LOCK as
      ' in isLocked.
      Return LOCK.LockObjectById(_wbsId, _lockClass, _cu)
    End Function

    Public Function LockMyFamily() As Boolean Implements ILockable.LockMyFamily
      Return False
    End Function

#End Region

#Region " Level "

    ''' <summary>
    ''' Fills Level0 to Level9 with cumulative prefixes of the WBS id. Each step appends the next
    ''' Root to the previous level with a dot, and the step whose remainder has no family appends
    ''' the remainder itself and stops. For an id that Root and Child split into X, Y and Z, the
    ''' levels become X, X.Y and X.Y.Z, and Level3 onward stay Nothing.
    ''' </summary>
    Friend Sub ParseLevel()

      Dim tmp As String = _wbsId

      ' An id with no family is a single level and is stored whole in _l0.
      If tmp.hasFamily Then
        _l0 = tmp.Root
        tmp = tmp.Child
      Else
        _l0 = tmp
        Exit Sub
      End If

      If tmp.hasFamily Then
        _l1 = String.Format("{0}.{1}", _l0, tmp.Root)
        tmp = tmp.Child
      Else
        _l1 = String.Format("{0}.{1}", _l0, tmp)
        Exit Sub
      End If

      If tmp.hasFamily Then
        _l2 = String.Format("{0}.{1}", _l1, tmp.Root)
        tmp = tmp.Child
      Else
        _l2 = String.Format("{0}.{1}", _l1, tmp)
        Exit Sub
      End If

      If tmp.hasFamily Then
        _l3 = String.Format("{0}.{1}", _l2, tmp.Root)
        tmp = tmp.Child
      Else
        _l3 = String.Format("{0}.{1}", _l2, tmp)
        Exit Sub
      End If

      If tmp.hasFamily Then
        _l4 = String.Format("{0}.{1}", _l3, tmp.Root)
        tmp = tmp.Child
      Else
        _l4 = String.Format("{0}.{1}", _l3, tmp)
        Exit Sub
      End If

      If tmp.hasFamily Then
        _l5 = String.Format("{0}.{1}", _l4, tmp.Root)
        tmp = tmp.Child
      Else
        _l5 = String.Format("{0}.{1}", _l4, tmp)
        Exit Sub
      End If

      If tmp.hasFamily Then
        _l6 = String.Format("{0}.{1}", _l5, tmp.Root)
        tmp = tmp.Child
      Else
        _l6 = String.Format("{0}.{1}", _l5, tmp)
        Exit Sub
      End If

      If tmp.hasFamily Then
        _l7 = String.Format("{0}.{1}", _l6, tmp.Root)
        tmp = tmp.Child
      Else
        _l7 = String.Format("{0}.{1}", _l6, tmp)
        Exit Sub
      End If

      If tmp.hasFamily Then
        _l8 = String.Format("{0}.{1}", _l7, tmp.Root)
        tmp = tmp.Child
      Else
        _l8 = String.Format("{0}.{1}", _l7, tmp)
        Exit Sub
      End If

      ' This is the tenth and last level; if the remainder still has family, everything after its
      ' Root is dropped.
      If tmp.hasFamily Then
        _l9 = String.Format("{0}.{1}", _l8, tmp.Root)
        tmp = tmp.Child
      Else
        _l9 = String.Format("{0}.{1}", _l8, tmp)
        Exit Sub
      End If

    End Sub

    ''' <summary>
    ''' The level fields are Object and are converted to String by the Level properties; they remain
    ''' Nothing until ParseLevel runs.
    ''' </summary>
    Private _l0 As Object
    Private _l1 As Object
    Private _l2 As Object
    Private _l3 As Object
    Private _l4 As Object
    Private _l5 As Object
    Private _l6 As Object
    Private _l7 As Object
    Private _l8 As Object
    Private _l9 As Object
    Public ReadOnly Property Level0() As String
      Get
        Return _l0
      End Get
    End Property
    Public ReadOnly Property Level1() As String
      Get
        Return _l1
      End Get
    End Property
    Public ReadOnly Property Level2() As String
      Get
        Return _l2
      End Get
    End Property
    Public ReadOnly Property Level3() As String
      Get
        Return _l3
      End Get
    End Property
    Public ReadOnly Property Level4() As String
      Get
        Return _l4
      End Get
    End Property
    Public ReadOnly Property Level5() As String
      Get
        Return _l5
      End Get
    End Property
    Public ReadOnly Property Level6() As String
      Get
        Return _l6
      End Get
    End Property
    Public ReadOnly Property Level7() As String
      Get
        Return _l7
      End Get
    End Property
    Public ReadOnly Property Level8() As String
      Get
        Return _l8
      End Get
    End Property
    Public ReadOnly Property Level9() As String
      Get
        Return _l9
      End Get
    End Property

#End Region

  End Class

End Namespace

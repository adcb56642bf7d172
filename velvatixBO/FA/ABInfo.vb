' Holds one asset's record for one budget as a read-only CSLA object. The private constructor
' fills it from an SSRFFBR row through GetABInfo, and EmptyABInfo builds a blank placeholder that
' carries only a code and a budget. The identity is the asset code and the budget joined by a
' colon, and CompareTo parses that same "code:budget" text back apart. LiveStatus turns the
' disposed flag and the status letter into an AssetStatus, and Depreciable builds on it. isLocked
' combines these with the matching ARInfo from ARInfoList, while the other lock members return
' fixed values.
Imports Csla
Imports System.Text.RegularExpressions

Namespace FA
<Serializable()> Public Class ABInfo : Inherits ReadOnlyBase(Of ABInfo) : Implements IComparable, velvatix.Helper.IInfo, velvatix.BO.ILockable, IAssetInfo
    Private _assetCode As String = String.Empty
    Private _budget As String = String.Empty
    Private _lookup As String = String.Empty
    ''' <summary>
    ''' Unlike most fields this one is Friend, so other code in the assembly can assign it even
    ''' though the object is read-only. The row constructor never sets _name, so Name and
    ''' Description stay empty unless such code fills it.
    ''' </summary>
    Friend _name As String = String.Empty
    Private _updated As String = String.Empty
    ''' <summary>
    ''' Friend so assembly code can change the status letter after loading. Both LiveStatus and
    ''' isLocked read it again on every call.
    ''' </summary>
    Friend _status As String = String.Empty
    Private _startPerd As String = String.Empty
    Private _endPerd As String = String.Empty
    Private _lastPerd As String = String.Empty
    Private _dispPerd As String = String.Empty
    Private _bsAc As String = String.Empty
    Private _plAc As String = String.Empty
    Private _disposed As String = String.Empty
    Private _transPres As String = String.Empty
    Private _lastTrans As String = String.Empty
    Private _baseGross As Decimal
    Private _baseDep As Decimal
    Private _baseNet As Decimal
    Private _baseMeth As String = String.Empty
    Private _basePerc As Decimal
    Private _baseFinal As Decimal
    Private _tableCode As String = String.Empty
    Private _tableCol As String = String.Empty
    Private _convCode As String = String.Empty
    Private _otherGros As Decimal
    Private _otherDep As Decimal
    Private _otherNet As Decimal
    Private _otherMeth As String = String.Empty
    Private _otherPerc As Decimal
    Private _otherFinl As Decimal
    Private _otherCode As String = String.Empty
    Private _otherCol As String = String.Empty
    Private _fvOver As String = String.Empty
    Private _baseDays1stPd As Integer
    Private _baseActiveDays As Integer
    Private _otherDays1stPd As Integer
    Private _otherActiveDays As Integer
    Private _lastDepAm As Decimal
    Private _lastDepOAm As Decimal
    Private _basePostFinVal As Decimal
    Private _otherPostFinVal As Decimal
    ''' <summary>
    ''' The ten analysis fields are Friend and are not copied by the row constructor, so they stay
    ''' empty unless other assembly code assigns them.
    ''' </summary>
    Friend _analF0 As String = String.Empty
    Friend _analF1 As String = String.Empty
    Friend _analF2 As String = String.Empty
    Friend _analF3 As String = String.Empty
    Friend _analF4 As String = String.Empty
    Friend _analF5 As String = String.Empty
    Friend _analF6 As String = String.Empty
    Friend _analF7 As String = String.Empty
    Friend _analF8 As String = String.Empty
    Friend _analF9 As String = String.Empty
    ''' <summary>
    ''' When True, isLocked takes the disposal branch, which only checks the "D" status of this
    ''' record and its ARInfo. The depreciation checks are skipped in that case.
    ''' </summary>
    Friend _DisposeInprogress As Boolean = False

    ''' <summary>
    ''' Satisfies IAssetInfo.Code privately, so callers only reach it through that interface. It
    ''' returns the same _assetCode as the public IInfo Code property.
    ''' </summary>
    Private ReadOnly Property AssetInfoCode As String Implements IAssetInfo.Code
        Get
            Return _assetCode
        End Get
    End Property
    Public ReadOnly Property Budget() As String
        Get
            Return _budget
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property
    Public ReadOnly Property Updated() As String
        Get
            Return _updated
        End Get
    End Property
    Public ReadOnly Property Status() As String
        Get
            Return _status
        End Get
    End Property
    Public ReadOnly Property StartPerd() As String
        Get
            Return _startPerd
        End Get
    End Property
    ''' <summary>
    ''' Builds a new SmartPeriod from the stored period text on every call, so repeated calls never
    ''' share one instance. SEndPerd and SDispPerd work the same way.
    ''' </summary>
    Public Function SStartPerd() As velvatix.Helper.SmartPeriod
        Return New velvatix.Helper.SmartPeriod(_startPerd)
    End Function
    Public ReadOnly Property EndPerd() As String
        Get
            Return _endPerd
        End Get
    End Property
    Public Function SEndPerd() As velvatix.Helper.SmartPeriod
        Return New velvatix.Helper.SmartPeriod(_endPerd)
    End Function
    Public ReadOnly Property LastPerd() As String
        Get
            Return _lastPerd
        End Get
    End Property
    Public ReadOnly Property DispPerd() As String
        Get
            Return _dispPerd
        End Get
    End Property
    Public Function SDispPerd() As velvatix.Helper.SmartPeriod
        Return New velvatix.Helper.SmartPeriod(_dispPerd)
    End Function
    Public ReadOnly Property BsAc() As String
        Get
            Return _bsAc
        End Get
    End Property
    Public ReadOnly Property PlAc() As String
        Get
            Return _plAc
        End Get
    End Property
    Public ReadOnly Property Disposed() As String
        Get
            Return _disposed
        End Get
    End Property
    Public ReadOnly Property TransPres() As String
        Get
            Return _transPres
        End Get
    End Property
    Public ReadOnly Property LastTrans() As String
        Get
            Return _lastTrans
        End Get
    End Property
    Public ReadOnly Property BaseGross() As Decimal
        Get
            Return _baseGross
        End Get
    End Property
    Public ReadOnly Property BaseDep() As Decimal
        Get
            Return _baseDep
        End Get
    End Property
    Public ReadOnly Property BaseNet() As Decimal
        Get
            Return _baseNet
        End Get
    End Property
    Public ReadOnly Property BaseMeth() As String
        Get
            Return _baseMeth
        End Get
    End Property
    Public ReadOnly Property BasePerc() As Decimal
        Get
            Return _basePerc
        End Get
    End Property
    Public ReadOnly Property BaseFinal() As Decimal
        Get
            Return _baseFinal
        End Get
    End Property
    Public ReadOnly Property TableCode() As String
        Get
            Return _tableCode
        End Get
    End Property
    Public ReadOnly Property TableCol() As String
        Get
            Return _tableCol
        End Get
    End Property
    Public ReadOnly Property ConvCode() As String
        Get
            Return _convCode
        End Get
    End Property
    Public ReadOnly Property OtherGros() As Decimal
        Get
            Return _otherGros
        End Get
    End Property
    Public ReadOnly Property OtherDep() As Decimal
        Get
            Return _otherDep
        End Get
    End Property
    Public ReadOnly Property OtherNet() As Decimal
        Get
            Return _otherNet
        End Get
    End Property
    Public ReadOnly Property OtherMeth() As String
        Get
            Return _otherMeth
        End Get
    End Property
    Public ReadOnly Property OtherPerc() As Decimal
        Get
            Return _otherPerc
        End Get
    End Property
    Public ReadOnly Property OtherFinl() As Decimal
        Get
            Return _otherFinl
        End Get
    End Property
    Public ReadOnly Property OtherCode() As String
        Get
            Return _otherCode
        End Get
    End Property
    Public ReadOnly Property OtherCol() As String
        Get
            Return _otherCol
        End Get
    End Property
    Public ReadOnly Property FvOver() As String
        Get
            Return _fvOver
        End Get
    End Property
    Public ReadOnly Property BaseDays1stPd() As Integer
        Get
            Return _baseDays1stPd
        End Get
    End Property
    Public ReadOnly Property BaseActiveDays() As Integer
        Get
            Return _baseActiveDays
        End Get
    End Property
    Public ReadOnly Property OtherDays1stPd() As Integer
        Get
            Return _otherDays1stPd
        End Get
    End Property
    Public ReadOnly Property OtherActiveDays() As Integer
        Get
            Return _otherActiveDays
        End Get
    End Property
    Public ReadOnly Property LastDepAm() As Decimal
        Get
            Return _lastDepAm
        End Get
    End Property
    Public ReadOnly Property LastDepOAm() As Decimal
        Get
            Return _lastDepOAm
        End Get
    End Property
    Public ReadOnly Property BasePostFinVal() As Decimal
        Get
            Return _basePostFinVal
        End Get
    End Property
    Public ReadOnly Property OtherPostFinVal() As Decimal
        Get
            Return _otherPostFinVal
        End Get
    End Property
    Public ReadOnly Property AnalF0() As String
        Get
            Return _analF0
        End Get
    End Property
    Public ReadOnly Property AnalF1() As String
        Get
            Return _analF1
        End Get
    End Property
    Public ReadOnly Property AnalF2() As String
        Get
            Return _analF2
        End Get
    End Property
    Public ReadOnly Property AnalF3() As String
        Get
            Return _analF3
        End Get
    End Property
    Public ReadOnly Property AnalF4() As String
        Get
            Return _analF4
        End Get
    End Property
    Public ReadOnly Property AnalF5() As String
        Get
            Return _analF5
        End Get
    End Property
    Public ReadOnly Property AnalF6() As String
        Get
            Return _analF6
        End Get
    End Property
    Public ReadOnly Property AnalF7() As String
        Get
            Return _analF7
        End Get
    End Property
    Public ReadOnly Property AnalF8() As String
        Get
            Return _analF8
        End Get
    End Property
    Public ReadOnly Property AnalF9() As String
        Get
            Return _analF9
        End Get
    End Property
    Protected Overrides Function GetIdValue() As Object
        ' The ID is the trimmed code and budget joined by a colon, so "A100 " with budget "B1"
        ' gives "A100:B1". CSLA uses this value for equality, and CompareTo expects the same
        ' shape.
        Return String.Format("{0}:{1}", _assetCode.Trim, _budget.Trim) 'UNIQUE
    End Function
    ''' <summary>
    ''' Orders by asset code first, then by budget, against any object whose ToString yields
    ''' "code:budget" text, such as the value GetIdValue produces.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim pIDObject As String = IDObject.ToString
        ' The pattern matches either the text from the start up to the first colon, or the text
        ' after a colon up to the next one. "A100:B1" gives the matches "A100" and "B1". Text
        ' without a colon yields a single match, so reading Item(1) then throws
        ' ArgumentOutOfRangeException. With more colons, only the first two parts are used.
        Dim MCodeColl As MatchCollection = Regex.Matches(pIDObject, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim pCode As String = MCodeColl.Item(0).Value.Trim
        Dim pBudget As String = MCodeColl.Item(1).Value.Trim
        ' The < and > string operators follow the project's Option Compare setting, so whether
        ' case matters depends on that setting. Both sides are trimmed first, so trailing spaces
        ' never change the order.
        If _assetCode.Trim < pCode Then
            Return -1
        ElseIf _assetCode.Trim > pCode Then
            Return 1
        Else
            If _budget.Trim < pBudget Then
                Return -1
            ElseIf _budget.Trim > pBudget Then
                Return 1
            Else
                Return 0
            End If
        End If
    End Function
    Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
        Get
            Return _assetCode
        End Get
    End Property
    Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
        Get
            Return _lookup
        End Get
    End Property
    Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
        Get
            Return _name
        End Get
    End Property
    ''' <summary>
    ''' Clears the shared cache held by ABInfoList rather than anything in this instance, so every
    ''' later list lookup reloads the data.
    ''' </summary>
    Public Sub InvalidateCache()
        ABInfoList.InvalidateCache()
    End Sub
    Friend Shared Function GetABInfo(ByVal dr As SSRFFBR) As ABInfo
        Return New ABInfo(dr)
    End Function
    ''' <summary>
    ''' Builds a placeholder whose other strings are empty and whose numbers are zero. Because
    ''' _startPerd is empty, Depreciable returns False, and isLocked therefore reports it as locked
    ''' unless a disposal is in progress.
    ''' </summary>
    Friend Shared Function EmptyABInfo(Optional ByVal pAssetCode As String = "", Optional ByVal pBudget As String = "") As ABInfo
        Return New ABInfo With {._assetCode = pAssetCode, ._budget = pBudget}
    End Function
    ''' <summary>
    ''' Every string column is trimmed on the way in, so later comparisons against "Y", "D" or "S"
    ''' see no padding. Numeric columns are copied as they are.
    ''' </summary>
    Private Sub New(ByVal _AB As SSRFFBR)
        _assetCode = _AB.ASSET_CODE.Trim
        _budget = _AB.BUDGET.Trim
        _lookup = _AB.LOOKUP.Trim
        _updated = _AB.UPDATED.Trim
        _status = _AB.STATUS.Trim
        _startPerd = _AB.START_PERD.Trim
        _endPerd = _AB.END_PERD.Trim
        _lastPerd = _AB.LAST_PERD.Trim
        _dispPerd = _AB.DISP_PERD.Trim
        _bsAc = _AB.BS_AC.Trim
        _plAc = _AB.PL_AC.Trim
        _disposed = _AB.DISPOSED.Trim
        _transPres = _AB.TRANS_PRES.Trim
        _lastTrans = _AB.LAST_TRANS.Trim
        _baseGross = _AB.BASE_GROSS
        _baseDep = _AB.BASE_DEP
        _baseNet = _AB.BASE_NET
        _baseMeth = _AB.BASE_METH.Trim
        _basePerc = _AB.BASE_PERC
        _baseFinal = _AB.BASE_FINAL
        _tableCode = _AB.TABLE_CODE.Trim
        _tableCol = _AB.TABLE_COL.Trim
        _convCode = _AB.CONV_CODE.Trim
        _otherGros = _AB.OTHER_GROS
        _otherDep = _AB.OTHER_DEP
        _otherNet = _AB.OTHER_NET
        _otherMeth = _AB.OTHER_METH.Trim
        _otherPerc = _AB.OTHER_PERC
        _otherFinl = _AB.OTHER_FINL
        _otherCode = _AB.OTHER_CODE.Trim
        _otherCol = _AB.OTHER_COL.Trim
        _fvOver = _AB.FV_OVER.Trim
        _baseDays1stPd = _AB.BASE_DAYS_1ST_PD
        _baseActiveDays = _AB.BASE_ACTIVE_DAYS
        _otherDays1stPd = _AB.OTHER_DAYS_1ST_PD
        _otherActiveDays = _AB.OTHER_ACTIVE_DAYS
        _lastDepAm = _AB.LAST_DEP_AM
        _lastDepOAm = _AB.LAST_DEP_O_AM
        _basePostFinVal = _AB.BASE_POST_FIN_VAL
        _otherPostFinVal = _AB.OTHER_POST_FIN_VAL
    End Sub
    ''' <summary>
    ''' Parameterless constructor that the object initializer in EmptyABInfo needs.
    ''' </summary>
    Private Sub New()
    End Sub
    Public ReadOnly Property LiveStatus() As AssetStatus
        Get
            ' The disposed flag takes precedence over the status letter, and both are trimmed and
            ' upper-cased first. For example, disposed "y" with status "S" gives Disposed. Status
            ' "d" gives MarkDisposal, "S" gives Suspended, and any other value, including empty,
            ' gives Working.
            Return If( _
            _disposed.Trim.ToUpper = "Y", AssetStatus.Disposed, _
            If(_status.Trim.ToUpper = "D", AssetStatus.MarkDisposal, _
            If(_status.Trim.ToUpper = "S", AssetStatus.Suspended, AssetStatus.Working)))
        End Get
    End Property
    ''' <summary>
    ''' True only when a code and a start period exist, LiveStatus is Working, and there is an end
    ''' period or a nonzero base percentage.
    ''' </summary>
    Public ReadOnly Property Depreciable() As Boolean
        Get
            If String.IsNullOrEmpty(_assetCode) Then Return False
            If String.IsNullOrEmpty(_startPerd) Then Return False
            If LiveStatus <> AssetStatus.Working Then Return False
            ' Either condition is enough. An empty EndPerd with BasePerc 0 returns False, while an
            ' empty EndPerd with BasePerc 12.5 passes.
            If Not (Not String.IsNullOrEmpty(EndPerd) OrElse _basePerc <> 0) Then Return False
            Return True
        End Get
    End Property
    ''' <summary>
    ''' A disposed record is always locked. During a disposal, the record is unlocked only when both
    ''' its own status and the ARInfo status are "D". Otherwise it is unlocked only when both this
    ''' record and the ARInfo for the same code are depreciable. The comparisons ignore case.
    ''' </summary>
    Public Function isLocked() As Boolean Implements velvatix.BO.ILockable.isLocked
        If Disposed.Equals("Y", StringComparison.OrdinalIgnoreCase) Then Return True
        If _DisposeInprogress Then
            If Not _status.Equals("D", StringComparison.OrdinalIgnoreCase) Then Return True
            Dim infoAR As ARInfo = Nothing
            ' Looks up the ARInfo by asset code and reads its Status right away, so this relies on
            ' GetARInfo returning an object for every code that reaches here.
            infoAR = ARInfoList.GetARInfo(_assetCode)
            Return Not infoAR.Status.Equals("D", StringComparison.OrdinalIgnoreCase)
        Else
            ' Checking Depreciable first avoids the ARInfoList lookup whenever this record alone
            ' already decides the lock.
            If Not Depreciable Then Return True
            Dim infoAR As ARInfo = Nothing
            infoAR = ARInfoList.GetARInfo(_assetCode)
            Return Not infoAR.Depreciable
        End If
    End Function

    Public Function LockingMessage() As String Implements velvatix.BO.ILockable.LockingMessage
        ' The English sentence is the key passed to ResStr, and its {0} placeholder receives the
        ' asset code after that lookup.
        Return String.Format(velvatix.Helper.SatResourceProxy.ResStr("Asset {0} has been locked. It may be suspended, marked as disposal or disposed"), _assetCode)
    End Function

    Public Function isLockedBy() As String Implements velvatix.BO.ILockable.isLockedBy
        ' Every lock is attributed to the fixed owner text "SYSTM". No per-user owner is tracked.
        Return "SYSTM"
    End Function

    ''' <summary>
    ''' Family locking is not tracked for this type, so this always returns False, and both LockMe
    ''' and LockMyFamily simply return True without changing any state.
    ''' </summary>
    Public Function isLockedsomeWhereInFamily() As Boolean Implements velvatix.BO.ILockable.isLockedsomeWhereInFamily
        Return False
    End Function
    Public Function LockMe() As Boolean Implements velvatix.BO.ILockable.LockMe
        Return True
    End Function
    Public Function LockMyFamily() As Boolean Implements velvatix.BO.ILockable.LockMyFamily
        Return True
    End Function
End Class
End Namespace

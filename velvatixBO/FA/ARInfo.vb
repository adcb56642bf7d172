' Holds a read-only, serializable snapshot of one asset row, filled once by the private
' constructor from a SafeDataReader; only the Friend dispose-in-progress flag can change after
' that. Flag columns are kept as trimmed strings and become booleans or an AssetStatus only when
' read, while period and date columns are held in SmartPeriod and SmartDate and shown as text.
' LiveStatus feeds Depreciable, and both feed isLocked, so the lock answer rests on the disposed
' flag, the status code, the start and end periods and the base percentage. ExcludeFinalValue
' combines a per-asset override flag with a ledger-wide setting read from LDInfo. Instances come
' only from GetARInfo or EmptyARInfo.
Imports Csla.Data
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.Helper.DataUpdater
Imports velvatix.BO.LA

Namespace FA
''' <summary>
''' Identity comes from the trimmed asset code: GetIdValue returns it for CSLA equality, and
''' CompareTo orders by it, so two instances with the same code count as the same asset.
''' </summary>
<Serializable()> _
Public Class ARInfo
    Inherits Csla.ReadOnlyBase(Of ARInfo)
    Implements velvatix.Helper.IInfo, IComparable, velvatix.BO.FA.ILockable, velvatix.BO.FA.IAssetInfo

#Region " Business Methods "

    Private _assetCode As String = String.Empty
    ''' <summary>
    ''' Marks AssetCode as the key field, not an identity column, for designers and data-binding
    ''' tools that read this attribute.
    ''' </summary>
    <System.ComponentModel.DataObjectFieldAttribute(True, False)> _
    Public ReadOnly Property AssetCode() As String
        Get
            Return _assetCode
        End Get
    End Property

    ''' <summary>
    ''' Returns the same field as AssetCode so that one property can satisfy the Code member of both
    ''' interfaces.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements velvatix.BO.FA.IAssetInfo.Code, velvatix.Helper.IInfo.Code
        Get
            Return _assetCode
        End Get
    End Property
    Private _lookup As String = String.Empty
    Public ReadOnly Property LookUp() As String
        Get
            Return _lookup
        End Get
    End Property

    Private _updated As New SmartDate
    ''' <summary>
    ''' Exposed as the SmartDate text, so an empty UPDATED column reads back as an empty string and
    ''' not as a date.
    ''' </summary>
    Public ReadOnly Property Updated() As String
        Get
            Return _updated.Text
        End Get
    End Property

    Private _name As String = String.Empty
    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property

    ''' <summary>
    ''' Description and Name both return _name; EmptyARInfo puts its no-data text here, so either
    ''' property shows it.
    ''' </summary>
    Public ReadOnly Property Description() As String
        Get
            Return _name
        End Get
    End Property

    Private _status As String = String.Empty
    Public ReadOnly Property Status() As String
        Get
            Return _status
        End Get
    End Property

    Private _startPerd As New SmartPeriod
    Public ReadOnly Property StartPerd() As String
        Get
            Return _startPerd.Text
        End Get
    End Property
    ''' <summary>
    ''' Gives callers the SmartPeriod value for period work, where StartPerd only gives its text.
    ''' </summary>
    Public Function SStartPerd() As SmartPeriod
        Return _startPerd
    End Function

    Private _endPerd As New SmartPeriod
    Public ReadOnly Property EndPerd() As String
        Get
            Return _endPerd.Text
        End Get
    End Property
    Private _lastPerd As New SmartPeriod
    Public ReadOnly Property LastPerd() As String
        Get
            Return _lastPerd.Text
        End Get
    End Property
    Private _dispPerd As New SmartPeriod
    Public ReadOnly Property DispPerd() As String
        Get
            Return _dispPerd.Text
        End Get
    End Property
    Public Function SDispPerd() As SmartPeriod
        Return _dispPerd
    End Function

    Public Function SEndPerd() As SmartPeriod
        Return _endPerd
    End Function

    Private _bsAc As String = String.Empty
    Public ReadOnly Property BsAc() As String
        Get
            Return _bsAc
        End Get
    End Property
    Private _plAc As String = String.Empty
    Public ReadOnly Property PlAc() As String
        Get
            Return _plAc
        End Get
    End Property
    ''' <summary>
    ''' Only a trimmed, case-insensitive "Y" counts as disposed, both here in LiveStatus and in
    ''' isLocked.
    ''' </summary>
    Private _disposed As String = String.Empty
    Public ReadOnly Property Disposed() As String
        Get
            Return _disposed
        End Get
    End Property
    Private _transPres As String = String.Empty
    Public ReadOnly Property TransPres() As Boolean
        Get
            ' Any case and padding of Y gives True, so " y " is True, while "N", empty or any
            ' other letter gives False.
            Return (_transPres.Trim.ToUpper = "Y")
        End Get
    End Property
    Private _lastTrans As String = String.Empty
    Public ReadOnly Property LastTrans() As String
        Get
            Return _lastTrans
        End Get
    End Property
    ''' <summary>
    ''' The Base and Other fields form two parallel sets of the same kinds of figures (gross, dep,
    ''' net, method, percentage, final, code, column, days, last amount, post-final value), each
    ''' read from its own column.
    ''' </summary>
    Private _baseGross As Decimal = 0
    Public ReadOnly Property BaseGross() As Decimal
        Get
            Return _baseGross
        End Get
    End Property
    Private _baseDep As Decimal = 0
    Public ReadOnly Property BaseDep() As Decimal
        Get
            Return _baseDep
        End Get
    End Property
    Private _baseNet As Decimal = 0
    Public ReadOnly Property BaseNet() As Decimal
        Get
            Return _baseNet
        End Get
    End Property
    Private _baseMeth As String = String.Empty
    Public ReadOnly Property BaseMeth() As String
        Get
            Return _baseMeth
        End Get
    End Property
    ''' <summary>
    ''' A zero base percentage together with an empty end period makes Depreciable return False.
    ''' </summary>
    Private _basePerc As Decimal = 0
    Public ReadOnly Property BasePerc() As Decimal Implements velvatix.BO.FA.IAssetInfo.BasePerc
        Get
            Return _basePerc
        End Get
    End Property
    Private _baseFinal As Decimal = 0
    Public ReadOnly Property BaseFinal() As Decimal
        Get
            Return _baseFinal
        End Get
    End Property
    Private _tableCode As String = String.Empty
    Public ReadOnly Property TableCode() As String
        Get
            Return _tableCode
        End Get
    End Property
    Private _tableCol As String = String.Empty
    Public ReadOnly Property TableCol() As String
        Get
            Return _tableCol
        End Get
    End Property
    Private _convCode As String = String.Empty
    Public ReadOnly Property ConvCode() As String
        Get
            Return _convCode
        End Get
    End Property
    Private _otherGros As Decimal = 0
    Public ReadOnly Property OtherGros() As Decimal
        Get
            Return _otherGros
        End Get
    End Property
    Private _otherDep As Decimal = 0
    Public ReadOnly Property OtherDep() As Decimal
        Get
            Return _otherDep
        End Get
    End Property
    Private _otherNet As Decimal = 0
    Public ReadOnly Property OtherNet() As Decimal
        Get
            Return _otherNet
        End Get
    End Property
    Private _otherMeth As String = String.Empty
    Public ReadOnly Property OtherMeth() As String
        Get
            Return _otherMeth
        End Get
    End Property
    Private _otherPerc As Decimal = 0
    Public ReadOnly Property OtherPerc() As Decimal
        Get
            Return _otherPerc
        End Get
    End Property
    Private _otherFinl As Decimal = 0
    Public ReadOnly Property OtherFinl() As Decimal
        Get
            Return _otherFinl
        End Get
    End Property
    Private _otherCode As String = String.Empty
    Public ReadOnly Property OtherCode() As String
        Get
            Return _otherCode
        End Get
    End Property
    Private _otherCol As String = String.Empty
    Public ReadOnly Property OtherCol() As String
        Get
            Return _otherCol
        End Get
    End Property
    ''' <summary>
    ''' Ten free analysis columns, each trimmed on load and passed through unchanged.
    ''' </summary>
    Private _analF0 As String = String.Empty
    Public ReadOnly Property AnalF0() As String
        Get
            Return _analF0
        End Get
    End Property
    Private _analF1 As String = String.Empty
    Public ReadOnly Property AnalF1() As String
        Get
            Return _analF1
        End Get
    End Property
    Private _analF2 As String = String.Empty
    Public ReadOnly Property AnalF2() As String
        Get
            Return _analF2
        End Get
    End Property
    Private _analF3 As String = String.Empty
    Public ReadOnly Property AnalF3() As String
        Get
            Return _analF3
        End Get
    End Property
    Private _analF4 As String = String.Empty
    Public ReadOnly Property AnalF4() As String
        Get
            Return _analF4
        End Get
    End Property
    Private _analF5 As String = String.Empty
    Public ReadOnly Property AnalF5() As String
        Get
            Return _analF5
        End Get
    End Property
    Private _analF6 As String = String.Empty
    Public ReadOnly Property AnalF6() As String
        Get
            Return _analF6
        End Get
    End Property
    Private _analF7 As String = String.Empty
    Public ReadOnly Property AnalF7() As String
        Get
            Return _analF7
        End Get
    End Property
    Private _analF8 As String = String.Empty
    Public ReadOnly Property AnalF8() As String
        Get
            Return _analF8
        End Get
    End Property
    Private _analF9 As String = String.Empty
    Public ReadOnly Property AnalF9() As String
        Get
            Return _analF9
        End Get
    End Property
    Private _fvOver As String = String.Empty
    ''' <summary>
    ''' When True, ExcludeFinalValue flips the ledger-wide setting for this asset only.
    ''' </summary>
    Public ReadOnly Property FvOver() As Boolean
        Get
            Return (_fvOver.Trim.ToUpper = "Y")
        End Get
    End Property
    ''' <summary>
    ''' Nothing on an Integer is 0; the constructor always overwrites it, so 0 survives only in the
    ''' empty instance.
    ''' </summary>
    Private _baseDays1stPd As Integer = Nothing
    Public ReadOnly Property BaseDays1stPd() As Integer Implements velvatix.BO.FA.IAssetInfo.BaseDays1stPd
        Get
            Return _baseDays1stPd
        End Get
    End Property

    Private _baseActiveDays As Integer = Nothing
    Public ReadOnly Property BaseActiveDays() As Integer Implements velvatix.BO.FA.IAssetInfo.BaseActiveDays
        Get
            Return _baseActiveDays
        End Get
    End Property
    Private _otherDays1stPd As Integer = Nothing
    Public ReadOnly Property OtherDays1stPd() As Integer
        Get
            Return _otherDays1stPd
        End Get
    End Property
    Private _otherActiveDays As Integer = Nothing
    Public ReadOnly Property OtherActiveDays() As Integer
        Get
            Return _otherActiveDays
        End Get
    End Property
    Private _lastDepAm As Decimal = 0
    Public ReadOnly Property LastDepAm() As Decimal
        Get
            Return _lastDepAm
        End Get
    End Property
    Private _lastDepOAm As Decimal = 0
    Public ReadOnly Property LastDepOAm() As Decimal
        Get
            Return _lastDepOAm
        End Get
    End Property

    Private _basePostFinVal As Decimal = 0
    Public ReadOnly Property BasePostFinVal() As Decimal Implements velvatix.BO.FA.IAssetInfo.BasePostFinVal
        Get
            Return _basePostFinVal
        End Get
    End Property
    Private _otherPostFinVal As Decimal = 0
    Public ReadOnly Property OtherPostFinVal() As Decimal Implements velvatix.BO.FA.IAssetInfo.OtherPostFinVal
        Get
            Return _otherPostFinVal
        End Get
    End Property
    Protected Overrides Function GetIdValue() As Object
        Return _assetCode
    End Function
    ''' <summary>
    ''' Compares with VB string operators, so the order follows the project's Option Compare
    ''' setting; a Nothing argument throws on ID.ToString. Example: code "A100" against "B200"
    ''' returns -1, against "A100" returns 0.
    ''' </summary>
    Public Function CompareTo(ByVal ID As Object) As Integer Implements System.IComparable.CompareTo
        If _assetCode < ID.ToString Then Return -1
        If _assetCode > ID.ToString Then Return 1
        Return 0
    End Function

    ''' <summary>
    ''' The checks run in order, so the disposed flag wins over the status code: disposed "Y" with
    ''' status "S" still gives Disposed. Status "D" gives MarkDisposal, "S" gives Suspended, and any
    ''' other value, empty included, gives Working.
    ''' </summary>
    Public ReadOnly Property LiveStatus() As AssetStatus
        Get
            If _disposed.Trim.ToUpper = "Y" Then Return AssetStatus.Disposed
            If _status.Trim.ToUpper = "D" Then Return AssetStatus.MarkDisposal
            If _status.Trim.ToUpper = "S" Then Return AssetStatus.Suspended
            Return AssetStatus.Working

        End Get
    End Property

    ''' <summary>
    ''' An asset is depreciable only with a code, a start period and Working status, and it also
    ''' needs either an end period or a non-zero base percentage. Example: start period set, status
    ''' empty, no end period and base percentage 0 gives False; the same asset with a percentage of
    ''' 5 gives True.
    ''' </summary>
    Public ReadOnly Property Depreciable() As Boolean Implements velvatix.BO.FA.IAssetInfo.Depreciable
        Get
            If String.IsNullOrEmpty(AssetCode) Then Return False
            If String.IsNullOrEmpty(StartPerd) Then Return False
            If LiveStatus <> AssetStatus.Working Then Return False
            If String.IsNullOrEmpty(EndPerd) And _basePerc = 0 Then Return False
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Truth table: override off returns the ledger setting as it is; override on returns its
    ''' opposite, so a ledger value of True with FvOver "Y" gives False.
    ''' </summary>
    Public ReadOnly Property ExcludeFinalValue() As Boolean Implements velvatix.BO.FA.IAssetInfo.ExcludeFinalValue
        Get
            If Not FvOver Then
                Return LDInfo.GetLDInfo.ExcludeFinalValue
            Else
                Return Not LDInfo.GetLDInfo.ExcludeFinalValue
            End If

        End Get
    End Property
#End Region
#Region " Factory Methods "

    ''' <summary>
    ''' Expects the reader to sit on a row that holds every column the constructor reads.
    ''' </summary>
    Friend Shared Function GetARInfo(ByVal dr As SafeDataReader) As ARInfo
        Return New ARInfo(dr)
    End Function
    ''' <summary>
    ''' Builds a placeholder whose only set field is the localized no-data name; with an empty asset
    ''' code it is never depreciable, so isLocked returns True for it unless the dispose flag is
    ''' set.
    ''' </summary>
    Friend Shared Function EmptyARInfo() As ARInfo
        Dim itm As New ARInfo
        itm._name = SatResourceProxy.ResStr("NODATAFOUND")
        Return itm
    End Function


#End Region

#Region " Constructor "

    ''' <summary>
    ''' Every string column is trimmed before it is stored, so comparisons elsewhere never have to
    ''' deal with padding. SafeDataReader returns empty strings and zeros for database nulls, so a
    ''' null column gives an empty period or a zero amount, not an exception.
    ''' </summary>
    Private Sub New(ByVal dr As SafeDataReader)
        _assetCode = dr.GetString("ASSET_CODE").Trim
        _lookup = dr.GetString("LOOKUP").Trim
        _updated.Text = dr.GetString("UPDATED").Trim
        _name = dr.GetString("NAME").Trim
        _status = dr.GetString("STATUS").Trim
        _startPerd.Text = dr.GetString("START_PERD").Trim
        _endPerd.Text = dr.GetString("END_PERD").Trim
        _lastPerd.Text = dr.GetString("LAST_PERD").Trim
        _dispPerd.Text = dr.GetString("DISP_PERD").Trim
        _bsAc = dr.GetString("BS_AC").Trim
        _plAc = dr.GetString("PL_AC").Trim
        _disposed = dr.GetString("DISPOSED").Trim
        _transPres = dr.GetString("TRANS_PRES").Trim
        _lastTrans = dr.GetString("LAST_TRANS").Trim
        _baseGross = dr.GetDecimal("BASE_GROSS")
        _baseDep = dr.GetDecimal("BASE_DEP")
        _baseNet = dr.GetDecimal("BASE_NET")
        _baseMeth = dr.GetString("BASE_METH").Trim
        _basePerc = dr.GetDecimal("BASE_PERC")
        _baseFinal = dr.GetDecimal("BASE_FINAL")
        _tableCode = dr.GetString("TABLE_CODE").Trim
        _tableCol = dr.GetString("TABLE_COL").Trim
        _convCode = dr.GetString("CONV_CODE").Trim
        _otherGros = dr.GetDecimal("OTHER_GROS")
        _otherDep = dr.GetDecimal("OTHER_DEP")
        _otherNet = dr.GetDecimal("OTHER_NET")
        _otherMeth = dr.GetString("OTHER_METH").Trim
        _otherPerc = dr.GetDecimal("OTHER_PERC")
        _otherFinl = dr.GetDecimal("OTHER_FINL")
        _otherCode = dr.GetString("OTHER_CODE").Trim
        _otherCol = dr.GetString("OTHER_COL").Trim
        _analF0 = dr.GetString("ANAL_F0").Trim
        _analF1 = dr.GetString("ANAL_F1").Trim
        _analF2 = dr.GetString("ANAL_F2").Trim
        _analF3 = dr.GetString("ANAL_F3").Trim
        _analF4 = dr.GetString("ANAL_F4").Trim
        _analF5 = dr.GetString("ANAL_F5").Trim
        _analF6 = dr.GetString("ANAL_F6").Trim
        _analF7 = dr.GetString("ANAL_F7").Trim
        _analF8 = dr.GetString("ANAL_F8").Trim
        _analF9 = dr.GetString("ANAL_F9").Trim
        _fvOver = dr.GetString("FV_OVER").Trim
        _baseDays1stPd = dr.GetInt32("BASE_DAYS_1ST_PD")
        _baseActiveDays = dr.GetInt32("BASE_ACTIVE_DAYS")
        _otherDays1stPd = dr.GetInt32("OTHER_DAYS_1ST_PD")
        _otherActiveDays = dr.GetInt32("OTHER_ACTIVE_DAYS")
        _lastDepAm = dr.GetDecimal("LAST_DEP_AM")
        _lastDepOAm = dr.GetDecimal("LAST_DEP_O_AM")
        _basePostFinVal = dr.GetDecimal("BASE_POST_FIN_VAL")
        _otherPostFinVal = dr.GetDecimal("OTHER_POST_FIN_VAL")
    End Sub

    ''' <summary>
    ''' Used only by EmptyARInfo, so every other instance must come from a data row.
    ''' </summary>
    Private Sub New()
        ' Prevent direct creation
    End Sub

#End Region

#Region " cache invalidation "

    ''' <summary>
    ''' Clears the shared list cache held by ARInfoList; this instance keeps its loaded values.
    ''' </summary>
    Public Sub InvalidateCache()
        ARInfoList.InvalidateCache()
    End Sub

#End Region
    ''' <summary>
    ''' Set by friend code while a disposal runs, and changes how isLocked decides.
    ''' </summary>
    Friend _DisposeInprogress As Boolean = False
#Region " ILockable "
    ''' <summary>
    ''' Order matters: a disposed asset is always locked. While a disposal is in progress only
    ''' status "D" unlocks the asset, and Depreciable is not checked, so a suspended asset stays
    ''' locked and one marked for disposal can be processed. Otherwise any asset that is not
    ''' depreciable is locked.
    ''' </summary>
    Public Function isLocked() As Boolean Implements velvatix.BO.FA.IAssetInfo.isLocked
        If Disposed.Equals("Y", StringComparison.OrdinalIgnoreCase) Then Return True

        If _DisposeInprogress Then Return Not _status.Equals("D", StringComparison.OrdinalIgnoreCase)
        Return Not Depreciable
    End Function
    ''' <summary>
    ''' Always reports the fixed owner "SYSTM", because the lock comes from the asset's own state
    ''' and not from a user.
    ''' </summary>
    Public Function isLockedBy() As String Implements velvatix.BO.FA.ILockable.isLockedBy
        Return "SYSTM"
    End Function

    Public Function LockingMessage() As String Implements velvatix.BO.FA.ILockable.LockingMessage
        ' The resource key is the English message itself, with the asset code filled into the {0}
        ' placeholder after lookup.
        Return String.Format(SatResourceProxy.ResStr("Asset {0} has been locked. It may be suspended, marked as disposal or disposed"), _assetCode)
    End Function

    ''' <summary>
    ''' Locks here never spread to related assets, so this always returns False.
    ''' </summary>
    Public Function isLockedsomeWhereInFamily() As Boolean Implements velvatix.BO.FA.ILockable.isLockedsomeWhereInFamily
        Return False
    End Function

    ''' <summary>
    ''' Taking a lock always reports success, since isLocked works it out from the asset's state
    ''' alone.
    ''' </summary>
    Public Function LockMe() As Boolean Implements velvatix.BO.FA.ILockable.LockMe
        Return True
    End Function
    ''' <summary>
    ''' Always reports success for the family as well, which matches isLockedsomeWhereInFamily never
    ''' finding a family lock.
    ''' </summary>
    Public Function LockMyFamily() As Boolean Implements velvatix.BO.FA.ILockable.LockMyFamily
        Return True
    End Function
#End Region
End Class
End Namespace

' Holds one asset register row as an editable CSLA business object. It loads the row by asset code
' through a LINQ data context, exposes the columns as mostly string-typed properties with
' read/write checks and change tracking, and writes the row back through one stored procedure that
' serves both insert and update. Validation combines fixed rules on periods, accounts and
' percentages with rules generated from a class schema. Factory methods build blank, templated,
' fetched or cloned objects. A templated object may leave its final code to be numbered at insert
' time, from the highest matching code already in the table. A shared routine rebuilds the gross,
' depreciation and net balances from the asset's transaction lines and saves them.
Imports Csla
Imports Csla.Validation
Imports Csla.Validation.CommonRules
Imports velvatix.BO.BusinessRules

Imports velvatix.BO.DataAccess
Imports System.Text.RegularExpressions
Imports System.Text
Imports velvatix.BO.LA

Imports velvatix.Helper

Namespace FA
''' <summary>
''' Serializable is required because CSLA's data portal and Clone move the whole object, private
''' fields included, by serialization.
''' </summary>
<Serializable()> _
Public Class AR
    Inherits BusinessBase(Of AR)
    Implements velvatix.Helper.IGenPartObject, IDocLink

    ''' <summary>
    ''' Resource keys, not message text. SatResourceProxy.ResStr turns each key into the message
    ''' used when a rule or the delete check fails. The Friend keys can be reused by other types in
    ''' the assembly.
    ''' </summary>
    Friend Const STR_DEPNPERCENTRULE As String = "DEPNPERCENTRULE"
    Friend Const STR_DepnMethodConflict As String = "DepnMethodConflict"
    Friend Const STR_InvalidEndPrd As String = "invalidEndPrd"
    Private Const STR_AssetHasTransaction As String = "AssetHasTransaction"

#Region " Business Properties and Methods "

    ''' <summary>
    ''' Numbering pattern copied from a template whose SequenceLen is 0. While it is non-empty,
    ''' DetermineAutoCode replaces _assetCode with the next free code built from it.
    ''' DataPortal_Insert clears it once the row is written.
    ''' </summary>
    Private _assetTemplate As String
    ''' <summary>
    ''' Database selector used as the SUN_DB filter by fetch, auto-numbering, insert and delete. The
    ''' numbering and delete paths send an empty string when it is Nothing.
    ''' </summary>
    Private _DTB As String
    Private _assetCode As String
    Private _lookup As String
    Private _updated As velvatix.Helper.SmartDate
    Private _name As String
    Private _status As String
    ''' <summary>
    ''' Period fields are SmartPeriod values. Their properties read and write them through Text,
    ''' while the rules compare them directly or through DBValue.
    ''' </summary>
    Private _startPerd As SmartPeriod
    Private _endPerd As SmartPeriod
    Private _lastPerd As SmartPeriod
    Private _dispPerd As SmartPeriod
    Private _bsAc As String
    Private _plAc As String
    Private _disposed As String
    Private _transPres As String
    Private _lastTrans As velvatix.Helper.SmartDate
    Private _baseGross As SmartFloat
    Private _baseDep As SmartFloat
    Private _baseNet As SmartFloat
    Private _baseMeth As String
    ''' <summary>
    ''' Percentages, final values and day counts are stored as numbers. Several of their properties
    ''' use strings instead, showing zero as an empty string on read and storing an empty string as
    ''' zero on write.
    ''' </summary>
    Private _basePerc As Decimal
    Private _baseFinal As Decimal
    Private _tableCode As String
    Private _tableCol As String
    Private _convCode As String
    Private _otherGros As Decimal
    Private _otherDep As Decimal
    Private _otherNet As Decimal
    Private _otherMeth As String
    Private _otherPerc As Decimal
    Private _otherFinl As Decimal
    Private _otherCode As String
    Private _otherCol As String
    Private _analF0 As String
    Private _analF1 As String
    Private _analF2 As String
    Private _analF3 As String
    Private _analF4 As String
    Private _analF5 As String
    Private _analF6 As String
    Private _analF7 As String
    Private _analF8 As String
    Private _analF9 As String
    ''' <summary>
    ''' Raw flag text as stored in the row; FvOver exposes it as a Boolean.
    ''' </summary>
    Private _fvOver As String
    Private _baseDays1stPd As Integer
    Private _baseActiveDays As Integer
    Private _otherDays1stPd As Integer
    Private _otherActiveDays As Integer
    Private _lastDepAm As Decimal
    Private _lastDepOAm As Decimal
    Private _basePostFinVal As SmartFloat
    Private _otherPostFinVal As Decimal
#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Marks AssetCode as the key for data-bound controls. There is no setter, so the code changes
    ''' only through the factories, CloneAR, fetch or auto-numbering.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property AssetCode() As String
        Get
            CanReadProperty("AssetCode", True)
            Return _assetCode
        End Get
    End Property

    ''' <summary>
    ''' The string properties share one pattern: an authorization check, Nothing stored as an empty
    ''' string, and PropertyHasChanged only on a real change. That call marks the object dirty and
    ''' reruns the rules for that property.
    ''' </summary>
    Public Property Lookup() As String
        Get
            CanReadProperty("Lookup", True)
            Return _lookup
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Lookup", True)
            If value Is Nothing Then value = String.Empty
            If Not _lookup.Equals(value) Then
                _lookup = value
                PropertyHasChanged("Lookup")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read with no authorization check. The value is never set through this class's properties;
    ''' every insert or update stamps today's date into the row instead.
    ''' </summary>
    Public ReadOnly Property Updated() As String
        Get
            Return _updated.Text
        End Get
    End Property
    Public Property Name() As String
        Get
            CanReadProperty("Name", True)
            Return _name
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Name", True)
            If value Is Nothing Then value = String.Empty
            If Not _name.Equals(value) Then
                _name = value
                PropertyHasChanged("Name")
            End If
        End Set
    End Property
    Public Property Status() As String
        Get
            CanReadProperty("Status", True)
            Return _status
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Status", True)
            If value Is Nothing Then value = String.Empty
            If Not _status.Equals(value) Then
                _status = value
                PropertyHasChanged("Status")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The setter compares the period object with the incoming text, then assigns through Text, so
    ''' the stored form is whatever SmartPeriod makes of the string.
    ''' </summary>
    Public Property StartPerd() As String
        Get
            Return _startPerd.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("StartPerd", True)
            If value Is Nothing Then value = String.Empty
            If Not _startPerd.Equals(value) Then
                _startPerd.Text = value
                PropertyHasChanged("StartPerd")
            End If
        End Set
    End Property

    Public Property EndPerd() As String
        Get
            CanReadProperty("EndPerd", True)
            Return _endPerd.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EndPerd", True)
            If value Is Nothing Then value = String.Empty
            If Not _endPerd.Equals(value) Then
                _endPerd.Text = value
                PropertyHasChanged("EndPerd")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Has no setter. It is filled only by fetch and reset to an empty SmartPeriod by CloneAR.
    ''' </summary>
    Public ReadOnly Property LastPerd() As String
        Get
            CanReadProperty("LastPerd", True)
            Return _lastPerd.Text
        End Get
    End Property
    Public Property DispPerd() As String
        Get
            CanReadProperty("DispPerd", True)
            Return _dispPerd.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DispPerd", True)
            If value Is Nothing Then value = String.Empty
            If Not _dispPerd.Equals(value) Then
                _dispPerd.Text = value
                PropertyHasChanged("DispPerd")
            End If
        End Set
    End Property
    Public Property BsAc() As String
        Get
            CanReadProperty("BsAc", True)
            Return _bsAc
        End Get
        Set(ByVal value As String)
            CanWriteProperty("BsAc", True)
            If value Is Nothing Then value = String.Empty
            If Not _bsAc.Equals(value) Then
                _bsAc = value
                PropertyHasChanged("BsAc")
            End If
        End Set
    End Property
    Public Property PlAc() As String
        Get
            CanReadProperty("PlAc", True)
            Return _plAc
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PlAc", True)
            If value Is Nothing Then value = String.Empty
            If Not _plAc.Equals(value) Then
                _plAc = value
                PropertyHasChanged("PlAc")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Disposed, TransPres and LastTrans come only from the database. DeleteAR refuses to delete an
    ''' asset whose TransPres is "Y".
    ''' </summary>
    Public ReadOnly Property Disposed() As String
        Get
            CanReadProperty("Disposed", True)
            Return _disposed
        End Get
    End Property
    Public ReadOnly Property TransPres() As String
        Get
            CanReadProperty("TransPres", True)
            Return _transPres
        End Get
    End Property
    Public ReadOnly Property LastTrans() As String
        Get
            CanReadProperty("LastTrans", True)
            Return _lastTrans.Text
        End Get
    End Property
    ''' <summary>
    ''' Base balances are read-only. They change only through fetch, CloneAR (zeroed) and
    ''' ResetAssetValue.
    ''' </summary>
    Public ReadOnly Property BaseGross() As String
        Get
            CanReadProperty("BaseGross", True)
            Return _baseGross.Text
        End Get
    End Property
    Public ReadOnly Property BaseDep() As String
        Get
            CanReadProperty("BaseDep", True)
            Return _baseDep.Text
        End Get
    End Property
    Public ReadOnly Property BaseNet() As String
        Get
            CanReadProperty("BaseNet", True)
            Return _baseNet.Text
        End Get
    End Property
    Public Property BaseMeth() As String
        Get
            CanReadProperty("BaseMeth", True)
            Return _baseMeth
        End Get
        Set(ByVal value As String)
            CanWriteProperty("BaseMeth", True)
            If value Is Nothing Then value = String.Empty
            If Not _baseMeth.Equals(value) Then
                _baseMeth = value
                PropertyHasChanged("BaseMeth")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The getter relies on implicit Decimal-to-String conversion. In the setter, null or empty
    ''' text becomes 0, and non-numeric text makes CDec throw. Example: "12.5" stores 12.5, while ""
    ''' stores 0 and reads back as "".
    ''' </summary>
    Public Property BasePerc() As String
        Get
            If _basePerc = Decimal.Zero Then
                Return String.Empty
            Else
                Return _basePerc
            End If
        End Get
        Set(ByVal value As String)
            If String.IsNullOrEmpty(value) Then value = CStr(0)
            If Not _basePerc.Equals(CDec(value)) Then
                _basePerc = CDec(value)
                PropertyHasChanged("BasePerc")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same blank-for-zero handling as BasePerc, with no authorization checks.
    ''' </summary>
    Public Property BaseFinal() As String
        Get
            If _baseFinal = Decimal.Zero Then
                Return String.Empty
            Else
                Return _baseFinal
            End If
        End Get
        Set(ByVal value As String)
            If String.IsNullOrEmpty(value) Then value = CStr(0)
            If Not _baseFinal.Equals(CDec(value)) Then
                _baseFinal = CDec(value)
                PropertyHasChanged("BaseFinal")
            End If
        End Set
    End Property
    Public Property TableCode() As String
        Get
            CanReadProperty("TableCode", True)
            Return _tableCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TableCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _tableCode.Equals(value) Then
                _tableCode = value
                PropertyHasChanged("TableCode")
            End If
        End Set
    End Property
    Public Property TableCol() As String
        Get
            CanReadProperty("TableCol", True)
            Return _tableCol
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TableCol", True)
            If value Is Nothing Then value = String.Empty
            If Not _tableCol.Equals(value) Then
                _tableCol = value
                PropertyHasChanged("TableCol")
            End If
        End Set
    End Property
    Public Property ConvCode() As String
        Get
            CanReadProperty("ConvCode", True)
            Return _convCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ConvCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _convCode.Equals(value) Then
                _convCode = value
                PropertyHasChanged("ConvCode")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Other-side balances are formatted with ToBusinessAmountStr, whereas the base balances use
    ''' SmartFloat.Text.
    ''' </summary>
    Public ReadOnly Property OtherGros() As String
        Get
            CanReadProperty("OtherGros", True)
            Return _otherGros.ToBusinessAmountStr
        End Get
    End Property
    Public ReadOnly Property OtherDep() As String
        Get
            CanReadProperty("OtherDep", True)
            Return _otherDep.ToBusinessAmountStr
        End Get
    End Property
    Public ReadOnly Property OtherNet() As String
        Get
            CanReadProperty("OtherNet", True)
            Return _otherNet.ToBusinessAmountStr
        End Get
    End Property
    Public Property OtherMeth() As String
        Get
            CanReadProperty("OtherMeth", True)
            Return _otherMeth
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OtherMeth", True)
            If value Is Nothing Then value = String.Empty
            If Not _otherMeth.Equals(value) Then
                _otherMeth = value
                PropertyHasChanged("OtherMeth")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same blank-for-zero conversion as BasePerc, but the setter also checks write permission.
    ''' </summary>
    Public Property OtherPerc() As String
        Get
            If _otherPerc = Decimal.Zero Then
                Return String.Empty
            Else
                Return _otherPerc
            End If
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OtherPerc", True)
            If String.IsNullOrEmpty(value) Then value = CStr(0)
            If Not _otherPerc.Equals(CDec(value)) Then
                _otherPerc = CDec(value)
                PropertyHasChanged("OtherPerc")
            End If
        End Set
    End Property
    ''' <summary>
    ''' A plain Decimal, unlike BaseFinal, so zero is returned as 0 rather than blank.
    ''' </summary>
    Public Property OtherFinl() As Decimal
        Get
            CanReadProperty("OtherFinl", True)
            Return _otherFinl
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("OtherFinl", True)
            If Not _otherFinl.Equals(value) Then
                _otherFinl = value
                PropertyHasChanged("OtherFinl")
            End If
        End Set
    End Property
    Public Property OtherCode() As String
        Get
            CanReadProperty("OtherCode", True)
            Return _otherCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OtherCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _otherCode.Equals(value) Then
                _otherCode = value
                PropertyHasChanged("OtherCode")
            End If
        End Set
    End Property
    Public Property OtherCol() As String
        Get
            CanReadProperty("OtherCol", True)
            Return _otherCol
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OtherCol", True)
            If value Is Nothing Then value = String.Empty
            If Not _otherCol.Equals(value) Then
                _otherCol = value
                PropertyHasChanged("OtherCol")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The ten analysis fields all follow the common string pattern, and the templated NewAR copies
    ''' each one from the template.
    ''' </summary>
    Public Property AnalF0() As String
        Get
            CanReadProperty("AnalF0", True)
            Return _analF0
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalF0", True)
            If value Is Nothing Then value = String.Empty
            If Not _analF0.Equals(value) Then
                _analF0 = value
                PropertyHasChanged("AnalF0")
            End If
        End Set
    End Property
    Public Property AnalF1() As String
        Get
            CanReadProperty("AnalF1", True)
            Return _analF1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalF1", True)
            If value Is Nothing Then value = String.Empty
            If Not _analF1.Equals(value) Then
                _analF1 = value
                PropertyHasChanged("AnalF1")
            End If
        End Set
    End Property
    Public Property AnalF2() As String
        Get
            CanReadProperty("AnalF2", True)
            Return _analF2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalF2", True)
            If value Is Nothing Then value = String.Empty
            If Not _analF2.Equals(value) Then
                _analF2 = value
                PropertyHasChanged("AnalF2")
            End If
        End Set
    End Property
    Public Property AnalF3() As String
        Get
            CanReadProperty("AnalF3", True)
            Return _analF3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalF3", True)
            If value Is Nothing Then value = String.Empty
            If Not _analF3.Equals(value) Then
                _analF3 = value
                PropertyHasChanged("AnalF3")
            End If
        End Set
    End Property
    Public Property AnalF4() As String
        Get
            CanReadProperty("AnalF4", True)
            Return _analF4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalF4", True)
            If value Is Nothing Then value = String.Empty
            If Not _analF4.Equals(value) Then
                _analF4 = value
                PropertyHasChanged("AnalF4")
            End If
        End Set
    End Property
    Public Property AnalF5() As String
        Get
            CanReadProperty("AnalF5", True)
            Return _analF5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalF5", True)
            If value Is Nothing Then value = String.Empty
            If Not _analF5.Equals(value) Then
                _analF5 = value
                PropertyHasChanged("AnalF5")
            End If
        End Set
    End Property
    Public Property AnalF6() As String
        Get
            CanReadProperty("AnalF6", True)
            Return _analF6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalF6", True)
            If value Is Nothing Then value = String.Empty
            If Not _analF6.Equals(value) Then
                _analF6 = value
                PropertyHasChanged("AnalF6")
            End If
        End Set
    End Property
    Public Property AnalF7() As String
        Get
            CanReadProperty("AnalF7", True)
            Return _analF7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalF7", True)
            If value Is Nothing Then value = String.Empty
            If Not _analF7.Equals(value) Then
                _analF7 = value
                PropertyHasChanged("AnalF7")
            End If
        End Set
    End Property
    Public Property AnalF8() As String
        Get
            CanReadProperty("AnalF8", True)
            Return _analF8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalF8", True)
            If value Is Nothing Then value = String.Empty
            If Not _analF8.Equals(value) Then
                _analF8 = value
                PropertyHasChanged("AnalF8")
            End If
        End Set
    End Property
    Public Property AnalF9() As String
        Get
            CanReadProperty("AnalF9", True)
            Return _analF9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalF9", True)
            If value Is Nothing Then value = String.Empty
            If Not _analF9.Equals(value) Then
                _analF9 = value
                PropertyHasChanged("AnalF9")
            End If
        End Set
    End Property
    ''' <summary>
    ''' When set to 'Y', do not extract this asset into the fully vested file when time 'C' results in full vesting of the asset.
    ''' </summary>
    ''' <value>true or false</value>
    ''' <returns>true if the value is 'Y', otherwise false</returns>
    Public Property FvOver() As Boolean
        Get
            ' Trimming and upper-casing mean a stored "y " also reads as True.
            Return _fvOver.Trim.ToUpper = "Y"
        End Get
        Set(ByVal value As Boolean)
            ' The setter compares the raw field, not the trimmed form. A stored "y" that reads as
            ' True is therefore rewritten to "Y" and marked changed when set to True. Clearing
            ' stores an empty string.
            If Not (_fvOver = "Y") = value Then
                If value Then
                    _fvOver = "Y"
                Else
                    _fvOver = String.Empty
                End If
                PropertyHasChanged("FvOver")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same blank-for-zero handling, but CInt rounds fractional text to the nearest even integer:
    ''' "2.5" stores 2 and "3.5" stores 4.
    ''' </summary>
    Public Property BaseDays1stPd() As String
        Get
            If _baseDays1stPd = 0 Then
                Return String.Empty
            Else
                Return _baseDays1stPd
            End If
        End Get
        Set(ByVal value As String)
            If String.IsNullOrEmpty(value) Then value = CStr(0)
            If Not _baseDays1stPd.Equals(CInt(value)) Then
                _baseDays1stPd = CInt(value)
                PropertyHasChanged("BaseDays1stPd")
            End If
        End Set
    End Property
    Public Property BaseActiveDays() As String
        Get
            If _baseActiveDays = 0 Then
                Return String.Empty
            Else
                Return _baseActiveDays
            End If
        End Get
        Set(ByVal value As String)
            If String.IsNullOrEmpty(value) Then value = CStr(0)
            If Not _baseActiveDays.Equals(CInt(value)) Then
                _baseActiveDays = CInt(value)
                PropertyHasChanged("BaseActiveDays")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The other-side day counts are plain Integers, so zero is returned as 0.
    ''' </summary>
    Public Property OtherDays1stPd() As Integer
        Get
            CanReadProperty("OtherDays1stPd", True)
            Return _otherDays1stPd
        End Get
        Set(ByVal value As Integer)
            CanWriteProperty("OtherDays1stPd", True)
            If Not _otherDays1stPd.Equals(value) Then
                _otherDays1stPd = value
                PropertyHasChanged("OtherDays1stPd")
            End If
        End Set
    End Property
    Public Property OtherActiveDays() As Integer
        Get
            CanReadProperty("OtherActiveDays", True)
            Return _otherActiveDays
        End Get
        Set(ByVal value As Integer)
            CanWriteProperty("OtherActiveDays", True)
            If Not _otherActiveDays.Equals(value) Then
                _otherActiveDays = value
                PropertyHasChanged("OtherActiveDays")
            End If
        End Set
    End Property
    Public Property LastDepAm() As Decimal
        Get
            CanReadProperty("LastDepAm", True)
            Return _lastDepAm
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("LastDepAm", True)
            If Not _lastDepAm.Equals(value) Then
                _lastDepAm = value
                PropertyHasChanged("LastDepAm")
            End If
        End Set
    End Property
    Public Property LastDepOAm() As Decimal
        Get
            CanReadProperty("LastDepOAm", True)
            Return _lastDepOAm
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("LastDepOAm", True)
            If Not _lastDepOAm.Equals(value) Then
                _lastDepOAm = value
                PropertyHasChanged("LastDepOAm")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The getter formats the SmartFloat's number with ToFinancialAmountStr. The setter hands the
    ''' raw text to SmartFloat, which does the parsing.
    ''' </summary>
    Public Property BasePostFinVal() As String
        Get
            CanReadProperty("BasePostFinVal", True)
            Return _basePostFinVal.Float.ToFinancialAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("BasePostFinVal", True)
            If Not _basePostFinVal.Equals(value) Then
                _basePostFinVal.Text = value
                PropertyHasChanged("BasePostFinVal")
            End If
        End Set
    End Property
    Public Property OtherPostFinVal() As Decimal
        Get
            CanReadProperty("OtherPostFinVal", True)
            Return _otherPostFinVal
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("OtherPostFinVal", True)
            If Not _otherPostFinVal.Equals(value) Then
                _otherPostFinVal = value
                PropertyHasChanged("OtherPostFinVal")
            End If
        End Set
    End Property

#End Region

    ''' <summary>
    ''' CSLA uses this id for equality and ToString, so two AR instances with the same asset code
    ''' compare equal.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _assetCode
    End Function

#Region " Validation Rules "

    ''' <summary>
    ''' Checks both percentages in one pass, which is why it is registered for both BasePerc and
    ''' OtherPerc. Exactly 100 passes and 100.01 fails; values below zero are not checked here.
    ''' </summary>
    Private Shared Function PercentValidator(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim target1 As AR = CType(Target, AR)
        If target1._basePerc > 100 OrElse target1._otherPerc > 100 Then
            e.Description = SatResourceProxy.ResStr(STR_DEPNPERCENTRULE)
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Rejects an asset that has both a percentage and an end period set, and rejects an end period
    ''' earlier than the start period.
    ''' </summary>
    Private Shared Function DepnPeriodValidator(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim arr As AR = CType(Target, AR)

        ' A DBValue of zero means no end period is set, so neither the conflict check nor the
        ' ordering check applies.
        If arr._endPerd.DBValue = 0 Then Return True
        ' Either percentage above zero, combined with a non-empty end period, raises the same
        ' conflict message. Example: BasePerc 20 with end period set fails, while BasePerc 0 with
        ' the same period goes on to the ordering check.
        If arr._basePerc > Decimal.Zero AndAlso Not String.IsNullOrEmpty(arr.EndPerd) Then
            e.Description = SatResourceProxy.ResStr(STR_DepnMethodConflict)
            Return False
        End If
        If arr._otherPerc > Decimal.Zero AndAlso Not String.IsNullOrEmpty(arr.EndPerd) Then
            e.Description = SatResourceProxy.ResStr(STR_DepnMethodConflict)
            Return False
        End If
        ' Reached only when an end period exists and both percentages are zero; the comparison
        ' uses SmartPeriod's own less-than operator.
        If arr._endPerd < arr._startPerd Then
            e.Description = SatResourceProxy.ResStr(STR_InvalidEndPrd)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Rules that do not come from the schema. Where a third argument appears, it is the rule
    ''' priority.
    ''' </summary>
    Private Sub AddSharedCommonRules()

        ' An asset code longer than 10 characters breaks this rule. Auto-numbered codes are
        ' separately capped by ARTInfo.MaxLenOfAssetcode when the lookup pattern is built.
        ValidationRules.AddRule(AddressOf StringMaxLength, New MaxLengthRuleArgs("AssetCode", 10))

        ' The same period validator is used for the start, end and disposal periods.
        ValidationRules.AddRule(AddressOf LDInfo.PeriodValidator, "StartPerd", 0)
        ValidationRules.AddRule(AddressOf LDInfo.PeriodValidator, "EndPerd", 0)
        ValidationRules.AddRule(AddressOf LDInfo.PeriodValidator, "DispPerd", 0)

        ' Both account fields must hold a code that CAInfoList.ContainsLiveCode accepts.
        ValidationRules.AddRule(AddressOf CAInfoList.ContainsLiveCode, "BsAc")
        ValidationRules.AddRule(AddressOf CAInfoList.ContainsLiveCode, "PlAc")

        ValidationRules.AddRule(AddressOf PercentValidator, "BasePerc")
        ValidationRules.AddRule(AddressOf PercentValidator, "OtherPerc")
        ' DepnPeriodValidator is attached only to BasePerc. The dependant links below rerun
        ' BasePerc's rules whenever EndPerd or OtherPerc changes, so a conflict created by editing
        ' either of those is still reported, on BasePerc.
        ValidationRules.AddRule(AddressOf DepnPeriodValidator, "BasePerc")
        ValidationRules.AddDependantProperty("EndPerd", "BasePerc")
        ValidationRules.AddDependantProperty("OtherPerc", "BasePerc")

    End Sub

    ''' <summary>
    ''' Builds rules from the schema in priority order: required (0), then pattern match (1), then
    ''' lookup code (2). The base class rules are added last.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()

        For Each rd As ClassField In ClassSchema(Of AR)._fieldList
            If rd.Required Then
                ValidationRules.AddRule(AddressOf StringRequired, rd.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(rd.RegexPattern) Then
                ValidationRules.AddRule(AddressOf RegExMatch, New RegExRuleArgs(rd.FieldName, rd.RegexPattern), 1)
            End If
            ' Only fields named in CATMAPInfoList get the lookup-code check.
            If CATMAPInfoList.ContainsCode(rd.FieldName) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, rd.FieldName, 2)
            End If
        Next rd

        MyBase.AddBusinessRules()
    End Sub

    ''' <summary>
    ''' No authorization rules are registered here for the property checks to use.
    ''' </summary>
    Protected Overrides Sub AddAuthorizationRules()
    End Sub

#End Region

#Region " Object Factory Methods "

    ''' <summary>
    ''' Builds an object without the data portal or a key, then runs every rule so its broken rules
    ''' show immediately.
    ''' </summary>
    Public Shared Function BlankAR() As AR
        Dim arr As New AR
        arr.ValidationRules.CheckRules()
        Return arr
    End Function

    ''' <summary>
    ''' Goes through DataPortal.Create, whose RunLocal DataPortal_Create sets the key and checks the
    ''' rules.
    ''' </summary>
    Public Shared Function NewAR(ByVal assetCode As String) As AR
        Return DataPortal.Create(Of AR)(New Criteria(assetCode))
    End Function
    Public Shared Function NewAR(ByVal template As ARTInfo) As AR
        If template Is Nothing Then ExceptionThower.BusinessRuleStop("Template does not exists")
        ' The proposed code is checked against the cached list before the object is created. An
        ' existing code is reported along with the template name and the code.
        Dim assetCode As String = template.GetNextAssetCode
        If Exists(assetCode) Then ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Asset template {0} trying to create a new asset with code = {1}, which exists already."), template.AssetTemplate, assetCode)
        Dim arr = DataPortal.Create(Of AR)(New Criteria(assetCode))
        ' When SequenceLen is 0, the template's own code is kept as a pattern so DetermineAutoCode
        ' can number the asset at insert time. Otherwise the code from GetNextAssetCode is final.
        If template.SequenceLen = 0 Then arr._assetTemplate = template.AssetCode
        ' Values go through the public setters, so each one raises PropertyHasChanged, marks the
        ' object dirty and reruns its rules. Because both BasePerc and EndPerd are copied, a
        ' template carrying both produces the method conflict.
        With arr
            .AnalF0 = template.AnalF0
            .AnalF1 = template.AnalF1
            .AnalF2 = template.AnalF2
            .AnalF3 = template.AnalF3
            .AnalF4 = template.AnalF4
            .AnalF5 = template.AnalF5
            .AnalF6 = template.AnalF6
            .AnalF7 = template.AnalF7
            .AnalF8 = template.AnalF8
            .AnalF9 = template.AnalF9
            .BasePerc = template.BasePerc
            .BasePostFinVal = template.BasePostFinVal
            .BaseMeth = template.BaseMeth
            .BsAc = template.BsAc
            .ConvCode = template.ConvCode
            .Lookup = template.LookUp
            .Name = template.Name.TrimEnd
            .OtherCode = template.OtherCode
            .OtherCol = template.OtherCol
            .OtherPostFinVal = template.OtherPostFinVal
            .OtherMeth = template.OtherMeth
            .OtherPerc = template.OtherPerc
            .PlAc = template.PlAc
            .StartPerd = template.StartPerd
            .EndPerd = template.EndPerd
            .TableCode = template.TableCode
            .TableCol = template.TableCol
        End With
        Return arr
    End Function
    ''' <summary>
    ''' NewBO and GetBO are aliases of NewAR and GetAR for callers that use the generic names.
    ''' </summary>
    Public Shared Function NewBO(ByVal assetCode As String) As AR
        Return NewAR(assetCode)
    End Function

    Public Shared Function GetAR(ByVal assetCode As String) As AR
        Return DataPortal.Fetch(Of AR)(New Criteria(assetCode))
    End Function

    Public Shared Function GetBO(ByVal assetCode As String) As AR
        Return GetAR(assetCode)
    End Function

    ''' <summary>
    ''' Deletes an existing Asset Register item from the database.
    ''' </summary>
    ''' <param name="assetCode">The primary key to the item</param>
    Public Shared Sub DeleteAR(ByVal assetCode As String)
        ' Loads the full asset before deleting. A trimmed TransPres of "Y" blocks deletion, with
        ' the asset code formatted into the message.
        If GetAR(assetCode).TransPres.Trim = "Y" Then Throw New Exception(String.Format(SatResourceProxy.ResStr(STR_AssetHasTransaction), assetCode))
        DataPortal.Delete(New Criteria(assetCode))
    End Sub

    Public Overrides Function Save() As AR

        ' Saving an unchanged object raises an error instead of doing nothing. That is why
        ' ResetAssetValue calls MarkDirty after its direct field writes.
        If Not IsDirty Then
            Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        End If
        ' IsSavable is false while any validation rule is broken, so the object name is formatted
        ' into the "INVALID" message.
        If Not IsSavable Then
            Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("AR")))
        End If
        ' The cached asset list is dropped before writing, so Exists and list queries reload and
        ' see this asset's changes.
        ARInfoList.InvalidateCache()
        ' Commits any open edit level, because CSLA will not save an object that is still being
        ' edited.
        ApplyEdit()
        Return MyBase.Save()

    End Function
    ''' <summary>
    ''' Clone an existing business object
    ''' </summary>
    ''' <param name="assetCode">New asset code - will be the primary key.</param>
    ''' <returns>Cloned object ready for saving</returns>
    Public Function CloneAR(ByVal assetCode As String) As AR
        ' Clone copies every field, including balances, transaction markers and any template
        ' pattern. The lines below reset the history-bearing ones for the new key.
        Dim objClone = Me.Clone
        objClone._assetCode = assetCode
        objClone._baseGross.Float = Decimal.Zero
        objClone._baseDep.Float = Decimal.Zero
        objClone._baseNet.Float = Decimal.Zero
        objClone._otherGros = Decimal.Zero
        objClone._otherDep = Decimal.Zero
        objClone._otherNet = Decimal.Zero
        objClone._lastTrans = New velvatix.Helper.SmartDate
        objClone._lastPerd = New SmartPeriod
        objClone._lastDepAm = Decimal.Zero
        objClone._lastDepOAm = Decimal.Zero
        objClone._transPres = String.Empty
        objClone._disposed = String.Empty
        objClone._status = String.Empty

        ' MarkNew makes the copy both new and dirty, so Save accepts it, and the shared stored
        ' procedure writes it under the new key.
        objClone.MarkNew()
        objClone.ValidationRules.CheckRules()
        Return objClone
    End Function

#End Region

#Region " Data Access "

    ' called to set up a new business object
<RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        ' Only the key is set. Every other field keeps its default until the caller sets it.
        _assetCode = criteria.AssetCode
        ValidationRules.CheckRules()
    End Sub

    ' called to get the existing object from the database
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)

        With criteria
            
            Using dbm As ContextManager(Of FADataContext) = ContextManager(Of FADataContext).GetDataContext()
                ' Filters on the database selector and the asset code; the query executes when the
                ' loop enumerates it.
                Dim selx = From _row In dbm.DataContext.SSRFFVRs _
                Where _row.SUN_DB = _DTB _
                     And _row.ASSET_CODE = .AssetCode _
                Select _row
                '  http://msdn.microsoft.com/en-us/library/system.data.linq.table(VS.80).aspx

                Dim dr As SSRFFVR
                ' Only the first matching row is loaded. With no match, the object keeps its
                ' default values and no error is raised.
                For Each dr In selx
                    FetchObject(dr)
                    Exit For
                Next
            End Using

        End With

    End Sub

    ''' <summary>
    ''' Fields are assigned directly, bypassing the setters, so no change notification or dirty flag
    ''' results. Most text columns are fully trimmed, NAME loses only trailing spaces, and BASE_METH
    ''' is kept exactly as stored.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SSRFFVR)
        _assetCode = dr.ASSET_CODE.Trim
        _lookup = dr.LOOKUP.Trim
        _updated.Text = dr.UPDATED
        _name = dr.NAME.TrimEnd
        _status = dr.STATUS.Trim
        _startPerd.Text = dr.START_PERD.Trim
        _endPerd.Text = dr.END_PERD.Trim
        _lastPerd.Text = dr.LAST_PERD.Trim
        _dispPerd.Text = dr.DISP_PERD.Trim
        _bsAc = dr.BS_AC.Trim
        _plAc = dr.PL_AC.Trim
        _disposed = dr.DISPOSED.Trim
        _transPres = dr.TRANS_PRES.Trim
        _lastTrans.Text = dr.LAST_TRANS.Trim
        _baseGross.Float = dr.BASE_GROSS
        _baseDep.Float = dr.BASE_DEP
        _baseNet.Float = dr.BASE_NET
        _baseMeth = dr.BASE_METH
        _basePerc = dr.BASE_PERC
        _baseFinal = dr.BASE_FINAL
        _tableCode = dr.TABLE_CODE.Trim
        _tableCol = dr.TABLE_COL.Trim
        _convCode = dr.CONV_CODE.Trim
        _otherGros = dr.OTHER_GROS
        _otherDep = dr.OTHER_DEP
        _otherNet = dr.OTHER_NET
        _otherMeth = dr.OTHER_METH.Trim
        _otherPerc = dr.OTHER_PERC
        _otherFinl = dr.OTHER_FINL
        _otherCode = dr.OTHER_CODE.Trim
        _otherCol = dr.OTHER_COL.Trim
        _analF0 = dr.ANAL_F0.Trim
        _analF1 = dr.ANAL_F1.Trim
        _analF2 = dr.ANAL_F2.Trim
        _analF3 = dr.ANAL_F3.Trim
        _analF4 = dr.ANAL_F4.Trim
        _analF5 = dr.ANAL_F5.Trim
        _analF6 = dr.ANAL_F6.Trim
        _analF7 = dr.ANAL_F7.Trim
        _analF8 = dr.ANAL_F8.Trim
        _analF9 = dr.ANAL_F9.Trim
        _fvOver = dr.FV_OVER.Trim
        _baseDays1stPd = dr.BASE_DAYS_1ST_PD
        _baseActiveDays = dr.BASE_ACTIVE_DAYS
        _otherDays1stPd = dr.OTHER_DAYS_1ST_PD
        _otherActiveDays = dr.OTHER_ACTIVE_DAYS
        _lastDepAm = dr.LAST_DEP_AM
        _lastDepOAm = dr.LAST_DEP_O_AM
        _basePostFinVal.Float = dr.BASE_POST_FIN_VAL
        _otherPostFinVal = dr.OTHER_POST_FIN_VAL
    End Sub

    ' called to insert a new object into the database
    Protected Overrides Sub DataPortal_Insert()
        ' Auto-numbering and the insert use the same connection, so the code chosen is the code
        ' written.
        Using ctx As ConnectionManager = ConnectionManager.GetManager
            DetermineAutoCode(ctx.Connection)
            ExecuteInsert(ctx.Connection)
            ' The code is now taken, so later saves update this asset instead of numbering a new one.
            _assetTemplate = Nothing
        End Using
    End Sub
    Private Sub DetermineAutoCode(ByVal cn As System.Data.SqlClient.SqlConnection)
        Using cmd = cn.CreateSQLCommand
            ' With no template pattern the existing _assetCode is kept; the Using block still
            ' disposes the unused command.
            If String.IsNullOrEmpty(_assetTemplate) Then Return
            ' Templates store the placeholder as "{00000}". This turns it into the format item
            ' "{0:00000}" so String.Format below zero-pads the sequence.
            _assetTemplate = _assetTemplate.Replace("{00", "{0:00")    'It shouldn't be that hard!

            ' Example: a template of "AB{00000}" becomes "AB{0:00000}" above. The prefix dp is
            ' everything before the last "{", which here is "AB".
            Dim dp As String = Regex.Match(_assetTemplate, ".+(?={)").Value
            ' scLen counts the zeros after the colon, so "AB{0:00000}" gives 5.
            Dim scLen As Integer = Regex.Match(_assetTemplate, "(?<=\:)[0-9]+").Value.Length
            ' Removing the braces and "0:" gives "AB00000". Its length, 7, is the exact code
            ' length searched for, and the string is also the fallback when no code matches.
            Dim dispattern As String = Regex.Replace(_assetTemplate, "{|}|0\:", String.Empty).Trim
            ' Prefix plus digits, 2 + 5 = 7 in the example, limited to the template maximum; only
            ' that many leading characters are matched.
            Dim sqlLen As Integer = Math.Min(Len(dp) + scLen, ARTInfo.MaxLenOfAssetcode)
            ' One "[0-9]" class per sequence digit, so five digits give
            ' "[0-9][0-9][0-9][0-9][0-9]" for the LIKE pattern.
            Dim mtc As String = "".PadRight(scLen, "X"c).Replace("X", "[0-9]")
            ' Takes the highest existing code in this database that has the pattern's length and
            ' whose leading characters match prefix plus digits.
            cmd.CommandText = _
                <Script>
                    SELECT MAX([ASSET_CODE]) FROM SSRFFVR WHERE [SUN_DB] = @SUN_DB 
                        AND LEN([ASSET_CODE])=<%= dispattern.Length %> 
                        AND SUBSTRING([ASSET_CODE],1,<%= sqlLen %>) LIKE @PATTERN
                                  </Script>.Value
            ' The selector and pattern are passed as parameters; only the two computed integer
            ' lengths are written into the SQL text.
            cmd.Parameters.AddWithValue("@SUN_DB", If(_DTB, String.Empty))
            cmd.Parameters.AddWithValue("@PATTERN", dp + mtc)
            ' With no matching code, the all-zero pattern "AB00000" is used instead of the query
            ' result.
            Dim _MaxAC As String = DNz(cmd.ExecuteScalar, dispattern)
            ' Strips the prefix, leaving "00000" or, for example, "00041".
            Dim _FreeCode As String = Regex.Replace(_MaxAC, "^" & dp, String.Empty)
            ' Reads the first scLen digits and adds one: "00041" gives 42, and the fallback
            ' "00000" gives 1.
            Dim nextSeq = Regex.Match(_FreeCode, "[0-9]{" & scLen & "}").Value.Nz(0).ToDecimal + 1D
            ' Formats the sequence into the pattern, so 42 becomes "AB00042" and 1 becomes
            ' "AB00001".
            _assetCode = String.Format(_assetTemplate, nextSeq)
        End Using
    End Sub
    ''' <summary>
    ''' One stored procedure handles both new and existing assets, so the parameter set must always
    ''' be complete.
    ''' </summary>
    Private Sub ExecuteInsert(ByVal cn As System.Data.SqlClient.SqlConnection)
        Using cm As System.Data.SqlClient.SqlCommand = cn.CreateSQLCommand
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_AR_InsertUpdate"
            AddInsertParameters(cm)
            cm.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Sends every column, each taken from its field rather than its property, so the
    ''' blank-for-zero display conversions do not apply.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As System.Data.SqlClient.SqlCommand)
        cm.Parameters.AddWithValue("@SUN_DB", _DTB)
        cm.Parameters.AddWithValue("@ASSET_CODE", _assetCode.Trim)
        cm.Parameters.AddWithValue("@LOOKUP", _lookup)
        ' UPDATED is always stamped with today's date in ToSunDate form, whatever the field held.
        cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate)
        cm.Parameters.AddWithValue("@NAME", _name)
        cm.Parameters.AddWithValue("@STATUS", _status)
        cm.Parameters.AddWithValue("@START_PERD", _startPerd.Text)
        cm.Parameters.AddWithValue("@END_PERD", _endPerd.Text)
        cm.Parameters.AddWithValue("@LAST_PERD", _lastPerd.Text)
        cm.Parameters.AddWithValue("@DISP_PERD", _dispPerd.Text)
        cm.Parameters.AddWithValue("@BS_AC", _bsAc)
        cm.Parameters.AddWithValue("@PL_AC", _plAc)
        cm.Parameters.AddWithValue("@DISPOSED", _disposed)
        cm.Parameters.AddWithValue("@TRANS_PRES", _transPres)
        ' LAST_TRANS is sent in its database form, while the period columns are sent as text.
        cm.Parameters.AddWithValue("@LAST_TRANS", _lastTrans.DBValue)
        cm.Parameters.AddWithValue("@BASE_GROSS", _baseGross.Float)
        cm.Parameters.AddWithValue("@BASE_DEP", _baseDep.Float)
        cm.Parameters.AddWithValue("@BASE_NET", _baseNet.Float)
        cm.Parameters.AddWithValue("@BASE_METH", _baseMeth)
        cm.Parameters.AddWithValue("@BASE_PERC", _basePerc)
        cm.Parameters.AddWithValue("@BASE_FINAL", _baseFinal)
        cm.Parameters.AddWithValue("@TABLE_CODE", _tableCode)
        cm.Parameters.AddWithValue("@TABLE_COL", _tableCol)
        cm.Parameters.AddWithValue("@CONV_CODE", _convCode)
        cm.Parameters.AddWithValue("@OTHER_GROS", _otherGros)
        cm.Parameters.AddWithValue("@OTHER_DEP", _otherDep)
        cm.Parameters.AddWithValue("@OTHER_NET", _otherNet)
        cm.Parameters.AddWithValue("@OTHER_METH", _otherMeth)
        cm.Parameters.AddWithValue("@OTHER_PERC", _otherPerc)
        cm.Parameters.AddWithValue("@OTHER_FINL", _otherFinl)
        cm.Parameters.AddWithValue("@OTHER_CODE", _otherCode)
        cm.Parameters.AddWithValue("@OTHER_COL", _otherCol)
        cm.Parameters.AddWithValue("@ANAL_F0", _analF0)
        cm.Parameters.AddWithValue("@ANAL_F1", _analF1)
        cm.Parameters.AddWithValue("@ANAL_F2", _analF2)
        cm.Parameters.AddWithValue("@ANAL_F3", _analF3)
        cm.Parameters.AddWithValue("@ANAL_F4", _analF4)
        cm.Parameters.AddWithValue("@ANAL_F5", _analF5)
        cm.Parameters.AddWithValue("@ANAL_F6", _analF6)
        cm.Parameters.AddWithValue("@ANAL_F7", _analF7)
        cm.Parameters.AddWithValue("@ANAL_F8", _analF8)
        cm.Parameters.AddWithValue("@ANAL_F9", _analF9)
        cm.Parameters.AddWithValue("@FV_OVER", _fvOver)
        cm.Parameters.AddWithValue("@BASE_DAYS_1ST_PD", _baseDays1stPd)
        cm.Parameters.AddWithValue("@BASE_ACTIVE_DAYS", _baseActiveDays)
        cm.Parameters.AddWithValue("@OTHER_DAYS_1ST_PD", _otherDays1stPd)
        cm.Parameters.AddWithValue("@OTHER_ACTIVE_DAYS", _otherActiveDays)
        cm.Parameters.AddWithValue("@LAST_DEP_AM", _lastDepAm)
        cm.Parameters.AddWithValue("@LAST_DEP_O_AM", _lastDepOAm)
        cm.Parameters.AddWithValue("@BASE_POST_FIN_VAL", _basePostFinVal.Float)
        cm.Parameters.AddWithValue("@OTHER_POST_FIN_VAL", _otherPostFinVal)
    End Sub

    ' called to update changed object in the database
    Protected Overrides Sub DataPortal_Update()
        ' Updates reuse the insert path. Template numbering has already run on the first insert.
        ' The stored procedure receives every column and must handle both a new and an existing key.
        DataPortal_Insert()
    End Sub

    ' called when an object should delete itself
    Protected Overrides Sub DataPortal_DeleteSelf()
        ' Deletes by the object's current asset code through the same path as the shared DeleteAR.
        DataPortal_Delete(New Criteria(_assetCode))
    End Sub

    ' called to delete object in the database
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using ctx As ConnectionManager = ConnectionManager.GetManager()
            ExecuteDelete(ctx.Connection, criteria)
        End Using
    End Sub
    ''' <summary>
    ''' Removes the row matching the database selector and asset code. A code with no matching row
    ''' deletes nothing and raises no error.
    ''' </summary>
    Private Sub ExecuteDelete(ByVal cn As System.Data.SqlClient.SqlConnection, ByVal criteria As Criteria)
        Using cm As System.Data.SqlClient.SqlCommand = cn.CreateSQLCommand
            With criteria
                cm.CommandText = _
                     <script>DELETE SSRFFVR WHERE [SUN_DB] = @SUN_DB AND [ASSET_CODE] = @ASSET_CODE</script>.Value
                cm.Parameters.AddWithValue("@SUN_DB", If(_DTB, String.Empty))
                cm.Parameters.AddWithValue("@ASSET_CODE", If(.AssetCode, String.Empty))
                cm.ExecuteNonQuery()
            End With
        End Using
    End Sub

#End Region

    ''' <summary>
    ''' Answers from ARInfoList rather than the table. Save invalidates that list before each write.
    ''' </summary>
    Public Shared Function Exists(ByVal pARCode As String) As Boolean
        Return ARInfoList.ContainsCode(pARCode)
    End Function
    ''' <summary>
    ''' Check if the AR business key already used
    ''' </summary>
    ''' <param name="pARCode">the asset code</param>
    ''' <returns>if key used</returns>
    Public Shared Function KeyDuplicated(ByVal pARCode As String) As Boolean
        ' Unlike Exists, this reads the table directly rather than the cached list. It keys on
        ' Context.velvatixContext.CurrentBECode rather than this object's _DTB. Single quotes are
        ' doubled because both values are embedded as SQL string literals.
        Dim sql As String = _
            <Script>
            SELECT COUNT(*) FROM SSRFFVR WHERE [SUN_DB] = '<%= If(Context.velvatixContext.CurrentBECode, String.Empty).Replace("'", "''") %>' AND [ASSET_CODE] = '<%= If(pARCode, String.Empty).Replace("'", "''") %>'
                          </Script>.Value.Trim
        ' Any count above zero means the code is already taken in the current business entity.
        Return SQLCommander.GetScalarInteger(sql) > 0
    End Function

#Region "IGenPartObject"


    ''' <summary>
    ''' The IGenPartObject members forward to CloneAR, GetAR and ARInfoList so generic screens can
    ''' handle this type.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
        Return CloneAR(newId)
    End Function
    Public Function getBO1(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.getBO
        Return GetAR(id)
    End Function

    ''' <summary>
    ''' Returns the standard reference commands, followed by a "|" entry and an "SQ" entry.
    ''' </summary>
    Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
        Dim rcmds As List(Of String) = velvatix.Helper.Action.StandardReferenceCommands.ToList
        rcmds.Add("|")
        rcmds.Add("SQ")
        Return rcmds.ToArray
    End Function

    Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
        Return GetType(AR).ToString
    End Function


    Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
        Return "AR"
    End Function

    Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
        Return ARInfoList.GetARInfoList
    End Function

#End Region

    ''' <summary>
    ''' The reference takes the form "&lt;trans type&gt;#&lt;asset code&gt;", built from
    ''' Get_TransType and the current key.
    ''' </summary>
    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        Return String.Format("{0}#{1}", Get_TransType(), _assetCode)
    End Function

    Public Function Get_TransType() As String Implements IDocLink.Get_TransType
        Return GetType(AR).ToString.Leaf
    End Function

    ''' <summary>
    ''' Updates base/other assets values from movement and write off transactions entered in FALQ 
    ''' </summary>
    ''' <remarks>Recalculates amounts without updating the period values</remarks>
    Public Shared Sub ResetAssetValue(ByVal AssetCode As String, ByRef msg As StringBuilder)
        ' A code missing from the cached list is skipped silently, and msg is left untouched.
        If Not ARInfoList.ContainsCode(AssetCode) Then Exit Sub
        Dim baseNet, baseDeprec, baseGross, otherNet, otherDeprec, otherGross As Decimal
        Dim lqL = LQList.GetByAsset(AssetCode)
        For Each lq In lqL
            If lq.AssetInd.Equals("I", StringComparison.OrdinalIgnoreCase) _
             OrElse lq.AssetInd.Equals("V", StringComparison.OrdinalIgnoreCase) Then
                baseGross += lq.Amount
                otherGross += lq.OtherAmt
            ElseIf lq.AssetInd.Equals("D", StringComparison.OrdinalIgnoreCase) Then
                baseDeprec += lq.Amount
                otherDeprec += lq.OtherAmt
            End If
        Next
        If msg IsNot Nothing Then msg.AppendFormat(SatResourceProxy.ResStr("Recalculated asset values for :{0}{1}"), AssetCode, Environment.NewLine)
        ' Net is gross plus depreciation, so depreciation lowers net only when its amounts are
        ' negative. Example: I 1000 and D -200 give gross 1000, depreciation -200 and net 800.
        baseNet = baseGross + baseDeprec
        otherNet = otherGross + otherDeprec
        ' The balances are written straight into the fields, so MarkDirty is needed for Save to
        ' accept the object. Period values are left unchanged.
        Dim asr As AR = AR.GetAR(AssetCode)
        asr._baseGross.Float = baseGross
        asr._baseDep.Float = baseDeprec
        asr._baseNet.Float = baseNet
        asr._otherGros = otherGross
        asr._otherDep = otherDeprec
        asr._otherNet = otherNet
        asr.MarkDirty()
        asr.Save()
    End Sub

    ''' <summary>
    ''' Serializable so it can pass through the data portal; it carries only the asset code.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public AssetCode As String
        Public Sub New(ByVal code As String)
            AssetCode = code
        End Sub
    End Class
End Class

End Namespace

' Holds one read-only line of account data read from a data reader: an account code, ten analysis
' codes, a conversion code and two amounts, identified by a line number. Revaluation figures are
' computed on each read rather than stored. The converter comes from the assigned _converter or,
' failing that, a fresh CVInfoList lookup by conversion code, end period and account. ConvRate,
' RevRate, RevAmount and Difference are all derived from that converter and the two amounts, and
' instances sort and match by trimmed line number through CompareTo.
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports System.Data.SqlClient
Imports System.Text
Imports velvatix.BO.Properties
Imports velvatix.Helper
Imports velvatix.Helper.ParseHelper

Namespace LA
    <Serializable()> _
    Public Class LRVInfo
        Inherits ReadOnlyBase(Of LRVInfo)

        Implements IComparable
#Region " Business Properties and Methods "
#Region "ToString Function "
        ''' <summary>
        ''' Identity and sort key; it is not read from the data reader, so it stays empty unless
        ''' assigned through this Friend field or EmptyLRVInfo.
        ''' </summary>
        Friend _lineNo As String = String.Empty
        ''' <summary>
        ''' When set, it overrides the lookup in GetConverter.
        ''' </summary>
        Friend _converter As CVInfo = Nothing

        ''' <summary>
        ''' Period passed to the converter lookup.
        ''' </summary>
        Friend _endPeriod As New SmartPeriod("C")

        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property LineNo() As String
            Get
                Return _lineNo
            End Get
        End Property
        Public Function GetConverter() As CVInfo
            ' Without an assigned converter each call repeats the lookup and nothing is cached, so
            ' RevAmount, which also reads RevRate, performs two lookups.
            If _converter Is Nothing Then
                Return CVInfoList.GetConverter(ConvCode, _endPeriod, AccntCode)
            Else
                Return _converter
            End If
        End Function
#End Region
        Private _accntCode As String = String.Empty
        Private _analT0 As String = String.Empty
        Private _analT1 As String = String.Empty
        Private _analT2 As String = String.Empty
        Private _analT3 As String = String.Empty
        Private _analT4 As String = String.Empty
        Private _analT5 As String = String.Empty
        Private _analT6 As String = String.Empty
        Private _analT7 As String = String.Empty
        Private _analT8 As String = String.Empty
        Private _analT9 As String = String.Empty
        Private _convCode As String = String.Empty
        Private _amount As Decimal
        Private _otherAmt As Decimal
        Friend _revRate As Decimal

        Public ReadOnly Property AccntCode() As String
            Get
                Return _accntCode
            End Get
        End Property
        Public ReadOnly Property Descriptn() As String
            Get
                ' Looked up from the account list on every read, not stored.
                Return CAInfoList.GetDescription(_accntCode)
            End Get
        End Property
        Public ReadOnly Property AnalT0() As String
            Get
                Return _analT0
            End Get
        End Property
        Public ReadOnly Property AnalT1() As String
            Get
                Return _analT1
            End Get
        End Property
        Public ReadOnly Property AnalT2() As String
            Get
                Return _analT2
            End Get
        End Property
        Public ReadOnly Property AnalT3() As String
            Get
                Return _analT3
            End Get
        End Property
        Public ReadOnly Property AnalT4() As String
            Get
                Return _analT4
            End Get
        End Property
        Public ReadOnly Property AnalT5() As String
            Get
                Return _analT5
            End Get
        End Property
        Public ReadOnly Property AnalT6() As String
            Get
                Return _analT6
            End Get
        End Property
        Public ReadOnly Property AnalT7() As String
            Get
                Return _analT7
            End Get
        End Property
        Public ReadOnly Property AnalT8() As String
            Get
                Return _analT8
            End Get
        End Property
        Public ReadOnly Property AnalT9() As String
            Get
                Return _analT9
            End Get
        End Property
        Public ReadOnly Property ConvCode() As String
            Get
                Return _convCode
            End Get
        End Property
        Public ReadOnly Property Amount() As Decimal
            Get
                Return _amount
            End Get
        End Property
        Public ReadOnly Property OtherAmt() As Decimal
            Get
                Return _otherAmt
            End Get
        End Property

        ''' <summary>
        ''' Rate implied by the two stored amounts, as computed by the converter's SpotRate.
        ''' </summary>
        Public ReadOnly Property ConvRate() As Decimal
            Get
                Return Me.GetConverter.SpotRate(_amount, _otherAmt)
            End Get
        End Property
        Public ReadOnly Property RevRate() As Decimal
            Get
                ' Rate held by the converter, independent of this line's amounts.
                Return Me.GetConverter.Rate
            End Get
        End Property
        Public ReadOnly Property RevAmount() As Decimal
            Get
                ' Converts the other amount to base with the converter rate, then rounds through
                ' RoundBA.
                Return GetConverter.Convert2BaseAmount(_otherAmt, RevRate).RoundBA
            End Get
        End Property

        Public ReadOnly Property Difference() As Decimal
            Get
                ' For example, RevAmount 105.00 and Amount 100.00 give 5.00; a negative result
                ' means the revalued amount is below the stored one.
                Return (RevAmount - Amount).RoundBA
            End Get
        End Property

        Protected Overrides Function GetIdValue() As Object
            ' The id is the line number, passed through String.Format as the format text.
            Return String.Format(_lineNo)
        End Function

        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo

            ' Accepts any object and compares against the trimmed text of its ToString.
            Dim IDSearched As String = IDObject.ToString
            Dim inputIDTrimmed As String = IDSearched.Trim
            ' Both sides are trimmed and compared as text, not as numbers: "10" against "9"
            ' returns -1 because "1" sorts before "9".
            If _lineNo.Trim < inputIDTrimmed Then
                Return -1
            ElseIf _lineNo.Trim > inputIDTrimmed Then
                Return 1
            Else
                Return 0
            End If

        End Function

#End Region

#Region " Factory Methods "

        Friend Shared Function GetLRVInfo(ByVal dr As SafeDataReader) As LRVInfo

            Return New LRVInfo(dr)

        End Function

        ''' <summary>
        ''' Makes an object carrying only a line number, with every other field at its default,
        ''' which serves as a search key for CompareTo.
        ''' </summary>
        Friend Shared Function EmptyLRVInfo(Optional ByVal pLineNo As String = "") As LRVInfo
            Dim objLRVInfo As New LRVInfo()
            With objLRVInfo
                ._lineNo = pLineNo
            End With
            Return objLRVInfo
        End Function

#End Region

#Region " Constructors "

        Private Sub New(ByVal dr As SafeDataReader)
            Dim FieldName As String
            ' Walks every reader column by name, so column order does not matter, unknown columns
            ' are ignored and missing ones leave the field at its empty or zero default.
            For Ix As Integer = 0 To dr.FieldCount - 1
                FieldName = dr.GetName(Ix)
                If FieldName = "ACCNT_CODE" Then
                    ' TrimEnd strips trailing spaces, so lookups such as Descriptn and
                    ' GetConverter use the bare code.
                    _accntCode = dr.GetString(Ix).TrimEnd
                ElseIf FieldName = "ANAL_T0" Then
                    _analT0 = dr.GetString(Ix).TrimEnd
                ElseIf FieldName = "ANAL_T1" Then
                    _analT1 = dr.GetString(Ix).TrimEnd
                ElseIf FieldName = "ANAL_T2" Then
                    _analT2 = dr.GetString(Ix).TrimEnd
                ElseIf FieldName = "ANAL_T3" Then
                    _analT3 = dr.GetString(Ix).TrimEnd
                ElseIf FieldName = "ANAL_T4" Then
                    _analT4 = dr.GetString(Ix).TrimEnd
                ElseIf FieldName = "ANAL_T5" Then
                    _analT5 = dr.GetString(Ix).TrimEnd
                ElseIf FieldName = "ANAL_T6" Then
                    _analT6 = dr.GetString(Ix).TrimEnd
                ElseIf FieldName = "ANAL_T7" Then
                    _analT7 = dr.GetString(Ix).TrimEnd
                ElseIf FieldName = "ANAL_T8" Then
                    _analT8 = dr.GetString(Ix).TrimEnd
                ElseIf FieldName = "ANAL_T9" Then
                    _analT9 = dr.GetString(Ix).TrimEnd
                ElseIf FieldName = "CONV_CODE" Then
                    _convCode = dr.GetString(Ix).TrimEnd
                ElseIf FieldName = "AMOUNT" Then
                    ' Amounts are read as Decimal directly, with no trimming or conversion.
                    _amount = dr.GetDecimal(Ix)
                ElseIf FieldName = "OTHER_AMT" Then
                    _otherAmt = dr.GetDecimal(Ix)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Used by EmptyLRVInfo, which then sets only the line number.
        ''' </summary>
        Private Sub New()
            ' used to create new objects
        End Sub

#End Region

    End Class

End Namespace

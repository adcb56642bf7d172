' Holds one reconciliation row: period, date, journal number, reference, account code,
' description, debit or credit marker, amounts, TKDU and hold reference, most with public setters.
' ORIGINAL, OFFSET and the no-match flag have no public setter and are filled through Friend
' fields inside the assembly. CROSSCHECK adds the offset to the amount, and SHOW combines the
' original flag, the no-match flag, TKDU and CROSSCHECK or OFFSET into a Y or N answer.
Imports velvatix.Helper
Namespace LA
''' <summary>
''' One row of account reconciliation data. The Friend constructor and fields mean rows
''' are built and filled inside this assembly.
''' </summary>
Public Class ALVAS


    Friend Sub New()

    End Sub


    ''' <summary>
    ''' Starting as an empty string lets SHOW call Equals on it without a null check; any value
    ''' other than Y, in either case, makes the row count as not original.
    ''' </summary>
    Friend _original As String = String.Empty

    Public ReadOnly Property ORIGINAL() As String
        Get

            Return _original
        End Get
    End Property
    ''' <summary>
    ''' When True on an original row, SHOW returns Y before TKDU or CROSSCHECK are looked at; rows
    ''' that are not original ignore it.
    ''' </summary>
    Friend _NoCorrespondingFound As Boolean
    Public ReadOnly Property SHOW() As String
        Get

            If (_original.Equals("Y", StringComparison.OrdinalIgnoreCase)) Then
                If _NoCorrespondingFound Then
                    Return "Y"
                End If
                ' An original row shows N only when TKDU is empty and CROSSCHECK is zero: offset
                ' -150 and amount 150 give CROSSCHECK 0, so the result is N, while offset -100
                ' gives 50 and the result is Y.
                If String.IsNullOrEmpty(Me.TKDU) AndAlso Me.CROSSCHECK = 0 Then
                    Return "N"
                Else
                    Return "Y"
                End If
            Else
                ' A row that is not original shows Y only while its offset is zero; any nonzero
                ' offset turns it to N.
                If Me.OFFSET = 0 Then
                    Return "Y"
                End If
                Return "N"

            End If
        End Get
    End Property
    Private _period As String
    Public Property PERIOD() As String
        Get
            Return _period
        End Get
        Set(ByVal Value As String)
            _period = Value
        End Set
    End Property
    Private _TRANS_DATE As String
    Public Property TRANS_DATE() As String
        Get
            Return _TRANS_DATE
        End Get
        Set(ByVal Value As String)
            _TRANS_DATE = Value
        End Set
    End Property
    Private _JRNAL_NO As Int32
    ''' <summary>
    ''' Dayboook Reference No
    ''' </summary>
    Public Property JRNAL_NO() As Int32
        Get
            Return _JRNAL_NO
        End Get
        Set(ByVal Value As Int32)
            _JRNAL_NO = Value
        End Set
    End Property
    Private _TREFERENCE As String
    Public Property TREFERENCE() As String
        Get
            Return _TREFERENCE
        End Get
        Set(ByVal Value As String)
            _TREFERENCE = Value
        End Set
    End Property
    Private _ACCNT_CODE As String
    Public Property ACCNT_CODE() As String
        Get
            Return _ACCNT_CODE
        End Get
        Set(ByVal Value As String)
            _ACCNT_CODE = Value
        End Set
    End Property
    Public ReadOnly Property ACCNT_CODE3() As String
        Get
            ' Trim removes any space padding FitLeft adds, so a code shorter than three characters
            ' comes back without trailing spaces; the 4, 5 and 6 variants follow the same pattern.
            Return _ACCNT_CODE.FitLeft(3, " "c).Trim
        End Get
    End Property
    Public ReadOnly Property ACCNT_CODE4() As String
        Get
            Return _ACCNT_CODE.FitLeft(4, " "c).Trim
        End Get
    End Property
    Public ReadOnly Property ACCNT_CODE5() As String
        Get
            Return _ACCNT_CODE.FitLeft(5, " "c).Trim
        End Get
    End Property
    Public ReadOnly Property ACCNT_CODE6() As String
        Get
            Return _ACCNT_CODE.FitLeft(6, " "c).Trim
        End Get
    End Property
    Private _DESCRIPTN As String

    ''' <summary>
    ''' abstract
    ''' </summary>
    Public Property DESCRIPTN() As String
        Get

            Return _DESCRIPTN
        End Get
        Set(ByVal Value As String)

            _DESCRIPTN = Value
        End Set
    End Property
    Private _D_C As String
    Public Property D_C() As String
        Get

            Return _D_C
        End Get
        Set(ByVal Value As String)

            _D_C = Value
        End Set
    End Property
    ''' <summary>
    ''' Both amounts are kept in SmartFloat fields and exposed as Decimal through their Float member
    ''' in both directions.
    ''' </summary>
    Private _AMOUNT As SmartFloat
    Public Property AMOUNT() As Decimal
        Get

            Return _AMOUNT.Float
        End Get
        Set(ByVal Value As Decimal)

            _AMOUNT.Float = Value
        End Set
    End Property
    Private _OTHER_AMT As SmartFloat
    Public Property OTHER_AMT() As Decimal
        Get

            Return _OTHER_AMT.Float
        End Get
        Set(ByVal Value As Decimal)

            _OTHER_AMT.Float = Value
        End Set
    End Property
    Friend _offset As Decimal
    Public ReadOnly Property OFFSET() As Decimal
        Get
            Return _offset
        End Get
    End Property
    Public ReadOnly Property CROSSCHECK() As Decimal
        Get

            ' A zero offset gives zero rather than the amount; otherwise the result is offset plus
            ' amount, so offset -80 with amount 100 gives 20.
            If _offset = 0 Then Return 0
            Return _offset + _AMOUNT.Float
        End Get
    End Property
    Private _TKDU As String
    Public Property TKDU() As String
        Get

            Return _TKDU
        End Get
        Set(ByVal Value As String)

            _TKDU = Value
        End Set
    End Property
    Private _HOLD_REF As String
    Public Property HOLD_REF() As String
        Get

            Return _HOLD_REF
        End Get
        Set(ByVal Value As String)

            _HOLD_REF = Value
        End Set
    End Property
End Class
End Namespace

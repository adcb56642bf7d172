Imports velvatix.Helper

''' <summary>
''' Holiday stores the day and month as integers but exposes them as two-digit strings. ToString and
''' GetHashCode both use a month-then-day key, so month 12, day 5 gives "1205".
''' </summary>
<Serializable()> _
Public Class Holiday
    Private _day As Integer
    Private _month As Integer
    Private _descriptn As String = String.Empty
    Public Property Day() As String
        Get
            ' "{0:00}" pads to two digits, so day 7 reads back as "07". WorkingDay joins Month &
            ' Day and relies on this padding to match dates formatted with "MMdd".
            Return String.Format("{0:00}", _day)
        End Get
        Set(ByVal value As String)
            _day = value.ToInteger
        End Set
    End Property
    Public Property Month() As String
        Get
            Return String.Format("{0:00}", _month)
        End Get
        Set(ByVal value As String)
            _month = value.ToInteger
        End Set
    End Property
    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal value As String)
            _descriptn = value
        End Set
    End Property
    Public Overrides Function GetHashCode() As Integer
        Return String.Format("{0:00}{1:00}", _month, _day).GetHashCode
    End Function
    Public Overrides Function ToString() As String
        Return String.Format("{0:00}{1:00}", _month, _day)
    End Function
End Class

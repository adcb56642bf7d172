Imports velvatix.Helper

''' <summary>
''' A non-working date with a description and weekend and holiday flags. The date is set as text on
''' a SmartDate and read back through ToSunDate, which ToString also returns.
''' </summary>
<Serializable()> _
Public Class NonWorkingDate
    Private _theDate As New SmartDate
    Private _descriptn As String = String.Empty
    ''' <summary>
    ''' Both flags are held as strings, "Y" for true and an empty string for false. Reading compares
    ''' case-insensitively, so a stored "y" also counts as true.
    ''' </summary>
    Private _isWeekend As String = String.Empty
    Private _isHoliday As String = String.Empty
    Public Property TheDate() As String
        Get
            Return _theDate.Date.ToSunDate
        End Get
        Set(ByVal value As String)
            _theDate.Text = value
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
    Public Overrides Function ToString() As String
        Return TheDate
    End Function
    Public Property IsWeekend() As Boolean
        Get
            Return _isWeekend.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            _isWeekend = If(value, "Y", "")
        End Set
    End Property
    Public Property IsHoliday() As Boolean
        Get
            Return _isHoliday.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            _isHoliday = If(value, "Y", "")
        End Set
    End Property
End Class

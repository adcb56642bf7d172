Imports Csla.Data

Namespace EAM

Partial Public Class JPMInfo

    ''' <summary>
    ''' Builds a read-only material line summary, either empty or from the current reader row; text
    ''' columns lose trailing spaces, and decimal columns are assigned to the Text of the wrapper
    ''' fields without an explicit conversion.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Same columns and trimming as JPM.FetchObject.</summary>
    Private Sub New(ByVal dr As SafeDataReader)
        _jpNum = dr.GetString("JP_NUM").TrimEnd
        _jpTask = dr.GetString("JP_TASK").TrimEnd
        _itemCode = dr.GetString("ITEM_CODE").TrimEnd
        _location = dr.GetString("LOCATION").TrimEnd
        ' QUANTITY is read as a decimal, so fractional quantities such as 2.5 are kept.
        _quantity.Text = dr.GetDecimal("QUANTITY")
        _directReq = dr.GetString("DIRECT_REQ").TrimEnd
        _vendor = dr.GetString("VENDOR").TrimEnd
        _jmDesc1 = dr.GetString("JM_DESC1").TrimEnd
        _jmDesc2 = dr.GetString("JM_DESC2").TrimEnd
        _jmDesc3 = dr.GetString("JM_DESC3").TrimEnd
        _jmValue1.Text = dr.GetDecimal("JM_VALUE1")
        _jmValue2.Text = dr.GetDecimal("JM_VALUE2")
        _jmValue3.Text = dr.GetDecimal("JM_VALUE3")
    End Sub

End Class

End Namespace


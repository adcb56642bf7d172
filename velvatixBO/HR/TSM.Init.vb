Namespace HR

  Partial Public Class TSM

    ''' <summary>A child line of TSMs with every text field empty and no quantities.</summary>
    Private Sub New(ByVal pLineNo As Integer)
      MarkAsChild()
      _lineNo = pLineNo
      _emplCode = String.Empty
      _descriptn = String.Empty
      _ts0 = String.Empty : _ts1 = String.Empty : _ts2 = String.Empty : _ts3 = String.Empty : _ts4 = String.Empty
      _ts5 = String.Empty : _ts6 = String.Empty : _ts7 = String.Empty : _ts8 = String.Empty : _ts9 = String.Empty
      _defUnit = String.Empty
      _tsGroup = String.Empty
      _display = String.Empty
      _isInformation = String.Empty
    End Sub

  End Class

End Namespace

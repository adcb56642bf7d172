Partial Public Class CMDInfo
  ''' <summary>The command's id without its sequence: the key the command pickers search and sort by.</summary>
  Public ReadOnly Property IDKey As String
    Get
      Return _cmdId.Trim
    End Get
  End Property
End Class

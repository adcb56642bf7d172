Namespace Global.VELSARIA.Delegation

    ''' <summary>
    ''' Reads a cell for TT_VELSARIA: True when address is a cell reference; result receives the
    ''' cell's value.
    ''' </summary>
    Public Delegate Function IsCellAddress(ByVal address As String, ByRef result As String) As Boolean

    ''' <summary>The workbook's range names, for the dialogs' name pickers.</summary>
    Public Delegate Function GetNames() As String()

End Namespace

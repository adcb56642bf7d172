Imports velvatix.Helper

' Members these classes declare, tied to the interfaces they implement.
Namespace LA
Partial Public Class CN
    ''' <summary>
    ''' Private, so reached only through IGenPartObject; each one forwards to CN's own same-named
    ''' member, giving interface and direct callers one result.
    ''' </summary>
    Private Function IGen_myCommands() As String() Implements IGenPartObject.myCommands
        Return myCommands()
    End Function
    Private Function IGen_myFullName() As String Implements IGenPartObject.myFullName
        Return myFullName()
    End Function
    Private Function IGen_myName() As String Implements IGenPartObject.myName
        Return myName()
    End Function
    Private Function IGen_myQueryList() As IList Implements IGenPartObject.myQueryList
        Return myQueryList()
    End Function
End Class

Partial Public Class GP
    ''' <summary>
    ''' Callers holding GP as BO.ICurrencyConvertable receive exactly what GP's own SDate and
    ''' SPeriod return.
    ''' </summary>
    Private Function ICurrencyConvertable_SDate() As SmartDate Implements BO.ICurrencyConvertable.SDate
        Return SDate()
    End Function
    Private Function ICurrencyConvertable_SPeriod() As SmartPeriod Implements BO.ICurrencyConvertable.SPeriod
        Return SPeriod()
    End Function
End Class

Partial Public Class LQList
    ''' <summary>
    ''' An unlock through BO.IQueryWorkSheet runs LQList's own UnlockAll.
    ''' </summary>
    Private Sub IQueryWorkSheet_UnlockAll() Implements BO.IQueryWorkSheet.UnlockAll
        UnlockAll()
    End Sub
End Class

Partial Public Class HPInfoList
    ''' <summary>
    ''' Same forwarding as LQList, for HPInfoList.
    ''' </summary>
    Private Sub IQueryWorkSheet_UnlockAll() Implements BO.IQueryWorkSheet.UnlockAll
        UnlockAll()
    End Sub
End Class
End Namespace

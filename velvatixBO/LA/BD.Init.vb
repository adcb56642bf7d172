Namespace LA
Partial Public Class BD
    ''' <summary>A budget ledger belongs to the business entity current when it is made or loaded;
    ''' a new one starts blank.</summary>
    Private Sub New()
        _DTB = Context.CurrentBECode
        _budgetCode = String.Empty : _lookup = String.Empty : _descriptn = String.Empty
        _dag = String.Empty : _allowsUnbalanceJournal = String.Empty : data = String.Empty
    End Sub
End Class
End Namespace

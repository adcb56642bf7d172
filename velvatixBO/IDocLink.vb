''' <summary>
''' Supplies a document reference and a transaction type. WFI.SubmitObject stores the reference as
''' LinkRef.
''' </summary>
Public Interface IDocLink
    Function Get_DOL_Reference() As String
    Function Get_TransType() As String
End Interface

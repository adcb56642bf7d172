Partial Public Class DBO

    ''' <summary>
    ''' The per-entity objects of the resource Required_Reference_DBO: DBO elements grouped under
    ''' their category (Entity, Ledger, User), each with its Install script.
    ''' </summary>
    Private Shared Function Get_Required_Entity_DBO() As XElement
        Return XElement.Parse(My.Resources.Required_Reference_DBO)
    End Function

End Class

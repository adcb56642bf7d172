Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient

Namespace LA
''' <summary>The lines of a journal (J), numbered 1, 2, ... in the order they are added.</summary>
<Serializable()> _
Public Class JLines
    Inherits BusinessListBase(Of JLines, JLine)

    Friend _parent As J

    ''' <summary>A line typed into the journal takes the journal's type, period, date, reference,
    ''' description and source.</summary>
    Protected Overrides Function AddNewCore() As Object
        Dim line As JLine = JLine.NewJLine(If(_parent Is Nothing, String.Empty, _parent.JrnalType))
        AddNewLine(line)
        If _parent IsNot Nothing Then
            line.Period = _parent.Period
            line.TransDate = _parent.TransDate
            line.Treference = _parent.Treference
            line.Descriptn = _parent.Descriptn
            If Not String.IsNullOrEmpty(_parent.JrnalSrce) Then line.JrnalSrce = _parent.JrnalSrce
            line.CheckValidation()
        End If
        Return line
    End Function

    ''' <summary>Appends the line with the next line number.</summary>
    Public Sub AddNewLine(ByVal line As JLine)
        If line Is Nothing Then Return
        Dim nextLine As Integer = If(Count = 0, 1, Me.Max(Function(l) l._jrnalLine) + 1)
        Add(line)
        line._jrnalLine = nextLine
    End Sub

    Friend Shared Function NewJLines(ByVal parent As J) As JLines
        Return New JLines(parent)
    End Function

    Friend Shared Function GetJLines(ByVal dr As SafeDataReader, ByVal parent As J) As JLines
        Dim lines As New JLines(parent)
        lines.RaiseListChangedEvents = False
        While dr.Read
            lines.Add(JLine.GetJLine(dr))
        End While
        lines.RaiseListChangedEvents = True
        Return lines
    End Function

    Private Sub New(ByVal parent As J)
        _parent = parent
        MarkAsChild()
    End Sub

    ''' <summary>Removed lines are deleted from the ledger; the others are staged (rough when the
    ''' journal is posted rough) for the journal's LedgerPosting commit.</summary>
    Friend Sub Update(ByVal cn As SqlConnection, ByVal parent As J)
        RaiseListChangedEvents = False
        For Each line As JLine In DeletedList
            line.DeleteSelf(cn, parent)
        Next
        DeletedList.Clear()
        For Each line As JLine In Me
            line.isRough = (parent._status = JStatus.toPostRough)
            If line.IsNew Then
                line.Insert(cn, parent)
            Else
                line.Update(cn, parent)
            End If
        Next
        RaiseListChangedEvents = True
    End Sub
End Class
End Namespace

Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data

Namespace PO

''' <summary>Numbering shared by the purchasing line lists (SPMFDET rows).</summary>
Friend Module POLineListHelper

    ''' <summary>The next three-digit line number after the highest main line number in use.</summary>
    Friend Function NextLineNo(ByVal lines As IEnumerable(Of String)) As String
        Dim max As Integer = 0
        For Each l In lines
            Dim n As Integer
            If Integer.TryParse(StrUtilities.FitRight(If(l, String.Empty).Trim, 3).Trim, n) Then max = Math.Max(max, n)
        Next
        Return String.Format("{0:000}", max + 1)
    End Function

End Module

''' <summary>An order's lines read from SPMFDET and saved with it (order, goods received note, invoice).</summary>
<Serializable()> _
Public MustInherit Class POLineList(Of T As POLineList(Of T))
    Inherits BusinessListBase(Of T, POLine)

    ''' <summary>Adds the rows of dr as lines, in the working mode given (none keeps the line's own).</summary>
    Protected Sub Load(ByVal dr As SafeDataReader, ByVal mode As WorkingMode?)
        RaiseListChangedEvents = False
        While dr.Read
            Dim line As POLine = POLine.GetPOLine(dr)
            If mode.HasValue Then line._Mode = mode.Value
            Add(line)
        End While
        RaiseListChangedEvents = True
    End Sub

    Friend Sub Update(ByVal cn As SqlConnection, ByVal parent As Object)
        RaiseListChangedEvents = False
        For Each line As POLine In DeletedList
            line.DeleteSelf(cn)
        Next
        DeletedList.Clear()
        For Each line As POLine In Me
            If line.IsNew Then line.Insert(cn) Else line.Update(cn)
        Next
        RaiseListChangedEvents = True
    End Sub

End Class

''' <summary>The lines of a purchase order (POH).</summary>
<Serializable()> _
Public Class POLines
    Inherits POLineList(Of POLines)

    Friend _parent As POH

    ''' <summary>A new line numbered after the others, set up from the order and its transaction type.</summary>
    Protected Overrides Function AddNewCore() As Object
        If _parent Is Nothing Then Return MyBase.AddNewCore()
        Dim pd As PDInfo = _parent.TransTypeInfo
        Dim line As POLine = POLine.NewPOLine(_parent.OrderRef, NextLineNo(Me.Select(Function(l) l.TransLine)))
        line._transType = _parent.TransType
        line.TransCd = pd.D_C
        line.StockUpd = If(pd.UpdateStock, "Y", "")
        line.LineVal = pd.CalCode2ValueOrdinal(pd.LineValue)
        line.MatchVal = pd.CalCode2ValueOrdinal(pd.MatchValue1)
        line.BcheckValue = pd.CalCode2ValueOrdinal(pd.BudgetValue)
        line._orderDate.Text = _parent._orderDate.DBValue.ToString
        line.DelAdvisd = _parent._delAdvisd
        POStateMachine.AssignStatusFor_NewPOLine(line, _parent)
        Add(line)
        Return line
    End Function

    Friend Shared Function NewPOLines(ByVal parent As POH) As POLines
        Return New POLines(parent)
    End Function

    Friend Shared Function GetPOLines(ByVal dr As SafeDataReader, ByVal parent As POH) As POLines
        Dim x As New POLines(parent)
        x.Load(dr, Nothing)
        Return x
    End Function

    Private Sub New(ByVal parent As POH)
        _parent = parent
        AllowNew = True
        MarkAsChild()
    End Sub

End Class

''' <summary>The order lines received through a goods received note (GRH).</summary>
<Serializable()> _
Public Class GRNLines
    Inherits POLineList(Of GRNLines)

    Friend _parent As GRH

    Friend Shared Function NewGRNLines(ByVal parent As GRH) As GRNLines
        Return New GRNLines(parent)
    End Function

    Friend Shared Function GetGRNLines(ByVal dr As SafeDataReader, ByVal parent As GRH) As GRNLines
        Dim x As New GRNLines(parent)
        x.Load(dr, WorkingMode.GRN)
        Return x
    End Function

    Private Sub New(ByVal parent As GRH)
        _parent = parent
        MarkAsChild()
    End Sub

End Class

''' <summary>The order lines matched by a supplier invoice (INH).</summary>
<Serializable()> _
Public Class INVLines
    Inherits POLineList(Of INVLines)

    Friend _parent As INH

    Friend Shared Function NewINVLines(ByVal parent As INH) As INVLines
        Return New INVLines(parent)
    End Function

    Friend Shared Function GetINVLines(ByVal dr As SafeDataReader, ByVal parent As INH) As INVLines
        Dim x As New INVLines(parent)
        x.Load(dr, WorkingMode.Invoice)
        Return x
    End Function

    Private Sub New(ByVal parent As INH)
        _parent = parent
        MarkAsChild()
    End Sub

End Class

''' <summary>The lines of a directly entered purchase invoice (PIH).</summary>
<Serializable()> _
Public Class PILines
    Inherits BusinessListBase(Of PILines, PILine)

    Friend _parent As PIH

    ''' <summary>A new line numbered after the others, set up from the invoice and its transaction type.</summary>
    Protected Overrides Function AddNewCore() As Object
        If _parent Is Nothing Then Return MyBase.AddNewCore()
        Dim pd As PDInfo = _parent.TransTypeInfo
        Dim line As PILine = PILine.NewPILine(_parent.OrderRef, NextLineNo(Me.Select(Function(l) l.TransLine)))
        line.TransType = pd.TransType
        line.TransCd = pd.D_C
        line.StockUpd = If(pd.UpdateStock, "Y", "")
        line.LineVal = pd.CalCode2ValueOrdinal(pd.LineValue)
        line.MatchVal = pd.CalCode2ValueOrdinal(pd.MatchValue1)
        line.BcheckValue = pd.CalCode2ValueOrdinal(pd.BudgetValue)
        line.OrderDate = _parent.OrderDate
        POStateMachine.AssignStatusFor_NewPILine(line, _parent)
        Add(line)
        Return line
    End Function

    Friend Shared Function NewPILines(ByVal parent As PIH) As PILines
        Return New PILines(parent)
    End Function

    Friend Shared Function GetPILines(ByVal dr As SafeDataReader, ByVal parent As PIH) As PILines
        Dim x As New PILines(parent)
        x.RaiseListChangedEvents = False
        While dr.Read
            x.Add(PILine.GetPILine(dr))
        End While
        x.RaiseListChangedEvents = True
        Return x
    End Function

    Private Sub New(ByVal parent As PIH)
        _parent = parent
        AllowNew = True
        MarkAsChild()
    End Sub

    Friend Sub Update(ByVal cn As SqlConnection, ByVal parent As PIH)
        RaiseListChangedEvents = False
        For Each line As PILine In DeletedList
            line.DeleteSelf(cn)
        Next
        DeletedList.Clear()
        For Each line As PILine In Me
            If line.IsNew Then line.Insert(cn) Else line.Update(cn)
        Next
        RaiseListChangedEvents = True
    End Sub

End Class

''' <summary>Order lines listed without their order (the supplier comes from each line).</summary>
<Serializable()> _
Public Class PODList
    Inherits BusinessListBase(Of PODList, POLine)
End Class

End Namespace

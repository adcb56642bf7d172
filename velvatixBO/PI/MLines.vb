Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data

Namespace PI

''' <summary>The lines of a stock movement (M), saved only through the movement.</summary>
<Serializable()> _
Public Class MLines
    Inherits BusinessListBase(Of MLines, MLine)

    Friend _parent As M

    ''' <summary>A new line of the movement's type and period, carrying the header reference and date.</summary>
    Protected Overrides Function AddNewCore() As Object
        If _parent Is Nothing Then Return MyBase.AddNewCore()
        Dim line As MLine
        If _parent._isPicking Then
            line = MLine.GeneratePickLine(_parent.MvmntType, _parent.Period)
        Else
            line = MLine.NewMLine(_parent.MvmntType, _parent.Period)
        End If
        AddNewLine(line)
        If Not String.IsNullOrEmpty(_parent.MvmntRef) Then line.MvmntRef = _parent.MvmntRef
        If Not String.IsNullOrEmpty(_parent.MvmntDate) Then line.MvmntDate = _parent.MvmntDate
        Return line
    End Function

    ''' <summary>Adds the line and numbers it after the highest batch line already in the list.</summary>
    Friend Sub AddNewLine(ByVal line As MLine)
        If line Is Nothing Then Exit Sub
        Dim maxLine As Integer = 0
        For Each l As MLine In Me
            maxLine = Math.Max(maxLine, l.BatchLine)
        Next
        Add(line)
        line.BatchLine = maxLine + 1
    End Sub

    ''' <summary>The line before the last one (the last is usually the line being entered), else a blank line.</summary>
    Public ReadOnly Property PrevLine() As MLine
        Get
            If Count > 1 Then Return Item(Count - 2)
            Return MLine.NewMLine(If(_parent Is Nothing, String.Empty, _parent.MvmntType), If(_parent Is Nothing, String.Empty, _parent.Period))
        End Get
    End Property

    ''' <summary>Adds to total the signed quantity of the lines of the item, from the given index on.</summary>
    Friend Sub SubTotal(ByVal itemCode As String, ByRef total As Decimal, ByVal fromIndex As Integer)
        For i As Integer = Math.Max(fromIndex, 0) To Count - 1
            If Item(i).ItemCode = itemCode Then total += Item(i).SQuantity
        Next
    End Sub

    Friend Shared Function NewMLines(ByVal parent As M) As MLines
        Return New MLines(parent)
    End Function

    Friend Shared Function GetMLines(ByVal dr As SafeDataReader, ByVal parent As M) As MLines
        Dim lines As New MLines(parent)
        lines.RaiseListChangedEvents = False
        While dr.Read
            lines.Add(MLine.GetMLine(dr, parent))
        End While
        lines.RaiseListChangedEvents = True
        Return lines
    End Function

    Private Sub New(ByVal parent As M)
        _parent = parent
        AllowNew = True
        MarkAsChild()
    End Sub

    ''' <summary>Deletes the removed lines, then inserts new lines and rewrites changed ones.</summary>
    Friend Sub Update(ByVal cn As SqlConnection, ByVal parent As M)
        RaiseListChangedEvents = False
        For Each line As MLine In DeletedList
            line.DeleteSelf(cn, parent)
        Next
        DeletedList.Clear()
        For Each line As MLine In Me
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

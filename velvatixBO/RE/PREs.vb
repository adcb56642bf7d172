' Editable child collection of PRE events under one PRO property. The parent PRO fixes the DTB,
' SITE and PropertyId used to load events in EVENT_NO order. New lines get the next event number
' and the parent's PropertyId. Update writes deletions first, then inserts new items and updates
' existing ones on the caller's connection.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports velvatix.Helper

Namespace RE
<Serializable()> _
Public Class PREs
    Inherits BusinessListBase(Of PREs, PRE)

    Friend _parent As PRO = Nothing

    Protected Overrides Function AddNewCore() As Object

        ' Without a parent the list cannot supply a PropertyId, so CSLA's default creation is used
        ' instead.
        If Not _parent Is Nothing Then
            Dim aLine As PRE = PRE.NewPRE(EventType.NotSpecified)
            aLine.PropertyId = _parent.PropertyId
            AddNewLine(aLine)
            Return aLine
        Else
            Return MyBase.AddNewCore()
        End If

    End Function


    ''' <summary>
    ''' A Nothing line is ignored. Otherwise EventNo is one more than the highest existing number,
    ''' e.g. events 1, 2 and 5 give 6, and an empty list starts at 1.
    ''' </summary>
    Friend Sub AddNewLine(ByVal _line As PRE)

        If _line Is Nothing Then
        Else
            Dim iEventNo As Integer = 1
            If MyBase.Items.Count > 0 Then
                Dim idList As List(Of Int32) = MyBase.Items.Select(Function(line) line.EventNo).ToList
                iEventNo = idList.Max + 1
            End If
            ' Passes the padded text, e.g. "00006".
            _line.EventNo = String.Format("{0:00000}", iEventNo)
            MyBase.Add(_line)
        End If

    End Sub


    Friend Shared Function NewPREs(ByVal parent As PRO) As PREs

        Return New PREs(parent)

    End Function

    Friend Shared Function GetPREs(ByVal ctx As ContextManager(Of REDataContext), ByVal parent As PRO) As PREs

        Return New PREs(ctx, parent)

    End Function

    Private Sub New(ByVal parent As PRO)
        _parent = parent
        MarkAsChild()
    End Sub

    Private Sub New(ByVal ctx As ContextManager(Of REDataContext), _
                       ByVal parent As PRO)
        _parent = parent
        MarkAsChild()
        Fetch(ctx)
    End Sub

    ''' <summary>
    ''' PRE.GetPRE is called with False for each row, and list-changed events stay off while rows
    ''' are added.
    ''' </summary>
    Private Sub Fetch(ByVal ctx As ContextManager(Of REDataContext))

        Me.RaiseListChangedEvents = False

        Dim result = From r In ctx.DataContext.velvatix_REM_PROPERTY_EVENTs _
                    Where r.DTB = _parent.DTB AndAlso _
                    r.SITE = _parent.SITE AndAlso _
                    r.PROPERTY_ID = _parent.PropertyId _
                    Order By r.EVENT_NO

        For Each r As velvatix_REM_PROPERTY_EVENT In result

            Dim rDoc As PRE = PRE.GetPRE(r, False)
            MyBase.Add(rDoc)

        Next r

        Me.RaiseListChangedEvents = True

    End Sub

    Friend Sub Update(ByVal cn As SqlConnection, ByVal parent As PRO)

        Me.RaiseListChangedEvents = False

        ' Deletions run before inserts and updates, and DeletedList is cleared so a later Update
        ' does not delete the same rows again.
        For Each item As PRE In Me.DeletedList
            item.DeleteSelf(cn)
        Next
        Me.DeletedList.Clear()

        For Each item As PRE In Me
            If item.IsNew Then
                ' PropertyId is restamped from the parent on every item, so the parent's current
                ' PropertyId reaches both new and existing events.
                item.PropertyId = parent.PropertyId
                ' The id is the hash of "property.event.type", e.g. "P001.3.NotSpecified", and can
                ' be negative.
                item._autoId = String.Format("{0}.{1}.{2}", _
                                                 item.PropertyId, _
                                                 item.EventNo, _
                                                 item.EventType).GetHashCode
                item.Insert(cn)
            Else
                item.PropertyId = parent.PropertyId
                ' Existing events keep the id they were loaded with; it is only derived when missing.
                If item._autoId = 0 Then
                    item._autoId = String.Format("{0}.{1}.{2}", _
                                                     item.PropertyId, _
                                                     item.EventNo, _
                                                     item.EventType).GetHashCode
                End If
                item.Update(cn)
            End If
        Next

        Me.RaiseListChangedEvents = True

    End Sub

End Class

End Namespace

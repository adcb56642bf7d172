' Holds the labor lines of one work order as a CSLA child list and saves them on the parent's
' connection. New lines added through data binding are created as children and stamped with the
' parent's work order number and a temporary negative line number. Loading reads every row from a
' reader without running validation. Saving first deletes removed lines and then inserts or
' updates the rest, after copying the parent's table suffix and work order number onto each line.
Imports System.Security.Permissions
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient

Namespace EAM

    <Serializable()> _
    Public Class WPLList
        Inherits BusinessListBase(Of WPLList, WPL)

        Friend _parent As WO = Nothing


        ''' <summary>
        ''' When there is a parent, the line is built and stamped here so bound grids get a fully
        ''' set-up child. Running the rules at once shows the labor warning on the empty row.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            If Not _parent Is Nothing Then
                ' manually create and insert child object
                Dim newObj As WPL = WPL.NewChildWPL
                AddNewLine(newObj)
                newObj.CheckRules()
                Return newObj
            Else
                Return MyBase.AddNewCore()
            End If
        End Function

        Friend Sub AddNewLine(ByVal _line As WPL)
            If _line Is Nothing Then Exit Sub
            _line._woNum = _parent.WoNum
            ' Temporary negative number from the list size. With 3 lines the new one gets -4.
            _line._lineNo = (Me.Count + 1) * (-1)
            ' Commits the parent's pending edits before the child is added.
            _parent.ApplyEdit()
            Me.Add(_line)
        End Sub


#Region " Object Factory Methods "

        Friend Shared Function NewWPLs(ByVal parent As WO) As WPLList

            Return New WPLList(parent)

        End Function

        Friend Shared Function GetWPLs(ByVal dr As SafeDataReader, ByVal parent As WO) As WPLList

            Return New WPLList(dr, parent)

        End Function

        Private Sub New(ByVal parent As WO)

            ' prevent direct creation
            _parent = parent
            MarkAsChild()

        End Sub

        Private Sub New(ByVal dr As SafeDataReader, ByVal parent As WO)

            ' prevent direct creation
            _parent = parent
            MarkAsChild()
            Fetch(dr)

        End Sub

#End Region

#Region " Data Access "

        Private Overloads Sub Fetch(ByVal dr As SafeDataReader)

            ' List-changed events are switched off while rows load so bound controls are not
            ' refreshed once per row.
            RaiseListChangedEvents = False
            Dim suppressValidation As Boolean = True
            While dr.Read
                Dim planLine As WPL = WPL.GetChildWPL(dr, suppressValidation)
                Add(planLine)

            End While
            RaiseListChangedEvents = True

        End Sub

        ''' <summary>
        ''' Deletions run first and DeletedList is then cleared. Each line takes the parent's _DTB
        ''' and WoNum so its SQL targets the parent's table and work order. IsNew decides between
        ''' Insert and Update.
        ''' </summary>
        Friend Overloads Sub Update(ByVal cn As SqlConnection, ByVal parent As WO)

            RaiseListChangedEvents = False
            ' update (thus deleting) any deleted child objects
            For Each planLine As WPL In DeletedList
                planLine._DTB = parent._DTB
                planLine._woNum = parent.WoNum
                planLine.DeleteSelf(cn)
            Next
            ' now that they are deleted, remove them from memory too
            DeletedList.Clear()

            ' add/update any current child objects
            For Each planLine As WPL In Me
                planLine._DTB = parent._DTB
                planLine._woNum = parent.WoNum
                If planLine.IsNew Then
                    planLine.Insert(cn)
                Else
                    planLine.Update(cn)
                End If
            Next
            RaiseListChangedEvents = True

        End Sub

#End Region
    End Class

End Namespace

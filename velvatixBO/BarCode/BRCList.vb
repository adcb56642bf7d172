' Holds a batch of editable bar code objects and offers them to the worksheet interface, so that
' PostRevision can save them in one pass. The other members return fixed names, an icon key and a
' command list for the host.
Imports System.Collections.Generic
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.Helper
Imports velvatix.BO.BarCode

Namespace BarCode

    Public Class BRCList : Inherits List(Of BRC)
        Implements IQueryWorkSheet ' this is not a ICoreWorkSheet. therefore no worksheet definition and no IO

#Region "Interface"

        ''' <summary>
        ''' Does nothing.
        ''' </summary>
        Public Sub UnlockAll() Implements velvatix.BO.IQueryWorkSheet.UnlockAll

        End Sub

        '--- LOOP through the list and post all elligible revisions
        Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements velvatix.BO.IQueryWorkSheet.PostRevision
            PostRevision = 0
            ' An index loop is used because each saved item must replace its slot, and For Each
            ' would not allow that.
            For i As Integer = 0 To Me.Count - 1
                Dim Item As BRC = Me(i)
                If Item.IsSavable Then
                    ' The object returned by Save is stored back, so later edits work on the saved
                    ' instance.
                    Me(i) = Item.Save()
                    ' The result counts only the items that were savable and saved, starting from
                    ' zero.
                    PostRevision = PostRevision + 1
                End If
            Next
        End Function

        Public Function IconName() As String Implements velvatix.BO.IQueryWorkSheet.IconName
            Return "BAR"
        End Function

        Public Function CommandOf(ByVal shortcut As String) As String Implements velvatix.BO.IQueryWorkSheet.CommandOf
            Return velvatix.Helper.Action.CommandOf(shortcut)
        End Function

        Public Function myFullName() As String Implements velvatix.BO.IQueryWorkSheet.myFullName
            Return "velvatix.BO.BarCode.BAR.Generate"
        End Function

        Public Function ExtendedDescriptn() As String Implements velvatix.BO.IQueryWorkSheet.ExtendedDescriptn
            Return String.Empty
        End Function

        Public Function IsolatedFileName() As String Implements velvatix.BO.IQueryWorkSheet.IsolatedFileName
            Return "BarcodeList"
        End Function

        Public Function myCommands() As String() Implements velvatix.BO.IQueryWorkSheet.myCommands
            Return {"SaveBarCode"}
        End Function
#End Region
    End Class

End Namespace

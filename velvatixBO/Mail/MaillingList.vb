' Holds a list of Receipient items and exposes it to the query worksheet framework through
' IQueryWorkSheet. It supplies a Mail icon, a MailingList file name and the commands Preview and
' Run.
Imports System.Collections.Generic
Imports velvatix.Helper
Imports velvatix.Common
Imports Csla

Namespace Mail
Public Class MaillingList
    Inherits List(Of Receipient)
    Implements IQueryWorkSheet
  Public Function CommandOf(ByVal shortcut As String) As String Implements IQueryWorkSheet.CommandOf
    ' Shortcut resolution is delegated to the shared Action.CommandOf.
    Return Action.CommandOf(shortcut)
  End Function

  Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
    Return String.Empty
  End Function

  Public Function IconName() As String Implements IQueryWorkSheet.IconName
    Return "Mail"
  End Function

  Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
    Return "MailingList"
  End Function

  ''' <summary>
  ''' VB sizes arrays by their upper bound, so cmds(1) holds two entries, at indexes 0 and 1.
  ''' </summary>
  Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
    Dim cmds(1) As String
    cmds(0) = "Preview"
    cmds(1) = "Run"
    Return cmds
  End Function

  Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
    Return GetType(MaillingList).ToString
  End Function

  Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
    Return 0
  End Function

  Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll

  End Sub
End Class
End Namespace

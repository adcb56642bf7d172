' Shared helpers for physical-movement lines: evaluating a formula against a line's variables,
' choosing an item allocation rule, and deriving a status code from that rule. Four IARule
' overloads (MLine, MILine, IA, PC) apply the same order: Nothing or a movement type without
' physical balance gives NoIA; next the item's allocation letter; then the movement type's manual
' flag; and last the default from BDInfo. GetStatus combines the chosen rule with the movement
' type's PrintDoc flag.
Option Strict Off
Imports velvatix.Helper
Imports velvatix.BO.PB


Namespace PI

    Public Class ICContext


        ''' <summary>
        ''' One evaluator is shared by all calls; each call adds its line's environment functions
        ''' before parsing and removes them afterwards.
        ''' </summary>
        Private Shared _ev As New Evaluator(eParserSyntax.OpenOffice, False)

        ''' <summary>
        ''' Registers the line's variables as environment functions, parses ValCode and returns the
        ''' resulting value as a Decimal.
        ''' </summary>
        Public Shared Function getValue(ByVal ValCode As String, ByRef line As iVariableBag) As Decimal

            Try
                _ev.AddEnvironmentFunctions(line)
                getValue = _ev.Parse(ValCode).value

            Catch ex As Exception

                ' A parse or evaluation failure reaches the caller, which shows or stops on it.
                Throw

            Finally
                ' Runs on both success and failure, so one line's functions are never left on the
                ' shared evaluator for the next call.
                _ev.RemoveEnvironmentFunctions(line)
            End Try

        End Function

        ''' <summary>
        ''' Four codes: NoIA with PrintDoc gives "00", NoIA without it gives "80"; any other rule
        ''' gives "05" with PrintDoc and "85" without. For example, a FIFO line whose movement type
        ''' does not print gives "85".
        ''' </summary>
        Public Shared Function GetStatus(ByRef line As MLine) As String

            Select Case IARule(line)
                Case velvatix.BO.PI.IARule.NoIA
                    If line.MvmntTypeInfo.PrintDoc = True Then Return "00" Else Return "80"
                Case Else
                    If line.MvmntTypeInfo.PrintDoc = True Then Return "05" Else Return "85"
            End Select

        End Function

        ''' <summary>
        ''' Same mapping as the MLine overload, applied to an MILine.
        ''' </summary>
        Public Shared Function GetStatus(ByRef line As MILine) As String

            Select Case IARule(line)
                Case velvatix.BO.PI.IARule.NoIA
                    If line.MvmntTypeInfo().PrintDoc = True Then Return "00" Else Return "80"
                Case Else
                    If line.MvmntTypeInfo.PrintDoc = True Then Return "05" Else Return "85"
            End Select

        End Function

        ''' <summary>
        ''' A Nothing line or a movement type without physical balance ends with NoIA before the
        ''' item is read.
        ''' </summary>
        Public Shared Function IARule(ByVal line As MLine) As IARule

            If line Is Nothing Then Return velvatix.BO.PI.IARule.NoIA

            'make sure its phy.balance movement type
            If Not line.MvmntTypeInfo.PhBalance Then Return velvatix.BO.PI.IARule.NoIA

            ' The code is upper-cased, so lower-case codes also match here.
            Select Case line.ItemInfo().AllocMeth.ToUpper()
                ' Letters map as F to FIFO, L to LIFO, X or E to FEFO and M to Manual; an item
                ' code of "x" becomes "X" and gives FEFO.
                Case "F"
                    Return velvatix.BO.PI.IARule.FIFO
                Case "L"
                    Return velvatix.BO.PI.IARule.LIFO
                Case "X", "E"
                    Return velvatix.BO.PI.IARule.FEFO
                Case "M"
                    Return velvatix.BO.PI.IARule.Manual
                Case Else
                    ' An empty or unknown allocation letter gives Manual when the movement type
                    ' asks for manual allocation, otherwise the default rule from BDInfo.
                    If line.MvmntTypeInfo.ManualAlloc Then Return velvatix.BO.PI.IARule.Manual Else Return BDInfo.GetBDInfo().AllocMeth
            End Select

        End Function

        ''' <summary>
        ''' Same decision as the MLine overload, read through the MILine's item info.
        ''' </summary>
        Public Shared Function IARule(ByVal line As MILine) As IARule
            If line Is Nothing Then Return velvatix.BO.PI.IARule.NoIA

            'make sure its phy.balance movement type
            If Not line.MvmntTypeInfo.PhBalance Then Return velvatix.BO.PI.IARule.NoIA

            Select Case line.ItemInfo().AllocMeth.ToUpper()
                Case "F"
                    Return velvatix.BO.PI.IARule.FIFO
                Case "L"
                    Return velvatix.BO.PI.IARule.LIFO
                Case "X", "E"
                    Return velvatix.BO.PI.IARule.FEFO
                Case "M"
                    Return velvatix.BO.PI.IARule.Manual
                Case Else
                    If line.MvmntTypeInfo.ManualAlloc Then Return velvatix.BO.PI.IARule.Manual Else Return BDInfo.GetBDInfo().AllocMeth
            End Select

        End Function

        ''' <summary>
        ''' Unlike the MLine and MILine overloads, the item info is looked up by item code through
        ''' IRInfoList.
        ''' </summary>
        Public Shared Function IARule(ByVal line As IA) As IARule

            If line Is Nothing Then Return velvatix.BO.PI.IARule.NoIA

            'make sure its phy.balance movement type
            If Not line.MvmntTypeInfo.PhBalance Then Return velvatix.BO.PI.IARule.NoIA

            Dim iir As IRInfo = IRInfoList.GetIRinfo(line.ItemCode)

            Select Case iir.AllocMeth.ToUpper()
                Case "F"
                    Return velvatix.BO.PI.IARule.FIFO
                Case "L"
                    Return velvatix.BO.PI.IARule.LIFO
                Case "X", "E"
                    Return velvatix.BO.PI.IARule.FEFO
                Case "M"
                    Return velvatix.BO.PI.IARule.Manual
                Case Else
                    If line.MvmntTypeInfo.ManualAlloc Then Return velvatix.BO.PI.IARule.Manual Else Return BDInfo.GetBDInfo().AllocMeth
            End Select

        End Function

        ''' <summary>
        ''' Same decision for a PC, with the movement-type info read once into mI for the
        ''' physical-balance check and the item info looked up by code.
        ''' </summary>
        Public Shared Function IARule(ByVal line As PC) As IARule

            If line Is Nothing Then Return velvatix.BO.PI.IARule.NoIA

            Dim mI As MDInfo = line.MvmntTypeInfo
            'make sure its phy.balance movement type
            If Not mI.PhBalance Then Return velvatix.BO.PI.IARule.NoIA

            Dim iir As IRInfo = IRInfoList.GetIRinfo(line.ItemCode)

            Select Case iir.AllocMeth.ToUpper()
                Case "F"
                    Return velvatix.BO.PI.IARule.FIFO
                Case "L"
                    Return velvatix.BO.PI.IARule.LIFO
                Case "X", "E"
                    Return velvatix.BO.PI.IARule.FEFO
                Case "M"
                    Return velvatix.BO.PI.IARule.Manual
                Case Else
                    If line.MvmntTypeInfo.ManualAlloc Then Return velvatix.BO.PI.IARule.Manual Else Return BDInfo.GetBDInfo().AllocMeth
            End Select

        End Function
        

    End Class

End Namespace

' Represents one component entry: a component code, a location, a quantity and the code of its
' parent. It also offers lookups that value the entry and find the component's own children.
' Values come from velvatix.BO.PB.IRInfoList by component code, multiplied by Quantity, and child
' lookups go to ASTInfoList. Unlike ASTC, the setters assign fields directly without CSLA change
' tracking, so editing a component does not mark it dirty.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.BO.DataAccess

Namespace PI
<Serializable()> _
Public Class ASTComponent

    Inherits BusinessBase(Of ASTComponent)

#Region " Business Properties and Methods "
    Private _myParent As String = String.Empty

    Private _componentIRCode As String = String.Empty
    Public Property ComponentIRCode() As String
        Get
            Return _componentIRCode
        End Get
        Set(ByVal Value As String)
            _componentIRCode = Value
        End Set
    End Property


    Public ReadOnly Property ComponentName() As String
        Get
            ' The description is looked up on every read, not stored.
            Return velvatix.BO.PB.IRInfoList.GetDescription(_componentIRCode)
        End Get
    End Property

    Private _location As String = String.Empty
    Public Property Location() As String
        Get
            Return _location
        End Get
        Set(ByVal value As String)
            _location = value
        End Set
    End Property

    Private _quantity As Decimal = 0
    Public Property Quantity() As Decimal
        Get
            Return _quantity
        End Get
        Set(ByVal Value As Decimal)
            _quantity = Value

        End Set
    End Property

    Private _ProcessComp As String = String.Empty
    Public Property ProcessComp() As String
        Get
            Return _ProcessComp
        End Get
        Set(ByVal Value As String)
            _ProcessComp = Value
        End Set
    End Property
    Friend _valueRatio As Decimal
#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' A public constructor, so callers create components directly. location defaults to an empty
    ''' string.
    ''' </summary>
    Public Sub New(ByVal componentCode As String, ByVal quantity As Decimal, ByVal myParent As String, Optional ByVal location As String = "")
        _componentIRCode = componentCode
        _location = location
        _quantity = quantity
        _myParent = myParent
    End Sub

    Public Function hasChild() As Boolean
        Dim master As ASTInfo = Nothing
        ' master is handed to ContainsCode, but only the Boolean result is returned.
        Return ASTInfoList.ContainsCode(_componentIRCode, master)
    End Function

    Public Function myChildrens() As BindingList(Of ASTComponent)
        Return ASTInfoList.GetASTChildOfMasterIR(_componentIRCode)
    End Function

    Protected Overrides Function GetIdValue() As Object

        ' The component code alone is the identity, so two components with the same code compare
        ' equal in CSLA.
        Return _componentIRCode

    End Function

    Public Function ComponentStdValue() As Decimal
        Dim value = velvatix.BO.PB.IRInfoList.GetIRinfo(_componentIRCode).StdCost * Quantity
        ' Falls back to the default purchase price when standard cost times quantity is zero. For
        ' example, StdCost 0, DefPurchPrice 2.5 and Quantity 4 give 10. A Quantity of 0 also takes
        ' this branch and still returns 0.
        If value = 0 Then
            Return velvatix.BO.PB.IRInfoList.GetIRinfo(_componentIRCode).DefPurchPrice * Quantity
        Else
            Return value
        End If

    End Function

    Public Function ComponentIR1Value() As Decimal

        Return velvatix.BO.PB.IRInfoList.GetIRinfo(_componentIRCode).BasePrice1 * Quantity
    End Function

    Public Function ComponentAVEValue() As Decimal

        Return velvatix.BO.PB.IRInfoList.GetIRinfo(_componentIRCode).AveCost * Quantity
    End Function

#End Region



End Class


End Namespace

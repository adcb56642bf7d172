' Holds a read-only summary of one labor row, used in cached lookups, built from a SafeDataReader
' row through GetCRFInfo or created empty with only a code. Through IInfo it exposes the labor
' code, the outside value and the description, so generic lookup code can treat it like other code
' lists.
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.Helper.BaseTypes
Imports velvatix.Helper.spcExtensions
Imports velvatix.Helper.GlobalConst
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System
Imports System.Linq.Enumerable
Imports System.Linq.Queryable

Namespace EAM
#Region " CRFInfo - Summary but cached object to use with Lookups "
	<Serializable()> _
	Partial Public Class CRFInfo : Inherits ReadOnlyBase(Of CRFInfo) : Implements IComparable, IInfo
		Private _laborCode As String
		Private _descriptn As String
		Private _outSide As String
		Private _calCode As String
		''' <summary>
		''' A plain integer here, unlike the SmartInt32 in CRF, so Quantity returns a number rather
		''' than text.
		''' </summary>
		Private _quantity As Int32
		Private _payRate As New SmartFloat
		Private _otScale As New SmartFloat
		Private _suspend As String
		Private _skills As String
		Private _updated As New SmartDate
		Private _updatedBy As String
		Private _recType As String

		''' <summary>
		''' As in CRF, Craft returns the labor code.
		''' </summary>
		Public ReadOnly Property Craft() As String
			Get
				Return _laborCode
			End Get
		End Property

		Public ReadOnly Property Descriptn() As String
			Get
				Return _descriptn
			End Get
		End Property

		Public ReadOnly Property OutSide() As String
			Get
				Return _outSide
			End Get
		End Property

		Public ReadOnly Property CalCode() As String
			Get
				Return _calCode
			End Get
		End Property

		Public ReadOnly Property Quantity() As Integer
			Get
				Return _quantity
			End Get
		End Property

		Public ReadOnly Property PayRate() As String
			Get
				Return _payRate.Text
			End Get
		End Property

		Public ReadOnly Property OtScale() As String
			Get
				Return _otScale.Text
			End Get
		End Property

		Public ReadOnly Property Suspend() As String
			Get
				Return _suspend
			End Get
		End Property

		Public ReadOnly Property Skills() As String
			Get
				Return _skills
			End Get
		End Property

		Public ReadOnly Property Updated() As String
			Get
				Return _updated.Text
			End Get
		End Property

		Public ReadOnly Property UpdatedBy() As String
			Get
				Return _updatedBy
			End Get
		End Property

		Public ReadOnly Property RecType() As String
			Get
				Return _recType
			End Get
		End Property

		Protected Overrides Function GetIdValue() As Object
			Return _laborCode
		End Function


		''' <summary>
		''' Same trimmed comparison as CRF: " L1 " against "L1" gives 0.
		''' </summary>
		Public Overloads Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
			Dim lIDObject As String = IDObject.ToString, trimmedIDObject As String = lIDObject.Trim()
			If _laborCode.Trim() < trimmedIDObject Then
				Return -1
			ElseIf _laborCode.Trim() > trimmedIDObject Then
				Return 1
			Else
				Return 0
			End If
		End Function
		Public ReadOnly Property Code As String Implements IInfo.Code
			Get
				Return _laborCode
			End Get
		End Property
		''' <summary>
		''' The IInfo lookup value is the outside field, not the description.
		''' </summary>
		Public ReadOnly Property LookUp As String Implements IInfo.LookUp
			Get
				Return _outSide
			End Get
		End Property
		Public ReadOnly Property Description As String Implements IInfo.Description
			Get
				Return _descriptn
			End Get
		End Property
		''' <summary>
		''' Clears the shared list cache, which affects all instances, not just this one.
		''' </summary>
		Public Sub InvalidateCache()
			CRFInfoList.InvalidateCache()
		End Sub

		Friend Shared Function GetCRFInfo(ByVal dr As SafeDataReader) As CRFInfo
			Return New CRFInfo(dr)
		End Function
		''' <summary>
		''' Only the labor code is set; EmptyCRFInfo("L1") gives Code "L1" while the other string
		''' fields stay Nothing.
		''' </summary>
		Friend Shared Function EmptyCRFInfo(Optional ByVal pLaborCode As String = "") As CRFInfo
			Dim info As New CRFInfo
			With info
				._laborCode = pLaborCode
			End With
			Return info
		End Function
	End Class
#End Region
End Namespace

' Read-only, serializable summary of one gadget row, built from a velvatix_RFMSC record or as a
' placeholder by EmptyGadgetInfo. The row constructor takes id, owner and updated date from
' columns and reads gadget type and header from the compressed XML in PSM_DATA. Identity is the
' gadget id: GetIdValue returns it, and CompareTo orders by its trimmed text.
#Region " Namespaces "
Imports System
Imports System.Xml.Linq
Imports System.Linq
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.Helper

Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.Gadget

#End Region

Namespace Gadget
    <Serializable()> _
    Public Class GadgetInfo
        Inherits ReadOnlyBase(Of GadgetInfo)
        Implements IComparable
        Implements IInfo

#Region "Attributes"
        Private _gadgetId As String = String.Empty
        Private _gadgetType As String = String.Empty
        Private _owner As String = String.Empty
        Private _updated As SmartDate
        Private _description As String = String.Empty
#End Region

#Region "Properties"
        Public ReadOnly Property GadgetId As String
            Get
                Return _gadgetId
            End Get
        End Property
        Public ReadOnly Property GadgetType As String
            Get
                Return _gadgetType
            End Get

        End Property

        Public ReadOnly Property Owner() As String
            Get
                Return _owner
            End Get
        End Property

        ''' <summary>
        ''' The Modified date in yyyy-MM-dd format.
        ''' </summary>
        Public ReadOnly Property Updated() As String
            Get
                Return _updated.ToString("yyyy-MM-dd")
            End Get
        End Property

#End Region

#Region "Overide methods"
        Protected Overrides Function GetIdValue() As Object
            ' The gadget id alone is the identity, and CSLA's ReadOnlyBase uses it for Equals and
            ' ToString; since KEY_FIELDS is stored trimmed, two rows with the same key compare
            ' equal.
            Return _gadgetId
        End Function
#End Region

#Region "IComparable interface"
        ''' <summary>
        ''' When user want to find an item in Collection object
        ''' ArrInfo.IndexOf(pArrId)
        ''' Must override method Equal()
        ''' </summary>
        ''' <param name="IDObject">The gadget id to compare with</param>
        ''' <remarks></remarks>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
            Dim arrId As String = IDObject.ToString
            Dim arrcode As String = arrId.Trim
            ' Both sides are trimmed, so id " G1 " compares equal to "G1"; otherwise order follows
            ' VB string comparison.
            If _gadgetId.Trim() < arrcode Then
                Return -1
            ElseIf _gadgetId.Trim() > arrcode Then
                Return 1
            Else
                Return 0
            End If
        End Function

#End Region

#Region "IInfo Interface"
        Public ReadOnly Property Code As String Implements IInfo.Code
            Get
                Return _gadgetId
            End Get
        End Property

        Public ReadOnly Property LookUp As String Implements IInfo.LookUp
            Get
                Return Leaf(_gadgetType)
            End Get
        End Property

        Public ReadOnly Property Description As String Implements IInfo.Description
            Get
                Return _description
            End Get
        End Property
#End Region

#Region "Cache-"
        Public Sub InvalidateCache()
            GadgetInfoList.InvalidateCache()
        End Sub
#End Region

#Region " Factory Methods "
        Friend Shared Function GetGadgetInfo(ByVal _row As velvatix_RFMSC) As GadgetInfo
            Return New GadgetInfo(_row)
        End Function

        ''' <summary>
        ''' Placeholder carrying only the id; the parameterless constructor sets owner to the
        ''' current user, while type, description and date stay empty.
        ''' </summary>
        Friend Shared Function EmptyGadgetInfo(Optional ByVal pGadgetid As String = "") As GadgetInfo
            Dim info = New GadgetInfo
            With info
                ._gadgetId = pGadgetid
            End With
            Return info
        End Function

        Private Sub New()
            'Require use of factory methods
            _owner = velvatix.Helper.Context.velvatixContext.CurrentUserCode()
        End Sub
#End Region

#Region " Data Access "

        ''' <summary>
        ''' Copy data Values of the given row into the Class's Attributes
        ''' </summary>
        Private Sub New(ByVal _row As velvatix_RFMSC)
            With _row
                'CRITERIA
                _gadgetId = .KEY_FIELDS.Trim
                _owner = .LOOKUP.TrimEnd
                _updated.Text = .UPDATED.Trim
                ' Decompress and Parse both sit inside the Try, so bad PSM_DATA leaves gadget type
                ' and description empty while id, owner and date are already set.
                Try
                    Dim o_xml As XElement
                    Dim PSM_DATA As String = .PSM_DATA.TrimEnd
                    PSM_DATA = Compressor.Decompress(PSM_DATA)
                    o_xml = XElement.Parse(PSM_DATA)
                    ' The gadgetType and header attributes of the root element supply type and
                    ' description, with the id read above passed alongside each.
                    _gadgetType = Nz(o_xml.@gadgetType, GadgetId)
                    _description = Nz(o_xml.@header, GadgetId)
                Catch ex As Exception

                End Try
            End With
        End Sub
#End Region

    End Class
End Namespace

Imports Csla
Imports velvatix.Helper

Namespace PO

''' <summary>
''' Read-only purchasing setup (POBD) of the current business entity, cached until the entity
''' changes, InvalidateCache is called or a refresh is asked for.
''' </summary>
<Serializable()> _
Public Class POBDInfo
    Inherits ReadOnlyBase(Of POBDInfo)

    Private Shared _bd As POBDInfo
    Private Shared _cachedDTB As String = String.Empty

    Private _DTB As String = String.Empty
    Private _dateInPeriod As String = String.Empty
    Private _valueBalancing As String = String.Empty
    Private _qtyBalancing As String = String.Empty

    ''' <summary>A document date must fall in the month of its period.</summary>
    Public ReadOnly Property DateInPeriod() As Boolean
        Get
            Return _dateInPeriod = "Y"
        End Get
    End Property
    Public ReadOnly Property ConvCode As String = String.Empty
    Public ReadOnly Property NextPO As Integer
    ''' <summary>An invoice closes only when its matched value equals the invoice value.</summary>
    Public ReadOnly Property ValueBalancing() As Boolean
        Get
            Return _valueBalancing = "Y"
        End Get
    End Property
    ''' <summary>A GRN or invoice closes only when its matched quantity equals the entered quantity.</summary>
    Public ReadOnly Property QtyBalancing() As Boolean
        Get
            Return _qtyBalancing = "Y"
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        Return _DTB
    End Function

    ''' <summary>The cached setup; refresh reads it again (e.g. for the latest order number).</summary>
    Public Shared Function GetBDInfo(Optional ByVal refresh As Boolean = False) As POBDInfo
        If refresh OrElse _bd Is Nothing OrElse _cachedDTB <> Context.velvatixContext.CurrentBECode Then
            _cachedDTB = Context.velvatixContext.CurrentBECode
            _bd = DataPortal.Fetch(Of POBDInfo)(New Criteria)
        End If
        Return _bd
    End Function

    Public Shared Sub InvalidateCache()
        _bd = Nothing
    End Sub

    <Serializable()> _
    Private Class Criteria
    End Class

    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
            For Each row In From r In ctx.DataContext.velvatix_RFMSCs Where r.VELVATIX_DB = _DTB AndAlso r.KEY_FIELDS = _DTB AndAlso r.VELVATIX_TB = POBD.TBL
                Dim data As String = If(row.PSM_DATA, String.Empty).TrimEnd
                _dateInPeriod = ClassSchema(Of POBD).GetSubData("_dateInPeriod", data).Trim
                _convCode = ClassSchema(Of POBD).GetSubData("_convCode", data).Trim
                _nextPO = Nz(ClassSchema(Of POBD).GetSubData("_nextPO", data).Trim, 0)
                _valueBalancing = ClassSchema(Of POBD).GetSubData("_valueBalancing", data).Trim
                _qtyBalancing = ClassSchema(Of POBD).GetSubData("_qtyBalancing", data).Trim
                Exit For
            Next
        End Using
    End Sub

End Class

End Namespace

' Holds a read-only summary of one payment-term record, unpacked from a velvatix_RFMSC row using
' the same ClassSchema(Of PTD) layout that PTD uses to save it. Instances come only through the
' Friend factories GetPTDInfo and EmptyPTDInfo. Besides the summary fields, it reaches the PTIInfo
' entries stored under the same code to total their percentages and build instalments.
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.BO.BusinessRules
Imports velvatix.Helper

Namespace RE
<Serializable()> _
Public Class PTDInfo
    Inherits ReadOnlyBase(Of PTDInfo)
    Implements IComparable
    Implements IInfo
#Region "MadCow Fields"
    Private _code As String = String.Empty
    Private _description As String = String.Empty
    Private _lookUp As String = String.Empty
    Private _taxInFirst As String = String.Empty


#End Region

#Region "Custom fill properties and functions"

    ''' <summary>
    ''' Looks up the PTI entries for this code on every call; nothing is cached on this object.
    ''' </summary>
    Private Function GetMyPTIs() As PTIInfoList
        Return PTIInfoList.GetPTIInfoListByCode(_code)

    End Function

    ''' <summary>
    ''' Adds up the Percentage of each PTI entry for this code; with no entries the result is 0.
    ''' </summary>
    Public Function MyTotalPercentage() As Decimal

        Return GetMyPTIs.Sum(Function(info) info.Percentage)

    End Function

    ''' <summary>
    ''' Clears the PTDInfoList cache first, then builds one instalment per PTI entry in list order.
    ''' Every entry receives the same start date and the full amount.
    ''' </summary>
    Public Function GetInstalmentList(ByVal pStartDate As String, ByVal pAmount As Decimal) As List(Of InstalmentInfo)

        invalidateCache()
        Dim wInstList As New List(Of InstalmentInfo)
        For Each wPTI In GetMyPTIs()
            wInstList.Add(wPTI.GetInstalment(pStartDate, pAmount))
        Next
        Return wInstList
    End Function
#End Region

#Region "Standard Info Code: Do Not Modify"

    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _code
        End Get
    End Property


    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _description
        End Get
    End Property


    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _lookUp
        End Get
    End Property


    Public ReadOnly Property TaxInFirst() As Boolean
        Get
            ' Same rule as PTD.TaxInFirst: only a stored "Y" or "y" reads as True.
            Return _taxInFirst.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property


    Protected Overrides Function GetIdValue() As Object
        Return _code
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim wDOM As String = IDObject.ToString
        wDOM = wDOM.Trim
        Return _code.CompareTo(wDOM)
    End Function 'CompareTo


    Public Sub invalidateCache()
        PTDInfoList.InvalidateCache()
    End Sub

    Friend Shared Function GetPTDInfo(ByVal dr As velvatix_RFMSC) As PTDInfo
        Return New PTDInfo(dr)
    End Function


    ''' <summary>
    ''' Placeholder carrying only a code; the other fields stay empty, so TaxInFirst reads False.
    ''' </summary>
    Friend Shared Function EmptyPTDInfo(Optional ByVal pCode As String = "") As PTDInfo
        Dim empInfo As New PTDInfo
        With empInfo
            ._code = pCode

        End With
        Return empInfo

    End Function

    ''' <summary>
    ''' Field names must match the ones PTD writes, since both sides go through ClassSchema(Of PTD).
    ''' </summary>
    Private Sub New(ByVal _row As velvatix_RFMSC)
        _code = ClassSchema(Of PTD).getSubData("_code", _row.KEY_FIELDS).TrimEnd
        _description = ClassSchema(Of PTD).getSubData("_description", _row.PSM_DATA).TrimEnd
        _lookUp = ClassSchema(Of PTD).getSubData("_lookUp", _row.PSM_DATA).TrimEnd
        _taxInFirst = ClassSchema(Of PTD).getSubData("_taxInFirst", _row.PSM_DATA).TrimEnd
    End Sub

    Private Sub New()
        ' prevent direct creation

    End Sub


#End Region

End Class
End Namespace

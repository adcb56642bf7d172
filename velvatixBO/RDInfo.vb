' Holds a read-only snapshot of one velvatix_RDLC row for lists. Each instance is built from the
' current row of a SafeDataReader through GetRDInfo. Code, Description and LookUp expose the key,
' the description and the layout type to generic IInfo consumers. The output format is parsed from
' the LAYOUT XML as RD does, but nothing is written back.
Imports Csla
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports Csla.Validation

<Serializable()> _
Public Class RDInfo
    Inherits ReadOnlyBase(Of RDInfo)
    Implements IInfo, IComparable

#Region " Business Methods "

    ''' <summary>
    ''' Friend, so other classes in the assembly can read the key directly.
    ''' </summary>
    Friend _reportDefinition As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _layoutType As String = String.Empty
    Private _dag As String = String.Empty
    Private _updatedStamp As String = String.Empty
    Private _outputFormat As String = String.Empty

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property ReportDefinition() As String
        Get
            Return _reportDefinition
        End Get
    End Property

    Public ReadOnly Property Code() As String Implements Helper.IInfo.Code
        Get
            Return _reportDefinition
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements Helper.IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property

    Public ReadOnly Property LayoutType() As String
        Get
            Return _layoutType
        End Get
    End Property

    Public ReadOnly Property OutputFormat() As String
        Get
            Return _outputFormat
        End Get
    End Property


    Public ReadOnly Property Dag() As String
        Get
            Return _dag
        End Get
    End Property

    Public ReadOnly Property UpdatedStamp() As String
        Get
            Return _updatedStamp
        End Get
    End Property

    ''' <summary>
    ''' LookUp returns the layout type rather than a separate column.
    ''' </summary>
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _layoutType
        End Get
    End Property


    Protected Overrides Function GetIdValue() As Object
        Return _reportDefinition
    End Function

    ''' <summary>
    ''' IComparable implementation to support sorted lists.
    ''' </summary>
    ''' <param name="ID">value to compare to</param>
    Public Function CompareTo(ByVal ID As Object) As Integer Implements IComparable.CompareTo
        ' Same VB string comparison as RD.CompareTo. For example, "A1" against "B" gives -1.
        If _reportDefinition < ID.ToString Then
            Return -1
        ElseIf _reportDefinition > ID.ToString Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Clears the shared RDInfoList cache, not anything held by this instance.
    ''' </summary>
    Public Sub InvalidateCache()
        RDInfoList.InvalidateCache()
    End Sub

#End Region

#Region " Factory Methods "

    Friend Sub New()
        ' require use of factory methods
    End Sub

    Friend Shared Function GetRDInfo(ByVal dr As Csla.Data.SafeDataReader) As RDInfo
        ' Reads the reader's current row; the caller advances the reader.
        Return New RDInfo(dr)
    End Function

    Private Sub New(ByVal dr As Csla.Data.SafeDataReader)
        Fetch(dr)
    End Sub

    Private Sub Fetch(ByVal dr As Csla.Data.SafeDataReader)
        'Getting basic variables
        FetchObject(dr)
    End Sub

    Private Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)
        _reportDefinition = dr.GetString("REPORT_DEFINITION").Trim
        _descriptn = dr.GetString("DESCRIPTN").Trim
        _layoutType = dr.GetString("LAYOUT_TYPE").Trim
        ' There is no empty check here, unlike in RD. An empty or invalid LAYOUT makes Parse
        ' throw, the Catch swallows it, and _outputFormat stays empty.
        Dim _layout As String = dr.GetString("LAYOUT").Trim
        Try
            Dim xl As XElement = XElement.Parse(_layout)
            _outputFormat = StrUtilities.DNz(xl.@_outputFormat, String.Empty).Trim
        Catch ex As Exception
            'do nothing
        End Try
        ' Read after the Try, so a bad layout never stops DAG and the stamp from loading.
        _dag = dr.GetString("DAG").Trim
        _updatedStamp = dr.GetString("UPDATED_STAMP").Trim
    End Sub

#End Region

End Class

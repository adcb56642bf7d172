Imports Csla
Imports velvatix.Helper
Imports velvatix.Helper.Context

Namespace LA
''' <summary>The ledger parameters (Parameters) of the current business entity, read-only and
''' cached until the entity changes or InvalidateCache is called.</summary>
<Serializable()> _
Public Class ParametersInfo
    Inherits ReadOnlyBase(Of ParametersInfo)

    ''' <summary>
    ''' This single shared instance holds the parameters of whichever entity was fetched last. It is
    ''' shared by every caller in the process.
    ''' </summary>
    Private Shared _info As ParametersInfo
    Private Shared _lockObj As New Object
    Private _DTB As String = String.Empty
    ''' <summary>
    ''' The array has 21 slots, indexes 0 to 20. Slot N is read from the XML attribute
    ''' "_parameterN".
    ''' </summary>
    Private ReadOnly _parameter(20) As String

    Public ReadOnly Property Parameter0() As String
        Get
            Return _parameter(0)
        End Get
    End Property
    Public ReadOnly Property Parameter1() As String
        Get
            Return _parameter(1)
        End Get
    End Property
    Public ReadOnly Property Parameter2() As String
        Get
            Return _parameter(2)
        End Get
    End Property
    Public ReadOnly Property Parameter3() As String
        Get
            Return _parameter(3)
        End Get
    End Property
    Public ReadOnly Property Parameter4() As String
        Get
            Return _parameter(4)
        End Get
    End Property
    Public ReadOnly Property Parameter5() As String
        Get
            Return _parameter(5)
        End Get
    End Property
    Public ReadOnly Property Parameter6() As String
        Get
            Return _parameter(6)
        End Get
    End Property
    Public ReadOnly Property Parameter7() As String
        Get
            Return _parameter(7)
        End Get
    End Property
    Public ReadOnly Property Parameter8() As String
        Get
            Return _parameter(8)
        End Get
    End Property
    Public ReadOnly Property Parameter9() As String
        Get
            Return _parameter(9)
        End Get
    End Property
    Public ReadOnly Property Parameter10() As String
        Get
            Return _parameter(10)
        End Get
    End Property
    Public ReadOnly Property Parameter11() As String
        Get
            Return _parameter(11)
        End Get
    End Property
    Public ReadOnly Property Parameter12() As String
        Get
            Return _parameter(12)
        End Get
    End Property
    Public ReadOnly Property Parameter13() As String
        Get
            Return _parameter(13)
        End Get
    End Property
    Public ReadOnly Property Parameter14() As String
        Get
            Return _parameter(14)
        End Get
    End Property
    Public ReadOnly Property Parameter15() As String
        Get
            Return _parameter(15)
        End Get
    End Property
    Public ReadOnly Property Parameter16() As String
        Get
            Return _parameter(16)
        End Get
    End Property
    Public ReadOnly Property Parameter17() As String
        Get
            Return _parameter(17)
        End Get
    End Property
    Public ReadOnly Property Parameter18() As String
        Get
            Return _parameter(18)
        End Get
    End Property
    Public ReadOnly Property Parameter19() As String
        Get
            Return _parameter(19)
        End Get
    End Property
    Public ReadOnly Property Parameter20() As String
        Get
            Return _parameter(20)
        End Get
    End Property

    ''' <summary>
    ''' The identity is the business-entity code the parameters were loaded for.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _DTB
    End Function

    Public Shared Function GetParametersInfo() As ParametersInfo
        ' The check runs before the lock is taken. A cache loaded for entity "A" is refetched as
        ' soon as the current entity is "B". Callers that find the cache stale at the same time
        ' each fetch, one after another, and the last result stays.
        If _info Is Nothing OrElse _info._DTB <> velvatixContext.CurrentBECode Then
            SyncLock _lockObj
                _info = DataPortal.Fetch(Of ParametersInfo)(New Criteria)
            End SyncLock
        End If
        Return _info
    End Function

    ''' <summary>
    ''' Clearing the reference makes the next GetParametersInfo call fetch again, even for the same
    ''' entity.
    ''' </summary>
    Public Shared Sub InvalidateCache()
        _info = Nothing
    End Sub

    Private Sub New()
        ' All 21 slots start empty, so no property returns Nothing even if the row is missing or
        ' unreadable.
        For i As Integer = 0 To 20
            _parameter(i) = String.Empty
        Next
    End Sub

    <Serializable()> _
    Private Class Criteria
    End Class

    ''' <summary>The PAR row keyed "LA_Paremeters", read as Parameters reads it.</summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        ' The entity is recorded before the row lookup. An instance found with no row is therefore
        ' still tagged with the entity, and it stays cached with every parameter empty instead of
        ' being refetched on each call.
        _DTB = velvatixContext.CurrentBECode
        Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
            ' The row is matched on entity, table and key taken from Parameters. When several rows
            ' match, FirstOrDefault keeps the first.
            Dim row As velvatix_RFMSC = (From r In ctx.DataContext.velvatix_RFMSCs Where r.VELVATIX_DB = _DTB AndAlso r.VELVATIX_TB = Parameters.ZPL AndAlso r.KEY_FIELDS = Parameters.thekey).FirstOrDefault
            If row Is Nothing Then Return
            Try
                ' Trailing padding is trimmed from PSM_DATA before it is decompressed, and the
                ' result is parsed as XML whose root carries the parameter attributes.
                Dim data As XElement = XElement.Parse(Compressor.Decompress(row.PSM_DATA.TrimEnd))
                For i As Integer = 0 To 20
                    ' An attribute that is absent is passed as Nothing with an empty-string
                    ' default.
                    _parameter(i) = StrUtilities.DNz(data.Attribute("_parameter" & i), String.Empty).Trim
                Next
            Catch ex As Exception
                ' A failure while decompressing or parsing is logged and not rethrown. Slots
                ' filled before the failure keep their values, the rest stay empty, and the
                ' instance is cached as usual.
                TextLogger.Log(ex)
            End Try
        End Using
    End Sub
End Class
End Namespace

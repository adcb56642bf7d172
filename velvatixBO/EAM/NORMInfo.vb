' Holds a read-only snapshot of one norm row, exposing the fields of the editable NORM without
' setters. Items are built from a reader row by GetNORMInfo or as placeholders by EmptyNORMInfo.
' They are identified and ordered by line number, and appear through IInfo as equipment number,
' first norm value, and period plus notes.
Imports Csla.Data
Imports Csla
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports Csla.Validation
Namespace EAM
<Serializable()> _
Partial Public Class NORMInfo
    Inherits ReadOnlyBase(Of NORMInfo)
    Implements IComparable
    Implements IInfo
    ''' <summary>
    ''' The line number is the identity used by GetIdValue and CompareTo, while IInfo reports the
    ''' equipment number as its code.
    ''' </summary>
    Private _lineNo As Integer
    Private _period As SmartPeriod
    Private _equNo As String
    Private _location As String
    Private _itemCode As String
    Private _norm1 As SmartFloat
    Private _norm2 As SmartFloat
    Private _norm3 As SmartFloat
    Private _maxValue As SmartFloat
    Private _minValue As SmartFloat
    Private _suspend As String
    Private _notes As String
    Private _updated As SmartDate
    Private _updatedBy As String
#Region "Property"
    Public ReadOnly Property LineNo() As Integer
        Get
            Return _lineNo
        End Get
    End Property
    Public ReadOnly Property Period() As String
        Get
            Return _period.Text
        End Get
    End Property
    Public ReadOnly Property EquNo() As String
        Get
            Return _equNo
        End Get
    End Property
    Public ReadOnly Property Location() As String
        Get
            Return _location
        End Get

    End Property
    Public ReadOnly Property ItemCode() As String
        Get
            Return _itemCode
        End Get

    End Property
    Public ReadOnly Property Norm1() As String
        Get
            Return _norm1.Text
        End Get
    End Property
    Public ReadOnly Property Norm2() As String
        Get
            Return _norm2.Text
        End Get
    End Property
    Public ReadOnly Property Norm3() As String
        Get
            Return _norm3.Text
        End Get
    End Property
    Public ReadOnly Property MaxValue() As String
        Get
            Return _maxValue.Text
        End Get
    End Property
    Public ReadOnly Property MinValue() As String
        Get
            Return _minValue.Text
        End Get
    End Property
    Public ReadOnly Property Suspend() As String
        Get
            Return _suspend
        End Get

    End Property
    Public ReadOnly Property Notes() As String
        Get
            Return _notes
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
#End Region
#Region "Implementation"

    Protected Overrides Function GetIdValue() As Object
        Return _lineNo
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim targetStr As String = IDObject.ToString
        Dim target As Integer = targetStr.Trim.ToInteger
        If _lineNo < target Then
            Return -1
        ElseIf _lineNo > target Then
            Return 1
        End If
        Return 0
    End Function
    ''' <summary>
    ''' The IInfo code is the equipment number, not the line number, so several norms for one piece
    ''' of equipment share the same code.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _equNo
        End Get
    End Property
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _norm1.Text
        End Get
    End Property

    ''' <summary>
    ''' Joins period text and notes with one space: period "3" and notes "Oil check" give "3 Oil
    ''' check", and empty notes leave a trailing space.
    ''' </summary>
    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _period.Text & " " & _notes
        End Get
    End Property


    ''' <summary>
    ''' Clearing any cached list goes through the shared NORMInfoList method, so one item's call
    ''' affects every cached list of norms.
    ''' </summary>
    Public Sub InvalidateCache()
        NORMInfoList.InvalidateCache()

    End Sub

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Builds an item from the reader's current row, as the list's fetch does once per row.
    ''' </summary>
    Friend Shared Function GetNORMInfo(ByVal dr As SafeDataReader) As NORMInfo
        Return New NORMInfo(dr)
    End Function

    ''' <summary>
    ''' Creates a placeholder carrying only a line number, defaulting to 0, with every other field
    ''' left at its default.
    ''' </summary>
    Friend Shared Function EmptyNORMInfo(Optional pLineNo As Integer = 0) As NORMInfo
        Dim mInfo As New NORMInfo
        With mInfo
            ._lineNo = pLineNo
        End With
        Return mInfo
    End Function


#End Region
End Class
End Namespace

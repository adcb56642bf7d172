' Holds one read-only reference row of the TPD table: a preset code and line number as its key,
' plus a description, a unit and ten text slots Ts0 to Ts9. The private constructor fills these
' fields from a stored row's KEY_FIELDS and PSM_DATA strings, and the list class creates instances
' only through the Friend factories. GetIdValue writes the key as "preset:line" and CompareTo
' reads that format back, so the two must keep the same colon layout. GetTsGroup combines the
' slots into a key that the list uses to keep one row per group.
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports Csla.Data
#If Not Cfg_APP = "TOUCH" Then
Imports System.Windows.Forms
#End If

Namespace HR
<Serializable()> _
Public Class TPDInfo
    Inherits Csla.ReadOnlyBase(Of TPDInfo)
    Implements IComparable, IInfo


#Region " Business Methods "

    ''' <summary>
    ''' All fields start as empty strings, so an instance built by EmptyTPDInfo reads as empty text
    ''' everywhere except the two keys it was given.
    ''' </summary>
    Private _presetCode As String = String.Empty
    Private _lineNo As String = String.Empty
    Private _unit As String = String.Empty
    Private _ts0 As String = String.Empty
    Private _ts1 As String = String.Empty
    Private _ts2 As String = String.Empty
    Private _ts3 As String = String.Empty
    Private _ts4 As String = String.Empty
    Private _ts5 As String = String.Empty
    Private _ts6 As String = String.Empty
    Private _ts7 As String = String.Empty
    Private _ts8 As String = String.Empty
    Private _ts9 As String = String.Empty
    Private _descriptn As String = String.Empty

    Public ReadOnly Property PresetCode() As String
        Get
            Return _presetCode
        End Get
    End Property

    Public ReadOnly Property LineNo() As String
        Get
            Return _lineNo
        End Get
    End Property
    Public ReadOnly Property Unit() As String
        Get
            Return _unit
        End Get
    End Property

    Public ReadOnly Property Ts0() As String
        Get
            Return _ts0
        End Get
    End Property
    Public ReadOnly Property Ts1() As String
        Get
            Return _ts1
        End Get
    End Property
    Public ReadOnly Property Ts2() As String
        Get
            Return _ts2
        End Get
    End Property
    Public ReadOnly Property Ts3() As String
        Get
            Return _ts3
        End Get
    End Property
    Public ReadOnly Property Ts4() As String
        Get
            Return _ts4
        End Get
    End Property

    Public ReadOnly Property Ts5() As String
        Get
            Return _ts5
        End Get
    End Property
    Public ReadOnly Property Ts6() As String
        Get
            Return _ts6
        End Get
    End Property
    Public ReadOnly Property Ts7() As String
        Get
            Return _ts7
        End Get
    End Property
    Public ReadOnly Property Ts8() As String
        Get
            Return _ts8
        End Get
    End Property
    Public ReadOnly Property Ts9() As String
        Get
            Return _ts9
        End Get
    End Property

    ''' <summary>
    ''' Builds a fixed-layout key with ten slots, one for each group level from 0 to 9, passing
    ''' width 15 and a space fill to FitRight for every slot. A slot holds its Ts value only when
    ''' HRBDInfo marks that level as a group level, and otherwise gets the same blank placeholder.
    ''' Two rows that differ only in unselected levels therefore give equal keys. For example, with
    ''' only levels 0 and 2 selected, rows (Ts0 "A", Ts1 "X", Ts2 "B") and (Ts0 "A", Ts1 "Y", Ts2
    ''' "B") produce the same string.
    ''' </summary>
    Public Function GetTsGroup() As String
        Dim bReturn As String = String.Empty
        Dim bHRBDInfo As HRBDInfo = HRBDInfo.GetHRBDInfo()
        If bHRBDInfo.IsInGroupLevels(0) = True Then
            bReturn &= StrUtilities.FitRight(Ts0, 15, " "c)
        Else
            bReturn &= StrUtilities.FitRight(" ", 15, " "c)
        End If

        If bHRBDInfo.IsInGroupLevels(1) = True Then
            bReturn &= StrUtilities.FitRight(Ts1, 15, " "c)
        Else
            bReturn &= StrUtilities.FitRight(" ", 15, " "c)
        End If

        If bHRBDInfo.IsInGroupLevels(2) = True Then
            bReturn &= StrUtilities.FitRight(Ts2, 15, " "c)
        Else
            bReturn &= StrUtilities.FitRight(" ", 15, " "c)
        End If

        If bHRBDInfo.IsInGroupLevels(3) = True Then
            bReturn &= StrUtilities.FitRight(Ts3, 15, " "c)
        Else
            bReturn &= StrUtilities.FitRight(" ", 15, " "c)
        End If

        If bHRBDInfo.IsInGroupLevels(4) = True Then
            bReturn &= StrUtilities.FitRight(Ts4, 15, " "c)
        Else
            bReturn &= StrUtilities.FitRight(" ", 15, " "c)
        End If

        If bHRBDInfo.IsInGroupLevels(5) = True Then
            bReturn &= StrUtilities.FitRight(Ts5, 15, " "c)
        Else
            bReturn &= StrUtilities.FitRight(" ", 15, " "c)
        End If

        If bHRBDInfo.IsInGroupLevels(6) = True Then
            bReturn &= StrUtilities.FitRight(Ts6, 15, " "c)
        Else
            bReturn &= StrUtilities.FitRight(" ", 15, " "c)
        End If

        If bHRBDInfo.IsInGroupLevels(7) = True Then
            bReturn &= StrUtilities.FitRight(Ts7, 15, " "c)
        Else
            bReturn &= StrUtilities.FitRight(" ", 15, " "c)
        End If

        If bHRBDInfo.IsInGroupLevels(8) = True Then
            bReturn &= StrUtilities.FitRight(Ts8, 15, " "c)
        Else
            bReturn &= StrUtilities.FitRight(" ", 15, " "c)
        End If

        If bHRBDInfo.IsInGroupLevels(9) = True Then
            bReturn &= StrUtilities.FitRight(Ts9, 15, " "c)
        Else
            bReturn &= StrUtilities.FitRight(" ", 15, " "c)
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Returns the ID of this object as a formatted <see cref="System.String" />.
    ''' </summary>
    ''' <returns>A <see cref="System.String" /> representation of the ID value of this object.</returns>
    Protected Overrides Function GetIdValue() As Object
        ' Trims both ends of each key, while the constructor trims only trailing spaces, so a key
        ' with leading spaces still gives the same ID as its trimmed form. Preset "P1" and line
        ' "010" give "P1:010". The list class passes an instance's ToString wherever it expects
        ' this ID.
        Return String.Format("{0}:{1}", _presetCode.Trim, _lineNo.Trim)
    End Function
    ''' <summary>
    ''' Compares this row with any object whose text has the form "preset:line". The regex matches
    ''' the text before the first colon and each run after a colon, so "P1:010" gives "P1" and
    ''' "010". The text must contain a colon, because the second match is read. Preset codes are
    ''' compared first and line numbers only break ties, both as strings, so line "10" sorts before
    ''' "9".
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim Str As String = IDObject.ToString
        Dim Strs As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(Str, "(?<=[\:])[^\:]*|^[^\:]*")
        ' These locals shadow the fields of the same names, which is why the field side of each
        ' comparison is written with Me.
        Dim _lineNo As String
        Dim _presetCode As String = Strs(0).Value.Trim
        _lineNo = Strs(1).Value.Trim
        If Me._presetCode.Trim < _presetCode Then Return -1
        If Me._presetCode.Trim > _presetCode Then Return 1

        If Me._lineNo.Trim < _lineNo Then Return -1
        If Me._lineNo.Trim > _lineNo Then Return 1
        Return 0

    End Function
    ''' <summary>
    ''' Code, LookUp and Description expose the line number, the preset code and the description
    ''' through IInfo.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _lineNo
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _presetCode
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property

    ''' <summary>
    ''' Clears the shared list cache, so the next GetTPDInfoList call reloads from the database.
    ''' Instances already held by callers keep their values.
    ''' </summary>
    Public Sub InvalidateCache()
        TPDInfoList.InvalidateCache()
    End Sub
#End Region ' Business Methods

#Region " Factory Methods "
    Friend Shared Function GetTPDInfo(ByVal dr As velvatix_RFMSC) As TPDInfo
        Return New TPDInfo(dr)
    End Function
    ''' <summary>
    ''' Builds a placeholder that holds only the two keys. The list uses it as a lookup probe and as
    ''' the fallback result when no row matches.
    ''' </summary>
    Friend Shared Function EmptyTPDInfo(Optional ByVal pPresetCode As String = "", Optional ByVal pLineNo As String = "") As TPDInfo
        Dim bTPDInfo As New TPDInfo
        With bTPDInfo
            ._presetCode = pPresetCode
            ._lineNo = pLineNo
        End With
        Return bTPDInfo
    End Function
    ''' <summary>
    ''' Reads the two key parts from KEY_FIELDS and every other field from PSM_DATA, each by field
    ''' name through ClassSchema(Of TPD).GetSubData. TrimEnd removes trailing padding only.
    ''' </summary>
    Private Sub New(ByVal _TPD As velvatix_RFMSC)
        _presetCode = ClassSchema(Of TPD).GetSubData("_presetCode", _TPD.KEY_FIELDS).TrimEnd
        _lineNo = ClassSchema(Of TPD).GetSubData("_lineNo", _TPD.KEY_FIELDS).TrimEnd
        '-------------------------------------------------------------------------
        _descriptn = ClassSchema(Of TPD).GetSubData("_descriptn", _TPD.PSM_DATA).TrimEnd
        _unit = ClassSchema(Of TPD).GetSubData("_unit", _TPD.PSM_DATA).TrimEnd
        _ts0 = ClassSchema(Of TPD).GetSubData("_ts0", _TPD.PSM_DATA).TrimEnd
        _ts1 = ClassSchema(Of TPD).GetSubData("_ts1", _TPD.PSM_DATA).TrimEnd
        _ts2 = ClassSchema(Of TPD).GetSubData("_ts2", _TPD.PSM_DATA).TrimEnd
        _ts3 = ClassSchema(Of TPD).GetSubData("_ts3", _TPD.PSM_DATA).TrimEnd
        _ts4 = ClassSchema(Of TPD).GetSubData("_ts4", _TPD.PSM_DATA).TrimEnd
        _ts5 = ClassSchema(Of TPD).GetSubData("_ts5", _TPD.PSM_DATA).TrimEnd
        _ts6 = ClassSchema(Of TPD).GetSubData("_ts6", _TPD.PSM_DATA).TrimEnd
        _ts7 = ClassSchema(Of TPD).GetSubData("_ts7", _TPD.PSM_DATA).TrimEnd
        _ts8 = ClassSchema(Of TPD).GetSubData("_ts8", _TPD.PSM_DATA).TrimEnd
        _ts9 = ClassSchema(Of TPD).GetSubData("_ts9", _TPD.PSM_DATA).TrimEnd

    End Sub

    Private Sub New()
        ' prevent direct creation
        ' require use of factory method
    End Sub

#End Region

End Class
End Namespace

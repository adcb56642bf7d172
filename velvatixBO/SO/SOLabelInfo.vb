' Provides label text for the current business entity, keyed by label ID, from a shared cached
' instance. GetLabel and HasLabel call GetSOLabelInfo, which loads the instance through the CSLA
' data portal when none is cached or the current BE code differs from the one it was loaded for.
' DataPortal_Fetch parses one stored XML element and keeps each non-empty attribute under a
' normalized name. Missing labels fall back to ResStr, and InvalidateCache forces the next lookup
' to reload.
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports System.Text.RegularExpressions

Namespace SO
<Serializable()> _
Public Class SOLabelInfo
    Inherits Csla.ReadOnlyBase(Of SOLabelInfo)
    Implements IComparable, velvatix.Helper.IInfo

    Private Shared _info As SOLabelInfo
    Private _dictionary As Dictionary(Of String, String) = New Dictionary(Of String, String)
    ''' <summary>
    ''' BE code the cached instance was loaded for; DataPortal_Fetch also filters on it, so it must
    ''' be set before each fetch.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
    Public Shared Function GetLabel(ByVal LabelID As String) As String
        Dim _dict As Dictionary(Of String, String) = GetSOLabelInfo()._dictionary
        If _dict.ContainsKey(LabelID) Then
            Return _dict(LabelID)
        Else
            ' Labels absent from the stored element, including every label when no row was found,
            ' come from ResStr instead.
            Return ResStr(LabelID)
        End If
    End Function

    Public Shared Function HasLabel(ByVal LabelID As String) As Boolean
        Return GetSOLabelInfo()._dictionary.ContainsKey(LabelID)
    End Function
    <Serializable()> _
    Private Class Criteria

    End Class
    Protected Overrides Function GetIdValue() As Object
        Return "SOLabelInfo"
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim _SOLABELINFO As String = IDObject.ToString
        Return 0
    End Function
    Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
        Get
            Return String.Empty
        End Get
    End Property
    Public Shared Sub InvalidateCache()
        _info = Nothing
    End Sub
    ''' <summary>
    ''' Instance entry point that still clears the shared cache for every caller.
    ''' </summary>
    Public Sub InvalidateCache1()
        InvalidateCache()
    End Sub
    Friend Shared Function GetSOLabelInfo() As SOLabelInfo
        If _info Is Nothing OrElse Not _DTB.Equals(velvatixContext.CurrentBECode) Then
            ' Assigned before Fetch because DataPortal_Fetch reads this field to choose the row.
            _DTB = velvatixContext.CurrentBECode
            _info = Csla.DataPortal.Fetch(Of SOLabelInfo)(New Criteria())
        End If
        Return _info
    End Function

    Private Sub New()
        'New is private so that only Csla.DataPortal can create 
        ' a new instance of this class

    End Sub
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using _ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
            ' Take(1) means the loop body runs at most once.
            Dim _query As IQueryable(Of velvatix_RFMSC) = (From _LBL As velvatix_RFMSC In _ctx.DataContext().velvatix_RFMSCs Where _LBL.VELVATIX_DB = _DTB AndAlso _LBL.VELVATIX_TB = "ZSL" AndAlso _LBL.KEY_FIELDS = _DTB).Take(1)
            For Each _RFMSC_VALUE As velvatix_RFMSC In _query
                Dim _psm As String = _RFMSC_VALUE.PSM_DATA.TrimEnd
                _dictionary.Clear()
                ' A parse error, or a duplicate normalized key thrown by Add, is logged.
                ' Attributes added before it are kept and the rest are skipped.
                Try
                    Dim _SL As System.Xml.Linq.XElement = System.Xml.Linq.XElement.Parse(_psm)
                    For Each _att As System.Xml.Linq.XAttribute In _SL.Attributes

                        If Not String.IsNullOrEmpty(_att.Value) Then

                            _dictionary.Add(NormalizeName(_att.Name.ToString), _att.Value.Trim)

                        End If
                    Next
                Catch ex As Exception
                    TextLogger.Log(ex)
                End Try
            Next
        End Using
    End Sub
    ''' <summary>
    ''' Capitalizes each character that follows an underscore, then drops every underscore, so
    ''' "first_name" becomes "first_Name" and then "firstName".
    ''' </summary>
    Private Shared Function NormalizeName(ByVal _fieldName As String) As String
        For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(_fieldName, "_[A-Z,a-z,0-9]")
            _fieldName = _fieldName.Replace(m.Value, m.Value.ToUpper)
        Next
        Return _fieldName.Replace("_", String.Empty)
    End Function
End Class
End Namespace

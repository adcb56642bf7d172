' Holds one editable abbreviation record: an uppercase key, an optional description, a quantity
' and unit, ten code slots Ts0 to Ts9, display texts and two colours stored as HTML-style strings.
' It exposes itself through IInfo: Code is the key, and Description falls back to text built from
' the code slots. GetAutoDescription builds that text by checking each slot against the group
' levels in the HRBDInfo settings and the category mappings in CATMAPInfoList. It then looks up
' the slot's value in the source list that LinkSources returns. The colour strings are parsed only
' when GetForeColor or GetBackColor is called.
Imports System
Imports System.Linq
Imports System.ComponentModel.DataAnnotations
Imports Microsoft.VisualBasic
Imports velvatix.Helper
Namespace HR
    Public Class ABBR
        Implements velvatix.Helper.IInfo
        Public Sub New()
            MyBase.New()
            ' Every string field starts empty and Qty starts at zero. _descriptn starts as an
            ' empty string rather than Nothing, which matters because the Descriptn setter calls
            ' Equals on it.
            _key = String.Empty
            _descriptn = String.Empty
            _qty = New Decimal()
            _isInfomation = String.Empty
            _unit = String.Empty
            _ts0 = String.Empty
            _ts1 = String.Empty
            _ts2 = String.Empty
            _ts3 = String.Empty
            _ts4 = String.Empty
            _ts5 = String.Empty
            _ts6 = String.Empty
            _ts7 = String.Empty
            _ts8 = String.Empty
            _ts9 = String.Empty
            _display = String.Empty
            _displayTSA = String.Empty
            _foreColor = String.Empty
            _backcolor = String.Empty
        End Sub
        Private _key As String
        ''' <summary>
        ''' Typed Object but only ever assigned strings in this class; both description getters
        ''' convert it back with CStr.
        ''' </summary>
        Private _descriptn As Object
        Private _qty As Decimal
        Private _isInfomation As String
        Private _unit As String
        Private _ts0 As String
        Private _ts1 As String
        Private _ts2 As String
        Private _ts3 As String
        Private _ts4 As String
        Private _ts5 As String
        Private _ts6 As String
        Private _ts7 As String
        Private _ts8 As String
        Private _ts9 As String
        Private _display As String
        Private _displayTSA As String
        Private _foreColor As String
        Private _backcolor As String

        ''' <summary>
        ''' The key is uppercased on write and again on read, so "abc" is stored and returned as
        ''' "ABC". Code and ToString return the stored field without the extra uppercase step.
        ''' </summary>
        Public Property Abbreviation() As String
            Get
                Return _key.ToUpper
            End Get
            Set(ByVal value As String)
                _key = Helper.StrUtilities.Nz(value, String.Empty).ToUpper
            End Set
        End Property
        Public Property Descriptn() As String
            Get
                ' GetAutoDescription runs on every read, even when a description is stored,
                ' because VB evaluates both arguments before Nz is called. The IInfo Description
                ' property behaves the same way.
                Return Helper.StrUtilities.Nz(CStr(_descriptn), GetAutoDescription())
            End Get
            Set(ByVal value As String)
                value = Helper.StrUtilities.Nz(value, String.Empty)
                ' The stored value is replaced only when it differs from the new one.
                If Not _descriptn.Equals(value) Then _descriptn = value
            End Set
        End Property
        Public Property Qty() As decimal
            Get
                Return _qty
            End Get
            Set(ByVal value As decimal)
                _qty = value
            End Set
        End Property
        Public Property IsInformation() As String
            Get
                Return _isInfomation
            End Get
            Set(ByVal value As String)
                _isInfomation = value
            End Set
        End Property
        Public Property Unit() As String
            Get
                Return _unit
            End Get
            Set(ByVal value As String)
                _unit = value
            End Set
        End Property
        Public Property Ts0() As String
            Get
                Return _ts0
            End Get
            Set(ByVal value As String)
                _ts0 = value
            End Set
        End Property
        Public Property Ts1() As String
            Get
                Return _ts1
            End Get
            Set(ByVal value As String)
                _ts1 = value
            End Set
        End Property
        Public Property Ts2() As String
            Get
                Return _ts2
            End Get
            Set(ByVal value As String)
                _ts2 = value
            End Set
        End Property
        Public Property Ts3() As String
            Get
                Return _ts3
            End Get
            Set(ByVal value As String)
                _ts3 = value
            End Set
        End Property
        Public Property Ts4() As String
            Get
                Return _ts4
            End Get
            Set(ByVal value As String)
                _ts4 = value
            End Set
        End Property
        Public Property Ts5() As String
            Get
                Return _ts5
            End Get
            Set(ByVal value As String)
                _ts5 = value
            End Set
        End Property
        Public Property Ts6() As String
            Get
                Return _ts6
            End Get
            Set(ByVal value As String)
                _ts6 = value
            End Set
        End Property
        Public Property Ts7() As String
            Get
                Return _ts7
            End Get
            Set(ByVal value As String)
                _ts7 = value
            End Set
        End Property
        Public Property Ts8() As String
            Get
                Return _ts8
            End Get
            Set(ByVal value As String)
                _ts8 = value
            End Set
        End Property
        Public Property Ts9() As String
            Get
                Return _ts9
            End Get
            Set(ByVal value As String)
                _ts9 = value
            End Set
        End Property
        Public Property Display() As String
            Get
                Return _display
            End Get
            Set(ByVal value As String)
                _display = value
            End Set
        End Property
        Public Property DisplayTSA() As String
            Get
                Return _displayTSA
            End Get
            Set(ByVal value As String)
                _displayTSA = value
            End Set
        End Property
        Public Property ForeColor() As String
            Get
                Return _foreColor
            End Get
            Set(ByVal value As String)
                _foreColor = value
            End Set
        End Property
        Public Function GetForeColor() As System.Drawing.Color
            ' ColorTranslator.FromHtml accepts text such as "#FF0000" or a known colour name, and
            ' raises an exception for text it cannot parse. GetBackColor follows the same rules.
            Return System.Drawing.ColorTranslator.FromHtml(_foreColor)
        End Function
        Public Function GetBackColor() As System.Drawing.Color
            Return System.Drawing.ColorTranslator.FromHtml(_backcolor)
        End Function
        Public Property BackColor() As String
            Get
                Return _backcolor
            End Get
            Set(ByVal value As String)
                _backcolor = value
            End Set
        End Property

#Region "IInfo"

        Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
            Get
                Return _key
            End Get
        End Property

        Public ReadOnly Property [Description]() As String Implements velvatix.Helper.IInfo.Description
            Get
                Return Helper.StrUtilities.Nz(CStr(_descriptn), GetAutoDescription())
            End Get
        End Property

        ''' <summary>
        ''' Builds a description from the code slots: each qualifying slot's value is matched
        ''' against a source list, and the matched descriptions are joined with "/" in slot order.
        ''' </summary>
        Private Function GetAutoDescription() As String
            Dim Ret As String = String.Empty
            Dim Desc As New List(Of String)

            Dim HBDInfo As HRBDInfo = HRBDInfo.GetHRBDInfo

            Dim CATMAPInfo As CATMAPInfo = Nothing
            For I As Integer = 0 To 9
                If Not HBDInfo.IsInGroupLevels(I) Then Continue For
                If CATMAPInfoList.ContainsCode("Ts" & I, CATMAPInfo) Then
                    Dim LkupCat As String = CATMAPInfo.LookupCategory
                    Dim TsGen As Object = LinkSources.DetectInfoListBySourceCode(LkupCat)
                    For Each C As Helper.IInfo In TsGen
                        ' The slot is read by name through CallByName, and only trailing spaces
                        ' are trimmed. The comparison with each candidate Code is exact and
                        ' case-sensitive, and the first match supplies the description.
                        Dim itemVal As String = Helper.StrUtilities.Nz(CStr(CallByName(Me, "Ts" & I, CallType.Get)), String.Empty)
                        If C.Code.Equals(itemVal.TrimEnd) Then
                            Desc.Add(C.Description)
                            Exit For
                        End If
                    Next
                End If
            Next

            ' For example, with Ts0 = "N1" and Ts2 = "S4 " matching items described "North" and
            ' "Sales", the result is "North/Sales". With no matches an empty string is returned.
            If Desc.Count > 0 Then
                Ret = String.Join("/", Desc.ToArray)
            End If

            Return Ret

        End Function

        Public Sub InvalidateCache()
            ' Resets TSAbbreviation's shared cache; nothing on this instance changes.
            TSAbbreviation.InvalidateCache()
        End Sub

        Public ReadOnly Property LookUp() As String Implements Helper.IInfo.LookUp
            Get
                ' LookUp reuses the first code slot rather than a separate field.
                Return _ts0
            End Get
        End Property

#End Region

        Public Overrides Function ToString() As String
            Return _key
        End Function
    End Class
End Namespace

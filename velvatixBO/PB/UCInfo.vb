' Holds unit conversion rules read from reference data and uses them to convert decimal values
' between units. Each UCInfo is one rule: a from unit, a to unit, an operator and a factor.
' UCInfoList fetches every rule for the current business-entity code through the CSLA data portal.
' It keeps them in one shared cache, which is rebuilt when that code changes or after
' InvalidateCache. Convert and IsConvertable look for a direct rule first, then the reverse rule;
' a reverse rule's operator is inverted. The list also finds rules by unit pair or by a "from:to"
' id, and exports a range of rules to an XML file.
Imports Csla
Imports System.Text.RegularExpressions
Imports velvatix.Helper
Imports System.Linq
Imports velvatix.Helper.Context
Imports System.ComponentModel


Namespace PB
<Serializable()> _
Partial Public Class UCInfo
    Inherits ReadOnlyBase(Of UCInfo)
    Implements IComparable
    Implements velvatix.Helper.IInfo


#Region " Business Methods "
    ''' <summary>
    ''' The from and to units form the rule's identity. Convert and IsConvertable match them with
    ''' exact, case-sensitive, untrimmed Equals.
    ''' </summary>
    Private _convertFrom As String
    Private _convertTo As String
    Private _convertOperator As String
    Private _factor As SmartFloat

    ''' <summary>
    ''' Used when only the opposite rule exists, so the operator is inverted. With KG-&gt;G "*"
    ''' 1000, converting 500 G to KG gives 500 / 1000 = 0.5. A zero factor or an unknown operator
    ''' gives 0 instead of an error.
    ''' </summary>
    Private Function ConvertValueBackward(ByVal Value As Decimal) As Decimal
        If _convertOperator = "/" Then
            Return Value * _factor.Float
        ElseIf _convertOperator = "*" Then
            If _factor.Float <> 0 Then
                Return Value / _factor.Float
            Else
                Return 0
            End If
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Applies the rule as stored: 2 KG with KG-&gt;G "*" 1000 gives 2000.
    ''' </summary>
    Private Function ConvertValueForward(ByVal Value As Decimal) As Decimal
        If _convertOperator = "*" Then
            Return Value * _factor.Float
        ElseIf _convertOperator = "/" Then
            If _factor.Float <> 0 Then
                Return Value / _factor.Float
            Else
                Return 0
            End If
        Else
            Return 0
        End If
    End Function

    Public Shared Function Convert(ByVal Value As Decimal, ByVal pFromUnit As String, ByVal pToUnit As String, Optional ByVal ThrowExceptionIfCannotConvert As Boolean = False) As Decimal
        ' Zero returns before the units are checked, so empty or unknown units are never reported
        ' for a zero value.
        If Value = 0 Then Return 0

        If String.IsNullOrEmpty(pFromUnit) Then
            If ThrowExceptionIfCannotConvert Then
                ExceptionThower.BusinessRuleStop("From Unit is empty")
            Else
                Return Value
            End If
        End If

        If String.IsNullOrEmpty(pToUnit) Then
            If ThrowExceptionIfCannotConvert Then
                ExceptionThower.BusinessRuleStop("To Unit is empty")
            Else
                Return Value
            End If
        End If

        ' The same-unit check is trimmed and case-insensitive, but the lookups below compare
        ' untrimmed and case-sensitive, so "kg" to "KG" passes here while "kg" to "G" needs an
        ' exact "kg" rule.
        If pFromUnit.Trim.Equals(pToUnit.Trim, StringComparison.OrdinalIgnoreCase) Then
            Return Value
        End If

        Dim lst = From uci As UCInfo In UCInfoList.GetUCInfoList Where uci._convertFrom.Equals(pFromUnit) AndAlso uci._convertTo.Equals(pToUnit)
        If lst.Count > 0 Then
            Return lst.First.ConvertValueForward(Value)
        Else
            Dim lst2 = From uci As UCInfo In UCInfoList.GetUCInfoList Where uci._convertTo.Equals(pFromUnit) AndAlso uci._convertFrom.Equals(pToUnit)
            If lst2.Count > 0 Then
                Return lst2.First.ConvertValueBackward(Value)
            Else
                ' When neither direction has a rule and no exception is requested, the function
                ' ends without a Return, giving the Decimal default 0.
                If ThrowExceptionIfCannotConvert Then
                    ExceptionThower.BusinessRuleStop( _
                    SatResourceProxy.ResStr("Can not convert unit '{0}' to unit '{1}'. Please defind the convertion rate with UC function"), pFromUnit, pToUnit)
                End If
            End If
        End If
    End Function

    Public Shared Function IsConvertable(ByVal pFromUnit As String, ByVal pToUnit As String) As Boolean
        ' A Nothing pToUnit counts as empty when trimmed. Unlike Convert, the equality check here
        ' is case-sensitive. With no matching rule the function ends with the Boolean default
        ' False.
        If pFromUnit Is Nothing Then Return False
        If pFromUnit.Equals(pToUnit) OrElse _
            pFromUnit.Trim.Equals(StrUtilities.Nz(pToUnit, String.Empty).Trim) Then Return True

        Dim lst = From uci As UCInfo In UCInfoList.GetUCInfoList Where uci._convertFrom.Equals(pFromUnit) AndAlso uci._convertTo.Equals(pToUnit)
        If lst.Count > 0 Then
            Return True
        Else
            Dim lst2 = From uci As UCInfo In UCInfoList.GetUCInfoList Where uci._convertTo.Equals(pFromUnit) AndAlso uci._convertFrom.Equals(pToUnit)
            If lst2.Count > 0 Then
                Return True
            End If
        End If
    End Function

    Public ReadOnly Property ConvertFrom() As String 'PK
        Get
            Return _convertFrom
        End Get
    End Property

    Public ReadOnly Property ConvertTo() As String 'PK
        Get
            Return _convertTo
        End Get
    End Property

    Public ReadOnly Property ConvertOperator() As String
        Get
            Return _convertOperator
        End Get
    End Property

    ''' <summary>
    ''' A formatted string for display; GetFactor returns the raw number for arithmetic.
    ''' </summary>
    Public ReadOnly Property Factor() As String
        Get
            Return _factor.Float.ToBusinessAmountStr
        End Get
    End Property

    Public Function GetFactor() As Decimal
        Return _factor.Float
    End Function

    Protected Overrides Function GetIdValue() As Object
        ' Builds the "from:to" key that CompareTo splits apart again.
        Return String.Format("{0}:{1}", _convertFrom, _convertTo)
    End Function

    ''' <summary>
    ''' Takes any object whose ToString gives "from:to". The regex takes the text before the first
    ''' colon, then each segment after a colon: "KG:G" gives "KG" and "G". The id must contain a
    ''' colon so that a second match exists. The comparison orders by the trimmed from unit, then
    ''' the trimmed to unit.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim sID As String = IDObject.ToString
        Dim matches As MatchCollection = _
        Regex.Matches(sID, _
            "(?<=[\:])[^\:]*|^[^\:]*")
        Dim pConvertFrom As String = matches(0).Value.Trim
        Dim pConvertTo As String = matches(1).Value.Trim

        If _convertFrom.Trim < pConvertFrom Then
            Return -1
        ElseIf _convertFrom.Trim > pConvertFrom Then
            Return 1
        Else
            If _convertTo.Trim < pConvertTo Then
                Return -1
            ElseIf _convertTo.Trim > pConvertTo Then
                Return 1
            Else
                Return 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Code and LookUp expose the from and to units through IInfo.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _convertFrom
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _convertTo
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            ' Example result: "1 KG -> 1 G : * 1000".
            Return String.Format("1 {0} -> 1 {1} : {2} {3}", _convertFrom, _convertTo, _convertOperator, _factor.Float.ToBusinessAmountStr)
        End Get
    End Property

    Public Sub InvalidateCache()
        ' Clears the shared list cache, which affects every caller, not only this instance.
        UCInfoList.InvalidateCache()
    End Sub

#End Region

#Region " Data Access "
    'managed by UCInfoList class
    Friend Shared Function GetUCInfo(ByVal dr As SSRFMSC) As UCInfo
        ' Called once for each fetched row by UCInfoList.DataPortal_Fetch.
        Return New UCInfo(dr)
    End Function


    ''' <summary>
    ''' Makes a probe that carries only the unit pair; its operator and factor are left unset.
    ''' </summary>
    Friend Shared Function EmptyUCInfo(Optional pConvertFrom As String = "", Optional pConvertTo As String = "") As UCInfo
        Dim info As New UCInfo
        With info
            ._convertFrom = pConvertFrom
            ._convertTo = pConvertTo
        End With
        Return info
    End Function
#End Region

End Class

<Serializable()> _
Public Class UCInfoList
    Inherits ReadOnlyListBase(Of UCInfoList, UCInfo)

#Region " Business Methods "


    ''' <summary>
    ''' Shared by all callers; _DTB records the business-entity code the cached list was loaded for.
    ''' </summary>
    Private Shared _list As UCInfoList = Nothing
    Private Shared _DTB As String = String.Empty

#End Region

    Private Sub New()
        ' DataPortal_Fetch filters rows by _DTB, so it must be set before the fetch runs.
        _DTB = CurrentBECode()
        ' require use of factory methods
    End Sub

#Region " Data Access "

    'class is cached as a SingletonEx
    Public Shared Function GetUCInfo(ByVal pConvertFrom As String, ByVal pConvertTo As String) As UCInfo
        ' The probe's string form serves as the lookup id. If nothing matches, ContainsID returns
        ' a blank UCInfo, not this probe, so the caller gets empty units.
        Dim objInfo As UCInfo = UCInfo.EmptyUCInfo(pConvertFrom, pConvertTo)
        Dim id As String = objInfo.ToString
        ContainsID(id, objInfo)
        Return objInfo
    End Function

    Public Shared Function GetDescription(pCode As String) As String
        Return String.Empty
    End Function

    Public Shared Function GetUCInfoList() As UCInfoList
        ' Reloads when there is no cache yet or the current code has changed since the last load.
        ' Switching entities therefore reloads once.
        If _list Is Nothing OrElse _DTB <> CurrentBECode() Then
            _DTB = CurrentBECode()
            _list = DataPortal.Fetch(Of UCInfoList)(New FilterCriteria())
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    Public Shared Function ContainsCode(ByVal pConvertFrom As String, pConvertTo As String, Optional ByRef RetInfo As UCInfo = Nothing) As Boolean
        Dim searchInfo = UCInfo.EmptyUCInfo(pConvertFrom, pConvertTo)
        ' Matching works through CompareTo reading the probe's "from:to" string. The first hit
        ' wins. With no hit, RetInfo gets the probe and the result is the default False.
        Dim lst = From info As UCInfo In GetUCInfoList.AsEnumerable Where info.CompareTo(searchInfo) = 0
        For Each info In lst
            RetInfo = info
            Return True
        Next
        RetInfo = searchInfo
    End Function

    Public Shared Function ContainsID(ByVal ID As String, Optional ByRef RetInfo As UCInfo = Nothing) As Boolean
        ' The fallback here is a blank info with empty units, unlike ContainsCode.
        Dim searchInfo = UCInfo.EmptyUCInfo
        Dim lst = From info As UCInfo In GetUCInfoList.AsEnumerable Where info.CompareTo(ID) = 0
        For Each info In lst
            RetInfo = info
            Return True
        Next
        RetInfo = searchInfo
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    ''' <summary>
    ''' The table code that, together with SUN_DB = _DTB, selects the rule rows in SSRFMSCs.
    ''' </summary>
    Private Const _SUNTB As String = "PUC"

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' Unlocks the read-only list so Add works and suppresses change events. Both are restored
        ' after loading.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using rd As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
            Dim o = From _row In rd.DataContext.SSRFMSCs Where _row.SUN_DB = _DTB AndAlso _row.SUN_TB = _SUNTB Select _row
            For Each dr As SSRFMSC In o
                Dim info As UCInfo = UCInfo.GetUCInfo(dr)
                Add(info)
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

    ''' <summary>
    ''' Keeps rules whose from unit lies in the inclusive range Code_From to Code_To under VB string
    ''' comparison. It loads each full UC object, flattens it into a DataTable, writes the table as
    ''' XML and returns the row count.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        Dim dt As New DataTable(GetType(UC).ToString)
        Dim oa As New Csla.Data.ObjectAdapter
        For Each info As UCInfo In UCInfoList.GetUCInfoList
            If info.Code < Code_From OrElse info.Code > Code_To Then Continue For
            oa.Fill(dt, UC.GetBO(info.ToString))
        Next

        ' Remove throws if a column is absent, so the first missing name ends the removals and the
        ' empty catch lets the export continue.
        Try

            dt.Columns.Remove("IsNew")
            dt.Columns.Remove("IsValid")
            dt.Columns.Remove("IsSavable")
            dt.Columns.Remove("IsDeleted")
            dt.Columns.Remove("IsDirty")
            dt.Columns.Remove("BrokenRulesCollection")

        Catch ex As Exception

        End Try

        For Each c As DataColumn In dt.Columns
            ' Attribute mapping writes each row as one element with its values as attributes.
            c.ColumnMapping = MappingType.Attribute
        Next
        dt.WriteXml(FileName)

        Return dt.Rows.Count
    End Function

#End Region

End Class

End Namespace

' Holds one read-only database record: DBInfoList's fetch passes an SSINSTAL row to FetchDBInfo,
' which parses the id from INS_KEY and every other field from SUN_DATA. The properties then turn
' those raw strings into typed values and format patterns. The id also drives CSLA identity,
' sorting and the IInfo code, and "***" marks an empty record. Numeric properties convert text
' with CInt, so stored text that is not numeric throws on read rather than at fetch.
Imports Csla
Imports velvatix.Helper

Namespace PS

  <Serializable()> _
Public Class DBInfo
  Inherits ReadOnlyBase(Of DBInfo)
  Implements IInfo
  Implements IComparable
#Region " business methods "
  Private _dbId As String = String.Empty
  Private _description As String = String.Empty
  Private _dataAccessGroup As String = String.Empty
  Private _dateFormat As String = String.Empty
  Private _referenceFileDrive As String = String.Empty
  Private _ledgerFileDrive As String = String.Empty
  Private _salesOrderFileDrive As String = String.Empty
  Private _purchaseOrderFileDrive As String = String.Empty
  Private _inventoryFileDrive As String = String.Empty
  Private _reportTemplateDrive As String = String.Empty
  Private _reportServer As String = String.Empty
  Private _printFileDrive As String = String.Empty
  Private _referenceCreated As String = String.Empty
  Private _ledgerCreated As String = String.Empty
  Private _decimalPlaces As String = String.Empty
  ''' <summary>
  ''' Starts as "." so an object that never went through FetchDBInfo still has a usable separator;
  ''' FetchDBInfo overwrites it.
  ''' </summary>
  Private _decimalSeparator As String = "."
  Private _thousandSeparator As String = String.Empty
  Private _primaryBudget As String = String.Empty
  Private _commitmentLedger As String = String.Empty
  Private _sunbusinessDecimalPlaces As String = String.Empty
  Private _homeDDB As String = String.Empty

  ''' <summary>
  ''' Marks DbId as the primary key for data-binding designers.
  ''' </summary>
  <System.ComponentModel.DataObjectFieldAttribute(True, False)> _
  Public ReadOnly Property DbId() As String
    Get
      Return _dbId
    End Get
  End Property

  Public ReadOnly Property Code() As String Implements IInfo.Code
    Get
      Return _dbId
    End Get
  End Property

  Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
    Get
      ' No lookup value is kept for databases, so callers always get an empty string.
      Return String.Empty
    End Get
  End Property

  Public ReadOnly Property Description() As String Implements IInfo.Description
    Get
      Return _description
    End Get
  End Property

  Public ReadOnly Property DataAccessGroup() As String
    Get
      Return _dataAccessGroup
    End Get
  End Property

  Public ReadOnly Property DateFormat() As String
    Get
      ' Trimmed and upper-cased before matching, so " b " gives "dd/MM/yyyy"; blank or any other
      ' code falls to year-first.
      Select Case _dateFormat.Trim().ToUpper()
        Case "B"
          Return "dd/MM/yyyy"
        Case "A"
          Return "MM/dd/yyyy"
        Case Else
          Return "yyyy/MM/dd"
      End Select
    End Get
  End Property

  Public ReadOnly Property ReferenceFileDrive() As String
    Get
      Return _referenceFileDrive
    End Get
  End Property

  Public ReadOnly Property LedgerFileDrive() As String
    Get
      Return _ledgerFileDrive
    End Get
  End Property

  Public ReadOnly Property ReportTemplateDrive() As String
    Get
      Return _reportTemplateDrive
    End Get
  End Property

  Public ReadOnly Property ReportServer() As String
    Get
      Return _reportServer
    End Get
  End Property

  Public ReadOnly Property PrintFileDrive() As String
    Get
      Return _printFileDrive
    End Get
  End Property

  Public ReadOnly Property ReferenceCreated() As Boolean
    Get
      ' Only an exact "Y" after trimming counts as true; lower-case "y" gives False.
      Return _referenceCreated.Trim() = "Y"
    End Get
  End Property

  Public ReadOnly Property LedgerCreated() As String
    Get
      Return _ledgerCreated
    End Get
  End Property

  Public ReadOnly Property DecimalPlaces() As Integer
    Get
      ' "2" is handed to StrUtilities.Nz with the raw text, and CInt converts the result, so text
      ' such as "x" raises InvalidCastException here.
      Return CInt(StrUtilities.Nz(_decimalPlaces, "2"))
    End Get
  End Property

  Public ReadOnly Property BDecimalPlaces() As Integer
    Get
      Return CInt(StrUtilities.Nz(_sunbusinessDecimalPlaces, "5"))
    End Get
  End Property

  Public ReadOnly Property DecimalSeparator() As String
    Get
      Return StrUtilities.Nz(_decimalSeparator, ".")
    End Get
  End Property

  ''' <summary>
  ''' Builds a .NET custom numeric format whose explicit second section stops the minus sign from
  ''' appearing, so WithDC uses a D or C suffix to show the sign. Example: DecimalPlaces 2 and
  ''' WithDC True gives "#,##0.00D;#,##0.00C;", so -5 prints as "5.00C".
  ''' </summary>
  Public Function FinanceAmountFormatString(Optional ByVal WithDC As Boolean = False) As String
    ' The "d" default is always replaced, because the Select below has a Case Else.
    Dim sn As String = "d"
    Select Case DecimalPlaces
      Case 0
        ' With zero places no decimal point is emitted and "#" placeholders replace "0".
        If WithDC Then sn = "#,###D;#,###C;" Else sn = "#,###;#,###;"
      Case Else
        If WithDC Then sn = "#,##0." & "".PadLeft(DecimalPlaces, "0"c) & "D;#,##0." & "".PadLeft(DecimalPlaces, "0"c) & "C;" Else sn = "#,##0." & "".PadLeft(DecimalPlaces, "0"c) & ";#,##0." & "".PadLeft(DecimalPlaces, "0"c) & ";"
    End Select
    Return sn
  End Function

  ''' <summary>
  ''' Unlike the finance format, the negative section keeps an explicit "-", and the third section
  ''' "#" handles zero. The fraction uses "#" placeholders, so trailing zeros are dropped.
  ''' </summary>
  Public Function BusinessAmountFormatString() As String
    Dim sn As String = "d"
    Select Case BDecimalPlaces
      Case 0
        sn = "#,###;-#,###;"
      Case Else
        ' StrUtilities.FitRight builds the fraction placeholders from BDecimalPlaces and "#"c, so
        ' the fraction is made the same way in the positive and negative sections.
        sn = "#,##0." & StrUtilities.FitRight("", BDecimalPlaces, "#"c) & ";-#,##0." & StrUtilities.FitRight("", BDecimalPlaces, "#"c) & ";#"
    End Select
    Return sn
  End Function

  Public ReadOnly Property ThousandSeparator() As String
    Get
      ' A space is given to StrUtilities.Nz as the fallback argument, unlike the "." used for
      ' DecimalSeparator.
      Return StrUtilities.Nz(_thousandSeparator, " ")
    End Get
  End Property

  Public ReadOnly Property PrimaryBudget() As String
    Get
      Return _primaryBudget
    End Get
  End Property

  Public ReadOnly Property CommitmentLedger() As String
    Get
      Return _commitmentLedger
    End Get
  End Property

  Public ReadOnly Property HomeDB() As String
    Get
      Return _homeDDB
    End Get
  End Property

  ''' <summary>
  ''' CSLA uses this value for Equals and GetHashCode, so two records with the same id count as
  ''' equal.
  ''' </summary>
  Protected Overrides Function GetIdValue() As Object
    Return _dbId
  End Function

  ''' <summary>
  ''' Compares by id as text against ID.ToString(), so a Nothing argument throws
  ''' NullReferenceException. Sorting a list of these orders it by database code.
  ''' </summary>
  Public Function CompareTo(ByVal ID As Object) As Integer Implements System.IComparable.CompareTo
    If _dbId < ID.ToString() Then
      Return -1
    ElseIf _dbId > ID.ToString() Then
      Return 1
    Else
      Return 0
    End If
  End Function

  ''' <summary>
  ''' Clears the list cache shared by all records, so the next DBInfoList.GetDBInfoList call fetches
  ''' again.
  ''' </summary>
  Public Sub InvalidateCache()
    DBInfoList.InvalidateCache()
  End Sub
#End Region

#Region " Factory methods "
  Friend Shared Function EmptyDBInfo() As DBInfo
    Return New DBInfo()
  End Function

  ''' <summary>
  ''' Private so that instances come only from the factories; "***" is the placeholder id that
  ''' DBInfoList.ContainsCode accepts without searching.
  ''' </summary>
  Private Sub New()
    _dbId = "***"
  End Sub

  ''' <summary>
  ''' Each field is pulled out by name through DB's class schema, so the names passed here must
  ''' match that schema's field names.
  ''' </summary>
  Friend Shared Function FetchDBInfo(ByVal dr As velvatix.BO.SSINSTAL) As DBInfo
    Dim psData As String = dr.SUN_DATA
    Dim info As New DBInfo()
    With info
      ._dbId = BO.BusinessRules.ClassSchema(Of DB).GetSubData("_dbId", dr.INS_KEY).Trim()
      ._description = BO.BusinessRules.ClassSchema(Of DB).GetSubData("_description", psData).Trim()
      ._dateFormat = BO.BusinessRules.ClassSchema(Of DB).GetSubData("_dateFormat", psData).Trim()
      ._referenceFileDrive = BO.BusinessRules.ClassSchema(Of DB).GetSubData("_referenceFileDrive", psData).Trim()
      ._ledgerFileDrive = BO.BusinessRules.ClassSchema(Of DB).GetSubData("_ledgerFileDrive", psData).Trim()
      ._salesOrderFileDrive = BO.BusinessRules.ClassSchema(Of DB).GetSubData("_salesOrderFileDrive", psData).Trim()
      ._purchaseOrderFileDrive = BO.BusinessRules.ClassSchema(Of DB).GetSubData("_purchaseOrderFileDrive", psData).Trim()
      ._inventoryFileDrive = BO.BusinessRules.ClassSchema(Of DB).GetSubData("_inventoryFileDrive", psData).Trim()
      ._reportTemplateDrive = BO.BusinessRules.ClassSchema(Of DB).GetSubData("_reportTemplateDrive", psData).Trim()
      ._reportServer = BO.BusinessRules.ClassSchema(Of DB).GetSubData("_reportServer", psData).Trim()
      ._printFileDrive = BO.BusinessRules.ClassSchema(Of DB).GetSubData("_printFileDrive", psData).Trim()
      ._referenceCreated = BO.BusinessRules.ClassSchema(Of DB).GetSubData("_referenceCreated", psData).Trim()
      ._ledgerCreated = BO.BusinessRules.ClassSchema(Of DB).GetSubData("_ledgerCreated", psData).Trim()
      ._decimalPlaces = BO.BusinessRules.ClassSchema(Of DB).GetSubData("_decimalPlaces", psData).Trim()
      ._decimalSeparator = BO.BusinessRules.ClassSchema(Of DB).GetSubData("_decimalSeparator", psData).Trim()
      ' Left untrimmed, because Trim would turn a single-space separator into an empty string.
      ._thousandSeparator = BO.BusinessRules.ClassSchema(Of DB).GetSubData("_thousandSeparator", psData)
      ._primaryBudget = BO.BusinessRules.ClassSchema(Of DB).GetSubData("_primaryBudget", psData).Trim()
      ._commitmentLedger = BO.BusinessRules.ClassSchema(Of DB).GetSubData("_commitmentLedger", psData).Trim()
      ._dataAccessGroup = BO.BusinessRules.ClassSchema(Of DB).GetSubData("_dataAccessGroup", psData).Trim()
      ._sunbusinessDecimalPlaces = BO.BusinessRules.ClassSchema(Of DB).GetSubData("_sunbusinessDecimalPlaces", psData).Trim()
      ._homeDDB = BO.BusinessRules.ClassSchema(Of DB).GetSubData("_homeDDB", psData).Trim()
    End With
    Return info
  End Function

#End Region
End Class

End Namespace

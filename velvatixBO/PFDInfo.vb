Imports velvatix.Helper

<Serializable()> _
Partial Public Class PFDInfo
  Inherits Csla.ReadOnlyBase(Of PFDInfo)
  Implements IComparable
  Implements IInfo
  Implements IDocLink


#Region " IDOConWF "
  Public ReadOnly Property FormDataId() As Integer
    Get
      Return _formDataId
    End Get
  End Property
  Public ReadOnly Property PbfCode() As String
    Get
      Return _pbfCode
    End Get
  End Property
  ''' <summary>
  ''' Resolves the form definition through PBFInfoList on every call using the stored PbfCode; no
  ''' reference to the returned PBFInfo is kept on this object.
  ''' </summary>
  Public Function GetFormInfo() As PBFInfo
    Return PBFInfoList.GetPBFInfo(_pbfCode)
  End Function

  ''' <summary>
  ''' The reference text is also what LookUp and Get_DOL_Reference return.
  ''' </summary>
  Public ReadOnly Property Reference() As String
    Get
      Return _reference
    End Get
  End Property
  Public ReadOnly Property Version() As String
    Get
      Return _version
    End Get
  End Property
  ''' <summary>
  ''' Backs IInfo.Description, so the same text appears wherever this item is shown through the
  ''' IInfo interface.
  ''' </summary>
  Public ReadOnly Property Description() As String Implements IInfo.Description
    Get
      Return _descriptn
    End Get
  End Property
  Public ReadOnly Property Status() As String
    Get
      Return _status
    End Get
  End Property
  ''' <summary>
  ''' The date and the time of the last update are held in separate fields, and both are exposed as
  ''' their Text forms rather than as date values.
  ''' </summary>
  Public ReadOnly Property Updated() As String
    Get
      Return _updated.Text
    End Get
  End Property
  Public ReadOnly Property UpdatedTime() As String
    Get
      Return _updatedTime.Text
    End Get
  End Property
  Public ReadOnly Property UpdatedBy() As String
    Get
      Return _updatedBy
    End Get
  End Property
  Public ReadOnly Property WorkStation() As String
    Get
      Return _workStation
    End Get
  End Property
  ''' <summary>
  ''' The stored value is a code string: only "Y" in either letter case counts as locked, so "y"
  ''' reads as locked and "N" or an empty string reads as unlocked. CheckBeforeDelete relies on this
  ''' to refuse deletion.
  ''' </summary>
  Public ReadOnly Property Locked() As Boolean
    Get
      Return _locked.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
  End Property
  ''' <summary>
  ''' Flag1 to Flag5 pass their stored text through unchanged and are listed by the same names in
  ''' GetBuildInVariables.
  ''' </summary>
  Public ReadOnly Property Flag1() As String
    Get
      Return _flag1
    End Get
  End Property
  Public ReadOnly Property Flag2() As String
    Get
      Return _flag2
    End Get
  End Property
  Public ReadOnly Property Flag3() As String
    Get
      Return _flag3
    End Get
  End Property
  Public ReadOnly Property Flag4() As String
    Get
      Return _flag4
    End Get
  End Property
  Public ReadOnly Property Flag5() As String
    Get
      Return _flag5
    End Get
  End Property

  ''' <summary>
  ''' Returns the Text form of the SmartDate, not a Date.
  ''' </summary>
  Public ReadOnly Property DocumentDate() As String
    Get
      Return _documentDate.Text
    End Get
  End Property

  Public ReadOnly Property AccntCode() As String
    Get
      Return _accntCode
    End Get
  End Property

  Public ReadOnly Property ClientCode() As String
    Get
      Return _clientCode
    End Get
  End Property

  Public ReadOnly Property EmplCode() As String
    Get
      Return _emplCode
    End Get
  End Property
  Public ReadOnly Property AssetCode() As String
    Get
      Return _assetCode
    End Get
  End Property
  Public ReadOnly Property ItemCode() As String
    Get
      Return _itemCode
    End Get
  End Property

  Public ReadOnly Property Location() As String
    Get
      Return _location
    End Get
  End Property
  Public ReadOnly Property ContractCode() As String
    Get
      Return _contractCode
    End Get
  End Property
  Public ReadOnly Property PartNo() As String
    Get
      Return _partNo
    End Get
  End Property
  Public ReadOnly Property BarCode() As String
    Get
      Return _barCode
    End Get
  End Property
  Public ReadOnly Property SerialNo() As String
    Get
      Return _serialNo
    End Get
  End Property
  ''' <summary>
  ''' DocValue1 to DocValue5 unwrap SmartFloat.Float as Decimal; in GetBuildInVariables these slots
  ''' are listed under the codes Value1 to Value5, not under the property names.
  ''' </summary>
  Public ReadOnly Property DocValue1() As Decimal
    Get
      Return _docValue1.Float
    End Get
  End Property
  Public ReadOnly Property DocValue2() As Decimal
    Get
      Return _docValue2.Float
    End Get
  End Property
  Public ReadOnly Property DocValue3() As Decimal
    Get
      Return _docValue3.Float
    End Get
  End Property
  Public ReadOnly Property DocValue4() As Decimal
    Get
      Return _docValue4.Float
    End Get
  End Property
  Public ReadOnly Property DocValue5() As Decimal
    Get
      Return _docValue5.Float
    End Get
  End Property
  ''' <summary>
  ''' Only a stored format code of "X", in either case, reports Excel format; any other code,
  ''' including an empty one, reads as False.
  ''' </summary>
  Public ReadOnly Property ExcelFormat() As Boolean
    Get
      Return _dataFormat.Equals("X", StringComparison.OrdinalIgnoreCase)
    End Get
  End Property
  Public ReadOnly Property Ref1() As String
    Get
      Return _ref1
    End Get
  End Property
  Public ReadOnly Property Ref2() As String
    Get
      Return _ref2
    End Get
  End Property
  Public ReadOnly Property Ref3() As String
    Get
      Return _ref3
    End Get
  End Property
  Public ReadOnly Property Ref4() As String
    Get
      Return _ref4
    End Get
  End Property
  Public ReadOnly Property Ref5() As String
    Get
      Return _ref5
    End Get
  End Property
#End Region
#Region " Identity "
  ''' <summary>
  ''' CSLA uses this value as the object's identity, so two items with the same FormDataId are
  ''' treated as the same object.
  ''' </summary>
  Protected Overrides Function GetIdValue() As Object
    Return _formDataId
  End Function

#End Region
#Region " IComparable "
  ''' <summary>
  ''' The argument is compared as a form data id, not as another PFDInfo. Its string form is trimmed
  ''' and converted with CInt. For example, with FormDataId 17, the argument " 42 " gives -1, 17
  ''' gives 0 and 5 gives 1.
  ''' </summary>
  Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo

    Dim LObj As String = IDObject.ToString()
    Dim oInt As Integer = CInt(LObj.Trim())
    If _formDataId < oInt Then
      Return -1
    ElseIf _formDataId > oInt Then
      Return 1
    Else
      Return 0
    End If

  End Function
#End Region

#Region " Membership "

  ''' <summary>
  ''' The integer id is converted implicitly to its string form, so id 1205 becomes "1205".
  ''' PFDInfoList keys its lookup dictionary on this value.
  ''' </summary>
  Public ReadOnly Property Code() As String Implements IInfo.Code
    Get
      Return _formDataId
    End Get
  End Property
  Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
    Get
      Return _reference
    End Get
  End Property

  ''' <summary>
  ''' Clears the shared cached list and id dictionary in PFDInfoList. The next cached lookup then
  ''' reloads from the database for every caller, not just for this instance.
  ''' </summary>
  Public Sub InvalidateCache()
    PFDInfoList.InvalidateCache()
  End Sub

#End Region


#Region " Factory Methods "


  ''' <summary>
  ''' PFDInfoList.DataPortal_Fetch calls this once for each row it reads, so the reader must be
  ''' positioned on a row before the call.
  ''' </summary>
  Friend Shared Function GetPFDInfo(ByVal dr As Csla.Data.SafeDataReader) As PFDInfo
    Return New PFDInfo(dr)
  End Function
  ''' <summary>
  ''' Only the id is assigned here. PFDInfoList.GetPFDInfo and ContainsCode return this as a
  ''' fallback when the id is not found, so callers receive an object instead of Nothing.
  ''' </summary>
  Public Shared Function EmptyPFDInfo(Optional pFormDataId As Integer = 0) As PFDInfo
    Dim LObj As New PFDInfo
    With LObj
      ._formDataId = pFormDataId
    End With
    Return LObj
  End Function

#End Region

#Region " Build In Variables "

  ''' <summary>
  ''' Builds a fixed list of 30 entries, each tagged with LookUp "BuildIn". Inside each initializer,
  ''' _Code is assigned before ResStr(._Code) runs, so the code string also serves as the resource
  ''' key for its localized description. The list leaves out FormDataId, Description, ExcelFormat
  ''' and Ref1 to Ref5.
  ''' </summary>
  Public Shared Function GetBuildInVariables() As List(Of SimpleInfo)

    Dim ret As New List(Of SimpleInfo)
    ret.Add(New SimpleInfo With {._Code = "PbfCode", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ret.Add(New SimpleInfo With {._Code = "Reference", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ret.Add(New SimpleInfo With {._Code = "Version", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ret.Add(New SimpleInfo With {._Code = "Status", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ret.Add(New SimpleInfo With {._Code = "Updated", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ret.Add(New SimpleInfo With {._Code = "UpdatedTime", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ret.Add(New SimpleInfo With {._Code = "UpdatedBy", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ret.Add(New SimpleInfo With {._Code = "WorkStation", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ret.Add(New SimpleInfo With {._Code = "Locked", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ret.Add(New SimpleInfo With {._Code = "Flag1", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ret.Add(New SimpleInfo With {._Code = "Flag2", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ret.Add(New SimpleInfo With {._Code = "Flag3", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ret.Add(New SimpleInfo With {._Code = "Flag4", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ret.Add(New SimpleInfo With {._Code = "Flag5", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ret.Add(New SimpleInfo With {._Code = "DocumentDate", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ret.Add(New SimpleInfo With {._Code = "AccntCode", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ret.Add(New SimpleInfo With {._Code = "ClientCode", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ret.Add(New SimpleInfo With {._Code = "EmplCode", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ret.Add(New SimpleInfo With {._Code = "AssetCode", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ret.Add(New SimpleInfo With {._Code = "ItemCode", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ret.Add(New SimpleInfo With {._Code = "Location", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ret.Add(New SimpleInfo With {._Code = "ContractCode", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ret.Add(New SimpleInfo With {._Code = "PartNo", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ret.Add(New SimpleInfo With {._Code = "BarCode", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ret.Add(New SimpleInfo With {._Code = "SerialNo", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ' These codes differ from the DocValue1 to DocValue5 property names that hold the values.
    ret.Add(New SimpleInfo With {._Code = "Value1", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ret.Add(New SimpleInfo With {._Code = "Value2", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ret.Add(New SimpleInfo With {._Code = "Value3", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ret.Add(New SimpleInfo With {._Code = "Value4", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    ret.Add(New SimpleInfo With {._Code = "Value5", ._Description = SatResourceProxy.ResStr(._Code), ._LookUp = "BuildIn"})
    Return ret
  End Function

#End Region

#Region " Field Definitions "
  Private _formDataId As Integer
  Private _pbfCode As String
  Private _reference As String
  Private _version As String
  Private _descriptn As String
  Private _status As String
  ''' <summary>
  ''' Kept as separate SmartDate and SmartTime values. Updated and UpdatedTime return them as text.
  ''' </summary>
  Private _updated As SmartDate
  Private _updatedTime As SmartTime
  Private _updatedBy As String
  Private _workStation As String
  ''' <summary>
  ''' Holds the raw lock code; only Locked interprets it.
  ''' </summary>
  Private _locked As String
  Private _flag1 As String
  Private _flag2 As String
  Private _flag3 As String
  Private _flag4 As String
  Private _flag5 As String
  Private _documentDate As SmartDate
  Private _accntCode As String
  Private _clientCode As String
  Private _emplCode As String
  Private _assetCode As String
  Private _itemCode As String
  Private _location As String
  Private _contractCode As String
  Private _partNo As String
  Private _barCode As String
  Private _serialNo As String
  Private _docValue1 As SmartFloat
  Private _docValue2 As SmartFloat
  Private _docValue3 As SmartFloat
  Private _docValue4 As SmartFloat
  Private _docValue5 As SmartFloat
  ''' <summary>
  ''' Holds the raw format code; only ExcelFormat interprets it.
  ''' </summary>
  Private _dataFormat As String
  Private _ref1, _ref2, _ref3, _ref4, _ref5 As String


#End Region
#Region " Holding Implementation "
  ''' <summary>
  ''' Held state is derived from the version text, not from the status: a version that matches the
  ''' pattern "Hold" marks the document as held. SubmitToWorkFlow checks this first.
  ''' </summary>
  Public ReadOnly Property IsHolding As Boolean
    Get
      Return _version.MatchesRegExp("Hold", True)
    End Get
  End Property
#End Region

#Region " Submit To WorkFlow "

  ''' <summary>
  ''' The checks run in a fixed order: held documents are refused, then documents whose status is
  ''' already set, then form types with no live workflow. Only when all three pass does a new flow
  ''' start, the stored status become "Submitted" and the new task id get returned. Each refusal
  ''' goes through BusinessRuleStop.
  ''' </summary>
  Public Function SubmitToWorkFlow() As Integer
    If IsHolding Then
      ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Can not submit a held document"))
    End If
    Dim LWHD As WF.WHDInfo = Nothing
    ' An empty status means the form has never entered a workflow; IsSubmitted uses the same rule.
    If String.IsNullOrEmpty(Status) Then
      ' When a live workflow exists for this form type, ContainsLiveWF fills LWHD by reference
      ' with its definition, which is then used to start the flow.
      If WF.WHDInfoList.ContainsLiveWF(PbfCode, LWHD) Then
        Dim LWFT As WF.WFT = LWHD.StartANewFlow(Me)
        ' The new status is written only to the database. This object's _status is left unchanged,
        ' so Status and IsSubmitted stay stale until the list is fetched again.
        Update_Status(_formDataId, "Submitted")
        Return LWFT.TaskId
      Else
        ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("No workflow attached with form type {0}."), _pbfCode)
      End If
    Else
      ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Form {0} already in workflow {1}."), _formDataId, Status)
    End If

  End Function
#End Region


#Region " Status update "
  ''' <summary>
  ''' The status is passed through StrUtilities.FitRight with width 15 and a space fill, then
  ''' trimmed. Single quotes are doubled so the value stays one SQL literal; for example, O'Neil
  ''' becomes O''Neil. The table name is suffixed with the current business-entity code. Rows
  ''' already at Done or Cancel are excluded, so a finished or cancelled form keeps its final
  ''' status, and nothing is raised when no row matches.
  ''' </summary>
  Public Shared Sub Update_Status(pFormDataId As Integer, pStatus As String)
    pStatus = StrUtilities.FitRight(pStatus, 15, " "c).Trim
    pStatus = pStatus.Replace("'", "''")
    Dim Sql_Statu As String = <Script>
                          UPDATE velvatix_FORM_DATA<%= Context.velvatixContext.CurrentBECode %> SET STATUS='<%= pStatus %>' WHERE FORM_DATA_ID=<%= pFormDataId %> AND NOT (STATUS='Done' OR STATUS='Cancel')
                      </Script>.Value.Trim
    SQLCommander.RunInsertUpdate(Sql_Statu, "", 0)
  End Sub

#End Region

#Region " CheckBeforeDelete "
  ''' <summary>
  ''' The workflow check comes first, so a form that is both submitted and locked reports the
  ''' workflow message.
  ''' </summary>
  Public Sub CheckBeforeDelete()
    If IsSubmitted() Then
      ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("This form No {0} has been submitted to workflow. You can not delete it"), _formDataId)
    ElseIf Locked Then
      ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("This form has been locked."), _formDataId)
    End If
  End Sub

  ''' <summary>
  ''' Any non-empty status counts, including Done and Cancel, not just "Submitted".
  ''' </summary>
  Function IsSubmitted() As Boolean
    Return Not String.IsNullOrEmpty(_status)
  End Function

  ''' <summary>
  ''' Task rows for this form are ordered by TASK_ID ascending, so the first row returned is the
  ''' earliest task, and its FROM_EMP is taken as the requester.
  ''' </summary>
  Function GetRequester() As String
    Dim Sql As String = <Script>SELECT FROM_EMP FROM velvatix_WF_TSK<%= velvatix.Helper.Context.velvatixContext.CurrentBECode %> WHERE WORKFLOW_ITEM=<%= _formDataId %> ORDER BY TASK_ID ASC </Script>.Value.Trim
    Return SQLCommander.GetScalarString(Sql, "")
  End Function

  ''' <summary>
  ''' Reads the database directly, so the result reflects status changes made after this object was
  ''' loaded. Any matching row counts, giving True for a count of 1 or more.
  ''' </summary>
  Shared Function FormIsCompleted(pFormDataId As Integer) As Boolean
    Dim Sql_Compl As String = <Script>
                          SELECT COUNT(*) FROM velvatix_FORM_DATA<%= Context.velvatixContext.CurrentBECode %> WHERE STATUS='Done' AND FORM_DATA_ID=<%= pFormDataId %>
                      </Script>.Value.Trim
    Return SQLCommander.GetScalarInteger(Sql_Compl, "") > 0
  End Function

  ''' <summary>
  ''' Same pattern as FormIsCompleted, but tests for the Cancel status.
  ''' </summary>
  Shared Function FormIsCancelled(pFormDataId As Integer) As Boolean
    Dim Sql_Cancel As String = <Script>
                          SELECT COUNT(*) FROM velvatix_FORM_DATA<%= Context.velvatixContext.CurrentBECode %> WHERE STATUS='Cancel' AND FORM_DATA_ID=<%= pFormDataId %>
                      </Script>.Value.Trim
    Return SQLCommander.GetScalarInteger(Sql_Cancel, "") > 0
  End Function

  ''' <summary>
  ''' Reads the live status from the database; use this rather than Status after Update_Status,
  ''' because the cached object is not updated.
  ''' </summary>
  Shared Function GetFormStatus(pFormDataId As Integer) As String
    Dim Sql_Statu As String = <Script>
                          SELECT STATUS FROM velvatix_FORM_DATA<%= Context.velvatixContext.CurrentBECode %> WHERE FORM_DATA_ID=<%= pFormDataId %>
                      </Script>.Value.Trim
    Return SQLCommander.GetScalarString(Sql_Statu, "")
  End Function
#End Region

#Region " IDocLinkImplementation "
  Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
    Return _reference
  End Function

  ''' <summary>
  ''' The form type code serves as the transaction type for document links.
  ''' </summary>
  Public Function Get_TransType() As String Implements IDocLink.Get_TransType
    Return _pbfCode
  End Function

#End Region

#Region "Transfer Out"
  ''' <summary>
  ''' Writes the object as XML into the backup folder and returns the full path. The name joins
  ''' PbfCode and id with no separator; for example, code EXP, id 12 and business-entity code 01
  ''' give form_EXP12_01.xml. The form's data is fetched again through PFD.GetPFD and stored in a
  ''' "datafile" element. XElement.Save overwrites any existing file with that name.
  ''' </summary>
  Public Function TransferOutToFile() As String
    Dim path As String = String.Format("form_{0}{1}_{2}.xml", _pbfCode, _formDataId, Context.velvatixContext.CurrentBECode)
    path = My.Computer.FileSystem.CombinePath(FileRepository.GetBackupFolder, path)
    Dim xResultXml As XElement = OBJ2XML.DoConvert(Me)
    xResultXml.SetElementValue("datafile", PFD.GetPFD(_formDataId).Data)
    xResultXml.Save(path)
    TransferOutToFile = path
  End Function
#End Region

End Class

' Adds workbook handling, expression variables, record navigation and import to the form record.
' GetXls turns the stored form text into a FlexCel workbook on demand, stamps workflow and id
' values into it, and caches it. ReadFormVariables reads that cached workbook into a name-to-value
' dictionary, which GetVariable falls back to after its fixed field names. Import runs the other
' way: TransferIn or TransferInXML load a workbook, store its serialized text as Data, copy
' single-cell named ranges onto the record through ReadMappingRanges2PFD, and optionally save. The
' four navigation queries step by id through records that share this form code and last updater.
Imports System.IO
Imports FlexCel.XlsAdapter
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports System.Security
Imports velvatix.BO.WF
Imports System.Transactions
Imports Csla.Core
Imports Csla
Imports System.Web
Imports System.Data.SqlClient
Imports velvatix.BO.Validation
Imports velvatix.BO.Authorization
Imports FlexCel.Core

Imports FlexCel.Render
Imports System.Xml.Linq


Partial Public Class PFD
    Implements IGenPartObject

    ''' <summary>
    ''' Loads an existing record by its id text, which must convert to an integer.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
        Return PFD.GetBO(id)
    End Function

    ''' <summary>
    ''' Copies the record as a new unsaved one without recalculating the reference.
    ''' </summary>
    Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
        Return ClonePFD(newId)
    End Function

    Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
        Return Helper.Action.StandardReferenceCommands()
    End Function

    Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
        Return GetType(PFD).ToString
    End Function

    Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
        ' Returns the Leaf of the full type name, while myFullName returns the name whole.
        Return GetType(PFD).ToString.Leaf()
    End Function

    Public Function myQueryList() As IList Implements velvatix.Helper.IGenPartObject.myQueryList
        ' Returns the shared empty list rather than a query result.
        Return PFDInfoList.EmptyPFDInfoList
    End Function
    ''' <summary>
    ''' A record counts as submitted once Status holds any non-empty text; ClonePFD clears it.
    ''' </summary>
    Public Function IsSubmitted() As Boolean
        Return Not String.IsNullOrEmpty(_status)
    End Function
    ''' <summary>
    ''' Excluded from serialization, so a copied or transported instance starts without a workbook
    ''' and GetXls rebuilds it from _data.
    ''' </summary>
    <NonSerialized()> _
    Private _xls As XlsFile
    ''' <summary>
    ''' Cache for ReadFormVariables, filled on the first successful read and reused afterwards.
    ''' </summary>
    Private _formDic As Dictionary(Of String, Object)

    ''' <summary>
    ''' Builds the workbook once and caches it. Returns Nothing when the form is not Excel
    ''' format or has no data. If opening fails, the cache is cleared and Nothing is returned,
    ''' so a later call tries again.
    ''' </summary>
    Function GetXls() As XlsFile
        ' All three conditions must hold: no cached workbook, ExcelFormat true, and some stored
        ' text. When any of them fails, the current cache, possibly Nothing, is returned
        ' unchanged.
        If _xls Is Nothing AndAlso Me.ExcelFormat AndAlso Not String.IsNullOrEmpty(_data) Then
            _xls = New XlsFile(True)

            'using outside to make sure stream is disposed even there is error
            Try
                ' _data holds uncompressed text after GetPFD, and Decompress2Bytes turns it into
                ' the bytes FlexCel reads. The stream is disposed once the workbook is loaded into
                ' memory.
                Using stream As New System.IO.MemoryStream(Compressor.Decompress2Bytes(_data))
                    _xls.Open(stream)
                    ' Gives the in-memory workbook a name; for example, form code INV and id 12
                    ' yield INV_12.xls.
                    _xls.ActiveFileName = String.Format("{0}_{1}.xls", PbfCode, FormDataId)
                End Using

                ' Runs inside the Try, so a failure while stamping context values also discards
                ' the workbook.
                SetContextValueToExcel()
            Catch ex As Exception
                ' The form id and the exception are logged.
                TextLogger.Log("Can not read data of form {0} to Xls.", FormDataId)
                TextLogger.Log(ex)
                ' Clearing the half-built workbook makes the next call retry instead of returning
                ' a broken file.
                _xls = Nothing
            End Try
        End If

        Return _xls 'Excel file could be nothing
    End Function

    ''' <summary>
    ''' Writes context values into the workbook's named cells. Each value goes to the top-left cell
    ''' of its named range, and names the workbook does not define are skipped.
    ''' </summary>
    Private Sub SetContextValueToExcel()
        Dim cellnames As List(Of String) = _xls.GetCellNames
        ' The workflow lookup runs only when the workbook defines WloId or WfStep, which spares a
        ' query for forms without workflow cells.
        If cellnames.Contains("WloId") OrElse cellnames.Contains("WfStep") Then
            Dim wfInfo = WFTInfoList.GetWFTInfo_By_PfdCode(_formDataId)

            If cellnames.Contains("WloId") Then
                Dim range1 As TXlsNamedRange = _xls.GetNamedRange("WloId")
                _xls.SetCellValue(range1.SheetIndex, range1.Top, range1.Left, wfInfo.WloId)
            End If

            If cellnames.Contains("WfStep") Then
                Dim range2 As TXlsNamedRange = _xls.GetNamedRange("WfStep")
                _xls.SetCellValue(range2.SheetIndex, range2.Top, range2.Left, wfInfo.WfStep)
            End If

        End If

        ' FormDataId is stamped independently of the workflow names; a record not yet inserted
        ' still has id 0 here.
        If cellnames.Contains("FormDataId") Then
            Dim range3 As TXlsNamedRange = _xls.GetNamedRange("FormDataId")
            _xls.SetCellValue(range3.SheetIndex, range3.Top, range3.Left, FormDataId)
        End If

    End Sub

#Region " Excel Variable "

    ''' <summary>
    ''' The SingleCellOnly flag matters only on the first successful read; afterwards the cached
    ''' dictionary is returned whatever flag is passed.
    ''' </summary>
    Friend Function ReadFormVariables(Optional ByVal SingleCellOnly As Boolean = True) As Dictionary(Of String, Object)
        If _formDic Is Nothing Then
            If GetXls() IsNot Nothing Then
                Dim reader As New ExcelReader(GetXls)
                _formDic = reader.ReadToDictionary(SingleCellOnly)
            Else
                ' Without a workbook an empty dictionary is returned and nothing is cached, so the
                ' read is attempted again on the next call.
                Return New Dictionary(Of String, Object)
            End If
        End If
        Return _formDic
    End Function

#End Region


    ''' <summary>
    ''' Resolves a name used in expressions: fixed record fields first, matched case-insensitively
    ''' by upper-casing, then workbook variables. For example, ac and AccntCode both yield the
    ''' account code as text. A name that matches neither yields Nothing.
    ''' </summary>
    Public Function GetVariable(ByVal varname As String) As iEvalValue Implements iVariableBag.GetVariable

        Dim varUpper As String = varname.ToUpper

        'To define common variable here. 
        'The name can be longer format, and short format
        'also common variables which are compicated should be defined here too.
        Select Case varUpper
            Case "AC", "ACCNTCODE"
                Return New EvalVariable(_accntCode, GetType(String))
            Case "AR", "ASSETCODE"
                Return New EvalVariable(_assetCode, GetType(String))
            Case "CL", "CLIENTCODE"
                Return New EvalVariable(_clientCode, GetType(String))
            Case "EMP", "EMPLCODE"
                Return New EvalVariable(_emplCode, GetType(String))
            Case "CTR", "CONTRACTCODE"
                Return New EvalVariable(_contractCode, GetType(String))
            Case "DOCDATE", "DOCUMENTDATE"
                ' The document date is handed over as text in its ToSunDate form, not as a date.
                Return New EvalVariable(_documentDate.Date.ToSunDate, GetType(String))
            Case "VALUE1"
                ' The five document values are exposed as Decimal through their Float values.
                Return New EvalVariable(_docValue1.Float, GetType(Decimal))
            Case "VALUE2"
                Return New EvalVariable(_docValue2.Float, GetType(Decimal))
            Case "VALUE3"
                Return New EvalVariable(_docValue3.Float, GetType(Decimal))
            Case "VALUE4"
                Return New EvalVariable(_docValue4.Float, GetType(Decimal))
            Case "VALUE5"
                Return New EvalVariable(_docValue5.Float, GetType(Decimal))

            Case "FORMDATAID"
                Return New EvalVariable(_formDataId, GetType(Integer))

            Case "IR", "ITEMCODE"
                Return New EvalVariable(_itemCode, GetType(String))

            Case "LOC", "LOCATION"
                Return New EvalVariable(_location, GetType(String))

            Case "REF", "REFERENCE"
                Return New EvalVariable(_reference, GetType(String))

            Case "REF_1"
                Return New EvalVariable(_ref1, GetType(String))
            Case "REF_2"
                Return New EvalVariable(_ref2, GetType(String))
            Case "REF_3"
                Return New EvalVariable(_ref3, GetType(String))
            Case "REF_4"
                Return New EvalVariable(_ref4, GetType(String))
            Case "REF_5"
                Return New EvalVariable(_ref5, GetType(String))

            Case "STATUS"
                Return New EvalVariable(_status, GetType(String))

            Case Else
                ' This lookup uses the original spelling of varname, not the upper-cased one, so a
                ' match depends on the dictionary's own key comparison.
                Dim dic = ReadFormVariables()
                If dic.ContainsKey(varname) Then
                    ' No type is given here, unlike the fixed fields above.
                    Return New EvalVariable(dic(varname))
                End If
        End Select

        'Return Nothing equal False.
    End Function

    ''' <summary>
    ''' Both IDocLink members return stored fields directly: the reference, and the form code as the
    ''' transaction type.
    ''' </summary>
    Public Function Get_DOL_Reference() As String Implements velvatix.BO.IDocLink.Get_DOL_Reference
        Return _reference
    End Function

    Function Get_TransType() As String Implements velvatix.BO.IDocLink.Get_TransType
        Return Me._pbfCode
    End Function

    Function GetMyNextFormId() As Integer
        ' Next record: the smallest id above this one with the same form code and last updater, in
        ' the table suffixed with the current business entity code. Single quotes are doubled so
        ' the codes stay inside their literals. For ids 3, 7 and 9 with current id 7, the result
        ' is 9.
        Dim cmd As String = <SqlText>SELECT MIN(FORM_DATA_ID) FROM velvatix_FORM_DATA<%= Context.velvatixContext.CurrentBECode %> WHERE PBF_CODE='<%= If(_pbfCode, String.Empty).Replace("'", "''") %>' AND FORM_DATA_ID > <%= _formDataId %> AND UPDATED_BY='<%= If(_updatedBy, String.Empty).Replace("'", "''") %>'</SqlText>.Value.Trim
        Return SQLCommander.GetScalarInteger(cmd, "")
    End Function
    Function GetMyPreviousFormId() As Integer
        ' Same filter as GetMyNextFormId but takes the largest id below this one; the less-than
        ' sign is escaped because the query is written as an XML literal. For ids 3, 7 and 9 with
        ' current id 7, the result is 3.
        Dim cmd As String = <SqlText>SELECT MAX(FORM_DATA_ID) FROM velvatix_FORM_DATA<%= Context.velvatixContext.CurrentBECode %> WHERE PBF_CODE='<%= If(_pbfCode, String.Empty).Replace("'", "''") %>' AND FORM_DATA_ID &lt; <%= _formDataId %> AND UPDATED_BY='<%= If(_updatedBy, String.Empty).Replace("'", "''") %>'</SqlText>.Value.Trim
        Return SQLCommander.GetScalarInteger(cmd, "")
    End Function

    Public Function GetMyLastFormId() As Integer
        ' Largest id for this form code and updater, regardless of the current id; with ids 3, 7
        ' and 9 it returns 9, which may be this record itself.
        Dim cmd As String = <SqlText>SELECT MAX(FORM_DATA_ID) FROM velvatix_FORM_DATA<%= Context.velvatixContext.CurrentBECode %> WHERE PBF_CODE='<%= If(_pbfCode, String.Empty).Replace("'", "''") %>' AND UPDATED_BY='<%= If(_updatedBy, String.Empty).Replace("'", "''") %>'</SqlText>.Value.Trim
        Return SQLCommander.GetScalarInteger(cmd, "")
    End Function
    Public Function GetMyFirstFormId() As Integer
        ' Smallest id for this form code and updater; with ids 3, 7 and 9 it returns 3.
        Dim cmd As String = <SqlText>SELECT MIN(FORM_DATA_ID) FROM velvatix_FORM_DATA<%= Context.velvatixContext.CurrentBECode %> WHERE  PBF_CODE='<%= If(_pbfCode, String.Empty).Replace("'", "''") %>' AND UPDATED_BY='<%= If(_updatedBy, String.Empty).Replace("'", "''") %>'</SqlText>.Value.Trim
        Return SQLCommander.GetScalarInteger(cmd, "")
    End Function


    ''' <summary>
    ''' Imports a file as a new record. The extension is compared case-insensitively, so .XML also
    ''' goes to TransferInXML, and any other file is opened as a spreadsheet. Unlike the XML path,
    ''' errors here, including a failed save, propagate to the caller.
    ''' </summary>
    Public Shared Function TransferIn(ByVal fileName As String, pPbfCode As String, Optional ByVal DoSave As Boolean = True) As PFD
        If fileName.EndsWith(".xml", StringComparison.OrdinalIgnoreCase) Then
            ' The XML path ignores pPbfCode because the code comes from the file. DoSave is
            ' passed on.
            Return TransferInXML(fileName, DoSave)
        Else
            ' Id 0 marks a new record, and the real id is assigned on insert. NewPFD throws if a
            ' row with id 0 already exists.
            Dim pfd As PFD = PFD.NewPFD(0)
            pfd.PbfCode = pPbfCode

            Dim xls As New XlsFile()
            xls.Open(fileName)
            ' The whole workbook is stored as serialized text in Data, so the imported file can be
            ' reopened later through GetXls.
            pfd.Data = xls.SerializeXls

            Dim dic = xls.GetSingleNameRange2Dic
            ' Mapping writes properties and fills defaults for reference, description, document
            ' date and employee.
            ReadMappingRanges2PFD(pfd, dic)

            ' Format X is assigned to the field directly, without change tracking; Data and the
            ' mapped properties have already marked the object dirty.
            pfd._dataFormat = "X"
            ' Appends a short form of the source file name, in parentheses, to the description set
            ' by mapping.
            pfd._descriptn += String.Format("({0})", StrUtilities.ShortFileName(fileName, False))
            If DoSave Then pfd.Save()
            Return pfd
        End If
    End Function
    ''' <summary>
    ''' Imports a record from an XML export: root attributes carry the header, and the datafile
    ''' element carries the serialized workbook. Any exception, including one from Save, is logged
    ''' and turns into a Nothing result.
    ''' </summary>
    Public Shared Function TransferInXML(ByVal fileName As String, Optional ByVal DoSave As Boolean = True) As PFD
        Dim xmlData As String
        Try
            xmlData = My.Computer.FileSystem.ReadAllText(fileName)
            Dim doc As XElement = XElement.Parse(xmlData)

            Dim pfd As PFD = PFD.NewPFD(0)
            ' A root attribute that is missing gives Nothing, which the setters turn into empty
            ' text.
            pfd.PbfCode = doc.@PbfCode
            pfd.Descriptn = doc.@Descriptn
            pfd.Reference = doc.@Reference
            pfd.DocumentDate = doc.@DocumentDate
            ' The datafile content is taken as serialized workbook text and stored as is.
            pfd.Data = doc...<datafile>.Value

            Dim xls = XlsExtensions.DeSerializeXls(pfd.Data)
            Dim dic = xls.GetSingleNameRange2Dic

            ' Mapping runs after the attributes are read, so named ranges in the workbook take
            ' precedence over the values set above.
            ReadMappingRanges2PFD(pfd, dic)

            ' Version becomes c followed by today's year, month and day digits, replacing any
            ' value from a Version range.
            pfd.Version = String.Format("c{0:yyyyMMdd}", Now)
            pfd._dataFormat = "X"

            If DoSave Then pfd.Save()
            Return pfd
        Catch ex As Exception
            TextLogger.Log(ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Copies single-cell named ranges onto matching properties, looking keys up by exact name;
    ''' ranges Reference1 to Reference5 feed Ref1 to Ref5. Reference, Descriptn, DocumentDate and
    ''' EmplCode get defaults when their range is absent, while other properties keep their current
    ''' values. Returns IsSavable, which in CSLA requires the object to be dirty and valid.
    ''' </summary>
    Public Shared Function ReadMappingRanges2PFD(ByVal pPFD As PFD, ByVal SingleNameRange As Dictionary(Of String, String)) As Boolean
        If SingleNameRange.ContainsKey("Reference") Then
            pPFD.Reference = SingleNameRange("Reference")
        Else
            ' The default reference is FitLeft of the form code with width 1 and space padding,
            ' followed by the current date-time text.
            pPFD.Reference = String.Format("{0}{1}", StrUtilities.FitLeft(pPFD.PbfCode, 1, " "c), Now.ToDateTimeString)
        End If

        If SingleNameRange.ContainsKey("Version") Then
            pPFD.Version = SingleNameRange("Version")
        End If

        If SingleNameRange.ContainsKey("Descriptn") Then
            pPFD.Descriptn = SingleNameRange("Descriptn")
        Else
            ' The default description is a localized template filled with the current user code
            ' and the current time.
            pPFD.Descriptn = String.Format(SatResourceProxy.ResStr("User {0} update at {1:yyyy-MM-dd HH:mm:ss}"), Context.velvatixContext.CurrentUserCode, Now)
        End If

        If SingleNameRange.ContainsKey("DocumentDate") Then
            pPFD.DocumentDate = SingleNameRange("DocumentDate")
        Else
            ' The document date defaults to today, in its ToSunDate form.
            pPFD.DocumentDate = Today.ToSunDate
        End If

        If SingleNameRange.ContainsKey("AccntCode") Then
            pPFD.AccntCode = SingleNameRange("AccntCode")
        End If

        If SingleNameRange.ContainsKey("ClientCode") Then
            pPFD.ClientCode = SingleNameRange("ClientCode")
        End If

        If SingleNameRange.ContainsKey("AssetCode") Then
            pPFD.AssetCode = SingleNameRange("AssetCode")
        End If

        If SingleNameRange.ContainsKey("ItemCode") Then
            pPFD.ItemCode = SingleNameRange("ItemCode")
        End If

        If SingleNameRange.ContainsKey("ContractCode") Then
            pPFD.ContractCode = SingleNameRange("ContractCode")
        End If

        If SingleNameRange.ContainsKey("EmplCode") Then
            pPFD.EmplCode = SingleNameRange("EmplCode")
        Else
            ' Without an EmplCode range, the employee comes from the current context.
            pPFD.EmplCode = Context.velvatixContext.EmplCode
        End If

        If SingleNameRange.ContainsKey("PartNo") Then
            pPFD.PartNo = SingleNameRange("PartNo")
        End If

        If SingleNameRange.ContainsKey("SerialNo") Then
            pPFD.SerialNo = SingleNameRange("SerialNo")
        End If

        If SingleNameRange.ContainsKey("BarCode") Then
            pPFD.BarCode = SingleNameRange("BarCode")
        End If

        If SingleNameRange.ContainsKey("Location") Then
            pPFD.Location = SingleNameRange("Location")
        End If

        If SingleNameRange.ContainsKey("DocValue1") Then
            ' DocValue ranges arrive as text and are parsed by the SmartFloat behind each
            ' property.
            pPFD.DocValue1 = SingleNameRange("DocValue1")
        End If
        If SingleNameRange.ContainsKey("DocValue2") Then
            pPFD.DocValue2 = SingleNameRange("DocValue2")
        End If
        If SingleNameRange.ContainsKey("DocValue3") Then
            pPFD.DocValue3 = SingleNameRange("DocValue3")
        End If
        If SingleNameRange.ContainsKey("DocValue4") Then
            pPFD.DocValue4 = SingleNameRange("DocValue4")
        End If
        If SingleNameRange.ContainsKey("DocValue5") Then
            pPFD.DocValue5 = SingleNameRange("DocValue5")
        End If


        ' Flags and Locked are taken from the workbook only for a record not yet inserted (id 0);
        ' an existing record keeps its stored values.
        If pPFD.FormDataId = 0 Then
            'When create new item, we only import flag from xls
            If SingleNameRange.ContainsKey("Flag1") Then
                pPFD.Flag1 = SingleNameRange("Flag1")
            End If
            If SingleNameRange.ContainsKey("Flag2") Then
                pPFD.Flag2 = SingleNameRange("Flag2")
            End If
            If SingleNameRange.ContainsKey("Flag3") Then
                pPFD.Flag3 = SingleNameRange("Flag3")
            End If
            If SingleNameRange.ContainsKey("Flag4") Then
                pPFD.Flag4 = SingleNameRange("Flag4")
            End If
            If SingleNameRange.ContainsKey("Flag5") Then
                pPFD.Flag5 = SingleNameRange("Flag5")
            End If
            If SingleNameRange.ContainsKey("Locked") Then
                pPFD.Locked = SingleNameRange("Locked")
            End If
        End If

        If SingleNameRange.ContainsKey("Reference1") Then
            pPFD.Ref1 = SingleNameRange("Reference1")
        End If
        If SingleNameRange.ContainsKey("Reference2") Then
            pPFD.Ref2 = SingleNameRange("Reference2")
        End If
        If SingleNameRange.ContainsKey("Reference3") Then
            pPFD.Ref3 = SingleNameRange("Reference3")
        End If
        If SingleNameRange.ContainsKey("Reference4") Then
            pPFD.Ref4 = SingleNameRange("Reference4")
        End If
        If SingleNameRange.ContainsKey("Reference5") Then
            pPFD.Ref5 = SingleNameRange("Reference5")
        End If

        Return pPFD.IsSavable()
    End Function

    ''' <summary>
    ''' Builds one row element whose attribute names are the field names. Data, CellNotes, BarCode
    ''' and RawData are not included; dates and times go out as their Text, and document values as
    ''' Float. In VB XML literals, an attribute whose value is Nothing is left out.
    ''' </summary>
    Public Function ToXMLRow() As XElement Implements velvatix.Helper.IXML.ToXMLRow

        Dim oneLine As XElement = <row
                                          FormDataId=<%= FormDataId %>
                                          _pbfCode=<%= _pbfCode %>
                                          _reference=<%= _reference %>
                                          _version=<%= _version %>
                                          _descriptn=<%= _descriptn %>
                                          _status=<%= _status %>
                                          _updated=<%= _updated.Text %>
                                          _updatedTime=<%= _updatedTime.Text %>
                                          _updatedBy=<%= _updatedBy %>
                                          _workStation=<%= _workStation %>
                                          _locked=<%= _locked %>
                                          _flag1=<%= _flag1 %>
                                          _flag2=<%= _flag2 %>
                                          _flag3=<%= _flag3 %>
                                          _flag4=<%= _flag4 %>
                                          _flag5=<%= _flag5 %>
                                          _documentDate=<%= _documentDate.Text %>
                                          _accntCode=<%= _accntCode %>
                                          _clientCode=<%= _clientCode %>
                                          _emplCode=<%= _emplCode %>
                                          _contractCode=<%= _contractCode %>
                                          _itemCode=<%= _itemCode %>
                                          _serialNo=<%= _serialNo %>
                                          _partNo=<%= _partNo %>
                                          _assetCode=<%= _assetCode %>
                                          _location=<%= _location %>
                                          _docValue1=<%= _docValue1.Float %>
                                          _docValue2=<%= _docValue2.Float %>
                                          _docValue3=<%= _docValue3.Float %>
                                          _docValue4=<%= _docValue4.Float %>
                                          _docValue5=<%= _docValue5.Float %>
                                          _dataFormat=<%= _dataFormat %>
                                          _ref1=<%= _ref1 %>
                                          _ref2=<%= _ref2 %>
                                          _ref3=<%= _ref3 %>
                                          _ref4=<%= _ref4 %>
                                          _ref5=<%= _ref5 %>
                                      ></row>
        Return oneLine
    End Function

End Class

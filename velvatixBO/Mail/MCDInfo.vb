' Holds one read-only mailing profile read from a packed PSM_DATA record and turns it into report
' files or mail messages for a list of recipients. The private constructor splits the record into
' fields. GetReceipients, GetSampleReceipient and GetDictionary then resolve each recipient value
' either from a constant prefixed with "=" or from a named parameter or column. The Run overloads
' check the profile status, then either write one report file per recipient to a folder or build
' MSGO messages through GenerateMSGO, which renders the HTML body, embeds images and attaches
' linked documents and the chosen report. The render helpers share the cached _xls workbook and
' the _outputFolder field, so GenerateMSGO clears _xls first, and the body step runs before any
' Excel or PDF attachment reuses that workbook.
Imports System.Runtime.CompilerServices
Imports System.Xml.Linq
Imports System.Web
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DM
Imports velvatix.BO.PS
Imports velvatix.BO.SMS
Imports velvatix.BO.SQLBuilder
Imports velvatix.BO.UsrMan
Imports velvatix.Helper
Imports System.Text.RegularExpressions


Namespace Mail
    <Serializable()> _
    Partial Public Class MCDInfo
        Inherits Csla.ReadOnlyBase(Of MCDInfo)
        Implements IComparable, IInfo

#Region " Business Properties and Methods "

#Region " Data for MAILDEF "
        ''' <summary>
        ''' Profile code taken from KEY_FIELDS; it is the CSLA identity and the CompareTo key, it
        ''' becomes MSGO.MsgType on generated messages, and SendSMS looks up an SMD with this same
        ''' code.
        ''' </summary>
        Private _code As String = String.Empty
        ''' <summary>
        ''' The description doubles as the mail title: GenerateMSGO passes it through
        ''' MakeUpMailTitle, so {P1}..{P20}, {Key}, {KeyCols}, {Name} and {Email} placeholders in it
        ''' are filled per recipient.
        ''' </summary>
        Private _descriptn As String = String.Empty
        Private _qdId As String = String.Empty
        Private _dataRange As String = String.Empty
        ''' <summary>
        ''' Cache for LinkedQD; it stays Nothing until LinkedQD loads it, and SaveCriteria only ever
        ''' saves this cached copy.
        ''' </summary>
        Private _qd As QD = Nothing
        Private _template As String = String.Empty
        Private _target As String = String.Empty
        Private _dag As String = String.Empty
        Private _noApproval As String = String.Empty
        Private _suspend As String = String.Empty
        Private _email As String = String.Empty
        Private _keyCols As String = String.Empty
        ''' <summary>
        ''' Each of _p1 to _p20 holds either a constant prefixed with "=" or a parameter or column
        ''' name; GetSampleReceipient and GetDictionary apply the same rule to _email and _keyCols.
        ''' </summary>
        Private _p1 As String = String.Empty
        Private _p2 As String = String.Empty
        Private _p3 As String = String.Empty
        Private _p4 As String = String.Empty
        Private _p5 As String = String.Empty
        Private _p6 As String = String.Empty
        Private _p7 As String = String.Empty
        Private _p8 As String = String.Empty
        Private _p9 As String = String.Empty
        Private _p10 As String = String.Empty
        Private _p11 As String = String.Empty
        Private _p12 As String = String.Empty
        Private _p13 As String = String.Empty
        Private _p14 As String = String.Empty
        Private _p15 As String = String.Empty
        Private _p16 As String = String.Empty
        Private _p17 As String = String.Empty
        Private _p18 As String = String.Empty
        Private _p19 As String = String.Empty
        Private _p20 As String = String.Empty
        Private _attachmentType As String = String.Empty
        ''' <summary>
        ''' Folder for generated files. It does not keep its loaded value: OuputFile and
        ''' ImagesFolder overwrite it with FileRepository.GetMailFolder when it is blank, and
        ''' OuputFile also does so whenever a web request is active.
        ''' </summary>
        Private _outputFolder As String = String.Empty
        ''' <summary>
        ''' Workbook from the last BuildXlsInMemory call, shared by the HTML, Excel and PDF
        ''' renderers so one build can serve both the body and an attachment; NonSerialized keeps it
        ''' out of serialization, and the renderers rebuild it when it is Nothing.
        ''' </summary>
        <NonSerialized()> Dim _xls As FlexCel.XlsAdapter.XlsFile = Nothing
        '--PROPERTY Code : String ^[EC][0-9]* Unique identifier and always start with E or C
        Public ReadOnly Property Code() As String Implements IInfo.Code
            Get
                Return _code
            End Get
        End Property
        Public ReadOnly Property Description As String Implements IInfo.Description
            Get
                Return _descriptn
            End Get
        End Property
        '--PROPERTY qdId : code to an SQL statment stored in table QD. Each QD has a booking code (BOOKS field) as defined in 
        ' Finance general ledger so, all invoice list run against the same QD must have the same GL code
        Public ReadOnly Property QdId As String
            Get
                Return _qdId
            End Get
        End Property
        '--PROPERTY dataRange : when it is blank, the whole data of the QD will be imported, otherwise the rang cell A1:B10 for example
        ' will apply
        Public ReadOnly Property DataRange As String
            Get
                Return _dataRange
            End Get
        End Property
        ''' <summary>
        ''' Loads the QD named by _qdId on first use and caches it; it reloads when the cached copy
        ''' has an empty QdId. Any load error is swallowed and Nothing is returned, so callers must
        ''' test the result.
        ''' </summary>
        Public Function LinkedQD() As QD
            Try
                If _qd Is Nothing OrElse String.IsNullOrEmpty(_qd.QdId) Then
                    _qd = QD.GetQD(_qdId)
                End If
            Catch ex As Exception
                _qd = Nothing
            End Try
            Return _qd
        End Function
        ''' <summary>
        ''' Persists only the QD cached by LinkedQD, and only when it reports IsSavable, so nothing
        ''' is saved unless LinkedQD ran first; failures are logged, not thrown.
        ''' </summary>
        Public Sub SaveCriteria()
            Try
                If _qd IsNot Nothing AndAlso _qd.IsSavable Then
                    _qd.Save()
                End If
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try
        End Sub
        '--PROPERTY template : MCD template, if none the mailing profile id is used, reference to a template stored in DOML ready to be loaded
        '                       in the excel file, it must be identical to the code in MCD
        Public ReadOnly Property Template As String
            Get
                Return _template
            End Get
        End Property
        '--PROPERTY target : Foler or outlook, if folder it follows by the url of the output, the sender adress etc... if outlook
        ' the file generated will show up in outlook email in Draft folder
        Public ReadOnly Property Target As String
            Get
                Return _target
            End Get
        End Property
        ''' <summary>
        ''' Classifies _target with MatchesRegExp, testing "F" first and then "S"; every other
        ''' value, blank included, gives Outbox. Run and GenerateMSGO branch on this: Folder writes
        ''' files, Outbox creates messages, and SendImmediatelly also tries to send each message.
        ''' </summary>
        Public ReadOnly Property TargetType() As TargetType
            Get
                If _target.MatchesRegExp("F", True) Then
                    Return TargetType.Folder
                ElseIf _target.MatchesRegExp("S", True) Then
                    Return TargetType.SendImmediatelly
                Else
                    Return TargetType.Outbox
                End If
            End Get
        End Property
        Public ReadOnly Property DataAccessGroup As String
            Get
                Return _dag
            End Get
        End Property
        ''' <summary>
        ''' True only for "Y" in any letter case; the constructor has already trimmed the raw value,
        ''' so " y " from the record also counts.
        ''' </summary>
        Public ReadOnly Property NoApproval As Boolean
            Get
                Return _noApproval.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
        Public ReadOnly Property Suspend As String
            Get
                Return _suspend
            End Get
        End Property
        ''' <summary>
        ''' Derived from _suspend after trimming and upper-casing: "s" gives 2, "C" gives 1, and
        ''' blank or any other value gives 0. Each Run overload compares this value with
        ''' DBStatus.Closed and DBStatus.Suspended before doing any work.
        ''' </summary>
        Public ReadOnly Property Status() As Byte
            Get
                Select Case _suspend.Trim.ToUpper
                    Case "S"
                        Return 2
                    Case "C"
                        Return 1
                    Case Else
                        Return 0
                End Select
            End Get
        End Property
        '--PROPERTY Email : email address Or an SQL statement starting by =
        Public ReadOnly Property Email As String
            Get
                Return _email
            End Get
        End Property
        '--PROPERTY keyCols : can be an SGL statement starting by = or cols from the SQL statement connected to qdId
        ' keyCols = Main Key
        ' and separted by a |
        Public ReadOnly Property KeyCols As String
            Get
                Return _keyCols
            End Get
        End Property
        '--(P1) KEY1 | - DEFAUT : key1 : source data or formula to collect a varialbe to be used by Attachment File
        Public ReadOnly Property P1 As String
            Get
                Return _p1
            End Get
        End Property
        '--(P2) KEY2 | - DEFAUT : key2 : source data or formula to collect a varialbe to be used by Attachment File
        Public ReadOnly Property P2 As String
            Get
                Return _p2
            End Get
        End Property
        '--(P3) KEY3 | - DEFAUT : key3 : source data or formula to collect a varialbe to be used by Attachment File
        Public ReadOnly Property P3 As String
            Get
                Return _p3
            End Get
        End Property
        '--(P4) KEY4 | - DEFAUT : key4 : source data or formula to collect a varialbe to be used by Attachment File
        Public ReadOnly Property P4 As String
            Get
                Return _p4
            End Get
        End Property
        '--(P5) NAME | - DEFAUT : name : source data or formula to collect a varialbe to be used by Attachment File
        Public ReadOnly Property P5 As String
            Get
                Return _p5
            End Get
        End Property
        '--(P6) SURNAME | - DEFAUT : surname : source data or formula to collect a varialbe to be used by Attachment File
        Public ReadOnly Property P6 As String
            Get
                Return _p6
            End Get
        End Property
        '--(P7) SEX | - DEFAUT : sex : source data or formula to collect a varialbe to be used by Attachment File
        Public ReadOnly Property P7 As String
            Get
                Return _p7
            End Get
        End Property
        '--(P8) DOB | - DEFAUT : dob : source data or formula to collect a varialbe to be used by Attachment File
        Public ReadOnly Property P8 As String
            Get
                Return _p8
            End Get
        End Property
        '--(P9) PIN | - DEFAUT : pin : source data or formula to collect a varialbe to be used by Attachment File
        Public ReadOnly Property P9 As String
            Get
                Return _p9
            End Get
        End Property
        '--(P10) TEL | - DEFAUT : tel : source data or formula to collect a varialbe to be used by Attachment File
        Public ReadOnly Property P10 As String
            Get
                Return _p10
            End Get
        End Property
        '--(P11) CC | - DEFAUT : form Fields column D Table DT009 : use for customer facing branch : source data or formula to collect 
        'a varialbe to be used by Attachment File
        Public ReadOnly Property P11 As String
            Get
                Return _p11
            End Get
        End Property
        '--(P12) CC - DEFAUT : use for customer maintainance branch : source data or formula to collect a variable to be used by 
        'Attachment File
        Public ReadOnly Property P12 As String
            Get
                Return _p12
            End Get
        End Property
        '--(P13) EXTRAPARAM13 | - no default : source data or formula to collect a varialbe to be used by Attachment 
        'File
        Public ReadOnly Property P13 As String
            Get
                Return _p13
            End Get
        End Property
        '--(P14) EXTRAPARAM14 | - no default : source data or formula to collect a varialbe to be used by Attachment 
        'File
        Public ReadOnly Property P14 As String
            Get
                Return _p14
            End Get
        End Property
        '--(P15) EXTRAPARAM15 | - no default : source data or formula to collect a varialbe to be used by Attachment 
        'File
        Public ReadOnly Property P15 As String
            Get
                Return _p15
            End Get
        End Property
        '--(P16) EXTRAPARAM16 | - no default : source data or formula to collect a varialbe to be used by Attachment 
        'File
        Public ReadOnly Property P16 As String
            Get
                Return _p16
            End Get
        End Property
        '--(P17) EXTRAPARAM17 | - no default : source data or formula to collect a varialbe to be used by Attachment 
        'File
        Public ReadOnly Property P17 As String
            Get
                Return _p17
            End Get
        End Property
        '--(P18) EXTRAPARAM18 | - no default : source data or formula to collect a varialbe to be used by Attachment 
        'File
        Public ReadOnly Property P18 As String
            Get
                Return _p18
            End Get
        End Property
        '--(P19) EXTRAPARAM19 | - no default : source data or formula to collect a varialbe to be used by Attachment 
        'File
        Public ReadOnly Property P19 As String
            Get
                Return _p19
            End Get
        End Property
        '--(P20) EXTRAPARAM20 | - no default : source data or formula to collect a varialbe to be used by Attachment 
        'File
        Public ReadOnly Property P20 As String
            Get
                Return _p20
            End Get
        End Property
        Public ReadOnly Property AttachmentType As String
            Get
                Return _attachmentType
            End Get
        End Property
        ''' <summary>
        ''' Tests the attachment letter against X, H, W and P in that order; anything else gives
        ''' NoAttch. The folder branch of Run renders a PDF for NoAttch because PDF is its fallback
        ''' branch, whereas GenerateMSGO adds no report attachment for it.
        ''' </summary>
        Public ReadOnly Property Attachment As AttachementType
            Get
                If _attachmentType.MatchesRegExp("X", True) Then
                    Return BO.Mail.AttachementType.Excel
                ElseIf _attachmentType.MatchesRegExp("H", True) Then
                    Return BO.Mail.AttachementType.Htm
                ElseIf _attachmentType.MatchesRegExp("W", True) Then
                    Return BO.Mail.AttachementType.Word
                ElseIf _attachmentType.MatchesRegExp("P", True) Then
                    Return BO.Mail.AttachementType.Pdf
                Else
                    Return BO.Mail.AttachementType.NoAttch
                End If
            End Get
        End Property
        Public ReadOnly Property OutputFolder As String
            Get
                Return _outputFolder
            End Get
        End Property
#End Region 'Data for MAILDEF 
        ''' <summary>
        ''' CSLA identifies the object by its profile code.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _code
        End Function

        ''' <summary>
        ''' Orders by code, comparing the trimmed code with the trimmed ToString of the argument, so
        ''' callers pass a code string; the argument must not be Nothing. Compared character by
        ''' character, "E10" sorts before " E2 " because '1' precedes '2', giving -1.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer _
            Implements System.IComparable.CompareTo

            Dim temp As String = IDObject.ToString()
            Dim compString As String = temp.Trim()
            If _code.Trim() < compString Then
                Return -1
            ElseIf _code.Trim() > compString Then
                Return 1
            Else
                Return 0
            End If
        End Function
        ''' <summary>
        ''' The IInfo lookup value is the QD id, not the description.
        ''' </summary>
        Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
            Get
                Return _qdId
            End Get
        End Property
        Public Sub InvalidateCache()
            MCDInfoList.InvalidateCache()
        End Sub

#End Region ' Business Methods 

#Region " Factory Methods "
        '''<summary>
        ''' Factory method. Loads a <see cref="MCDInfo" /> object from the given record.
        ''' </summary>
        Friend Shared Function GetMCDInfo(ByVal dr As velvatix_RFMSC) As MCDInfo
            Return New MCDInfo(dr)
        End Function
        ''' <summary>
        ''' Placeholder profile with only the code set. Every other field stays String.Empty, so
        ''' TargetType is Outbox, Attachment is NoAttch and Status is 0; with a blank pCode, the
        ''' single-message Run stops with a "blank" error.
        ''' </summary>
        Friend Shared Function EmptyMCDInfo(Optional ByVal pCode As String = "") As MCDInfo
            Dim result As New MCDInfo
            With result
                ._code = pCode
            End With
            Return result
        End Function


        ''' <summary>
        ''' Each field is pulled from the packed PSM_DATA text by ClassSchema(Of MCD).GetSubData
        ''' under its MCD field name. Email, key columns, attachment type, output folder, approval,
        ''' suspend and data range are fully trimmed. Description, template, target and P1–P20 keep
        ''' leading spaces (TrimEnd only), so a P value of " =X" fails the StartsWith("=") checks
        ''' and is treated as a name, not a constant.
        ''' </summary>
        Private Sub New(ByVal _MCD As velvatix_RFMSC)
            _code = _MCD.KEY_FIELDS.Trim
            Dim MCDPSMDATA As String = _MCD.PSM_DATA.TrimEnd
            _descriptn = ClassSchema(Of MCD).GetSubData("_descriptn", MCDPSMDATA).TrimEnd
            _qdId = ClassSchema(Of MCD).GetSubData("_qdId", _MCD.PSM_DATA).TrimEnd
            _template = ClassSchema(Of MCD).GetSubData("_template", MCDPSMDATA).TrimEnd
            _target = ClassSchema(Of MCD).GetSubData("_target", MCDPSMDATA).TrimEnd
            _email = ClassSchema(Of MCD).GetSubData("_email", MCDPSMDATA).Trim
            _keyCols = ClassSchema(Of MCD).GetSubData("_keyCols", MCDPSMDATA).Trim
            _p1 = ClassSchema(Of MCD).GetSubData("_p1", MCDPSMDATA).TrimEnd
            _p2 = ClassSchema(Of MCD).GetSubData("_p2", MCDPSMDATA).TrimEnd
            _p3 = ClassSchema(Of MCD).GetSubData("_p3", MCDPSMDATA).TrimEnd
            _p4 = ClassSchema(Of MCD).GetSubData("_p4", MCDPSMDATA).TrimEnd
            _p5 = ClassSchema(Of MCD).GetSubData("_p5", MCDPSMDATA).TrimEnd
            _p6 = ClassSchema(Of MCD).GetSubData("_p6", MCDPSMDATA).TrimEnd
            _p7 = ClassSchema(Of MCD).GetSubData("_p7", MCDPSMDATA).TrimEnd
            _p8 = ClassSchema(Of MCD).GetSubData("_p8", MCDPSMDATA).TrimEnd
            _p9 = ClassSchema(Of MCD).GetSubData("_p9", MCDPSMDATA).TrimEnd
            _p10 = ClassSchema(Of MCD).GetSubData("_p10", MCDPSMDATA).TrimEnd
            _p11 = ClassSchema(Of MCD).GetSubData("_p11", MCDPSMDATA).TrimEnd
            _p12 = ClassSchema(Of MCD).GetSubData("_p12", MCDPSMDATA).TrimEnd
            _p13 = ClassSchema(Of MCD).GetSubData("_p13", MCDPSMDATA).TrimEnd
            _p14 = ClassSchema(Of MCD).GetSubData("_p14", MCDPSMDATA).TrimEnd
            _p15 = ClassSchema(Of MCD).GetSubData("_p15", MCDPSMDATA).TrimEnd
            _p16 = ClassSchema(Of MCD).GetSubData("_p16", MCDPSMDATA).TrimEnd
            _p17 = ClassSchema(Of MCD).GetSubData("_p17", MCDPSMDATA).TrimEnd
            _p18 = ClassSchema(Of MCD).GetSubData("_p18", MCDPSMDATA).TrimEnd
            _p19 = ClassSchema(Of MCD).GetSubData("_p19", MCDPSMDATA).TrimEnd
            _p20 = ClassSchema(Of MCD).GetSubData("_p20", MCDPSMDATA).TrimEnd
            _attachmentType = ClassSchema(Of MCD).GetSubData("_attachmentType", MCDPSMDATA).Trim
            _outputFolder = ClassSchema(Of MCD).GetSubData("_outputFolder", MCDPSMDATA).Trim
            _noApproval = ClassSchema(Of MCD).GetSubData("_noApproval", MCDPSMDATA).Trim
            _suspend = ClassSchema(Of MCD).GetSubData("_suspend", MCDPSMDATA).Trim
            _dataRange = ClassSchema(Of MCD).GetSubData("_dataRange", MCDPSMDATA).Trim
            ' The data access group comes from the record's LOOKUP column, not from PSM_DATA.
            _dag = _MCD.LOOKUP.TrimEnd
        End Sub

        Private Sub New()
            ' Require use of factory method 
        End Sub

#End Region ' Factory Methods 

        ''' <summary>
        ''' Without a QD for _qdId, the list holds at most one recipient, the sample built from "="
        ''' constants, and only when Email is set. With a QD, the rows returned by GetReceipientsDT
        ''' for the given parameters are handed to Build_Receipients together with the sample
        ''' recipient and the codes of this profile's mail-log entries.
        ''' </summary>
        Public Function GetReceipients(Optional ByVal QDParams As Dictionary(Of String, String) = Nothing) As MaillingList
            If Not QD.Exists(_qdId) Then
                Dim result As New MaillingList
                If Not String.IsNullOrEmpty(Email) Then result.Add(GetSampleReceipient)
                Return result
            End If
            ' Collects the Code of every mail-log entry recorded for this profile;
            ' GetAllReceipients passes an empty list in this position instead.
            Dim EmailsAddress As List(Of String) = (From info As MailLogInfo In MailLogInfoList.GetMailLogInfoListByMcd(Code)
                   Select info.Code).ToList
            Dim sampleReceipient As Receipient = GetSampleReceipient()  'Create a sample receipient with all field with = prefix removed
            Dim dt As DataTable = GetReceipientsDT(QDParams)
            ' A Nothing table yields an empty list rather than an error.
            If Not dt Is Nothing Then Return dt.Build_Receipients(EmailsAddress, sampleReceipient)
            Return New MaillingList

        End Function
        ''' <summary>
        ''' Create a sample receipient with all field with = prefix removed
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetSampleReceipient() As Receipient
            ' Copies only the fields whose raw value starts with "=", so all other fields keep the
            ' Receipient defaults. Replace removes every "=", not just the first: "=A=B" becomes
            ' "AB" here, whereas GetDictionary removes only the leading one and gives "A=B".
            Dim Result As New Receipient()
            With Result
                If _keyCols.StartsWith("=") Then .KeyCols = KeyCols.Replace("=", String.Empty)
                If _email.StartsWith("=") Then .Email = Email.Replace("=", String.Empty)
                If _p1.StartsWith("=") Then .P1 = P1.Replace("=", String.Empty)
                If _p2.StartsWith("=") Then .P2 = P2.Replace("=", String.Empty)
                If _p3.StartsWith("=") Then .P3 = P3.Replace("=", String.Empty)
                If _p4.StartsWith("=") Then .P4 = P4.Replace("=", String.Empty)
                If _p5.StartsWith("=") Then .P5 = P5.Replace("=", String.Empty)
                If _p6.StartsWith("=") Then .P6 = P6.Replace("=", String.Empty)
                If _p7.StartsWith("=") Then .P7 = P7.Replace("=", String.Empty)
                If _p8.StartsWith("=") Then .P8 = P8.Replace("=", String.Empty)
                If _p9.StartsWith("=") Then .P9 = P9.Replace("=", String.Empty)
                If _p10.StartsWith("=") Then .P10 = P10.Replace("=", String.Empty)
                If _p11.StartsWith("=") Then .P11 = P11.Replace("=", String.Empty)
                If _p12.StartsWith("=") Then .P12 = P12.Replace("=", String.Empty)
                If _p13.StartsWith("=") Then .P13 = P13.Replace("=", String.Empty)
                If _p14.StartsWith("=") Then .P14 = P14.Replace("=", String.Empty)
                If _p15.StartsWith("=") Then .P15 = P15.Replace("=", String.Empty)
                If _p16.StartsWith("=") Then .P16 = P16.Replace("=", String.Empty)
                If _p17.StartsWith("=") Then .P17 = P17.Replace("=", String.Empty)
                If _p18.StartsWith("=") Then .P18 = P18.Replace("=", String.Empty)
                If _p19.StartsWith("=") Then .P19 = P19.Replace("=", String.Empty)
                If _p20.StartsWith("=") Then .P20 = P20.Replace("=", String.Empty)
            End With
            Return Result
        End Function

        ''' <summary>
        ''' Like GetReceipients, but no QD parameters reach GetReceipientsDT, and Build_Receipients
        ''' receives an empty mail-log list.
        ''' </summary>
        Public Function GetAllReceipients() As MaillingList
            If QD.Exists(_qdId) Then
                Return GetReceipientsDT(Nothing).Build_Receipients(New List(Of String), GetSampleReceipient)
            End If

            Dim result As New MaillingList
            If Not String.IsNullOrEmpty(Email) Then result.Add(GetSampleReceipient)
            Return result
        End Function

        ''' <summary>
        ''' Builds the value map for one recipient. A field holding a "=" constant contributes its
        ''' text minus the leading "=". Otherwise, when Params is not Nothing, the field's value is
        ''' used as a key into Params. Example: P5 = "NAME" with Params {"NAME": "v1"} adds "P5" =
        ''' "v1"; P6 = "=F" adds "P6" = "F"; a name missing from Params adds nothing. Email goes
        ''' under "receipient" and KeyCols under "KeyCols", and each output key is added at most
        ''' once.
        ''' </summary>
        Public Function GetDictionary(Params As Dictionary(Of String, String)) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)
            If KeyCols.StartsWith("=") Then
                result.Add("KeyCols", Regex.Replace(KeyCols, "^=", String.Empty))
            ElseIf Not Params Is Nothing AndAlso Params.ContainsKey(KeyCols) Then
                result.Add("KeyCols", Params.Item(KeyCols))
            End If
            If Email.StartsWith("=") Then
                result.Add("receipient", Regex.Replace(Email, "^=", String.Empty))
            ElseIf Not Params Is Nothing AndAlso Params.ContainsKey(Email) Then
                result.Add("receipient", Params.Item(Email))
            End If
            If P1.StartsWith("=") Then
                result.Add("P1", Regex.Replace(P1, "^=", String.Empty))
            ElseIf Not Params Is Nothing AndAlso Params.ContainsKey(P1) Then
                result.Add("P1", Params.Item(P1))
            End If
            If P2.StartsWith("=") Then
                result.Add("P2", Regex.Replace(P2, "^=", String.Empty))
            ElseIf Not Params Is Nothing AndAlso Params.ContainsKey(P2) Then
                result.Add("P2", Params.Item(P2))
            End If
            If P3.StartsWith("=") Then
                result.Add("P3", Regex.Replace(P3, "^=", String.Empty))
            ElseIf Not Params Is Nothing AndAlso Params.ContainsKey(P3) Then
                result.Add("P3", Params.Item(P3))
            End If
            If P4.StartsWith("=") Then
                result.Add("P4", Regex.Replace(P4, "^=", String.Empty))
            ElseIf Not Params Is Nothing AndAlso Params.ContainsKey(P4) Then
                result.Add("P4", Params.Item(P4))
            End If
            If P5.StartsWith("=") Then
                result.Add("P5", Regex.Replace(P5, "^=", String.Empty))
            ElseIf Not Params Is Nothing AndAlso Params.ContainsKey(P5) Then
                result.Add("P5", Params.Item(P5))
            End If
            If P6.StartsWith("=") Then
                result.Add("P6", Regex.Replace(P6, "^=", String.Empty))
            ElseIf Not Params Is Nothing AndAlso Params.ContainsKey(P6) Then
                result.Add("P6", Params.Item(P6))
            End If
            If P7.StartsWith("=") Then
                result.Add("P7", Regex.Replace(P7, "^=", String.Empty))
            ElseIf Not Params Is Nothing AndAlso Params.ContainsKey(P7) Then
                result.Add("P7", Params.Item(P7))
            End If
            If P8.StartsWith("=") Then
                result.Add("P8", Regex.Replace(P8, "^=", String.Empty))
            ElseIf Not Params Is Nothing AndAlso Params.ContainsKey(P8) Then
                result.Add("P8", Params.Item(P8))
            End If
            If P9.StartsWith("=") Then
                result.Add("P9", Regex.Replace(P9, "^=", String.Empty))
            ElseIf Not Params Is Nothing AndAlso Params.ContainsKey(P9) Then
                result.Add("P9", Params.Item(P9))
            End If
            If P10.StartsWith("=") Then
                result.Add("P10", Regex.Replace(P10, "^=", String.Empty))
            ElseIf Not Params Is Nothing AndAlso Params.ContainsKey(P10) Then
                result.Add("P10", Params.Item(P10))
            End If
            If P11.StartsWith("=") Then
                result.Add("P11", Regex.Replace(P11, "^=", String.Empty))
            ElseIf Not Params Is Nothing AndAlso Params.ContainsKey(P11) Then
                result.Add("P11", Params.Item(P11))
            End If
            If P12.StartsWith("=") Then
                result.Add("P12", Regex.Replace(P12, "^=", String.Empty))
            ElseIf Not Params Is Nothing AndAlso Params.ContainsKey(P12) Then
                result.Add("P12", Params.Item(P12))
            End If
            If P13.StartsWith("=") Then
                result.Add("P13", Regex.Replace(P13, "^=", String.Empty))
            ElseIf Not Params Is Nothing AndAlso Params.ContainsKey(P13) Then
                result.Add("P13", Params.Item(P13))
            End If
            If P14.StartsWith("=") Then
                result.Add("P14", Regex.Replace(P14, "^=", String.Empty))
            ElseIf Not Params Is Nothing AndAlso Params.ContainsKey(P14) Then
                result.Add("P14", Params.Item(P14))
            End If
            If P15.StartsWith("=") Then
                result.Add("P15", Regex.Replace(P15, "^=", String.Empty))
            ElseIf Not Params Is Nothing AndAlso Params.ContainsKey(P15) Then
                result.Add("P15", Params.Item(P15))
            End If
            If P16.StartsWith("=") Then
                result.Add("P16", Regex.Replace(P16, "^=", String.Empty))
            ElseIf Not Params Is Nothing AndAlso Params.ContainsKey(P16) Then
                result.Add("P16", Params.Item(P16))
            End If
            If P17.StartsWith("=") Then
                result.Add("P17", Regex.Replace(P17, "^=", String.Empty))
            ElseIf Not Params Is Nothing AndAlso Params.ContainsKey(P17) Then
                result.Add("P17", Params.Item(P17))
            End If
            If P18.StartsWith("=") Then
                result.Add("P18", Regex.Replace(P18, "^=", String.Empty))
            ElseIf Not Params Is Nothing AndAlso Params.ContainsKey(P18) Then
                result.Add("P18", Params.Item(P18))
            End If
            If P19.StartsWith("=") Then
                result.Add("P19", Regex.Replace(P19, "^=", String.Empty))
            ElseIf Not Params Is Nothing AndAlso Params.ContainsKey(P19) Then
                result.Add("P19", Params.Item(P19))
            End If
            If P20.StartsWith("=") Then
                result.Add("P20", Regex.Replace(P20, "^=", String.Empty))
            ElseIf Not Params Is Nothing AndAlso Params.ContainsKey(P20) Then
                result.Add("P20", Params.Item(P20))
            End If

            Return result
        End Function
        ''' <summary>
        ''' Template name handed to the Flexcel and RTF reporters and used as the PDF title and as
        ''' the first part of every output file name.
        ''' </summary>
        Private Function UsingTemplate() As String
            Return Nz(_template, Code)
        End Function
        ''' <summary>
        ''' Report server of the current business entity, used to turn VELSARIA formulas into
        ''' hyperlinks; the DirectCast throws if the current entity is not a PS.DBInfo.
        ''' </summary>
        Private Function ReportServer() As String
            Return DirectCast(Context.velvatixContext.CurrentBusinessEntity, PS.DBInfo).ReportServer
        End Function
        ''' <summary>
        ''' Returns the output path without an extension, and callers append .htm, .pdf, .xls or
        ''' .xlsx. Under a web request the folder is always reset to the mail folder; elsewhere this
        ''' happens only when it is blank. Example: template "E01", KeyCols "123" and an email value
        ''' "user" give &lt;folder&gt;\E01_123_user, so repeated runs for the same recipient reuse
        ''' the same file name.
        ''' </summary>
        Private Function OuputFile(pReceipient As Receipient) As String
            If Not HttpContext.Current Is Nothing Then
                _outputFolder = FileRepository.GetMailFolder
            ElseIf String.IsNullOrEmpty(_outputFolder) Then
                _outputFolder = FileRepository.GetMailFolder
            End If
            Return My.Computer.FileSystem.CombinePath(_outputFolder, UsingTemplate & "_" & pReceipient.KeyCols & "_" & pReceipient.Email)

        End Function
        ''' <summary>
        ''' Images\ subfolder under the output folder, created on first use. The HTML export writes
        ''' pictures here, and GenerateMSGO reads them back by file name to embed them.
        ''' </summary>
        Private Function ImagesFolder() As String
            If String.IsNullOrEmpty(_outputFolder) Then
                _outputFolder = FileRepository.GetMailFolder
            End If
            Dim result As String = My.Computer.FileSystem.CombinePath(_outputFolder, "Images\")
            If Not My.Computer.FileSystem.DirectoryExists(result) Then
                TextLogger.Log("Attempt to create folder {0}", result)
                My.Computer.FileSystem.CreateDirectory(result)
            End If
            Return result
        End Function

        ''' <summary>
        ''' Chooses the body renderer. If an MCT HTML template exists under the Template code, its
        ''' generated body is written to &lt;output&gt;.htm and that path is returned, with _xls
        ''' left untouched. Otherwise the dictionary is merged into the recipient through
        ''' IncludeExtendedParams and the Flexcel workbook route renders the body.
        ''' </summary>
        Private Function RunToHtmlFile(pReceipient As Receipient, AttachedDocLinks As List(Of Integer), Optional dic As Dictionary(Of String, String) = Nothing, Optional data As DataTable = Nothing) As String
            Dim mct As MCTInfo = Nothing


            If MCTInfoList.ContainsCode(Template, mct) Then
                TextLogger.Debug("Generating mail with html mail template {0}", Template)
                Dim file As String = OuputFile(pReceipient) & ".htm"
                Dim strBody As String = mct.GenerateMailBody(pReceipient, AttachedDocLinks, dic)
                ' Append is False, so an earlier body file for the same recipient is replaced.
                My.Computer.FileSystem.WriteAllText(file, strBody, False)
                TextLogger.Debug("Mail body has been created in file {0}", file)
                Return file
            End If
            pReceipient.IncludeExtendedParams(dic)
            ' ReuseXls is left at False, so a fresh workbook is built for every body.
            Return RunFlexcelReportToHtml(pReceipient, AttachedDocLinks, , data)
        End Function

        ''' <summary>
        ''' Create the mail body from MailBody template inside an excel file, but render it as html
        ''' </summary>
        ''' <param name="pReceipient"></param>
        ''' <param name="data"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function RunFlexcelReportToHtml(pReceipient As Receipient, AttachedDocLinks As List(Of Integer), Optional ReuseXls As Boolean = False, Optional data As DataTable = Nothing) As String
            TextLogger.Debug("Generating mail with flexcel template")
            If _xls Is Nothing OrElse Not ReuseXls Then
                BuildXlsInMemory(pReceipient, data)
            End If

            ' Runs on the freshly built workbook, before the hyperlink conversions and the export,
            ' and adds any doc ids found in its dol_id name to the caller's list.
            ReadExcelFileAndFindAttachedDoclinks(AttachedDocLinks)

            ' Both conversions change _xls in place. An Excel or PDF attachment later built from
            ' the reused workbook therefore already carries the converted links, and the PDF route
            ' converts again on that same workbook.
            FlexelReporter.ConvertVELSARIAFormular2Hyperlink(_xls, ReportServer())
            FlexelReporter.ConvertNavigationTag2Hyperlink(_xls)

            Dim exp As New FlexCel.Render.FlexCelHtmlExport(_xls, True)
            exp.IgnoreSharingViolations = True
            Dim host As String = OuputFile(pReceipient) & ".htm"
            exp.Export(host, ImagesFolder)
            Dim contents As String = My.Computer.FileSystem.ReadAllText(host)
            ' Rewrites image sources ending in /Images/ to the relative form <img
            ' src='Images/...'>. GenerateMSGO searches for exactly this pattern to embed images,
            ' so the two must change together.
            contents = Regex.Replace(contents, "\<img src\=\'[^\s]+\/Images\/", "<img src='Images/")
            contents = Regex.Replace(contents, "link://", "\\")
            My.Computer.FileSystem.WriteAllText(host, contents, False)
            TextLogger.Debug("Mail body has been created in file {0}", host)
            Return host
        End Function

        ''' <summary>
        ''' Reads the dol_id name from the current workbook and appends its document ids to the
        ''' caller's list. Ids may be separated by |, ; or , and values not above zero or already in
        ''' the list are skipped, so "12|7;12,0" adds 12 and 7. Does nothing when the list or the
        ''' workbook is Nothing or the name is absent.
        ''' </summary>
        Private Sub ReadExcelFileAndFindAttachedDoclinks(AttachedDocLinks As List(Of Integer))
            If AttachedDocLinks Is Nothing OrElse _xls Is Nothing Then Exit Sub

            Dim dic As Dictionary(Of String, String) = _xls.GetSingleNameRange2Dic

            TextLogger.Debug("Search Doclinks from excel file. Where cell name ='dol_id'. many doc links together by |")
            Dim DolId As String = dic.GetValueByKey("dol_id", String.Empty)
            If String.IsNullOrEmpty(DolId) Then
                TextLogger.Debug("Excel file does not have 'dol_id' name range")
                Exit Sub
            End If
            Dim dolIds As String() = DolId.Split(New Char() {"|"c, ";"c, ","c})
            Dim strDolId As String
            Dim DlId As Integer
            For Each strDolId In dolIds
                DlId = strDolId.ToInteger
                If DlId > 0 AndAlso Not AttachedDocLinks.Contains(DlId) Then
                    AttachedDocLinks.Add(DlId)
                End If
            Next

        End Sub

        ''' <summary>
        ''' Create as an excel-in-memory file, or render it as htm
        ''' </summary>
        ''' <param name="pReceipient"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Sub BuildXlsInMemory(pReceipient As Receipient, Optional data As DataTable = Nothing)
            Dim dic As Dictionary(Of String, String) = pReceipient.Variables
            ' In debug mode, the template name, the recipient variables and the data are written
            ' to the log and flushed before rendering.
            If Context.velvatixContext.DebugMode Then
                TextLogger.Log("Mail body Template : {0}", UsingTemplate)
                TextLogger.Log("Mail input dictionary")
                TextLogger.Log(dic.DumpToString)
                TextLogger.Log("Mail input data")
                TextLogger.Log(data.Dump)
                TextLogger.Flush()
            End If
            ' Every call creates a new workbook, discarding whatever _xls held before.
            _xls = New FlexCel.XlsAdapter.XlsFile()
            ' An empty table named maillist stands in when no data is given, so the template
            ' always receives exactly one table.
            If data Is Nothing Then
                data = New DataTable("maillist")
            End If
            Dim ListOftables As New List(Of DataTable)
            ListOftables.Add(data)

            FlexelReporter.CreateReportInMemory(_xls, ListOftables, UsingTemplate, dic)
            ' Lets later Save calls overwrite an existing file with the same name.
            _xls.AllowOverwritingFiles = True
        End Sub
        ''' <summary>
        ''' Reuses the cached workbook only when ReuseXls is True and one exists. The extension
        ''' follows SettingsProvider.XLSX, so the same recipient gets either &lt;output&gt;.xlsx or
        ''' &lt;output&gt;.xls.
        ''' </summary>
        Private Function RunFlexcelReportToExcel(pReceipient As Receipient, Optional ReuseXls As Boolean = False, Optional data As DataTable = Nothing) As String
            If _xls Is Nothing OrElse Not ReuseXls Then
                BuildXlsInMemory(pReceipient, data)
            End If
            Dim Result As String = OuputFile(pReceipient)
            If SettingsProvider.XLSX Then
                Result &= ".xlsx"
            Else
                Result &= ".xls"
            End If
            _xls.Save(Result)

            Return Result
        End Function

        ''' <summary>
        ''' Word output never touches _xls. RtfReporter builds the file from the template, the
        ''' recipient's Variables and one table (an empty one named dummy when none is given), and
        ''' the path it returns is passed back unchanged.
        ''' </summary>
        Private Function RunReportToWord(pReceipient As Receipient, Optional data As DataTable = Nothing) As String
            Dim dic As Dictionary(Of String, String) = pReceipient.Variables
            If data Is Nothing Then data = New DataTable("dummy")
            Dim tables As New List(Of DataTable)
            tables.Add(data)
            Dim Result As String = RtfReporter.CreateReportFile(tables, UsingTemplate, dic)

            Return Result
        End Function
        ''' <summary>
        ''' Like the Excel route, this reuses _xls only on request. It then converts formulas and
        ''' navigation tags to hyperlinks and streams every visible sheet into &lt;output&gt;.pdf,
        ''' with the current user's name as author and the template name as title.
        ''' </summary>
        Private Function RunFlexcelReportToPdf(pReceipient As Receipient, Optional ReuseXls As Boolean = False, Optional data As DataTable = Nothing) As String
            If _xls Is Nothing OrElse Not ReuseXls Then
                BuildXlsInMemory(pReceipient, data)
            End If

            FlexelReporter.ConvertVELSARIAFormular2Hyperlink(_xls, ReportServer())
            FlexelReporter.ConvertNavigationTag2Hyperlink(_xls)

            Dim Result As String = OuputFile(pReceipient) & ".pdf"
            Dim pdfExport As New FlexCel.Render.FlexCelPdfExport
            pdfExport.Workbook = _xls
            pdfExport.AllowOverwritingFiles = True
            pdfExport.Properties.Author = velvatix.UsrMan.ODInfoList.GetName(Context.velvatixContext.CurrentUserCode)
            pdfExport.Properties.Creator = "Lanletec Management Suite"
            pdfExport.Properties.Title = UsingTemplate()
            pdfExport.Compress = True
            ' FileMode.Create replaces an existing PDF with the same name.
            Using stream As New IO.FileStream(Result, IO.FileMode.Create)
                pdfExport.BeginExport(stream)
                pdfExport.ExportAllVisibleSheets(True, Result)
                pdfExport.EndExport()
            End Using
            Return Result
        End Function
        ''' <summary>
        ''' Reads a local file path, despite the parameter name, passing the Unicode encoding.
        ''' </summary>
        Private Function ScreenScrapeHtml(url As String) As String
            Return My.Computer.FileSystem.ReadAllText(url, System.Text.Encoding.Unicode)
        End Function

        ''' <summary>
        ''' Stops with a business-rule error when the profile is closed or suspended. For a Folder
        ''' target, each recipient gets one file of the attachment type, with PDF for anything that
        ''' is not Excel, HTML or Word. For Outbox and SendImmediatelly targets, one MSGO is
        ''' generated and saved per recipient. Failures are caught per recipient and listed as
        ''' "Error:" entries so the loop continues; successes are listed as file paths or as "Mail:"
        ''' plus the title.
        ''' </summary>
        Public Function Run(thelist As IEnumerable(Of Receipient), Optional Preview As Boolean = False) As List(Of String)
            If Status = DBStatus.Closed Then
                ExceptionThower.BusinessRuleStop("Mailing Profile {0} has been closed", Code)
            End If
            If Status = DBStatus.Suspended Then
                ExceptionThower.BusinessRuleStop("Mailing Profile {0} has been suspended", Code)
            End If
            Dim result As New List(Of String)
            If TargetType = BO.Mail.TargetType.Folder Then
                For Each item As Receipient In thelist
                    Try
                        Dim afile As String
                        If Attachment = AttachementType.Excel Then
                            afile = RunFlexcelReportToExcel(item)
                        ElseIf Attachment = AttachementType.Htm Then
                            afile = RunFlexcelReportToHtml(item, Nothing)
                        ElseIf Attachment = AttachementType.Word Then
                            afile = RunReportToWord(item)
                        Else
                            afile = RunFlexcelReportToPdf(item)
                        End If

                        If Not String.IsNullOrEmpty(afile) Then result.Add(afile)
                    Catch ex As Exception
                        result.Add("Error:" & ex.Message)
                    End Try
                    ' Preview leaves after the first recipient, whether that one succeeded or
                    ' failed.
                    If Preview Then Exit For
                Next
            ElseIf TargetType = BO.Mail.TargetType.Outbox OrElse TargetType = BO.Mail.TargetType.SendImmediatelly Then
                For Each item As Receipient In thelist
                    Try
                        ' GetDictionary gets no parameters here, so only "=" constants reach
                        ' GenerateMSGO; every other value comes from the Receipient itself.
                        Dim tmp As MSGO = GenerateMSGO(item, GetDictionary(Nothing))
                        If tmp.IsDirty Then tmp.Save()
                        result.Add("Mail:" & tmp.Title)
                        ' The mail log for the recipient's KeyCols is written only after
                        ' generation and saving succeed, because an exception jumps to the Catch
                        ' first.
                        MailLog.Log(Code, item.KeyCols)
                    Catch ex As Exception
                        result.Add("Error:" & ex.Message)
                    End Try
                Next
            End If
            Return result
        End Function
        ''' <summary>
        ''' Returns body HTML for one recipient without creating a message. It uses the MCT template
        ''' when one matches Template; otherwise the Flexcel HTML file is read back as text, and
        ''' that route still writes the file and leaves _xls set.
        ''' </summary>
        Public Function RunPreview(r As Receipient) As String
            Dim MCT As MCTInfo = Nothing
            Dim dic As Dictionary(Of String, String) = GetDictionary(Nothing)
            If MCTInfoList.ContainsCode(Template, MCT) Then
                Return MCT.GenerateMailBody(r, Nothing, dic)
            End If
            Return ScreenScrapeHtml(RunFlexcelReportToHtml(r, Nothing))
        End Function
        ''' <summary>
        ''' Builds one message: renders the body, embeds images, sets title, notes, status and
        ''' recipient, attaches the collected doc links and the report, and tries to send it when
        ''' the target is SendImmediatelly. The caller is responsible for saving it.
        ''' </summary>
        Private Function GenerateMSGO(pReceipient As Receipient, Optional Params As Dictionary(Of String, String) = Nothing, Optional data As DataTable = Nothing) As MSGO
            TextLogger.Debug("Generate mail for receipient {0}", pReceipient.Email)
            Dim fileList As New List(Of Integer)
            ' Clearing the cache forces the body step to build a fresh workbook for this
            ' recipient. The Excel and PDF attachments below then reuse that workbook with
            ' ReuseXls True, or build their own if the MCT route left _xls empty.
            _xls = Nothing
            Dim bodyFile As String = RunToHtmlFile(pReceipient, fileList, Params, data)

            TextLogger.Debug("Html body file has been generated: {0}. Creating mail message", bodyFile)

            Dim Result As MSGO = MSGO.NewMSGO(0)
            Result.MsgType = _code
            ' The title comes from the description with placeholders filled; for example,
            ' "Statement {P5} {key}" with P5 "AB" and KeyCols "123" becomes "Statement AB 123".
            Result.Title = MakeUpMailTitle(_descriptn, pReceipient)
            Result.Notes = pReceipient.KeyCols
            Dim strHtml As String = ScreenScrapeHtml(bodyFile)
            Result.Body = strHtml

            Dim dic As New Dictionary(Of String, String)
            Dim ImagesFile As String = ImagesFolder
            ' Captures, ignoring case, each image file name that follows <img src='Images/ up to
            ' the closing quote, which is the form produced by the rewrite in
            ' RunFlexcelReportToHtml.
            Dim imagceCollection As MatchCollection = Regex.Matches(strHtml, "(?<=\<img src='Images/)[^\']+", RegexOptions.IgnoreCase)
            Dim MailImages As XElement
            For Each img As Match In imagceCollection
                ' Each image is embedded once, however often it is referenced, and names whose
                ' file is missing are skipped without error.
                If Not dic.ContainsKey(img.Value) Then
                    Dim pimage As String = My.Computer.FileSystem.CombinePath(ImagesFile, img.Value)
                    If My.Computer.FileSystem.FileExists(pimage) Then
                        Dim imageB64 As String = Compressor.Compress(My.Computer.FileSystem.ReadAllBytes(pimage))
                        dic.Add(img.Value, imageB64)
                    End If
                End If
            Next
            ' LinkedResources is set only when at least one image was embedded, as XML shaped like
            ' <LinkedResources><itm key=name>compressed data</itm>...</LinkedResources>.
            If dic.Count > 0 Then
                MailImages = <LinkedResources>
                                 <%= From kv As KeyValuePair(Of String, String) In dic
                                     Select
                                         <itm key=<%= kv.Key %>><%= kv.Value %></itm>
                                 %>
                             </LinkedResources>
                Result.LinkedResources = MailImages.ToString
            End If

            ' Messages from NoApproval profiles start as Approved; all others start as Generated.
            If NoApproval Then
                Result._msgStatus = "Approved"
            Else
                Result._msgStatus = "Generated"
            End If
            Result.Receipient = pReceipient.Email
            TextLogger.Debug("Set status for message {0}:{1}", pReceipient.Email, Result._msgStatus)
            Dim attach As XElement
            ' Each doc link collected while rendering the body is attached if its file exists, as
            ' an attchment element holding the file name and the compressed bytes.
            For Each docId As Integer In fileList
                Dim dol_path As String = velvatix.BO.DM.DOL.GetDOL(docId).GetDocURL
                If My.Computer.FileSystem.FileExists(dol_path) Then
                    Dim dol_base64 As String = Compressor.Compress(My.Computer.FileSystem.ReadAllBytes(dol_path))
                    attach = <attchment name=<%= StrUtilities.FileName(dol_path) %>><%= dol_base64 %></attchment>
                    Dim xml_a As String = attach.ToString
                    Result.Attachments.Add(xml_a)
                    TextLogger.Debug("Attach the Excel file to message {0}", Result.Title)
                End If
            Next
            ' Adds the report attachment that matches Attachment, and NoAttch adds nothing. Excel
            ' and PDF reuse the workbook built for the body, while HTML attaches the body file
            ' itself.
            If Attachment = AttachementType.Excel Then
                ' this always add extension to final file name. not replace. therefore, no stage in excel
                ' or {tags} on filename therefore not MakeUpMailTitle(..) is required here
                Dim xlsFile As String = RunFlexcelReportToExcel(pReceipient, True, data)

                Dim xlsB64 As String = Compressor.Compress(My.Computer.FileSystem.ReadAllBytes(xlsFile))

                attach = <attchment name=<%= StrUtilities.FileName(xlsFile) %>><%= xlsB64 %></attchment>
                Dim xml As String = attach.ToString
                Result.Attachments.Add(xml)
                TextLogger.Debug("Attach the Excel file to message {0}", Result.Title)
            ElseIf Attachment = AttachementType.Pdf Then
                Dim pdfFile As String = RunFlexcelReportToPdf(pReceipient, True, data)

                Dim pdfB64 As String = Compressor.Compress(My.Computer.FileSystem.ReadAllBytes(pdfFile))

                attach = <attchment name=<%= StrUtilities.FileName(pdfFile) %>><%= pdfB64 %></attchment>
                Dim xml As String = attach.ToString
                Result.Attachments.Add(xml)
                TextLogger.Debug("Attach the Pdf file to message {0}", Result.Title)
            ElseIf Attachment = AttachementType.Word Then
                ' this always add extension to final file name. not replace. therefore, no stage in excel
                ' or {tags} on filename therefore not MakeUpMailTitle(..) is required here
                Dim wordFile As String = RunReportToWord(pReceipient, data)

                Dim wrdB64 As String = Compressor.Compress(My.Computer.FileSystem.ReadAllBytes(wordFile))

                attach = <attchment name=<%= StrUtilities.FileName(wordFile) %>><%= wrdB64 %></attchment>
                Dim xml As String = attach.ToString
                Result.Attachments.Add(xml)
                TextLogger.Debug("Attach the Word file to message {0}", Result.Title)
            ElseIf Attachment = AttachementType.Htm Then
                Dim htmFile As String = bodyFile

                Dim htmB64 As String = Compressor.Compress(My.Computer.FileSystem.ReadAllBytes(htmFile))

                attach = <attchment name=<%= StrUtilities.FileName(htmFile) %>><%= htmB64 %></attchment>
                Dim xml As String = attach.ToString
                Result.Attachments.Add(xml)
                TextLogger.Debug("Attach the htm file to message {0}", Result.Title)
            End If

            ' Send failures are logged and not rethrown, so the message is still returned and
            ' saved by the caller.
            If TargetType = BO.Mail.TargetType.SendImmediatelly Then
                Try
                    TextLogger.Debug("Attempt to send immediatelly {0}", Result.Title)
                    Result.Send(False)
                    TextLogger.Debug("{0} has been sent", Result.Title)
                Catch ex As Exception
                    TextLogger.Debug("Sending {0} failed", Result.Title)
                    TextLogger.Log(ex)
                End Try
            End If
            TextLogger.Flush()
            Return Result

        End Function
        ''' <summary>
        ''' Fills title placeholders. {P1} to {P20} match case-sensitively, so {p1} stays as typed,
        ''' while {Key} or {KeyCols}, {Name} and {Email} match in any case. Placeholders absent from
        ''' the title cost nothing and leave it unchanged.
        ''' </summary>
        Private Function MakeUpMailTitle(pTitle As String, pReceipient As Receipient) As String
            pTitle = Regex.Replace(pTitle, "\{P10\}", pReceipient.P10)
            pTitle = Regex.Replace(pTitle, "\{P1\}", pReceipient.P1)
            pTitle = Regex.Replace(pTitle, "\{P2\}", pReceipient.P2)
            pTitle = Regex.Replace(pTitle, "\{P3\}", pReceipient.P3)
            pTitle = Regex.Replace(pTitle, "\{P4\}", pReceipient.P4)
            pTitle = Regex.Replace(pTitle, "\{P5\}", pReceipient.P5)
            pTitle = Regex.Replace(pTitle, "\{P6\}", pReceipient.P6)
            pTitle = Regex.Replace(pTitle, "\{P7\}", pReceipient.P7)
            pTitle = Regex.Replace(pTitle, "\{P8\}", pReceipient.P8)
            pTitle = Regex.Replace(pTitle, "\{P9\}", pReceipient.P9)
            pTitle = Regex.Replace(pTitle, "\{P11\}", pReceipient.P11)
            pTitle = Regex.Replace(pTitle, "\{P12\}", pReceipient.P12)
            pTitle = Regex.Replace(pTitle, "\{P13\}", pReceipient.P13)
            pTitle = Regex.Replace(pTitle, "\{P14\}", pReceipient.P14)
            pTitle = Regex.Replace(pTitle, "\{P15\}", pReceipient.P15)
            pTitle = Regex.Replace(pTitle, "\{P16\}", pReceipient.P16)
            pTitle = Regex.Replace(pTitle, "\{P17\}", pReceipient.P17)
            pTitle = Regex.Replace(pTitle, "\{P18\}", pReceipient.P18)
            pTitle = Regex.Replace(pTitle, "\{P19\}", pReceipient.P19)
            pTitle = Regex.Replace(pTitle, "\{P20\}", pReceipient.P20)

            pTitle = Regex.Replace(pTitle, "\{Key\}|\{KeyCols\}", pReceipient.KeyCols, RegexOptions.IgnoreCase)
            pTitle = Regex.Replace(pTitle, "\{Name\}", pReceipient.Name, RegexOptions.IgnoreCase)
            pTitle = Regex.Replace(pTitle, "\{Email\}", pReceipient.Email, RegexOptions.IgnoreCase)
            Return pTitle
        End Function
        ''' <summary>
        ''' Sends the SMS defined under the same code as this profile, if there is one; errors are
        ''' logged and swallowed.
        ''' </summary>
        Public Sub SendSMS(obj As Object)
            Try
                Dim sms As SMDInfo = Nothing
                If SMDInfoList.ContainsCode(Code, sms) Then
                    sms.SendSMS(obj)
                End If
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try
        End Sub
        ''' <summary>
        ''' Turns obj into a parameter dictionary, either directly or through
        ''' BOFactory.Obj2Dictionary, and runs the single-message Run with no data table. Mail
        ''' errors are only logged, and SendSMS is called afterwards in every case, so the SMS goes
        ''' out even when the mail failed.
        ''' </summary>
        Public Sub SendMail(obj As Object)
            Try
                If TypeOf obj Is Dictionary(Of String, String) Then
                    Dim d As Dictionary(Of String, String) = DirectCast(obj, Dictionary(Of String, String))
                    Run(d, Nothing)
                Else
                    Dim d As Dictionary(Of String, String) = BOFactory.Obj2Dictionary(obj)
                    Run(d, Nothing)
                End If
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try
            SendSMS(obj)

        End Sub
        ''' <summary>
        ''' Single-message entry point. Besides the status checks, it refuses a blank code. Params
        ''' must not be Nothing, because the profile's own values from GetDictionary are added to it
        ''' in place. The merged dictionary builds the Receipient, which must have an email. Only
        ''' Outbox and SendImmediatelly targets are allowed; a Folder target raises a business-rule
        ''' error. Returns "Mail:" plus the title.
        ''' </summary>
        Public Function Run(Params As Dictionary(Of String, String), MailData As DataTable) As String
            If Status = DBStatus.Closed Then
                ExceptionThower.BusinessRuleStop("Mailing Profile {0} has been closed", Code)
            End If
            If Status = DBStatus.Suspended Then
                ExceptionThower.BusinessRuleStop("Mailing Profile {0} has been suspended", Code)
            End If
            If String.IsNullOrEmpty(_code) Then
                ExceptionThower.BusinessRuleStop("Mailing Profile is blank")
            End If
            If Context.velvatixContext.DebugMode Then
                TextLogger.Log("Sending email with parameters below:")
                TextLogger.Log(Params.DumpToString)
                TextLogger.Log(MailData)
            End If

            Dim sampleDic As Dictionary(Of String, String) = GetDictionary(Params)
            For Each kv As KeyValuePair(Of String, String) In sampleDic
                ' Keys the caller already supplied are kept, so a caller value for P1 takes
                ' precedence over a "=" constant defined on the profile.
                If Not Params.ContainsKey(kv.Key) Then Params.Add(kv.Key, kv.Value)
            Next
            Dim aReceipient As Receipient = Receipient.NewReceipient(Params)
            If String.IsNullOrEmpty(aReceipient.Email) Then
                ExceptionThower.BusinessRuleStop("Receipient's Email is empty")
            End If
            Dim Result As String = String.Empty
            If TargetType = Mail.TargetType.Outbox OrElse TargetType = Mail.TargetType.SendImmediatelly Then
                Dim tmp As MSGO = GenerateMSGO(aReceipient, Params, MailData)
                If tmp.IsDirty Then tmp.Save()
                Result = "Mail:" & tmp.Title
            Else
                ExceptionThower.BusinessRuleStop("Lanletec Command creates only mail message.")
            End If
            Return Result
        End Function
        ''' <summary>
        ''' Runs the whole profile: after the status checks, every recipient from GetReceipients (no
        ''' QD parameters) goes to the list overload, which checks the status again and does not
        ''' preview.
        ''' </summary>
        Public Function Run() As List(Of String)
            If Status = DBStatus.Closed Then
                ExceptionThower.BusinessRuleStop("Mailing Profile {0} has been closed", Code)
            End If
            If Status = DBStatus.Suspended Then
                ExceptionThower.BusinessRuleStop("Mailing Profile {0} has been suspended", Code)
            End If

            Dim thelist As MaillingList = GetReceipients()
            Return Run(thelist)

        End Function
    End Class
End Namespace

' Loads, edits and saves one workflow step as a CSLA editable object. Factory methods call the
' data portal: DataPortal_Create runs locally, DataPortal_Fetch reads and unpacks one row,
' DataPortal_Insert or DataPortal_Update packs and writes it, and DataPortal_Delete removes it.
' Criteria.MyKeys, AddInsertParameters and KeyDuplicated each build the composite key string with
' ClassSchema.SetSubData from the workflow code and step, and they must build it identically. The
' fetch, write and delete also pass the business entity code held in _DTB and the yz tag. Saving
' and server-side portal calls clear the WDTInfoList cache, which NewWDT, Exists and myQueryList
' read.
Imports velvatix.Helper, Microsoft.VisualBasic, System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports velvatix.Helper.spcExtensions
Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules
Imports System.Data.Linq.SqlClient
Imports Csla
Imports Csla.Data
Namespace WF

''' <summary>
''' One workflow step, stored as one row of velvatix_RFMSC. The row is keyed by business entity
''' code, type tag and a key string built from the workflow code and step. The remaining fields
''' travel as compressed XML attributes.
''' </summary>
<Serializable()> _
Public Class WDT
    Inherits Csla.BusinessBase(Of WDT)
    Implements IGenPartObject, IComparable


    ''' <summary>
    ''' Business entity code copied from velvatixContext.CurrentBECode in the constructor. The
    ''' fetch, write and delete commands send it as VELVATIX_DB. An instance keeps the code it was
    ''' built with, so a clone carries its source's value. KeyDuplicated reads the context directly
    ''' instead of this field.
    ''' </summary>
    Private _DTB As String = String.Empty
    ''' <summary>
    ''' Stored in the VELVATIX_TB column to tell these rows apart from other types in the shared
    ''' table. Changing it leaves existing rows unreachable.
    ''' </summary>
    Public Const yz As String = "WDT"
    ''' <summary>
    ''' Key part of the step; together with _wfStep it forms the KEY_FIELDS string. Neither key
    ''' field has a setter, so only DataPortal_Create, FetchObject and CloneWDT assign them.
    ''' </summary>
    Private _wfCode As String = String.Empty
    Private _wfStep As String = String.Empty
    Private _descriptn As String = String.Empty
    ''' <summary>
    ''' Nine numbered if/goto string pairs. They are trimmed on both ends when written to the XML
    ''' and right-trimmed when read back.
    ''' </summary>
    Private _if1 As String = String.Empty
    Private _goto1 As String = String.Empty
    Private _if2 As String = String.Empty
    Private _goto2 As String = String.Empty
    Private _if3 As String = String.Empty
    Private _goto3 As String = String.Empty
    Private _if4 As String = String.Empty
    Private _goto4 As String = String.Empty
    Private _if5 As String = String.Empty
    Private _goto5 As String = String.Empty
    Private _if6 As String = String.Empty
    Private _goto6 As String = String.Empty
    Private _if7 As String = String.Empty
    Private _goto7 As String = String.Empty
    Private _if8 As String = String.Empty
    Private _goto8 As String = String.Empty
    Private _if9 As String = String.Empty
    Private _goto9 As String = String.Empty
    Private _notes As String = String.Empty
    ''' <summary>
    ''' The five timeout fields are SmartInt32 values. The properties read and write their Text,
    ''' AddInsertParameters stores their DBValue, and FetchObject restores them through Text.
    ''' </summary>
    Private _timeOut As velvatix.Helper.SmartInt32
    Private _timeOut1 As velvatix.Helper.SmartInt32
    Private _timeOut2 As velvatix.Helper.SmartInt32
    Private _timeOut3 As velvatix.Helper.SmartInt32
    Private _timeOut4 As velvatix.Helper.SmartInt32
    Private _processBy As String = String.Empty
    Private _assignedTo As String = String.Empty
    ''' <summary>
    ''' Holds the node kind as text. IsStarting and IsEnding are views over this one field, matching
    ''' "START" and "END" exactly, and the value is upper-cased when saved.
    ''' </summary>
    Private _nodeType As String = String.Empty
    Private _actions As String = String.Empty
    Private _editableArea As String = String.Empty
    ''' <summary>
    ''' Release conditions, messages, release and reject actions, actions and editable area are
    ''' written to the XML without trimming, unlike the if/goto pairs.
    ''' </summary>
    Private _releaseCondition1 As String = String.Empty
    Private _message1 As String = String.Empty
    Private _releaseCondition2 As String = String.Empty
    Private _message2 As String = String.Empty
    Private _releaseCondition3 As String = String.Empty
    Private _message3 As String = String.Empty
    Private _releaseCondition4 As String = String.Empty
    Private _message4 As String = String.Empty
    Private _releaseCondition5 As String = String.Empty
    Private _message5 As String = String.Empty
    Private _releaseAction1 As String = String.Empty
    Private _releaseAction2 As String = String.Empty
    Private _releaseAction3 As String = String.Empty
    Private _releaseAction4 As String = String.Empty
    Private _releaseAction5 As String = String.Empty
    Private _rejectAction1 As String = String.Empty
    Private _rejectAction2 As String = String.Empty
    Private _rejectAction3 As String = String.Empty
    Private _rejectAction4 As String = String.Empty
    Private _rejectAction5 As String = String.Empty
    Private _mailProfile As String = String.Empty
    Private _approvedMail As String = String.Empty
    Private _rejectedMail As String = String.Empty
    Private _mailProfileReceipient As String = String.Empty
    Private _approvedMailReceipient As String = String.Empty
    Private _rejectedMailReceipient As String = String.Empty

    ''' <summary>
    ''' DataObjectField(True, False) marks the property for data-bound designers as part of the
    ''' primary key and not an identity column; WfStep carries the same marking.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property WfCode() As String
        Get
            Return _wfCode
        End Get
    End Property

    ''' <summary>
    ''' Looks up the header record for this step's workflow code through WHDInfoList, passing the
    ''' untrimmed _wfCode.
    ''' </summary>
    Function HeaderInfo() As WHDInfo
        Return WHDInfoList.GetWHDInfo(_wfCode)
    End Function

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property WfStep() As String
        Get
            Return _wfStep
        End Get
    End Property

    ''' <summary>
    ''' Setters follow one pattern. CanWriteProperty with throwOnFalse set raises on denied access,
    ''' and Nothing becomes an empty string. PropertyHasChanged runs only when the value differs, so
    ''' assigning the same text leaves IsDirty unchanged and skips rule checks for that property.
    ''' </summary>
    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Descriptn", True)
            If value Is Nothing Then value = String.Empty
            If Not _descriptn.Equals(value) Then
                _descriptn = value
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The if/goto, actions, editable area, release, reject, MailProfile and MailProfileReceipient
    ''' setters do not call CanWriteProperty. Otherwise they use the same null and change handling
    ''' as Descriptn.
    ''' </summary>
    Public Property If1() As String
        Get
            Return _if1
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _if1.Equals(value) Then
                _if1 = value
                PropertyHasChanged("If1")
            End If
        End Set
    End Property

    Public Property Goto1() As String
        Get
            Return _goto1
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _goto1.Equals(value) Then
                _goto1 = value
                PropertyHasChanged("Goto1")
            End If
        End Set
    End Property

    Public Property If2() As String
        Get
            Return _if2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _if2.Equals(value) Then
                _if2 = value
                PropertyHasChanged("If2")
            End If
        End Set
    End Property

    Public Property Goto2() As String
        Get
            Return _goto2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _goto2.Equals(value) Then
                _goto2 = value
                PropertyHasChanged("Goto2")
            End If
        End Set
    End Property

    Public Property If3() As String
        Get
            Return _if3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _if3.Equals(value) Then
                _if3 = value
                PropertyHasChanged("If3")
            End If
        End Set
    End Property

    Public Property Goto3() As String
        Get
            Return _goto3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _goto3.Equals(value) Then
                _goto3 = value
                PropertyHasChanged("Goto3")
            End If
        End Set
    End Property

    Public Property If4() As String
        Get
            Return _if4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _if4.Equals(value) Then
                _if4 = value
                PropertyHasChanged("If4")
            End If
        End Set
    End Property

    Public Property Goto4() As String
        Get
            Return _goto4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _goto4.Equals(value) Then
                _goto4 = value
                PropertyHasChanged("Goto4")
            End If
        End Set
    End Property

    Public Property If5() As String
        Get
            Return _if5
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _if5.Equals(value) Then
                _if5 = value
                PropertyHasChanged("If5")
            End If
        End Set
    End Property

    Public Property Goto5() As String
        Get
            Return _goto5
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _goto5.Equals(value) Then
                _goto5 = value
                PropertyHasChanged("Goto5")
            End If
        End Set
    End Property

    Public Property If6() As String
        Get
            Return _if6
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _if6.Equals(value) Then
                _if6 = value
                PropertyHasChanged("If6")
            End If
        End Set
    End Property

    Public Property Goto6() As String
        Get
            Return _goto6
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _goto6.Equals(value) Then
                _goto6 = value
                PropertyHasChanged("Goto6")
            End If
        End Set
    End Property

    Public Property If7() As String
        Get
            Return _if7
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _if7.Equals(value) Then
                _if7 = value
                PropertyHasChanged("If7")
            End If
        End Set
    End Property

    Public Property Goto7() As String
        Get
            Return _goto7
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _goto7.Equals(value) Then
                _goto7 = value
                PropertyHasChanged("Goto7")
            End If
        End Set
    End Property

    Public Property If8() As String
        Get
            Return _if8
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _if8.Equals(value) Then
                _if8 = value
                PropertyHasChanged("If8")
            End If
        End Set
    End Property

    Public Property Goto8() As String
        Get
            Return _goto8
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _goto8.Equals(value) Then
                _goto8 = value
                PropertyHasChanged("Goto8")
            End If
        End Set
    End Property

    Public Property If9() As String
        Get
            Return _if9
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _if9.Equals(value) Then
                _if9 = value
                PropertyHasChanged("If9")
            End If
        End Set
    End Property

    Public Property Goto9() As String
        Get
            Return _goto9
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _goto9.Equals(value) Then
                _goto9 = value
                PropertyHasChanged("Goto9")
            End If
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return _notes
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Notes", True)
            If value Is Nothing Then value = String.Empty
            If Not _notes.Equals(value) Then
                _notes = value
                PropertyHasChanged("Notes")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The comparison is SmartInt32.Equals against the raw string, and the assignment goes through
    ''' Text. Parsing the input is therefore left to SmartInt32, and the getter returns that Text
    ''' rather than a number.
    ''' </summary>
    Public Property TimeOut() As String
        Get
            Return _timeOut.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TimeOut", True)
            If value Is Nothing Then value = String.Empty
            If Not _timeOut.Equals(value) Then
                _timeOut.Text = value
                PropertyHasChanged("TimeOut")
            End If
        End Set
    End Property

    Public Property TimeOut1() As String
        Get
            Return _timeOut1.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TimeOut1", True)
            If value Is Nothing Then value = String.Empty
            If Not _timeOut1.Equals(value) Then
                _timeOut1.Text = value
                PropertyHasChanged("TimeOut1")
            End If
        End Set
    End Property

    Public Property TimeOut2() As String
        Get
            Return _timeOut2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TimeOut2", True)
            If value Is Nothing Then value = String.Empty
            If Not _timeOut2.Equals(value) Then
                _timeOut2.Text = value
                PropertyHasChanged("TimeOut2")
            End If
        End Set
    End Property

    Public Property TimeOut3() As String
        Get
            Return _timeOut3.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TimeOut3", True)
            If value Is Nothing Then value = String.Empty
            If Not _timeOut3.Equals(value) Then
                _timeOut3.Text = value
                PropertyHasChanged("TimeOut3")
            End If
        End Set
    End Property

    Public Property TimeOut4() As String
        Get
            Return _timeOut4.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TimeOut4", True)
            If value Is Nothing Then value = String.Empty
            If Not _timeOut4.Equals(value) Then
                _timeOut4.Text = value
                PropertyHasChanged("TimeOut4")
            End If
        End Set
    End Property

    Public Property ProcessBy() As String
        Get
            Return _processBy
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ProcessBy", True)
            If value Is Nothing Then value = String.Empty
            If Not _processBy.Equals(value) Then
                _processBy = value
                PropertyHasChanged("ProcessBy")
            End If
        End Set
    End Property

    Public Property AssignedTo() As String
        Get
            Return _assignedTo
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AssignedTo", True)
            If value Is Nothing Then value = String.Empty
            If Not _assignedTo.Equals(value) Then
                _assignedTo = value
                PropertyHasChanged("AssignedTo")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other setters, it uses Nz for the null case and compares the new value against
    ''' the field. It raises only NodeType, so bound controls showing IsStarting or IsEnding are not
    ''' told of the change.
    ''' </summary>
    Public Property NodeType() As String
        Get
            Return _nodeType
        End Get
        Set(ByVal value As String)
            value = Nz(value, String.Empty)
            If Not value.Equals(_nodeType) Then
                _nodeType = value
                PropertyHasChanged("NodeType")
            End If
        End Set
    End Property

    ''' <summary>
    ''' True only when _nodeType is exactly "START", a case-sensitive match. Example: setting
    ''' NodeType to "start" leaves IsStarting False until the object is saved, where the value is
    ''' upper-cased, and then fetched again.
    ''' </summary>
    Public Property IsStarting() As Boolean
        Get
            Return _nodeType.Equals("START")
        End Get
        Set(ByVal value As Boolean)
            ' Acts only on an actual change. Setting False clears the node type only when it was
            ' "START", so IsStarting = False leaves an "END" step untouched. Both notifications
            ' are raised because the two flags share one field.
            If Not (IsStarting = value) Then
                If value Then
                    _nodeType = "START"
                Else
                    _nodeType = String.Empty
                End If
                PropertyHasChanged("IsStarting")
                PropertyHasChanged("IsEnding")
            End If
        End Set
    End Property


    Public Property IsEnding() As Boolean
        Get
            Return _nodeType.Equals("END")
        End Get
        Set(ByVal value As Boolean)
            ' Example: setting IsEnding = True on a "START" step turns it into "END", so
            ' IsStarting flips to False as well. Setting IsEnding = False on that step then leaves
            ' the node type empty.
            If Not (IsEnding = value) Then
                If value Then
                    _nodeType = "END"
                Else
                    _nodeType = String.Empty
                End If
                PropertyHasChanged("IsEnding")
                PropertyHasChanged("IsStarting")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Actions and EditableArea are stored verbatim. Surrounding spaces are kept, except trailing
    ''' ones, which FetchObject's TrimEnd removes on reload.
    ''' </summary>
    Public Property Actions() As String
        Get
            Return _actions
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _actions.Equals(value) Then
                _actions = value
                PropertyHasChanged("Actions")
            End If
        End Set
    End Property

    Public Property EditableArea() As String
        Get
            Return _editableArea
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _editableArea.Equals(value) Then
                _editableArea = value
                PropertyHasChanged("EditableArea")
            End If
        End Set
    End Property

    ''' <summary>
    ''' ReleaseCondition1 to 5 pair with Message1 to 5 only by their matching numbers. Each is
    ''' stored as its own XML attribute.
    ''' </summary>
    Public Property ReleaseCondition1() As String
        Get
            Return _releaseCondition1
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _releaseCondition1.Equals(value) Then
                _releaseCondition1 = value
                PropertyHasChanged("ReleaseCondition1")
            End If
        End Set
    End Property

    Public Property Message1() As String
        Get
            Return _message1
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _message1.Equals(value) Then
                _message1 = value
                PropertyHasChanged("Message1")
            End If
        End Set
    End Property

    Public Property ReleaseCondition2() As String
        Get
            Return _releaseCondition2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _releaseCondition2.Equals(value) Then
                _releaseCondition2 = value
                PropertyHasChanged("ReleaseCondition2")
            End If
        End Set
    End Property

    Public Property Message2() As String
        Get
            Return _message2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _message2.Equals(value) Then
                _message2 = value
                PropertyHasChanged("Message2")
            End If
        End Set
    End Property

    Public Property ReleaseCondition3() As String
        Get
            Return _releaseCondition3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _releaseCondition3.Equals(value) Then
                _releaseCondition3 = value
                PropertyHasChanged("ReleaseCondition3")
            End If
        End Set
    End Property

    Public Property Message3() As String
        Get
            Return _message3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _message3.Equals(value) Then
                _message3 = value
                PropertyHasChanged("Message3")
            End If
        End Set
    End Property

    Public Property ReleaseCondition4() As String
        Get
            Return _releaseCondition4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _releaseCondition4.Equals(value) Then
                _releaseCondition4 = value
                PropertyHasChanged("ReleaseCondition4")
            End If
        End Set
    End Property

    Public Property Message4() As String
        Get
            Return _message4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _message4.Equals(value) Then
                _message4 = value
                PropertyHasChanged("Message4")
            End If
        End Set
    End Property

    Public Property ReleaseCondition5() As String
        Get
            Return _releaseCondition5
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _releaseCondition5.Equals(value) Then
                _releaseCondition5 = value
                PropertyHasChanged("ReleaseCondition5")
            End If
        End Set
    End Property

    Public Property Message5() As String
        Get
            Return _message5
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _message5.Equals(value) Then
                _message5 = value
                PropertyHasChanged("Message5")
            End If
        End Set
    End Property

    ''' <summary>
    ''' ReleaseAction and RejectAction 1 to 5 are plain strings. Nothing in this class checks their
    ''' content beyond whatever rules AddBusinessRules attaches from the schema.
    ''' </summary>
    Public Property ReleaseAction1() As String
        Get
            Return _releaseAction1
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _releaseAction1.Equals(value) Then
                _releaseAction1 = value
                PropertyHasChanged("ReleaseAction1")
            End If
        End Set
    End Property

    Public Property ReleaseAction2() As String
        Get
            Return _releaseAction2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _releaseAction2.Equals(value) Then
                _releaseAction2 = value
                PropertyHasChanged("ReleaseAction2")
            End If
        End Set
    End Property

    Public Property ReleaseAction3() As String
        Get
            Return _releaseAction3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _releaseAction3.Equals(value) Then
                _releaseAction3 = value
                PropertyHasChanged("ReleaseAction3")
            End If
        End Set
    End Property

    Public Property ReleaseAction4() As String
        Get
            Return _releaseAction4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _releaseAction4.Equals(value) Then
                _releaseAction4 = value
                PropertyHasChanged("ReleaseAction4")
            End If
        End Set
    End Property

    Public Property ReleaseAction5() As String
        Get
            Return _releaseAction5
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _releaseAction5.Equals(value) Then
                _releaseAction5 = value
                PropertyHasChanged("ReleaseAction5")
            End If
        End Set
    End Property

    Public Property RejectAction1() As String
        Get
            Return _rejectAction1
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _rejectAction1.Equals(value) Then
                _rejectAction1 = value
                PropertyHasChanged("RejectAction1")
            End If
        End Set
    End Property

    Public Property RejectAction2() As String
        Get
            Return _rejectAction2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _rejectAction2.Equals(value) Then
                _rejectAction2 = value
                PropertyHasChanged("RejectAction2")
            End If
        End Set
    End Property

    Public Property RejectAction3() As String
        Get
            Return _rejectAction3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _rejectAction3.Equals(value) Then
                _rejectAction3 = value
                PropertyHasChanged("RejectAction3")
            End If
        End Set
    End Property

    Public Property RejectAction4() As String
        Get
            Return _rejectAction4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _rejectAction4.Equals(value) Then
                _rejectAction4 = value
                PropertyHasChanged("RejectAction4")
            End If
        End Set
    End Property

    Public Property RejectAction5() As String
        Get
            Return _rejectAction5
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _rejectAction5.Equals(value) Then
                _rejectAction5 = value
                PropertyHasChanged("RejectAction5")
            End If
        End Set
    End Property

    ''' <summary>
    ''' CSLA uses this value as the object's identity. It is the trimmed code and step joined by a
    ''' colon; e.g. " WF1 " and "10" give "WF1:10". The ID-parsing methods below split this same
    ''' form.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}", _wfCode.Trim, _wfStep.Trim)
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        ' The argument is turned into text and parsed as "code:step", so it can be an ID string.
        ' Keys are compared with VB string operators, which follow the project's Option Compare
        ' setting.
        Dim sIDObj As String = IDObject.ToString
        ' The pattern matches the text up to the first colon and each run after a colon. "WF1:10"
        ' yields "WF1" and "10", while "A:B:C" yields three matches and only two are used. Text
        ' with no colon yields one match, so reading sKeys(1) throws ArgumentOutOfRangeException.
        Dim sKeys As MatchCollection = Regex.Matches(sIDObj, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim m_wfCode As String = sKeys(0).Value.Trim
        Dim m_wfStep As String = sKeys(1).Value.Trim


        ' Orders by code first, then by step, as text. Step "10" sorts before "9" because "1"
        ' precedes "9". Only this object's values are trimmed here; the parsed values were trimmed
        ' already.
        If _wfCode.Trim < m_wfCode Then Return -1
        If _wfCode.Trim > m_wfCode Then Return 1

        If _wfStep.Trim < m_wfStep Then Return -1
        If _wfStep.Trim > m_wfStep Then Return 1

        Return 0
    End Function

    Public Property MailProfile() As String
        Get
            Return _mailProfile
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _mailProfile.Equals(value) Then
                _mailProfile = value
                PropertyHasChanged("MailProfile")
            End If
        End Set
    End Property


    Public Property ApprovedMail() As String
        Get
            Return _approvedMail
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ApprovedMail", True)
            If value Is Nothing Then value = String.Empty
            If Not _approvedMail.Equals(value) Then
                _approvedMail = value
                PropertyHasChanged("ApprovedMail")
            End If
        End Set
    End Property

    Public Property RejectedMail() As String
        Get
            Return _rejectedMail
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RejectedMail", True)
            If value Is Nothing Then value = String.Empty
            If Not _rejectedMail.Equals(value) Then
                _rejectedMail = value
                PropertyHasChanged("RejectedMail")
            End If
        End Set
    End Property

    Public Property MailProfileReceipient() As String
        Get
            Return _mailProfileReceipient
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _mailProfileReceipient.Equals(value) Then
                _mailProfileReceipient = value
                PropertyHasChanged("MailProfileReceipient")
            End If
        End Set
    End Property


    Public Property ApprovedMailReceipient() As String
        Get
            Return _approvedMailReceipient
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ApprovedMailReceipient", True)
            If value Is Nothing Then value = String.Empty
            If Not _approvedMailReceipient.Equals(value) Then
                _approvedMailReceipient = value
                PropertyHasChanged("ApprovedMailReceipient")
            End If
        End Set
    End Property

    Public Property RejectedMailReceipient() As String
        Get
            Return _rejectedMailReceipient
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RejectedMailReceipient", True)
            If value Is Nothing Then value = String.Empty
            If Not _rejectedMailReceipient.Equals(value) Then
                _rejectedMailReceipient = value
                PropertyHasChanged("RejectedMailReceipient")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shared by all WDT instances in the process, so DataPortal_Insert and DataPortal_Update calls
    ''' running in the same process write one at a time.
    ''' </summary>
    Private Shared _lockObj As New Object

#Region " Validation Rules "

    Private Sub AddSharedCommonRules()

    End Sub

    ''' <summary>
    ''' Builds rules from the ClassSchema field list rather than from fixed code. Required fields
    ''' get StringRequired at priority 0, and fields with a regex get RegExMatch at priority 1.
    ''' Fields that CATMAPInfoList maps get LKUInfoList.ContainsLiveCode at priority 2. CSLA runs
    ''' lower priority numbers first.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()

        Dim fieldDef As ClassField
        For Each fieldDef In ClassSchema(Of WDT)._fieldList
            If fieldDef.Required Then
                ValidationRules.AddRule(New Validation.RuleHandler(AddressOf Csla.Validation.CommonRules.StringRequired), fieldDef.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(fieldDef.RegexPattern) Then
                ValidationRules.AddRule(New Validation.RuleHandler(AddressOf Csla.Validation.CommonRules.RegExMatch), New Csla.Validation.CommonRules.RegExRuleArgs(fieldDef.FieldName, fieldDef.RegexPattern), 1)
            End If

            ' ContainsCode fills info, but only its Boolean result decides whether the lookup rule
            ' is added.
            Dim info As CATMAPInfo = Nothing
            If CATMAPInfoList.ContainsCode(fieldDef, info) Then
                ValidationRules.AddRule(New Validation.RuleHandler(AddressOf LKUInfoList.ContainsLiveCode), fieldDef.FieldName, 2)
            End If

        Next

        ' The base call comes last, after the schema rules are registered.
        MyBase.AddBusinessRules()
    End Sub


#End Region

#Region " Factory Methods "


    ''' <summary>
    ''' Private, so objects come only from the factories, Clone or the data portal. _DTB is taken
    ''' from the context wherever the constructor runs. An object the portal builds on a server
    ''' therefore takes that side's current BE code.
    ''' </summary>
    Private Sub New()
        _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' Returns an instance that skipped DataPortal_Create: the keys stay empty and no rules have
    ''' been checked.
    ''' </summary>
    Public Shared Function BlankWDT() As WDT
        Return New WDT
    End Function

    ''' <summary>
    ''' Refuses an existing key by throwing a SecurityException built from the NOACCESS resource.
    ''' Otherwise it creates the step locally. If the cached WDTInfoList holds no step with the same
    ''' code, the new step becomes the starting node. Example: the first step created for "WF1" gets
    ''' node type "START", and a second one gets none.
    ''' </summary>
    Public Shared Function NewWDT(ByVal pWfCode As String, ByVal pWfStep As String) As WDT

        Dim item As WDT
        If KeyDuplicated(pWfCode, pWfStep) Then
            Throw New Security.SecurityException(String.Format(velvatix.Helper.SatResourceProxy.ResStr("NOACCESS"), velvatix.Helper.SatResourceProxy.ResStr("WDT")))
        Else
            item = DataPortal.Create(Of WDT)(New Criteria(pWfCode, pWfStep))
            ' The count uses the cached list and compares the code untrimmed, so it reflects the
            ' steps known at the last cache load; Save clears that cache. Setting IsStarting here
            ' also marks the new object dirty.
            If WDTInfoList.GetWDTInfoList.Where(Function(st) st.WfCode = pWfCode).Count = 0 Then
                item.IsStarting = True
            End If
        End If

        Return item
    End Function


    ''' <summary>
    ''' Splits a "code:step" ID with the same pattern as CompareTo and trims both parts, so "WF1 :
    ''' 10" becomes NewWDT("WF1", "10").
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As WDT
        Dim sKeys As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim seq0 As String = sKeys(0).Value.Trim
        Dim seq1 As String = sKeys(1).Value.Trim
        Return NewWDT(seq0, seq1)
    End Function

    ''' <summary>
    ''' Passes the codes into Criteria untrimmed. When no row matches, FetchObject does not run and
    ''' the returned object keeps empty fields.
    ''' </summary>
    Public Shared Function GetWDT(ByVal pWfCode As String, ByVal pWfStep As String) As WDT
        Return DataPortal.Fetch(Of WDT)(New Criteria(pWfCode, pWfStep))
    End Function

    ''' <summary>
    ''' Uses the same ID form as NewBO; an ID with no colon throws before any fetch.
    ''' </summary>
    Public Shared Function GetBO(ByVal ID As String) As WDT
        Dim sKeys As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim seq0 As String = sKeys(0).Value.Trim
        Dim seq1 As String = sKeys(1).Value.Trim
        Return GetWDT(seq0, seq1)
    End Function

    ''' <summary>
    ''' Deletes at once through the data portal without loading the step first. The delete uses the
    ''' BE code captured by the instance the portal creates for the call.
    ''' </summary>
    Public Shared Sub DeleteWDT(ByVal pWfCode As String, ByVal pWfStep As String)
        DataPortal.Delete(New Criteria(pWfCode, pWfStep))
    End Sub

    ''' <summary>
    ''' Both guards throw before the portal is reached. An unchanged object raises NOTDIRTY, and a
    ''' dirty but invalid one raises the INVALID message naming WDT. ApplyEdit commits the current
    ''' edit level before saving. The cache is cleared on the calling side. Callers must use the
    ''' returned object, since the CSLA data portal hands back a new instance.
    ''' </summary>
    Public Overrides Function Save() As WDT
        If Not IsDirty Then
            Throw New Validation.ValidationException(velvatix.Helper.SatResourceProxy.ResStr("NOTDIRTY"))
        End If
        If Not IsSavable Then
            Throw New Validation.ValidationException(String.Format(velvatix.Helper.SatResourceProxy.ResStr("INVALID"), velvatix.Helper.SatResourceProxy.ResStr("WDT")))
        End If
        ApplyEdit()
        WDTInfoList.InvalidateCache()
        Return MyBase.Save
    End Function

    ''' <summary>
    ''' Copies the object with MyBase.Clone, so _DTB and the other fields come along. It then
    ''' replaces the key and rechecks the rules against the new values. Unlike NewWDT, it does not
    ''' test the new key with KeyDuplicated.
    ''' </summary>
    Public Function CloneWDT(ByVal pWfCode As String, ByVal pWfStep As String) As WDT
        Dim item As WDT = MyBase.Clone
        item._wfCode = pWfCode
        item._wfStep = pWfStep
        ' MarkNew also marks the object dirty, so the clone can be saved straight away and goes
        ' through DataPortal_Insert.
        item.MarkNew()
        item.ApplyEdit()
        item.ValidationRules.CheckRules()
        Return item

    End Function

    ''' <summary>
    ''' Accepts a "code:step" ID, parsed and trimmed as in NewBO.
    ''' </summary>
    Public Function CloneWDT(ByVal ID As String) As WDT
        Dim sKeys As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim m_wfCode As String = sKeys(0).Value.Trim
        Dim m_wfStep As String = sKeys(1).Value.Trim
        Return CloneWDT(m_wfCode, m_wfStep)
    End Function

    ''' <summary>
    ''' RunLocal keeps this on the calling machine even with a remote data portal, so creation needs
    ''' no database. Only the keys are set. CheckRules runs at once, so required-field rules are
    ''' already broken on a blank new step.
    ''' </summary>
    <Csla.RunLocal()> Private Sub DataPortal_Create(ByVal criteria As Criteria)

        _wfCode = criteria._wfCode
        _wfStep = criteria._wfStep
        ValidationRules.CheckRules()

    End Sub

    ''' <summary>
    ''' Selects by BE code, type tag and the key string from Criteria.MyKeys, which must match what
    ''' AddInsertParameters wrote. Only the first row read is loaded.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using cnn = ConnectionManager.GetManager
            Using cmd = cnn.Connection.CreateSQLCommand()
                cmd.CommandText = "SELECT * FROM velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB=@VELVATIX_TB AND KEY_FIELDS=@KEY_FIELDS"
                cmd.Parameters.AddWithValue("@VELVATIX_DB", _DTB)
                cmd.Parameters.AddWithValue("@VELVATIX_TB", yz)
                cmd.Parameters.AddWithValue("@KEY_FIELDS", criteria.MyKeys)
                Using dr As SafeDataReader = New SafeDataReader(cmd.ExecuteReader)
                    If dr.Read Then
                        FetchObject(dr)
                        ' MarkOld clears the new and dirty flags, so a later Save is routed to
                        ' DataPortal_Update.
                        MarkOld()
                    End If
                End Using
            End Using
        End Using


    End Sub

    ''' <summary>
    ''' Takes the key fields from the stored KEY_FIELDS string via ClassSchema.GetSubData, not from
    ''' the criteria. The other fields come from attributes of the decompressed PSM_DATA XML. A
    ''' missing attribute becomes an empty string through Nz, and TrimEnd drops trailing spaces from
    ''' every value.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)
        Dim tX As String, pskey As String
        pskey = dr.GetString("KEY_FIELDS").TrimEnd
        ' Decompression sits outside the Try, so a corrupt PSM_DATA value propagates to the
        ' caller. XML parsing and field assignment failures are logged and then rethrown.
        tX = Compressor.Decompress(dr.GetString("PSM_DATA").TrimEnd)
        Try
            ' If parsing fails, the exception is logged and rethrown, so Fetch does not reach
            ' MarkOld and no half-loaded record is returned.
            Dim xl As XElement = XElement.Parse(tX)
            ' GetSubData reads back the parts that SetSubData put into the key, so the names
            ' "_wfCode" and "_wfStep" must match on both sides.
            _wfCode = ClassSchema(Of WDT).GetSubData("_wfCode", pskey).TrimEnd
            _wfStep = ClassSchema(Of WDT).GetSubData("_wfStep", pskey).TrimEnd

            ' Attribute names read here must match those written in AddInsertParameters; a
            ' mismatch loads an empty value with no error.
            _if1 = Nz(xl.@_if1, String.Empty).TrimEnd
            _goto1 = Nz(xl.@_goto1, String.Empty).TrimEnd
            _if2 = Nz(xl.@_if2, String.Empty).TrimEnd
            _goto2 = Nz(xl.@_goto2, String.Empty).TrimEnd
            _if3 = Nz(xl.@_if3, String.Empty).TrimEnd
            _goto3 = Nz(xl.@_goto3, String.Empty).TrimEnd
            _if4 = Nz(xl.@_if4, String.Empty).TrimEnd
            _goto4 = Nz(xl.@_goto4, String.Empty).TrimEnd
            _if5 = Nz(xl.@_if5, String.Empty).TrimEnd
            _goto5 = Nz(xl.@_goto5, String.Empty).TrimEnd
            _if6 = Nz(xl.@_if6, String.Empty).TrimEnd
            _goto6 = Nz(xl.@_goto6, String.Empty).TrimEnd
            _if7 = Nz(xl.@_if7, String.Empty).TrimEnd
            _goto7 = Nz(xl.@_goto7, String.Empty).TrimEnd
            _if8 = Nz(xl.@_if8, String.Empty).TrimEnd
            _goto8 = Nz(xl.@_goto8, String.Empty).TrimEnd
            _if9 = Nz(xl.@_if9, String.Empty).TrimEnd
            _goto9 = Nz(xl.@_goto9, String.Empty).TrimEnd
            _descriptn = Nz(xl.@_descriptn, String.Empty).TrimEnd
            _notes = Nz(xl.@_notes, String.Empty).TrimEnd
            ' Timeouts go through Text, the same path as the TimeOut properties but without change
            ' notification.
            _timeOut.Text = Nz(xl.@_timeOut, String.Empty).TrimEnd
            _timeOut1.Text = Nz(xl.@_timeOut1, String.Empty).TrimEnd
            _timeOut2.Text = Nz(xl.@_timeOut2, String.Empty).TrimEnd
            _timeOut3.Text = Nz(xl.@_timeOut3, String.Empty).TrimEnd
            _timeOut4.Text = Nz(xl.@_timeOut4, String.Empty).TrimEnd
            _processBy = Nz(xl.@_processBy, String.Empty).TrimEnd
            ' Read as stored. Because the writer upper-cases it, a saved lowercase "end" comes
            ' back as "END" and IsEnding becomes True.
            _nodeType = Nz(xl.@_nodeType, String.Empty).TrimEnd
            _actions = Nz(xl.@_actions, String.Empty).TrimEnd
            _editableArea = Nz(xl.@_editableArea, String.Empty).TrimEnd
            _releaseCondition1 = Nz(xl.@_releaseCondition1, String.Empty).TrimEnd
            _message1 = Nz(xl.@_message1, String.Empty).TrimEnd
            _releaseCondition2 = Nz(xl.@_releaseCondition2, String.Empty).TrimEnd
            _message2 = Nz(xl.@_message2, String.Empty).TrimEnd
            _releaseCondition3 = Nz(xl.@_releaseCondition3, String.Empty).TrimEnd
            _message3 = Nz(xl.@_message3, String.Empty).TrimEnd
            _releaseCondition4 = Nz(xl.@_releaseCondition4, String.Empty).TrimEnd
            _message4 = Nz(xl.@_message4, String.Empty).TrimEnd
            _releaseCondition5 = Nz(xl.@_releaseCondition5, String.Empty).TrimEnd
            _message5 = Nz(xl.@_message5, String.Empty).TrimEnd
            _mailProfile = Nz(xl.@_mailProfile, String.Empty).TrimEnd
            _approvedMail = Nz(xl.@_approvedMail, String.Empty).TrimEnd
            _rejectedMail = Nz(xl.@_rejectedMail, String.Empty).TrimEnd
            _mailProfileReceipient = Nz(xl.@_mailProfileReceipient, String.Empty).TrimEnd
            _approvedMailReceipient = Nz(xl.@_approvedMailReceipient, String.Empty).TrimEnd
            _rejectedMailReceipient = Nz(xl.@_rejectedMailReceipient, String.Empty).TrimEnd

            _releaseAction1 = Nz(xl.@_releaseAction1, String.Empty).TrimEnd
            _releaseAction2 = Nz(xl.@_releaseAction2, String.Empty).TrimEnd
            _releaseAction3 = Nz(xl.@_releaseAction3, String.Empty).TrimEnd
            _releaseAction4 = Nz(xl.@_releaseAction4, String.Empty).TrimEnd
            _releaseAction5 = Nz(xl.@_releaseAction5, String.Empty).TrimEnd
            _rejectAction1 = Nz(xl.@_rejectAction1, String.Empty).TrimEnd
            _rejectAction2 = Nz(xl.@_rejectAction2, String.Empty).TrimEnd
            _rejectAction3 = Nz(xl.@_rejectAction3, String.Empty).TrimEnd
            _rejectAction4 = Nz(xl.@_rejectAction4, String.Empty).TrimEnd
            _rejectAction5 = Nz(xl.@_rejectAction5, String.Empty).TrimEnd

            _assignedTo = Nz(xl.@_assignedTo, String.Empty).TrimEnd

        Catch ex As Exception
            TextLogger.Log(ex)
            ' Throw with no operand keeps the original stack trace for the caller.
            Throw

        End Try
    End Sub

    ''' <summary>
    ''' Serves both insert and update through the stored procedure velvatix_RFMSC_InsertUpdate,
    ''' which decides whether a row is added or replaced. The lock covers opening the connection and
    ''' running the command.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        SyncLock _lockObj
            Using cnn = ConnectionManager.GetManager
                Using cmd = cnn.Connection.CreateSQLCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "velvatix_RFMSC_InsertUpdate"

                    AddInsertParameters(cmd)
                    cmd.ExecuteNonQuery()
                End Using
            End Using

        End SyncLock
    End Sub

    ''' <summary>
    ''' Builds the same key string as Criteria.MyKeys and KeyDuplicated, then packs the remaining
    ''' fields into one XML element. Trimming differs by field. The if/goto pairs, description,
    ''' notes, process-by, mail profile and its recipient are trimmed. Node type is upper-cased and
    ''' trimmed, and the rest are written as is. Example: a message of " Hi " is stored as " Hi "
    ''' and reloads as " Hi" after TrimEnd.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlCommand)
        Dim ks As String = String.Empty
        ClassSchema(Of WDT).SetSubData("_wfCode", _wfCode, ks)
        ClassSchema(Of WDT).SetSubData("_wfStep", _wfStep, ks)

        Dim tX$
        ' XML literal with one attribute per field; XElement escapes quotes, ampersands and angle
        ' brackets in the values. Each attribute name must equal the one FetchObject reads.
        Dim xl As XElement = <dt
                                 _if1=<%= _if1.Trim %>
                                 _goto1=<%= _goto1.Trim %>
                                 _if2=<%= _if2.Trim %>
                                 _goto2=<%= _goto2.Trim %>
                                 _if3=<%= _if3.Trim %>
                                 _goto3=<%= _goto3.Trim %>
                                 _if4=<%= _if4.Trim %>
                                 _goto4=<%= _goto4.Trim %>
                                 _if5=<%= _if5.Trim %>
                                 _goto5=<%= _goto5.Trim %>
                                 _if6=<%= _if6.Trim %>
                                 _goto6=<%= _goto6.Trim %>
                                 _if7=<%= _if7.Trim %>
                                 _goto7=<%= _goto7.Trim %>
                                 _if8=<%= _if8.Trim %>
                                 _goto8=<%= _goto8.Trim %>
                                 _if9=<%= _if9.Trim %>
                                 _goto9=<%= _goto9.Trim %>
                                 _descriptn=<%= _descriptn.Trim %>
                                 _notes=<%= _notes.Trim %>
                                 _timeOut=<%= _timeOut.DBValue %>
                                 _timeOut1=<%= _timeOut1.DBValue %>
                                 _timeOut2=<%= _timeOut2.DBValue %>
                                 _timeOut3=<%= _timeOut3.DBValue %>
                                 _timeOut4=<%= _timeOut4.DBValue %>
                                 _processBy=<%= _processBy.Trim %>
                                 _nodeType=<%= _nodeType.ToUpper.Trim %>
                                 _actions=<%= _actions %>
                                 _editableArea=<%= _editableArea %>
                                 _releaseCondition1=<%= _releaseCondition1 %>
                                 _message1=<%= _message1 %>
                                 _releaseCondition2=<%= _releaseCondition2 %>
                                 _message2=<%= _message2 %>
                                 _releaseCondition3=<%= _releaseCondition3 %>
                                 _message3=<%= _message3 %>
                                 _releaseCondition4=<%= _releaseCondition4 %>
                                 _message4=<%= _message4 %>
                                 _releaseCondition5=<%= _releaseCondition5 %>
                                 _message5=<%= _message5 %>
                                 _mailProfile=<%= _mailProfile.Trim %>
                                 _approvedMail=<%= _approvedMail %>
                                 _rejectedMail=<%= _rejectedMail %>
                                 _mailProfileReceipient=<%= _mailProfileReceipient.Trim %>
                                 _approvedMailReceipient=<%= _approvedMailReceipient %>
                                 _rejectedMailReceipient=<%= _rejectedMailReceipient %>
                                 _assignedTo=<%= _assignedTo %>
                                 _releaseAction1=<%= _releaseAction1 %>
                                 _releaseAction2=<%= _releaseAction2 %>
                                 _releaseAction3=<%= _releaseAction3 %>
                                 _releaseAction4=<%= _releaseAction4 %>
                                 _releaseAction5=<%= _releaseAction5 %>
                                 _rejectAction1=<%= _rejectAction1 %>
                                 _rejectAction2=<%= _rejectAction2 %>
                                 _rejectAction3=<%= _rejectAction3 %>
                                 _rejectAction4=<%= _rejectAction4 %>
                                 _rejectAction5=<%= _rejectAction5 %>/>

        ' The XML text is compressed and stored as PSM_DATA. FetchObject reverses this with
        ' Compressor.Decompress before parsing.
        tX = Compressor.Compress(xl.ToString)

        cm.Parameters.AddWithValue("@VELVATIX_DB", _DTB)
        cm.Parameters.AddWithValue("@VELVATIX_TB", yz)
        ' KEY_FIELDS is trimmed here, while Criteria.MyKeys returns its string untrimmed for fetch
        ' and delete.
        cm.Parameters.AddWithValue("@KEY_FIELDS", ks.Trim)
        ' LOOKUP carries the untrimmed workflow code in its own column, separate from the
        ' composite key.
        cm.Parameters.AddWithValue("@LOOKUP", _wfCode)
        ' UPDATED receives today's date as converted by the ToSunDate extension.
        cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate)
        cm.Parameters.AddWithValue("@PSM_DATA", tX)
    End Sub

    ''' <summary>
    ''' Updates reuse the insert path, so they take the same lock and call the same stored
    ''' procedure.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' Builds criteria from the object's current key fields and reuses DataPortal_Delete.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_wfCode, _wfStep))
    End Sub

    ''' <summary>
    ''' Removes the rows that match the BE code, type tag and key. It returns normally when none
    ''' match, since the ExecuteNonQuery count is not checked.
    ''' </summary>
    Private Sub DataPortal_Delete(ByVal criteria As Criteria)

        Using cnn = ConnectionManager.GetManager
            Using cmd = cnn.Connection.CreateSQLCommand()
                cmd.CommandText = "DELETE velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB=@VELVATIX_TB AND KEY_FIELDS=@KEY_FIELDS"
                cmd.Parameters.AddWithValue("@VELVATIX_DB", _DTB)
                cmd.Parameters.AddWithValue("@VELVATIX_TB", yz)
                cmd.Parameters.AddWithValue("@KEY_FIELDS", criteria.MyKeys)
                cmd.ExecuteNonQuery()
            End Using
        End Using

    End Sub

#End Region


    ''' <summary>
    ''' Runs after each data portal operation, fetches included. It clears the WDTInfoList cache
    ''' only when the code executes in the Server location; Save's own call covers the calling side.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            WDTInfoList.InvalidateCache()
        End If
    End Sub

    ''' <summary>
    ''' Checks the cached WDTInfoList by ID rather than querying the table; the matched info is not
    ''' used.
    ''' </summary>
    Public Shared Function Exists(ByVal ID As String) As Boolean
        Dim info As WDTInfo = Nothing
        Return WDTInfoList.ContainsID(ID, info)
    End Function

#Region " Criteria "

    ''' <summary>
    ''' Queries the table directly, unlike Exists. The SQL text comes from an XML literal with the
    ''' values embedded and single quotes in the key doubled. The BE code is read from the current
    ''' context. Example: a step of "O'K" appears as "O''K" inside the literal. A count above zero
    ''' counts as a duplicate.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pWfCode As String, ByVal pWfStep As String) As Boolean
        Dim ks As String = String.Empty
        ClassSchema(Of WDT).SetSubData("_wfCode", pWfCode, ks)
        ClassSchema(Of WDT).SetSubData("_wfStep", pWfStep, ks)
        Dim sq As String

        sq = <SqlText>SELECT COUNT(KEY_FIELDS) FROM velvatix_RFMSC WHERE VELVATIX_DB='<%= velvatix.Helper.Context.velvatixContext.CurrentBECode %>' AND VELVATIX_TB='<%= yz %>' AND KEY_FIELDS='<%= ks.Replace("'", "''") %>'</SqlText>.Value.TrimEnd()
        Return SQLCommander.GetScalarInteger(sq, "") > 0
    End Function
    ''' <summary>
    ''' Implements IGenPartObject.CloneBO with the same ID parsing as CloneWDT(ID), returning the
    ''' clone as Object.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
        Dim sKeys As MatchCollection = Regex.Matches(newId, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim m_wfCode As String = sKeys(0).Value.Trim
        Dim m_wfStep As String = sKeys(1).Value.Trim
        Return CloneWDT(m_wfCode, m_wfStep)
    End Function

    ''' <summary>
    ''' Forwards to GetBO. The private interface implementation below calls it, so
    ''' IGenPartObject.GetBO and this method return the same fetch.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object
        Return GetBO(id)
    End Function
    Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return getBO1(id)
    End Function

    ''' <summary>
    ''' Returns the helper's standard reference command set; nothing here is specific to WDT.
    ''' </summary>
    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        Return velvatix.Helper.Action.StandardReferenceCommands()
    End Function

    ''' <summary>
    ''' Namespace-qualified type name; myName passes this same string to Leaf.
    ''' </summary>
    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(WDT).ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        Return velvatix.Helper.spcExtensions.Leaf(GetType(WDT).ToString)
    End Function
    ''' <summary>
    ''' Returns the cached WDTInfoList, the same list NewWDT and Exists consult.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return WDTInfoList.GetWDTInfoList
    End Function

    ''' <summary>
    ''' Serializable so it can travel to a remote data portal. It keeps the codes as passed,
    ''' untrimmed.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _wfCode As String = String.Empty
        Public _wfStep As String = String.Empty
        Public Sub New(ByVal pWfCode As String, ByVal pWfStep As String)
            _wfCode = pWfCode
            _wfStep = pWfStep
        End Sub
        ''' <summary>
        ''' Builds the KEY_FIELDS string with the same SetSubData calls, in the same order, as
        ''' AddInsertParameters and KeyDuplicated. Changing one without the others makes fetch and
        ''' delete miss rows.
        ''' </summary>
        Public Function MyKeys() As String
            Dim retVal As String = String.Empty
            ClassSchema(Of WDT).SetSubData("_wfCode", _wfCode, retVal)
            ClassSchema(Of WDT).SetSubData("_wfStep", _wfStep, retVal)
            Return retVal
        End Function
    End Class

#End Region

End Class

End Namespace

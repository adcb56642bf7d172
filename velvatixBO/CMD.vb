' Keeps one command definition as an editable CSLA business object and moves it to and from the
' velvatix_RFMSC reference table. Each row is found by three values: the business-entity code read
' from velvatixContext when the object is constructed, the constant STR_CMD, and a key string
' built from the id and sequence by ClassSchema SetSubData. The factory methods go through the
' CSLA DataPortal, which calls the matching DataPortal_Create, Fetch, Insert, Update or Delete
' method here. Insert and Update share AddInsertParameters, which writes the fields as attributes
' of one XML element, and Fetch reads them back by the same attribute names. Save and the
' server-side completion hook both call CMDInfoList.InvalidateCache, and the IGenPartObject
' members accept a single "id:sequence" string that one regular expression splits into the two key
' parts.
Imports System.Xml.Linq
Imports System.Data.Linq
Imports System.Text.RegularExpressions
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess
Imports System.Security
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports Csla
Imports Csla.Validation

''' <summary>
''' A command definition kept as reference data in velvatix_RFMSC, one row per id and sequence under
''' the current CurrentBECode. Every field except the key and _dag is packed into a compressed XML
''' element. Through IGenPartObject it is created, fetched, cloned and listed by an "id:sequence"
''' string.
''' </summary>
<Serializable()> _
Public Class CMD
    Inherits BusinessBase(Of CMD)
    Implements IGenPartObject, IComparable

#Region " Business Methods "

    ''' <summary>
    ''' Set from velvatixContext.CurrentBECode in the constructor and sent as VELVATIX_DB in every
    ''' read and write. The same key can therefore exist separately under each CurrentBECode value.
    ''' </summary>
    Private _DTB As String = String.Empty
    ''' <summary>
    ''' Value of VELVATIX_TB that separates these rows from other reference data in velvatix_RFMSC.
    ''' It is also the resource key for the object's display name in messages.
    ''' </summary>
    Friend Const STR_CMD As String = "CMD"

    ''' <summary>
    ''' Key parts of the row. They are exposed read-only and are assigned only in DataPortal_Create,
    ''' DataPortal_Fetch and CloneCMD. GetIdValue, CompareTo, the delete path and every KEY_FIELDS
    ''' string are built from them.
    ''' </summary>
    Private _cmdId As String = String.Empty
    Private _cmdSequence As String = String.Empty

    Private _descriptn As String = String.Empty
    ''' <summary>
    ''' _dag is saved in the LOOKUP column of the row, trimmed on write and on read. It is set in
    ''' DataPortal_Fetch before the XML is decoded.
    ''' </summary>
    Private _dag As String = String.Empty
    Private _suspend As String = String.Empty
    Private _cmdGroup As String = String.Empty
    Private _cmdContext As String = String.Empty
    Private _callingPoint As String = String.Empty
    Private _notes As String = String.Empty
    Private _confirmation As String = String.Empty
    Private _completeAck As String = String.Empty
    Private _errorAck As String = String.Empty
    Private _cmdText As String = String.Empty
    Private _template As String = String.Empty
    Private _saveReport As String = String.Empty
    ''' <summary>
    ''' _p1 through _p10 each come with a _lookupPn and a _regexPn string, and all thirty are saved
    ''' as separate XML attributes and reloaded by matching name. A further set would need a field,
    ''' a property, an attribute in AddInsertParameters and a read in DataPortal_Fetch.
    ''' </summary>
    Private _p1 As String = String.Empty
    Private _lookupP1 As String = String.Empty
    Private _regexP1 As String = String.Empty
    Private _p2 As String = String.Empty
    Private _lookupP2 As String = String.Empty
    Private _regexP2 As String = String.Empty
    Private _p3 As String = String.Empty
    Private _lookupP3 As String = String.Empty
    Private _regexP3 As String = String.Empty
    Private _p4 As String = String.Empty
    Private _lookupP4 As String = String.Empty
    Private _regexP4 As String = String.Empty
    Private _p5 As String = String.Empty
    Private _lookupP5 As String = String.Empty
    Private _regexP5 As String = String.Empty
    Private _p6 As String = String.Empty
    Private _lookupP6 As String = String.Empty
    Private _regexP6 As String = String.Empty
    Private _p7 As String = String.Empty
    Private _lookupP7 As String = String.Empty
    Private _regexP7 As String = String.Empty
    Private _p8 As String = String.Empty
    Private _lookupP8 As String = String.Empty
    Private _regexP8 As String = String.Empty
    Private _p9 As String = String.Empty
    Private _lookupP9 As String = String.Empty
    Private _regexP9 As String = String.Empty
    Private _p10 As String = String.Empty
    Private _lookupP10 As String = String.Empty
    Private _regexP10 As String = String.Empty
    ''' <summary>
    ''' Raw stored text behind the PnMultiValue Boolean properties. Fetch keeps whatever the XML
    ''' held, trimmed, so values such as "y" or "N" can sit here. The properties read the text as
    ''' True only when it is "Y" in either case.
    ''' </summary>
    Private _p1MultiValue As String = String.Empty
    Private _p2MultiValue As String = String.Empty
    Private _p3MultiValue As String = String.Empty
    Private _p4MultiValue As String = String.Empty
    Private _p5MultiValue As String = String.Empty
    Private _p6MultiValue As String = String.Empty
    Private _p7MultiValue As String = String.Empty
    Private _p8MultiValue As String = String.Empty
    Private _p9MultiValue As String = String.Empty
    Private _p10MultiValue As String = String.Empty
    Private _nameRange As String = String.Empty
    Private _dbConnection As String = String.Empty
    Private _refreshAfterRunning As String = String.Empty
    Private _mailProfile As String = String.Empty
    Private _buttonName As String = String.Empty
    Private _iconName As String = String.Empty

    ''' <summary>
    ''' DataObjectField(True, False) marks CmdId to data-bound designers as a primary key that is
    ''' not an identity column. There is no setter, so an object with a different key has to come
    ''' from NewCMD or CloneCMD.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property CmdId() As String
        Get
            Return _cmdId
        End Get
    End Property

    ''' <summary>
    ''' Read-only like CmdId. CompareTo orders sequences as text, so "10" sorts before "2".
    ''' </summary>
    Public ReadOnly Property CmdSequence() As String
        Get
            Return _cmdSequence
        End Get
    End Property
    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal value As String)
            ' With True as the second argument, CSLA's CanWriteProperty throws a SecurityException
            ' when the current user may not write Descriptn. In that case the assignment below
            ' never runs.
            CanWriteProperty("Descriptn", True)
            ' Nothing is turned into an empty string, so this setter never stores Nothing. The
            ' Equals call below and the Trim calls in AddInsertParameters therefore have a value
            ' to work on.
            If value Is Nothing Then value = String.Empty
            ' String.Equals here is ordinal and case-sensitive. A change of case marks the object
            ' dirty, and assigning identical text does nothing.
            If Not _descriptn.Equals(value) Then
                _descriptn = value
                ' In CSLA this marks the object dirty, reruns the validation rules registered for
                ' Descriptn and raises PropertyChanged. Every setter in this class ends its change
                ' branch with the same call for its own property name.
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property


    ''' <summary>
    ''' A new value reaches the LOOKUP column on the next save, trimmed, rather than going into the
    ''' compressed XML.
    ''' </summary>
    Public Property Dag() As String
        Get
            Return _dag
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Dag", True)
            If value Is Nothing Then value = String.Empty
            If Not _dag.Equals(value) Then
                _dag = value
                PropertyHasChanged("Dag")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Suspend is stored as free text, not mapped to a Boolean like the PnMultiValue flags. Callers
    ''' see exactly the trimmed string that was saved.
    ''' </summary>
    Public Property Suspend() As String
        Get
            Return _suspend
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Suspend", True)
            If value Is Nothing Then value = String.Empty
            If Not _suspend.Equals(value) Then
                _suspend = value
                PropertyHasChanged("Suspend")
            End If
        End Set
    End Property
    Public Property CmdGroup() As String
        Get
            Return _cmdGroup
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CmdGroup", True)
            If value Is Nothing Then value = String.Empty
            If Not _cmdGroup.Equals(value) Then
                _cmdGroup = value
                PropertyHasChanged("CmdGroup")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The only rule added by AddSharedCommonRules is attached to CmdContext:
    ''' CLSInfoList.ContainsCode at priority 1. It is rechecked each time this setter reports a
    ''' change.
    ''' </summary>
    Public Property CmdContext() As String
        Get
            Return _cmdContext
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CmdContext", True)
            If value Is Nothing Then value = String.Empty
            If Not _cmdContext.Equals(value) Then
                _cmdContext = value
                PropertyHasChanged("CmdContext")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Unlike most setters here, CallingPoint and Notes do not call CanWriteProperty, so they
    ''' accept a write without the per-property authorization check.
    ''' </summary>
    Public Property CallingPoint() As String
        Get
            Return _callingPoint
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _callingPoint.Equals(value) Then
                _callingPoint = value
                PropertyHasChanged("CallingPoint")
            End If
        End Set
    End Property
    Public Property Notes() As String
        Get
            Return _notes
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _notes.Equals(value) Then
                ' The trimmed text is stored, so blanks at either end never reach the XML from
                ' this property. The Equals test above compares the value before trimming.
                _notes = value.Trim
                PropertyHasChanged("Notes")
            End If
        End Set
    End Property


    Public Property Confirmation() As String
        Get
            Return _confirmation
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Confirmation", True)
            If value Is Nothing Then value = String.Empty
            If Not _confirmation.Equals(value) Then
                _confirmation = value
                PropertyHasChanged("Confirmation")
            End If
        End Set
    End Property

    Public Property CompleteAck() As String
        Get
            Return _completeAck
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CompleteAck", True)
            If value Is Nothing Then value = String.Empty
            If Not _completeAck.Equals(value) Then
                _completeAck = value
                PropertyHasChanged("CompleteAck")
            End If
        End Set
    End Property

    Public Property ErrorAck() As String
        Get
            Return _errorAck
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ErrorAck", True)
            If value Is Nothing Then value = String.Empty
            If Not _errorAck.Equals(value) Then
                _errorAck = value
                PropertyHasChanged("ErrorAck")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored as given except for the trim applied when it is written to the XML and when it is
    ''' read back. Nothing in this class interprets it.
    ''' </summary>
    Public Property CmdText() As String
        Get
            Return _cmdText
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CmdText", True)
            If value Is Nothing Then value = String.Empty
            If Not _cmdText.Equals(value) Then
                _cmdText = value
                PropertyHasChanged("CmdText")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the bare template part. GetTemplateName adds the "CMD_" prefix when the full name is
    ''' needed.
    ''' </summary>
    Public Property Template() As String
        Get
            Return _template
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Template", True)
            If value Is Nothing Then value = String.Empty
            If Not _template.Equals(value) Then
                _template = value
                PropertyHasChanged("Template")
            End If
        End Set
    End Property
    Public Property SaveReport() As String
        Get
            Return _saveReport
        End Get
        Set(ByVal value As String)
            CanWriteProperty("SaveReport", True)
            If value Is Nothing Then value = String.Empty
            If Not _saveReport.Equals(value) Then
                _saveReport = value
                PropertyHasChanged("SaveReport")
            End If
        End Set
    End Property

    ''' <summary>
    ''' P1 begins ten parallel groups (Pn, LookupPn and RegexPn for n from 1 to 10). Each setter
    ''' follows the Descriptn pattern, and each value becomes one XML attribute on save.
    ''' </summary>
    Public Property P1() As String
        Get
            Return _p1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P1", True)
            If value Is Nothing Then value = String.Empty
            If Not _p1.Equals(value) Then
                _p1 = value
                PropertyHasChanged("P1")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Kept as plain text. Nothing in this class resolves it against a lookup.
    ''' </summary>
    Public Property LookupP1() As String
        Get
            Return _lookupP1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LookupP1", True)
            If value Is Nothing Then value = String.Empty
            If Not _lookupP1.Equals(value) Then
                _lookupP1 = value
                PropertyHasChanged("LookupP1")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Kept as plain text. This class never compiles or applies it, unlike the schema RegexPattern
    ''' that AddBusinessRules turns into a rule.
    ''' </summary>
    Public Property RegexP1() As String
        Get
            Return _regexP1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RegexP1", True)
            If value Is Nothing Then value = String.Empty
            If Not _regexP1.Equals(value) Then
                _regexP1 = value
                PropertyHasChanged("RegexP1")
            End If
        End Set
    End Property

    Public Property P2() As String
        Get
            Return _p2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P2", True)
            If value Is Nothing Then value = String.Empty
            If Not _p2.Equals(value) Then
                _p2 = value
                PropertyHasChanged("P2")
            End If
        End Set
    End Property

    Public Property LookupP2() As String
        Get
            Return _lookupP2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LookupP2", True)
            If value Is Nothing Then value = String.Empty
            If Not _lookupP2.Equals(value) Then
                _lookupP2 = value
                PropertyHasChanged("LookupP2")
            End If
        End Set
    End Property

    Public Property RegexP2() As String
        Get
            Return _regexP2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RegexP2", True)
            If value Is Nothing Then value = String.Empty
            If Not _regexP2.Equals(value) Then
                _regexP2 = value
                PropertyHasChanged("RegexP2")
            End If
        End Set
    End Property

    Public Property P3() As String
        Get
            Return _p3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P3", True)
            If value Is Nothing Then value = String.Empty
            If Not _p3.Equals(value) Then
                _p3 = value
                PropertyHasChanged("P3")
            End If
        End Set
    End Property

    Public Property LookupP3() As String
        Get
            Return _lookupP3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LookupP3", True)
            If value Is Nothing Then value = String.Empty
            If Not _lookupP3.Equals(value) Then
                _lookupP3 = value
                PropertyHasChanged("LookupP3")
            End If
        End Set
    End Property

    Public Property RegexP3() As String
        Get
            Return _regexP3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RegexP3", True)
            If value Is Nothing Then value = String.Empty
            If Not _regexP3.Equals(value) Then
                _regexP3 = value
                PropertyHasChanged("RegexP3")
            End If
        End Set
    End Property

    Public Property P4() As String
        Get
            Return _p4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P4", True)
            If value Is Nothing Then value = String.Empty
            If Not _p4.Equals(value) Then
                _p4 = value
                PropertyHasChanged("P4")
            End If
        End Set
    End Property

    Public Property LookupP4() As String
        Get
            Return _lookupP4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LookupP4", True)
            If value Is Nothing Then value = String.Empty
            If Not _lookupP4.Equals(value) Then
                _lookupP4 = value
                PropertyHasChanged("LookupP4")
            End If
        End Set
    End Property

    Public Property RegexP4() As String
        Get
            Return _regexP4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RegexP4", True)
            If value Is Nothing Then value = String.Empty
            If Not _regexP4.Equals(value) Then
                _regexP4 = value
                PropertyHasChanged("RegexP4")
            End If
        End Set
    End Property

    Public Property P5() As String
        Get
            Return _p5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P5", True)
            If value Is Nothing Then value = String.Empty
            If Not _p5.Equals(value) Then
                _p5 = value
                PropertyHasChanged("P5")
            End If
        End Set
    End Property

    Public Property LookupP5() As String
        Get
            Return _lookupP5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LookupP5", True)
            If value Is Nothing Then value = String.Empty
            If Not _lookupP5.Equals(value) Then
                _lookupP5 = value
                PropertyHasChanged("LookupP5")
            End If
        End Set
    End Property

    Public Property RegexP5() As String
        Get
            Return _regexP5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RegexP5", True)
            If value Is Nothing Then value = String.Empty
            If Not _regexP5.Equals(value) Then
                _regexP5 = value
                PropertyHasChanged("RegexP5")
            End If
        End Set
    End Property

    Public Property P6() As String
        Get
            Return _p6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P6", True)
            If value Is Nothing Then value = String.Empty
            If Not _p6.Equals(value) Then
                _p6 = value
                PropertyHasChanged("P6")
            End If
        End Set
    End Property

    Public Property LookupP6() As String
        Get
            Return _lookupP6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LookupP6", True)
            If value Is Nothing Then value = String.Empty
            If Not _lookupP6.Equals(value) Then
                _lookupP6 = value
                PropertyHasChanged("LookupP6")
            End If
        End Set
    End Property

    Public Property RegexP6() As String
        Get
            Return _regexP6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RegexP6", True)
            If value Is Nothing Then value = String.Empty
            If Not _regexP6.Equals(value) Then
                _regexP6 = value
                PropertyHasChanged("RegexP6")
            End If
        End Set
    End Property

    Public Property P7() As String
        Get
            Return _p7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P7", True)
            If value Is Nothing Then value = String.Empty
            If Not _p7.Equals(value) Then
                _p7 = value
                PropertyHasChanged("P7")
            End If
        End Set
    End Property

    Public Property LookupP7() As String
        Get
            Return _lookupP7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LookupP7", True)
            If value Is Nothing Then value = String.Empty
            If Not _lookupP7.Equals(value) Then
                _lookupP7 = value
                PropertyHasChanged("LookupP7")
            End If
        End Set
    End Property

    Public Property RegexP7() As String
        Get
            Return _regexP7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RegexP7", True)
            If value Is Nothing Then value = String.Empty
            If Not _regexP7.Equals(value) Then
                _regexP7 = value
                PropertyHasChanged("RegexP7")
            End If
        End Set
    End Property

    Public Property P8() As String
        Get
            Return _p8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P8", True)
            If value Is Nothing Then value = String.Empty
            If Not _p8.Equals(value) Then
                _p8 = value
                PropertyHasChanged("P8")
            End If
        End Set
    End Property

    Public Property LookupP8() As String
        Get
            Return _lookupP8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LookupP8", True)
            If value Is Nothing Then value = String.Empty
            If Not _lookupP8.Equals(value) Then
                _lookupP8 = value
                PropertyHasChanged("LookupP8")
            End If
        End Set
    End Property

    Public Property RegexP8() As String
        Get
            Return _regexP8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RegexP8", True)
            If value Is Nothing Then value = String.Empty
            If Not _regexP8.Equals(value) Then
                _regexP8 = value
                PropertyHasChanged("RegexP8")
            End If
        End Set
    End Property

    Public Property P9() As String
        Get
            Return _p9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P9", True)
            If value Is Nothing Then value = String.Empty
            If Not _p9.Equals(value) Then
                _p9 = value
                PropertyHasChanged("P9")
            End If
        End Set
    End Property

    Public Property LookupP9() As String
        Get
            Return _lookupP9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LookupP9", True)
            If value Is Nothing Then value = String.Empty
            If Not _lookupP9.Equals(value) Then
                _lookupP9 = value
                PropertyHasChanged("LookupP9")
            End If
        End Set
    End Property

    Public Property RegexP9() As String
        Get
            Return _regexP9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RegexP9", True)
            If value Is Nothing Then value = String.Empty
            If Not _regexP9.Equals(value) Then
                _regexP9 = value
                PropertyHasChanged("RegexP9")
            End If
        End Set
    End Property

    Public Property P10() As String
        Get
            Return _p10
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P10", True)
            If value Is Nothing Then value = String.Empty
            If Not _p10.Equals(value) Then
                _p10 = value
                PropertyHasChanged("P10")
            End If
        End Set
    End Property

    Public Property LookupP10() As String
        Get
            Return _lookupP10
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LookupP10", True)
            If value Is Nothing Then value = String.Empty
            If Not _lookupP10.Equals(value) Then
                _lookupP10 = value
                PropertyHasChanged("LookupP10")
            End If
        End Set
    End Property

    Public Property RegexP10() As String
        Get
            Return _regexP10
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RegexP10", True)
            If value Is Nothing Then value = String.Empty
            If Not _regexP10.Equals(value) Then
                _regexP10 = value
                PropertyHasChanged("RegexP10")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exposes the stored text as a flag. "Y" or "y" reads as True, and anything else, including an
    ''' empty string, reads as False.
    ''' </summary>
    Public Property P1MultiValue() As Boolean
        Get
            Return _p1MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            ' The comparison goes through the getter, not the raw field. For example, a stored "N"
            ' reads as False, so setting False changes nothing and "N" stays. Setting True stores
            ' "Y" and raises PropertyHasChanged.
            If Not P1MultiValue.Equals(value) Then
                ' True is always stored as "Y" and False as an empty string. Values written
                ' through this setter therefore come back unchanged after a save and a fetch.
                _p1MultiValue = If(value, "Y", String.Empty)
                PropertyHasChanged("P1MultiValue")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same flag mapping as P1MultiValue. None of the ten multi-value setters calls
    ''' CanWriteProperty.
    ''' </summary>
    Public Property P2MultiValue() As Boolean
        Get
            Return _p2MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not P2MultiValue.Equals(value) Then
                _p2MultiValue = If(value, "Y", String.Empty)
                PropertyHasChanged("P2MultiValue")
            End If
        End Set
    End Property

    Public Property P3MultiValue() As Boolean
        Get
            Return _p3MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not P3MultiValue.Equals(value) Then
                _p3MultiValue = If(value, "Y", String.Empty)
                PropertyHasChanged("P3MultiValue")
            End If
        End Set
    End Property

    Public Property P4MultiValue() As Boolean
        Get
            Return _p4MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not P4MultiValue.Equals(value) Then
                _p4MultiValue = If(value, "Y", String.Empty)
                PropertyHasChanged("P4MultiValue")
            End If
        End Set
    End Property

    Public Property P5MultiValue() As Boolean
        Get
            Return _p5MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not P5MultiValue.Equals(value) Then
                _p5MultiValue = If(value, "Y", String.Empty)
                PropertyHasChanged("P5MultiValue")
            End If
        End Set
    End Property

    Public Property P6MultiValue() As Boolean
        Get
            Return _p6MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not P6MultiValue.Equals(value) Then
                _p6MultiValue = If(value, "Y", String.Empty)
                PropertyHasChanged("P6MultiValue")
            End If
        End Set
    End Property

    Public Property P7MultiValue() As Boolean
        Get
            Return _p7MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not P7MultiValue.Equals(value) Then
                _p7MultiValue = If(value, "Y", String.Empty)
                PropertyHasChanged("P7MultiValue")
            End If
        End Set
    End Property

    Public Property P8MultiValue() As Boolean
        Get
            Return _p8MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not P8MultiValue.Equals(value) Then
                _p8MultiValue = If(value, "Y", String.Empty)
                PropertyHasChanged("P8MultiValue")
            End If
        End Set
    End Property

    Public Property P9MultiValue() As Boolean
        Get
            Return _p9MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not P9MultiValue.Equals(value) Then
                _p9MultiValue = If(value, "Y", String.Empty)
                PropertyHasChanged("P9MultiValue")
            End If
        End Set
    End Property

    Public Property P10MultiValue() As Boolean
        Get
            Return _p10MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not P10MultiValue.Equals(value) Then
                _p10MultiValue = If(value, "Y", String.Empty)
                PropertyHasChanged("P10MultiValue")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds the name from _template only. For example, template "Sales" gives "CMD_Sales", and an
    ''' empty template still gives "CMD_".
    ''' </summary>
    Public Function GetTemplateName() As String
        Return String.Format("CMD_{0}", _template)
    End Function

    Public Property NameRange() As String
        Get
            Return _nameRange
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NameRange", True)
            If value Is Nothing Then value = String.Empty
            If Not _nameRange.Equals(value) Then
                _nameRange = value
                PropertyHasChanged("NameRange")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Stored as text inside the compressed XML like the other settings. This class does not open
    ''' or test it.
    ''' </summary>
    Public Property DbConnection() As String
        Get
            Return _dbConnection
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DbConnection", True)
            If value Is Nothing Then value = String.Empty
            If Not _dbConnection.Equals(value) Then
                _dbConnection = value
                PropertyHasChanged("DbConnection")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Held as free text rather than as a "Y" flag like the PnMultiValue properties, so callers get
    ''' whatever string was saved.
    ''' </summary>
    Public Property RefreshAfterRunning() As String
        Get
            Return _refreshAfterRunning
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RefreshAfterRunning", True)
            If value Is Nothing Then value = String.Empty
            If Not _refreshAfterRunning.Equals(value) Then
                _refreshAfterRunning = value
                PropertyHasChanged("RefreshAfterRunning")
            End If
        End Set
    End Property
    Public Property MailProfile() As String
        Get
            Return _mailProfile
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MailProfile", True)
            If value Is Nothing Then value = String.Empty
            If Not _mailProfile.Equals(value) Then
                _mailProfile = value
                PropertyHasChanged("MailProfile")
            End If
        End Set
    End Property
    Public Property ButtonName() As String
        Get
            Return _buttonName
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ButtonName", True)
            If value Is Nothing Then value = String.Empty
            If Not _buttonName.Equals(value) Then
                _buttonName = value
                PropertyHasChanged("ButtonName")
            End If
        End Set
    End Property

    Public Property IconName() As String
        Get
            Return _iconName
        End Get
        Set(ByVal value As String)
            CanWriteProperty("IconName", True)
            If value Is Nothing Then value = String.Empty
            If Not _iconName.Equals(value) Then
                _iconName = value
                PropertyHasChanged("IconName")
            End If
        End Set
    End Property

    ''' <summary>
    ''' CSLA uses this value for the object's identity, its equality and its ToString. Both parts
    ''' are trimmed, so id " A " with sequence "1 " gives "A:1", the same form the "id:sequence"
    ''' factory methods accept.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}", _cmdId.Trim(), _cmdSequence.Trim())
    End Function


    ''' <summary>
    ''' Compares against any object whose ToString yields "id:sequence". Another CMD qualifies
    ''' because its ToString returns its GetIdValue. A Nothing argument throws at the ToString call.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim strIDObject As String = IDObject.ToString()
        Dim mc As MatchCollection
        ' The pattern matches the text before the first colon, then each segment that follows a
        ' colon. For example, "A:1" gives "A" and "1", and "A::1" gives "A", "" and "1", so the
        ' sequence read is empty. "A" alone gives a single match.
        mc = Regex.Matches(strIDObject, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim iDObjectCmdId As String = mc(0).Value.Trim()
        ' When the string has no colon there is no second match, and this index throws
        ' ArgumentOutOfRangeException. Segments after a second colon are ignored.
        Dim iDObjectCmdSequence As String = mc(1).Value.Trim()

        ' Ids are compared first, using VB's relational string operators, which follow the
        ' project's Option Compare setting. The sequence only breaks ties. For example, this "A:2"
        ' compared with "A:10" returns 1, because "2" sorts after "10" as text.
        If _cmdId.Trim < iDObjectCmdId Then
            Return -1
        ElseIf _cmdId.Trim > iDObjectCmdId Then
            Return 1
        Else
            If _cmdSequence.Trim < iDObjectCmdSequence Then
                Return -1
            ElseIf _cmdSequence.Trim > iDObjectCmdSequence Then
                Return 1
            Else
                Return 0
            End If
        End If

    End Function

#Region " Validation Rules "

    ''' <summary>
    ''' Checks that CmdContext holds a code accepted by CLSInfoList.ContainsCode, at priority 1.
    ''' AddBusinessRules calls this before attaching the schema-driven rules.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        ValidationRules.AddRule(AddressOf CLSInfoList.ContainsCode, "CmdContext", 1)
    End Sub

    ''' <summary>
    ''' Rules come from the ClassSchema(Of CMD) field list rather than from fixed property names.
    ''' Changing a field's Required flag, RegexPattern or category mapping in the schema therefore
    ''' changes validation here. CSLA runs lower priority numbers first: required checks at 0,
    ''' pattern and CmdContext checks at 1, live lookup checks at 2.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()

        Dim f As ClassField
        For Each f In ClassSchema(Of CMD)._fieldList
            ' StringRequired is attached under the name in f.FieldName. A setter's
            ' PropertyHasChanged call with that same name is what makes the rule run again after
            ' an edit.
            If f.Required Then
                ValidationRules.AddRule(AddressOf CommonRules.StringRequired, f.FieldName, 0)
            End If

            ' An empty or missing pattern adds no rule. A pattern that is present is checked by
            ' CommonRules.RegExMatch against that property's value.
            If Not String.IsNullOrEmpty(f.RegexPattern) Then
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(f.FieldName, f.RegexPattern), 1)
            End If
            'Validation business rules for those field should be linked to tables by real time checking
            Dim ci As CATMAPInfo = Nothing
            ' When CATMAPInfoList.ContainsCode accepts the schema field,
            ' LKUInfoList.ContainsLiveCode is added at priority 2, after the required and pattern
            ' checks for the same property.
            If CATMAPInfoList.ContainsCode(f, ci) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, f.FieldName, 2)
            End If
        Next


        ' The base call comes last, after all CMD-specific rules are registered.
        MyBase.AddBusinessRules()
    End Sub

#End Region

    ''' <summary>
    ''' Private, so objects come from the factory methods or the data portal. _DTB is read once
    ''' here, so an object keeps the business-entity code that was current when it was built, even
    ''' if the context changes before it is saved or deleted.
    ''' </summary>
    Private Sub New()
        ' require use of factory method 
        _DTB = velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' Builds an object directly, without the data portal. The key fields stay empty,
    ''' DataPortal_Create does not run and ValidationRules.CheckRules is not called, so broken rules
    ''' are not reported until a property changes.
    ''' </summary>
    Public Shared Function BlankCMD() As CMD
        Return New CMD
    End Function

    ''' <summary>
    ''' Refuses a key that already has a row. KeyDuplicated queries the table directly, and a match
    ''' throws a SecurityException carrying the NOACCESS text formatted with the CMD display name.
    ''' </summary>
    Public Shared Function NewCMD(ByVal pCmdId As String, ByVal pCmdSequence As String) As CMD
        If KeyDuplicated(pCmdId, pCmdSequence) Then Throw New SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr(STR_CMD)))

        ' DataPortal.Create calls DataPortal_Create, which is marked RunLocal. The new object is
        ' therefore built on the client with its key set and its rules checked.
        Return DataPortal.Create(Of CMD)(New Criteria(pCmdId, pCmdSequence))
    End Function

    ''' <summary>
    ''' Splits "id:sequence" with the same pattern as CompareTo. For example, "ABC :01" gives id
    ''' "ABC" and sequence "01". An ID without a colon throws when the second match is read.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As CMD
        Dim mc As MatchCollection
        mc = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        ' Only trailing blanks are removed here, while GetBO and CloneBO trim both ends. An ID
        ' such as " ABC:01" keeps its leading space on the way to NewCMD.
        Dim CmdId As String = mc(0).Value.TrimEnd()
        Dim CmdSequence As String = mc(1).Value.TrimEnd()
        Return NewCMD(CmdId, CmdSequence)
    End Function

    ''' <summary>
    ''' DataPortal.Fetch calls DataPortal_Fetch. When no row matches, the returned object keeps its
    ''' empty fields rather than raising an error from this code.
    ''' </summary>
    Public Shared Function GetCMD(ByVal pCmdId As String, ByVal pCmdSequence As String) As CMD
        Return DataPortal.Fetch(Of CMD)(New Criteria(pCmdId, pCmdSequence))
    End Function

    ''' <summary>
    ''' For example, "ABC : 01 " gives id "ABC" and sequence "01" after Trim, and GetCMD builds the
    ''' key from those two values.
    ''' </summary>
    Public Shared Function GetBO(ByVal ID As String) As CMD
        Dim mc As MatchCollection
        mc = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim CmdId As String = mc(0).Value.Trim()
        Dim CmdSequence As String = mc(1).Value.Trim()
        Return GetCMD(CmdId, CmdSequence)
    End Function

    ''' <summary>
    ''' Deletes by key without loading the row. DataPortal_Delete uses the _DTB of the instance the
    ''' data portal builds for the call, which the constructor takes from the context at that
    ''' moment.
    ''' </summary>
    Public Shared Sub DeleteCMD(ByVal pCmdId As String, ByVal pCmdSequence As String)
        DataPortal.Delete(New Criteria(pCmdId, pCmdSequence))
    End Sub

    ''' <summary>
    ''' Stops with a ValidationException when nothing has changed (NOTDIRTY) or when IsSavable is
    ''' False (INVALID with the CMD display name). MyBase.Save is reached only by an object that
    ''' passes both tests.
    ''' </summary>
    Public Overrides Function Save() As CMD
        If Not Me.IsDirty Then Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not Me.IsSavable Then Throw New ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr(STR_CMD)))
        ' ApplyEdit commits any open BeginEdit level first, so pending edits are included in what
        ' is written.
        Me.ApplyEdit()

        ' The cache is dropped before the save call, so it is invalidated even if MyBase.Save then
        ' fails. On the server, DataPortal_OnDataPortalInvokeComplete drops it again.
        CMDInfoList.InvalidateCache()
        ' MyBase.Save returns the saved object, and callers should continue with that result
        ' rather than with the instance they called Save on.
        Return MyBase.Save
    End Function

    ''' <summary>
    ''' Copies this object under a new key. Unlike NewCMD, it makes no KeyDuplicated check, so
    ''' saving a clone whose key already exists goes to the same InsertUpdate procedure as any other
    ''' save.
    ''' </summary>
    Public Function CloneCMD(ByVal pCmdId As String, ByVal pCmdSequence As String) As CMD
        Dim objDup As CMD
        ' MyBase.Clone gives a separate object holding this object's state. Only that copy
        ' receives the new key below.
        objDup = MyBase.Clone()
        objDup._cmdId = pCmdId
        objDup._cmdSequence = pCmdSequence

        ' MarkNew makes the next Save go through DataPortal_Insert rather than Update. ApplyEdit
        ' then closes any edit level carried over from the source.
        objDup.MarkNew()
        objDup.ApplyEdit()

        Return objDup
    End Function

#End Region

#Region " Csla DataPortal - Server side Data Access "

    ''' <summary>
    ''' Carries the key pair across the data portal, which is why it is Serializable. Create, Fetch
    ''' and Delete all receive it.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _cmdId As String = String.Empty
        Public _cmdSequence As String = String.Empty

        Public Sub New(ByVal pCmdId As String, ByVal pCmdSequence As String)
            _cmdId = pCmdId
            _cmdSequence = pCmdSequence
        End Sub

        ''' <summary>
        ''' Builds the KEY_FIELDS string with the same two SetSubData calls, in the same order, as
        ''' AddInsertParameters and KeyDuplicated. All three must stay in step, or Fetch and Delete
        ''' will not find the rows that saves wrote. AddInsertParameters also applies TrimEnd to its
        ''' result, while this key is used exactly as built.
        ''' </summary>
        Public Function MyKey() As String
            Dim key As String = String.Empty
            BusinessRules.ClassSchema(Of CMD).SetSubData("_cmdId", _cmdId, key)
            BusinessRules.ClassSchema(Of CMD).SetSubData("_cmdSequence", _cmdSequence, key)
            Return key
        End Function
    End Class

    ''' <summary>
    ''' RunLocal makes CSLA run this method where the call is made, without a server round trip. No
    ''' database access happens here.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _cmdId = criteria._cmdId
        _cmdSequence = criteria._cmdSequence
        ' Checking every rule straight away lets a new object report missing required values
        ' before any property is set.
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' Loads at most one row for the combination of _DTB, STR_CMD and key. If no row matches, every
    ''' field keeps its empty default and no exception is raised here.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)

        ' The ContextManager is released when the Using block ends, so the data context the query
        ' runs on is not held past this method.
        Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext

            ' The key is compared with criteria.MyKey exactly as built. The row's KEY_FIELDS value
            ' is trimmed only after it has been read.
            Dim _rfmsc = From _CMD In ctx.DataContext.velvatix_RFMSCs Where _CMD.VELVATIX_DB = _DTB AndAlso _CMD.VELVATIX_TB = STR_CMD AndAlso _CMD.KEY_FIELDS = criteria.MyKey Take 1
            ' The loop body runs at most once, because of Take 1 and the Exit For at its end.
            For Each _velvatix_xn In _rfmsc
                Dim key As String = _velvatix_xn.KEY_FIELDS.Trim
                ' The key fields are taken back from the stored key and trimmed, not copied from
                ' the criteria.
                _cmdId = BusinessRules.ClassSchema(Of CMD).GetSubData("_cmdId", key).Trim
                _cmdSequence = BusinessRules.ClassSchema(Of CMD).GetSubData("_cmdSequence", key).Trim
                ' _dag is assigned before the XML is decoded, so it is filled even when the XML
                ' part is empty or fails to parse.
                _dag = _velvatix_xn.LOOKUP.Trim

                ' PSM_DATA holds the text that Compressor.Compress produced in
                ' AddInsertParameters. An empty result leaves every XML-backed field at its
                ' default and ends the method at once.
                Dim scr As String = Compressor.Decompress(_velvatix_xn.PSM_DATA.Trim)
                If String.IsNullOrEmpty(scr) Then Exit Sub

                Try
                    ' Attributes are read by the same names AddInsertParameters writes, and the
                    ' order of the reads does not need to match the write order. A missing
                    ' attribute gives Nothing from the axis property, which is passed to DNz
                    ' together with String.Empty.
                    Dim xParm As XElement = XElement.Parse(scr)
                    _descriptn = StrUtilities.DNz(xParm.@_descriptn, String.Empty).Trim
                    _suspend = StrUtilities.DNz(xParm.@_suspend, String.Empty).Trim
                    _cmdContext = StrUtilities.DNz(xParm.@_cmdContext, String.Empty).Trim
                    _confirmation = StrUtilities.DNz(xParm.@_confirmation, String.Empty).Trim
                    _completeAck = StrUtilities.DNz(xParm.@_completeAck, String.Empty).Trim
                    _errorAck = StrUtilities.DNz(xParm.@_errorAck, String.Empty).Trim
                    _cmdText = StrUtilities.DNz(xParm.@_cmdText, String.Empty).Trim
                    _template = StrUtilities.DNz(xParm.@_template, String.Empty).Trim
                    _saveReport = StrUtilities.DNz(xParm.@_saveReport, String.Empty).Trim
                    _nameRange = StrUtilities.DNz(xParm.@_nameRange, String.Empty).Trim
                    _p1 = StrUtilities.DNz(xParm.@_p1, String.Empty).Trim
                    _lookupP1 = StrUtilities.DNz(xParm.@_lookupP1, String.Empty).Trim
                    _regexP1 = StrUtilities.DNz(xParm.@_regexP1, String.Empty).Trim
                    _p2 = StrUtilities.DNz(xParm.@_p2, String.Empty).Trim
                    _lookupP2 = StrUtilities.DNz(xParm.@_lookupP2, String.Empty).Trim
                    _regexP2 = StrUtilities.DNz(xParm.@_regexP2, String.Empty).Trim
                    _p3 = StrUtilities.DNz(xParm.@_p3, String.Empty).Trim
                    _lookupP3 = StrUtilities.DNz(xParm.@_lookupP3, String.Empty).Trim
                    _regexP3 = StrUtilities.DNz(xParm.@_regexP3, String.Empty).Trim
                    _p4 = StrUtilities.DNz(xParm.@_p4, String.Empty).Trim
                    _lookupP4 = StrUtilities.DNz(xParm.@_lookupP4, String.Empty).Trim
                    _regexP4 = StrUtilities.DNz(xParm.@_regexP4, String.Empty).Trim
                    _p5 = StrUtilities.DNz(xParm.@_p5, String.Empty).Trim
                    _lookupP5 = StrUtilities.DNz(xParm.@_lookupP5, String.Empty).Trim
                    _regexP5 = StrUtilities.DNz(xParm.@_regexP5, String.Empty).Trim
                    _p6 = StrUtilities.DNz(xParm.@_p6, String.Empty).Trim
                    _lookupP6 = StrUtilities.DNz(xParm.@_lookupP6, String.Empty).Trim
                    _regexP6 = StrUtilities.DNz(xParm.@_regexP6, String.Empty).Trim
                    _p7 = StrUtilities.DNz(xParm.@_p7, String.Empty).Trim
                    _lookupP7 = StrUtilities.DNz(xParm.@_lookupP7, String.Empty).Trim
                    _regexP7 = StrUtilities.DNz(xParm.@_regexP7, String.Empty).Trim
                    _p8 = StrUtilities.DNz(xParm.@_p8, String.Empty).Trim
                    _lookupP8 = StrUtilities.DNz(xParm.@_lookupP8, String.Empty).Trim
                    _regexP8 = StrUtilities.DNz(xParm.@_regexP8, String.Empty).Trim
                    _p9 = StrUtilities.DNz(xParm.@_p9, String.Empty).Trim
                    _lookupP9 = StrUtilities.DNz(xParm.@_lookupP9, String.Empty).Trim
                    _regexP9 = StrUtilities.DNz(xParm.@_regexP9, String.Empty).Trim
                    _p10 = StrUtilities.DNz(xParm.@_p10, String.Empty).Trim
                    _lookupP10 = StrUtilities.DNz(xParm.@_lookupP10, String.Empty).Trim
                    _regexP10 = StrUtilities.DNz(xParm.@_regexP10, String.Empty).Trim
                    _p1MultiValue = StrUtilities.DNz(xParm.@_p1MultiValue, String.Empty).Trim
                    _p2MultiValue = StrUtilities.DNz(xParm.@_p2MultiValue, String.Empty).Trim
                    _p3MultiValue = StrUtilities.DNz(xParm.@_p3MultiValue, String.Empty).Trim
                    _p4MultiValue = StrUtilities.DNz(xParm.@_p4MultiValue, String.Empty).Trim
                    _p5MultiValue = StrUtilities.DNz(xParm.@_p5MultiValue, String.Empty).Trim
                    _p6MultiValue = StrUtilities.DNz(xParm.@_p6MultiValue, String.Empty).Trim
                    _p7MultiValue = StrUtilities.DNz(xParm.@_p7MultiValue, String.Empty).Trim
                    _p8MultiValue = StrUtilities.DNz(xParm.@_p8MultiValue, String.Empty).Trim
                    _p9MultiValue = StrUtilities.DNz(xParm.@_p9MultiValue, String.Empty).Trim
                    _p10MultiValue = StrUtilities.DNz(xParm.@_p10MultiValue, String.Empty).Trim
                    _refreshAfterRunning = StrUtilities.DNz(xParm.@_refreshAfterRunning, String.Empty).Trim
                    _dbConnection = StrUtilities.DNz(xParm.@_dbConnection, String.Empty).Trim
                    _callingPoint = StrUtilities.DNz(xParm.@_callingPoint, String.Empty).Trim
                    _notes = StrUtilities.DNz(xParm.@_notes, String.Empty).Trim
                    _cmdGroup = StrUtilities.DNz(xParm.@_cmdGroup, String.Empty).Trim
                    _mailProfile = StrUtilities.DNz(xParm.@_mailProfile, String.Empty).Trim
                    _buttonName = StrUtilities.DNz(xParm.@_buttonName, String.Empty).Trim
                    _iconName = StrUtilities.DNz(xParm.@_iconName, String.Empty).Trim

                Catch ex As Exception
                    ' A parse or read failure is only logged, and the fetch still returns
                    ' normally. Fields assigned before the failure keep their new values, and the
                    ' later ones keep their defaults.
                    TextLogger.Log("Cannot parse script from DB")
                    TextLogger.Log(ex)
                End Try

                ' Only the first row is used, matching the Take 1 in the query.
                Exit For
            Next

        End Using

    End Sub


    ''' <summary>
    ''' Insert and Update send identical parameters to the same stored procedure,
    ''' velvatix_RFMSC_InsertUpdate. The two paths differ only in which CSLA override calls them.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using cn As ConnectionManager = ConnectionManager.GetManager

            Using cm As System.Data.SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "velvatix_RFMSC_InsertUpdate"
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Fills every parameter the InsertUpdate procedure receives: the business-entity code, the
    ''' STR_CMD table marker, the key, the LOOKUP value, the compressed XML and the update stamp.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As System.Data.SqlClient.SqlCommand)
        ' _DTB, not the live context value, selects the business-entity code. An object is
        ' therefore saved under the code it was created or fetched with.
        cm.Parameters.AddWithValue("@VELVATIX_DB", _DTB)
        cm.Parameters.AddWithValue("@VELVATIX_TB", STR_CMD)

        Dim key As String = String.Empty
        BusinessRules.ClassSchema(Of CMD).SetSubData("_cmdId", _cmdId, key)
        BusinessRules.ClassSchema(Of CMD).SetSubData("_cmdSequence", _cmdSequence, key)

        ' TrimEnd removes trailing blanks from the composed key before it is stored.
        cm.Parameters.AddWithValue("@KEY_FIELDS", key.TrimEnd)
        cm.Parameters.AddWithValue("@LOOKUP", _dag.Trim)

        'save content.
        Dim data As String
        Dim xDataOut As XElement
        ' Each attribute is named after its backing field and holds the trimmed value.
        ' DataPortal_Fetch reads them back by these names, so renaming only one side leaves that
        ' field empty after the next load.
        xDataOut = <cmd>
                       <%= New XAttribute("_descriptn", _descriptn.Trim) %>
                       <%= New XAttribute("_suspend", _suspend.Trim) %>
                       <%= New XAttribute("_cmdContext", _cmdContext.Trim) %>
                       <%= New XAttribute("_confirmation", _confirmation.Trim) %>
                       <%= New XAttribute("_completeAck", _completeAck.Trim) %>
                       <%= New XAttribute("_errorAck", _errorAck.Trim) %>
                       <%= New XAttribute("_cmdText", _cmdText.Trim) %>
                       <%= New XAttribute("_template", _template.Trim) %>
                       <%= New XAttribute("_saveReport", _saveReport.Trim) %>
                       <%= New XAttribute("_nameRange", _nameRange.Trim) %>
                       <%= New XAttribute("_p1", _p1.Trim) %>
                       <%= New XAttribute("_lookupP1", _lookupP1.Trim) %>
                       <%= New XAttribute("_regexP1", _regexP1.Trim) %>
                       <%= New XAttribute("_p1MultiValue", _p1MultiValue.Trim) %>
                       <%= New XAttribute("_p2", _p2.Trim) %>
                       <%= New XAttribute("_lookupP2", _lookupP2.Trim) %>
                       <%= New XAttribute("_regexP2", _regexP2.Trim) %>
                       <%= New XAttribute("_p2MultiValue", _p2MultiValue.Trim) %>
                       <%= New XAttribute("_p3", _p3.Trim) %>
                       <%= New XAttribute("_lookupP3", _lookupP3.Trim) %>
                       <%= New XAttribute("_regexP3", _regexP3.Trim) %>
                       <%= New XAttribute("_p3MultiValue", _p3MultiValue.Trim) %>
                       <%= New XAttribute("_p4", _p4.Trim) %>
                       <%= New XAttribute("_lookupP4", _lookupP4.Trim) %>
                       <%= New XAttribute("_regexP4", _regexP4.Trim) %>
                       <%= New XAttribute("_p4MultiValue", _p4MultiValue.Trim) %>
                       <%= New XAttribute("_p5", _p5.Trim) %>
                       <%= New XAttribute("_lookupP5", _lookupP5.Trim) %>
                       <%= New XAttribute("_regexP5", _regexP5.Trim) %>
                       <%= New XAttribute("_p5MultiValue", _p5MultiValue.Trim) %>
                       <%= New XAttribute("_p6", _p6.Trim) %>
                       <%= New XAttribute("_lookupP6", _lookupP6.Trim) %>
                       <%= New XAttribute("_regexP6", _regexP6.Trim) %>
                       <%= New XAttribute("_p6MultiValue", _p6MultiValue.Trim) %>
                       <%= New XAttribute("_p7", _p7.Trim) %>
                       <%= New XAttribute("_lookupP7", _lookupP7.Trim) %>
                       <%= New XAttribute("_regexP7", _regexP7.Trim) %>
                       <%= New XAttribute("_p7MultiValue", _p7MultiValue.Trim) %>
                       <%= New XAttribute("_p8", _p8.Trim) %>
                       <%= New XAttribute("_lookupP8", _lookupP8.Trim) %>
                       <%= New XAttribute("_regexP8", _regexP8.Trim) %>
                       <%= New XAttribute("_p8MultiValue", _p8MultiValue.Trim) %>
                       <%= New XAttribute("_p9", _p9.Trim) %>
                       <%= New XAttribute("_lookupP9", _lookupP9.Trim) %>
                       <%= New XAttribute("_regexP9", _regexP9.Trim) %>
                       <%= New XAttribute("_p9MultiValue", _p9MultiValue.Trim) %>
                       <%= New XAttribute("_p10", _p10.Trim) %>
                       <%= New XAttribute("_lookupP10", _lookupP10.Trim) %>
                       <%= New XAttribute("_regexP10", _regexP10.Trim) %>
                       <%= New XAttribute("_p10MultiValue", _p10MultiValue.Trim) %>
                       <%= New XAttribute("_dbConnection", _dbConnection.Trim) %>
                       <%= New XAttribute("_refreshAfterRunning", _refreshAfterRunning.Trim) %>
                       <%= New XAttribute("_callingPoint", _callingPoint.Trim) %>
                       <%= New XAttribute("_notes", _notes.Trim) %>
                       <%= New XAttribute("_cmdGroup", _cmdGroup.Trim) %>
                       <%= New XAttribute("_mailProfile", _mailProfile.Trim) %>
                       <%= New XAttribute("_buttonName", _buttonName.Trim) %>
                       <%= New XAttribute("_iconName", _iconName.Trim) %>
                   </cmd>

        ' The XML text is compressed before it goes to PSM_DATA, and DataPortal_Fetch applies
        ' Compressor.Decompress before parsing it.
        data = Compressor.Compress(xDataOut.ToString)
        cm.Parameters.AddWithValue("@PSM_DATA", data)
        ' @UPDATED is filled from the current local time through ToSunDate on every insert and
        ' update.
        cm.Parameters.AddWithValue("@UPDATED", Now.ToSunDate)
    End Sub

    ''' <summary>
    ''' Same body as DataPortal_Insert. CSLA calls this override for a dirty object that is not new.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        Using cn As ConnectionManager = ConnectionManager.GetManager

            Using cm As System.Data.SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "velvatix_RFMSC_InsertUpdate"
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Deletes by the object's current key and its own _DTB.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_cmdId, _cmdSequence))
    End Sub

    ''' <summary>
    ''' Deletes through parameterized SQL text rather than the stored procedure used for saves. The
    ''' three WHERE values match the row Fetch would load, and a key with no row runs without error
    ''' from this code.
    ''' </summary>
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)

        Using cn As ConnectionManager = ConnectionManager.GetManager

            Using cm As System.Data.SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                cm.CommandText = "DELETE velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB=@VELVATIX_TB AND KEY_FIELDS=@KEY_FIELDS"
                cm.Parameters.AddWithValue("@VELVATIX_DB", _DTB)
                cm.Parameters.AddWithValue("@VELVATIX_TB", STR_CMD)
                cm.Parameters.AddWithValue("@KEY_FIELDS", criteria.MyKey)
                cm.ExecuteNonQuery()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' CSLA calls this after each data portal operation, fetches included. Only the server-side
    ''' cache is dropped here, while Save drops the cache on the side that calls it.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            CMDInfoList.InvalidateCache()
        End If
    End Sub

    ''' <summary>
    ''' Answers from the cached CMDInfoList rather than the table, so the answer can lag behind the
    ''' table until the cache is invalidated. KeyDuplicated queries the table itself.
    ''' </summary>
    Public Shared Function Exists(ByVal ID As String) As Boolean
        Dim info As CMDInfo = Nothing
        Return CMDInfoList.ContainsID(ID, info)
    End Function

    ''' <summary>
    ''' Builds the key the same way as Criteria.MyKey and counts the matching rows for the current
    ''' business-entity code. Any count above zero means the key is taken.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pCmdId As String, ByVal pCmdSequence As String) As Boolean
        Dim key As String = String.Empty
        BusinessRules.ClassSchema(Of CMD).SetSubData("_cmdId", pCmdId, key)
        BusinessRules.ClassSchema(Of CMD).SetSubData("_cmdSequence", pCmdSequence, key)

        ' Values are placed in the SQL text with each single quote doubled. The business-entity
        ' code is read from velvatixContext at call time, not from an object's _DTB.
        Dim sql As String = <SqlText>SELECT COUNT(*) FROM velvatix_RFMSC WHERE VELVATIX_DB='<%= Replace(velvatixContext.CurrentBECode(), "'", "''") %>' AND VELVATIX_TB='<%= STR_CMD %>' AND KEY_FIELDS='<%= Replace(key, "'", "''") %>'</SqlText>.Value
        Return SQLCommander.GetScalarInteger(sql, "") > 0
    End Function

    ''' <summary>
    ''' Splits newId with the same pattern as GetBO and trims both parts. For example, "B:2" clones
    ''' this object as id B with sequence 2. Without a colon the second match is missing and reading
    ''' it throws.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Dim mc As MatchCollection
        mc = Regex.Matches(newId, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim newIdCmdId As String = mc(0).Value.Trim()
        Dim newIdCmdSequence As String = mc(1).Value.Trim()
        Return CloneCMD(newIdCmdId, newIdCmdSequence)
    End Function

    ''' <summary>
    ''' Ignores the current instance and loads the object for id through the shared GetBO.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return CMD.GetBO(id)
    End Function

    ''' <summary>
    ''' Starts from StandardReferenceCommands and appends three command names after them, so these
    ''' three always come last in the returned array.
    ''' </summary>
    Function myCommands() As String() Implements IGenPartObject.myCommands
        Dim list As List(Of String) = StandardReferenceCommands.ToList
        list.Add("Seperator")
        list.Add("Design")
        list.Add("ReportAudit")
        Return list.ToArray
    End Function

    ''' <summary>
    ''' Returns the namespace-qualified type name of CMD.
    ''' </summary>
    Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(CMD).ToString
    End Function

    ''' <summary>
    ''' Applies Leaf to the same full type name that myFullName returns.
    ''' </summary>
    Function myName() As String Implements IGenPartObject.myName
        Return GetType(CMD).ToString.Leaf
    End Function

    ''' <summary>
    ''' Returns the cached list that Save and the server-side data portal hook invalidate.
    ''' </summary>
    Function myQueryList() As IList Implements IGenPartObject.myQueryList
        Return CMDInfoList.GetCMDInfoList
    End Function

#End Region

End Class

Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace RE

''' <summary>
''' Child object for one event of a property (viewing, offer, closing ...), loaded and saved
''' through its parent PRO's PREs list. AutoId identifies it; every key is scoped by DTB and SITE.
''' </summary>
<Serializable()> _
Public Class PRE
    Inherits TextFieldsBase(Of PRE)

    ''' <summary>
    ''' Business entity and site are taken from the current context in the constructor, never from a
    ''' fetched row. Insert and DeleteSelf both send them as key parts.
    ''' </summary>
    Private _DTB As String = String.Empty
    Private _SITE As String = String.Empty
    Friend _autoId As Int32
    Private _propertyId As String = String.Empty
    Private _eventType As EventType
    Private _eventNo As Int32
    Private _subject As String = String.Empty
    ''' <summary>
    ''' The two dates and the offer are exposed to callers only as text through their Text members.
    ''' Fetch fills them from the row, and Insert sends DBValueTime or Float.
    ''' </summary>
    Private _startDate As SmartDate
    Private _endDate As SmartDate
    Private _agent As String = String.Empty
    Private _customer As String = String.Empty
    Private _offer As SmartFloat
    Private _offerAccepted As String = String.Empty
    Private _closingType As String = String.Empty
    Private _notes As String = String.Empty
    Private _conditions As String = String.Empty

#Region " Properties "

    ''' <summary>
    ''' Marks AutoId as the data object's primary key and not an identity column, for components
    ''' that read DataObjectField metadata.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property AutoId() As Int32
        Get
            Return _autoId
        End Get
    End Property

    Public Property PropertyId() As String
        Get
            Return _propertyId
        End Get
        Set(ByVal value As String)
            SetText(_propertyId, value, "PropertyId")
        End Set
    End Property

    Public Property EventType() As EventType
        Get
            Return _eventType
        End Get
        Set(ByVal value As EventType)
            ' The change is raised only when the value really differs, so assigning the current
            ' type again raises no notification.
            If Not _eventType.Equals(value) Then
                _eventType = value
                PropertyHasChanged("EventType")
            End If
        End Set
    End Property

    Public Property EventNo() As Int32
        Get
            Return _eventNo
        End Get
        Set(ByVal value As Int32)
            If _eventNo <> value Then
                _eventNo = value
                PropertyHasChanged("EventNo")
            End If
        End Set
    End Property

    Public Property Subject() As String
        Get
            Return _subject
        End Get
        Set(ByVal value As String)
            SetText(_subject, value, "Subject")
        End Set
    End Property

    Public Property StartDate() As String
        Get
            Return _startDate.Text
        End Get
        Set(ByVal value As String)
            ' A Nothing value is compared as empty text, but the Text member still receives the
            ' value as given. EndDate and Offer follow the same pattern.
            If Not _startDate.Equals(If(value, String.Empty)) Then
                _startDate.Text = value
                PropertyHasChanged("StartDate")
            End If
        End Set
    End Property

    Public Property EndDate() As String
        Get
            Return _endDate.Text
        End Get
        Set(ByVal value As String)
            If Not _endDate.Equals(If(value, String.Empty)) Then
                _endDate.Text = value
                PropertyHasChanged("EndDate")
            End If
        End Set
    End Property

    Public Property Agent() As String
        Get
            Return _agent
        End Get
        Set(ByVal value As String)
            SetText(_agent, value, "Agent")
        End Set
    End Property

    Public Property Customer() As String
        Get
            Return _customer
        End Get
        Set(ByVal value As String)
            SetText(_customer, value, "Customer")
        End Set
    End Property

    Public Property Offer() As String
        Get
            Return _offer.Text
        End Get
        Set(ByVal value As String)
            If Not _offer.Equals(If(value, String.Empty)) Then
                _offer.Text = value
                PropertyHasChanged("Offer")
            End If
        End Set
    End Property

    ''' <summary>"Y" when the offer was accepted.</summary>
    Public Property OfferAccepted() As String
        Get
            Return _offerAccepted
        End Get
        Set(ByVal value As String)
            SetText(_offerAccepted, value, "OfferAccepted")
        End Set
    End Property

    Public Property ClosingType() As String
        Get
            Return _closingType
        End Get
        Set(ByVal value As String)
            SetText(_closingType, value, "ClosingType")
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return _notes
        End Get
        Set(ByVal value As String)
            SetText(_notes, value, "Notes")
        End Set
    End Property

    Public Property Conditions() As String
        Get
            Return _conditions
        End Get
        Set(ByVal value As String)
            SetText(_conditions, value, "Conditions")
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Events built by NewPRE all give 0 here, since only Fetch and GetBO assign the id.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _autoId
    End Function

#Region " Factory Methods "

    ''' <summary>
    ''' Builds an unsaved child event of the given type; every other field keeps its initial value.
    ''' </summary>
    Friend Shared Function NewPRE(ByVal pEventType As EventType) As PRE
        Return New PRE With {._eventType = pEventType}
    End Function

    ''' <summary>
    ''' Nothing is stored as empty text, because Insert calls Trim on the property id.
    ''' </summary>
    Friend Shared Function NewPRE(ByVal pPropertyId As String) As PRE
        Return New PRE With {._propertyId = If(pPropertyId, String.Empty)}
    End Function

    ''' <summary>
    ''' Loads a row into a new event, which Fetch marks old. Rules are checked unless the caller
    ''' suppresses them, as GetBO does.
    ''' </summary>
    Friend Shared Function GetPRE(ByVal row As velvatix_REM_PROPERTY_EVENT, Optional ByVal SuppressValidation As Boolean = False) As PRE
        Dim ev As New PRE
        ev.Fetch(row)
        If Not SuppressValidation Then ev.ValidationRules.CheckRules()
        Return ev
    End Function

    ''' <summary>The stored event with this id (the id as GetIdValue gives it), or a new one when none matches.</summary>
    Public Shared Function GetBO(ByVal ID As String) As PRE
        ' ID must not be Nothing, since it is trimmed first. CInt rounds the parsed number to the
        ' nearest integer, with halves going to even, so a parsed 2.5 becomes 2.
        Dim autoId As Integer = CInt(SmartFloat.StringToFloat(ID.Trim))
        ' The query is limited to the current context's business entity and site, so an AutoId
        ' stored only under another site finds nothing. The first match returns from inside the
        ' loop, and Using disposes the context on that return.
        Using ctx = ContextManager(Of REDataContext).GetDataContext
            For Each row In From r In ctx.DataContext.velvatix_REM_PROPERTY_EVENTs _
                            Where r.DTB = velvatixContext.CurrentBECode AndAlso r.SITE = velvatixContext.MySite AndAlso r.AUTO_ID = autoId
                Return GetPRE(row, True)
            Next
        End Using
        ' With no match Fetch is never called, so this event is not marked old and carries the
        ' requested id into a later Insert.
        Return New PRE With {._autoId = autoId}
    End Function

    ''' <summary>
    ''' Private, so events come only from the factory methods here; the context values are read
    ''' once, at construction.
    ''' </summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
        _SITE = velvatixContext.MySite
        MarkAsChild()
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>Same columns and trimming as PREInfo.</summary>
    Private Sub Fetch(ByVal row As velvatix_REM_PROPERTY_EVENT)
        ' Fields are written directly rather than through the property setters, so loading raises
        ' no change notifications. Nullable columns fall back to empty text or zero.
        _autoId = row.AUTO_ID
        _propertyId = If(row.PROPERTY_ID, String.Empty).Trim
        _eventType = If(row.EVENT_TYPE, 0)
        _eventNo = If(row.EVENT_NO, 0)
        _subject = If(row.SUBJECT, String.Empty).Trim
        _startDate = New SmartDate(row.START_DATE)
        _endDate = New SmartDate(row.END_DATE)
        _agent = If(row.AGENT, String.Empty).Trim
        _customer = If(row.CUSTOMER, String.Empty).Trim
        _offer.Float = If(row.OFFER, 0D)
        _offerAccepted = If(row.OFFER_ACCEPTED, String.Empty).Trim
        _closingType = If(row.CLOSING_TYPE, String.Empty).Trim
        _notes = If(row.NOTES, String.Empty).Trim
        _conditions = If(row.CONDITIONS, String.Empty).Trim
        ' Called only after every field is set, so the event counts as an existing row for
        ' DeleteSelf's IsNew check.
        MarkOld()
    End Sub

    ''' <summary>Insert and update go through one procedure keyed by DTB, SITE and AutoId.</summary>
    Friend Sub Insert(ByVal cn As SqlConnection)
        ' A clean event sends nothing, and the same check applies when Update calls in here.
        If Not IsDirty Then Exit Sub
        Using cm As SqlCommand = cn.CreateSQLCommand
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_PRE_InsertUpdate"
            cm.Parameters.AddWithValue("@DTB", _DTB)
            cm.Parameters.AddWithValue("@SITE", _SITE)
            cm.Parameters.AddWithValue("@AUTO_ID", _autoId)
            ' Text fields are trimmed on the way out, just as Fetch trims them on the way in.
            cm.Parameters.AddWithValue("@PROPERTY_ID", _propertyId.Trim)
            ' The enum is sent as its integer value, the same form ToXMLRow writes.
            cm.Parameters.AddWithValue("@EVENT_TYPE", CInt(_eventType))
            cm.Parameters.AddWithValue("@EVENT_NO", _eventNo)
            cm.Parameters.AddWithValue("@SUBJECT", _subject.Trim)
            cm.Parameters.AddWithValue("@START_DATE", _startDate.DBValueTime)
            cm.Parameters.AddWithValue("@END_DATE", _endDate.DBValueTime)
            cm.Parameters.AddWithValue("@AGENT", _agent.Trim)
            cm.Parameters.AddWithValue("@CUSTOMER", _customer.Trim)
            cm.Parameters.AddWithValue("@OFFER", _offer.Float)
            cm.Parameters.AddWithValue("@OFFER_ACCEPTED", _offerAccepted.Trim)
            cm.Parameters.AddWithValue("@CLOSING_TYPE", _closingType.Trim)
            cm.Parameters.AddWithValue("@NOTES", _notes.Trim)
            cm.Parameters.AddWithValue("@CONDITIONS", _conditions.Trim)
            cm.ExecuteNonQuery()
        End Using
        ' Reached only when the command succeeds; if ExecuteNonQuery throws, the event keeps its
        ' current state and can be saved again.
        MarkOld()
    End Sub

    ''' <summary>
    ''' Shares Insert's dirty check and procedure, so the parent may call either method.
    ''' </summary>
    Friend Sub Update(ByVal cn As SqlConnection)
        Insert(cn)
    End Sub

    ''' <summary>A new event has no row; a deleted one counts as new again.</summary>
    Friend Sub DeleteSelf(ByVal cn As SqlConnection)
        If IsNew Then Exit Sub
        Using cm As SqlCommand = cn.CreateSQLCommand
            ' A plain text command keyed by the same three values that the save procedure
            ' receives.
            cm.CommandText = "DELETE FROM velvatix_REM_PROPERTY_EVENT WHERE DTB=@DTB AND SITE=@SITE AND AUTO_ID=@AUTO_ID"
            cm.Parameters.AddWithValue("@DTB", _DTB)
            cm.Parameters.AddWithValue("@SITE", _SITE)
            cm.Parameters.AddWithValue("@AUTO_ID", _autoId)
            cm.ExecuteNonQuery()
        End Using
        MarkNew()
    End Sub

    ''' <summary>The event as one element, read back by PRO.NewPRO.</summary>
    Friend Function ToXMLRow() As XElement
        ' Attributes come from the public properties, so the dates and offer are written as their
        ' text and the event type as an integer.
        Return <PRE AutoId=<%= AutoId %>
                   PropertyId=<%= PropertyId %>
                   EventType=<%= CInt(EventType) %>
                   EventNo=<%= EventNo %>
                   Subject=<%= Subject %>
                   StartDate=<%= StartDate %>
                   EndDate=<%= EndDate %>
                   Agent=<%= Agent %>
                   Customer=<%= Customer %>
                   Offer=<%= Offer %>
                   OfferAccepted=<%= OfferAccepted %>
                   ClosingType=<%= ClosingType %>
                   Notes=<%= Notes %>
                   Conditions=<%= Conditions %>
               />
    End Function

#End Region

End Class

End Namespace

' Maps one row of the dbo.velvatix_HR_EMPL_SOCIAL_NETWORK table to an object for LINQ to SQL, with
' each column kept in a private field and exposed through a property. A row is identified by the
' pair DTB and LINE_NO. EMPL_CODE ties the row to an employee, and REL_EMPL_CODE holds a second
' employee code. Every setter first compares the incoming value with the field. Only when they
' differ does it raise PropertyChanging, store the value and raise PropertyChanged with the
' column's name, so a tracking DataContext and any bound view see each real edit exactly once.
' Lengths and non-null rules exist only in the Column attributes: the setters accept any string,
' and the database enforces those limits when the row is saved.
Imports Csla
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Data.Linq
Imports System.Data.Linq.Mapping

''' <summary>
''' The class name differs from the table name, and only the Table attribute decides which table the
''' generated SQL uses.
''' </summary>
<Table(Name:="dbo.velvatix_HR_EMPL_SOCIAL_NETWORK")> _
Public Class velvatix_HR_ESN
    Implements INotifyPropertyChanging, INotifyPropertyChanged

    Private _DTB As String
    ''' <summary>
    ''' First half of the composite key with LINE_NO. Char(3) values are space-padded by the
    ''' database, so a value read back may be longer than the one that was assigned.
    ''' </summary>
    <Column(Storage:="_DTB", DbType:="Char(3) NOT NULL", CanBeNull:=False, IsPrimaryKey:=True)> _
    Public Property DTB() As String
        Get
            Return Me._DTB
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._DTB, value) = False) Then
                Me.SendPropertyChanging()
                Me._DTB = value
                Me.SendPropertyChanged("DTB")
            End If
        End Set
    End Property

    Private _LINE_NO As Integer
    ''' <summary>
    ''' LINE_NO completes the key, so two rows for the same DTB must differ here. The class does not
    ''' assign it, so whoever creates a row must supply a value that is not already taken.
    ''' </summary>
    <Column(Storage:="_LINE_NO", DbType:="Int NOT NULL", IsPrimaryKey:=True)> _
    Public Property LINE_NO() As Integer
        Get
            Return Me._LINE_NO
        End Get
        Set(ByVal value As Integer)
            If ((Me._LINE_NO = value) = False) Then
                Me.SendPropertyChanging()
                Me._LINE_NO = value
                Me.SendPropertyChanged("LINE_NO")
            End If
        End Set
    End Property

    Private _EMPL_CODE As String
    ''' <summary>
    ''' EMPL_CODE is not part of the key, so the same employee may appear on many rows, each with
    ''' its own LINE_NO.
    ''' </summary>
    <Column(Storage:="_EMPL_CODE", DbType:="Char(15) NOT NULL", CanBeNull:=False)> _
    Public Property EMPL_CODE() As String
        Get
            Return Me._EMPL_CODE
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._EMPL_CODE, value) = False) Then
                Me.SendPropertyChanging()
                Me._EMPL_CODE = value
                Me.SendPropertyChanged("EMPL_CODE")
            End If
        End Set
    End Property

    Private _CNT_TYPE As String
    ''' <summary>
    ''' CNT_TYPE is free text limited to 20 characters by the column; the class does not restrict it
    ''' to any fixed set of values.
    ''' </summary>
    <Column(Storage:="_CNT_TYPE", DbType:="NVarChar(20) NOT NULL", CanBeNull:=False)> _
    Public Property CNT_TYPE() As String
        Get
            Return Me._CNT_TYPE
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._CNT_TYPE, value) = False) Then
                Me.SendPropertyChanging()
                Me._CNT_TYPE = value
                Me.SendPropertyChanged("CNT_TYPE")
            End If
        End Set
    End Property

    Private _CONTACT_ID As String
    <Column(Storage:="_CONTACT_ID", DbType:="Char(15) NOT NULL", CanBeNull:=False)> _
    Public Property CONTACT_ID() As String
        Get
            Return Me._CONTACT_ID
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._CONTACT_ID, value) = False) Then
                Me.SendPropertyChanging()
                Me._CONTACT_ID = value
                Me.SendPropertyChanged("CONTACT_ID")
            End If
        End Set
    End Property

    Private _CONTACT_NAME As String
    ''' <summary>
    ''' CONTACT_NAME and NICK_NAME are each limited to 30 characters, and OCCUPATION to 50. A longer
    ''' string is stored in the field without complaint and fails only when the row is submitted.
    ''' </summary>
    <Column(Storage:="_CONTACT_NAME", DbType:="NVarChar(30) NOT NULL", CanBeNull:=False)> _
    Public Property CONTACT_NAME() As String
        Get
            Return Me._CONTACT_NAME
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._CONTACT_NAME, value) = False) Then
                Me.SendPropertyChanging()
                Me._CONTACT_NAME = value
                Me.SendPropertyChanged("CONTACT_NAME")
            End If
        End Set
    End Property

    Private _NICK_NAME As String
    <Column(Storage:="_NICK_NAME", DbType:="NVarChar(30) NOT NULL", CanBeNull:=False)> _
    Public Property NICK_NAME() As String
        Get
            Return Me._NICK_NAME
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._NICK_NAME, value) = False) Then
                Me.SendPropertyChanging()
                Me._NICK_NAME = value
                Me.SendPropertyChanged("NICK_NAME")
            End If
        End Set
    End Property

    Private _OCCUPATION As String
    <Column(Storage:="_OCCUPATION", DbType:="NVarChar(50) NOT NULL", CanBeNull:=False)> _
    Public Property OCCUPATION() As String
        Get
            Return Me._OCCUPATION
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._OCCUPATION, value) = False) Then
                Me.SendPropertyChanging()
                Me._OCCUPATION = value
                Me.SendPropertyChanged("OCCUPATION")
            End If
        End Set
    End Property

    Private _ADDRESS As String
    ''' <summary>
    ''' ADDRESS takes up to 200 characters, and WEB and EMAIL up to 100 each; none of these is
    ''' format-checked here.
    ''' </summary>
    <Column(Storage:="_ADDRESS", DbType:="NVarChar(200) NOT NULL", CanBeNull:=False)> _
    Public Property ADDRESS() As String
        Get
            Return Me._ADDRESS
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._ADDRESS, value) = False) Then
                Me.SendPropertyChanging()
                Me._ADDRESS = value
                Me.SendPropertyChanged("ADDRESS")
            End If
        End Set
    End Property

    Private _PHONE1 As String
    <Column(Storage:="_PHONE1", DbType:="NVarChar(50) NOT NULL", CanBeNull:=False)> _
    Public Property PHONE1() As String
        Get
            Return Me._PHONE1
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._PHONE1, value) = False) Then
                Me.SendPropertyChanging()
                Me._PHONE1 = value
                Me.SendPropertyChanged("PHONE1")
            End If
        End Set
    End Property

    Private _WEB As String
    <Column(Storage:="_WEB", DbType:="NVarChar(100) NOT NULL", CanBeNull:=False)> _
    Public Property WEB() As String
        Get
            Return Me._WEB
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._WEB, value) = False) Then
                Me.SendPropertyChanging()
                Me._WEB = value
                Me.SendPropertyChanged("WEB")
            End If
        End Set
    End Property

    Private _EMAIL As String
    <Column(Storage:="_EMAIL", DbType:="NVarChar(100) NOT NULL", CanBeNull:=False)> _
    Public Property EMAIL() As String
        Get
            Return Me._EMAIL
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._EMAIL, value) = False) Then
                Me.SendPropertyChanging()
                Me._EMAIL = value
                Me.SendPropertyChanged("EMAIL")
            End If
        End Set
    End Property

    Private _IM As String
    <Column(Storage:="_IM", DbType:="NVarChar(50) NOT NULL", CanBeNull:=False)> _
    Public Property IM() As String
        Get
            Return Me._IM
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._IM, value) = False) Then
                Me.SendPropertyChanging()
                Me._IM = value
                Me.SendPropertyChanged("IM")
            End If
        End Set
    End Property

    Private _DOB As Integer
    ''' <summary>
    ''' DOB is an integer column, so any Integer is accepted, including zero or negative values, and
    ''' no date rules are applied.
    ''' </summary>
    <Column(Storage:="_DOB", DbType:="Int NOT NULL")> _
    Public Property DOB() As Integer
        Get
            Return Me._DOB
        End Get
        Set(ByVal value As Integer)
            If ((Me._DOB = value) = False) Then
                Me.SendPropertyChanging()
                Me._DOB = value
                Me.SendPropertyChanged("DOB")
            End If
        End Set
    End Property

    Private _ALIVE As String
    ''' <summary>
    ''' ALIVE is a one-character code whose allowed values are not defined anywhere in this class.
    ''' </summary>
    <Column(Storage:="_ALIVE", DbType:="Char(1) NOT NULL")> _
    Public Property ALIVE() As String
        Get
            Return Me._ALIVE
        End Get
        Set(ByVal value As String)
            ' This setter uses the VB = operator rather than String.Equals. Under VB string
            ' comparison, Nothing and "" compare equal, so moving between them raises no events
            ' and leaves the field unchanged, while the other string setters would treat that as a
            ' change.
            If ((Me._ALIVE = value) = False) Then
                Me.SendPropertyChanging()
                Me._ALIVE = value
                Me.SendPropertyChanged("ALIVE")
            End If
        End Set
    End Property

    Private _IS_EMERGENCY As String
    ''' <summary>
    ''' IS_EMERGENCY is another one-character code, compared the same way as ALIVE, so a change
    ''' between Nothing and "" is likewise not recorded.
    ''' </summary>
    <Column(Storage:="_IS_EMERGENCY", DbType:="Char(1) NOT NULL")> _
    Public Property IS_EMERGENCY() As String
        Get
            Return Me._IS_EMERGENCY
        End Get
        Set(ByVal value As String)
            If ((Me._IS_EMERGENCY = value) = False) Then
                Me.SendPropertyChanging()
                Me._IS_EMERGENCY = value
                Me.SendPropertyChanged("IS_EMERGENCY")
            End If
        End Set
    End Property

    Private _REL_EMPL_CODE As String
    ''' <summary>
    ''' REL_EMPL_CODE has the same Char(15) shape as EMPL_CODE, but nothing here checks that it
    ''' names an existing employee or differs from EMPL_CODE.
    ''' </summary>
    <Column(Storage:="_REL_EMPL_CODE", DbType:="Char(15) NOT NULL", CanBeNull:=False)> _
    Public Property REL_EMPL_CODE() As String
        Get
            Return Me._REL_EMPL_CODE
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._REL_EMPL_CODE, value) = False) Then
                Me.SendPropertyChanging()
                Me._REL_EMPL_CODE = value
                Me.SendPropertyChanged("REL_EMPL_CODE")
            End If
        End Set
    End Property

    Private _NOTES As String
    ''' <summary>
    ''' NOTES, like the other NOT NULL text columns, must be given a string before saving. A new
    ''' object starts with Nothing in every string field, which the NOT NULL columns reject when the
    ''' row is written.
    ''' </summary>
    <Column(Storage:="_NOTES", DbType:="NVarChar(200) NOT NULL", CanBeNull:=False)> _
    Public Property NOTES() As String
        Get
            Return Me._NOTES
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._NOTES, value) = False) Then
                Me.SendPropertyChanging()
                Me._NOTES = value
                Me.SendPropertyChanged("NOTES")
            End If
        End Set
    End Property

    Private _UPDATED As Integer
    ''' <summary>
    ''' UPDATED and UPDATED_BY are ordinary properties; this class never fills them in itself, so
    ''' the code that saves a row has to set them.
    ''' </summary>
    <Column(Storage:="_UPDATED", DbType:="Int NOT NULL")> _
    Public Property UPDATED() As Integer
        Get
            Return Me._UPDATED
        End Get
        Set(ByVal value As Integer)
            If ((Me._UPDATED = value) = False) Then
                Me.SendPropertyChanging()
                Me._UPDATED = value
                Me.SendPropertyChanged("UPDATED")
            End If
        End Set
    End Property

    Private _UPDATED_BY As String
    ''' <summary>
    ''' UPDATED_BY is limited to five characters by its column, and its value is padded to that
    ''' width when read back.
    ''' </summary>
    <Column(Storage:="_UPDATED_BY", DbType:="Char(5) NOT NULL", CanBeNull:=False)> _
    Public Property UPDATED_BY() As String
        Get
            Return Me._UPDATED_BY
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._UPDATED_BY, value) = False) Then
                Me.SendPropertyChanging()
                Me._UPDATED_BY = value
                Me.SendPropertyChanged("UPDATED_BY")
            End If
        End Set
    End Property

#Region "Change Notification"

    Public Event PropertyChanging As System.ComponentModel.PropertyChangingEventHandler Implements System.ComponentModel.INotifyPropertyChanging.PropertyChanging

    ''' <summary>
    ''' A single shared argument object with an empty name is reused for every changing event on
    ''' every instance of this class. That is possible only because it carries no per-call data.
    ''' </summary>
    Private Shared emptyChangingEventArgs As PropertyChangingEventArgs = New System.ComponentModel.PropertyChangingEventArgs(String.Empty)


    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Overridable, so a subclass can add work before the standard notification, but an override
    ''' must still raise the event if change tracking is to keep working.
    ''' </summary>
    Protected Overridable Sub SendPropertyChanging()
        If ((Not (Me.PropertyChangingEvent) Is Nothing)) Then
            RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
        End If
    End Sub

    Protected Overridable Sub SendPropertyChanged(ByVal propertyName As [String])
        ' The test against the generated backing delegate skips building event arguments when
        ' nothing is subscribed, which is the common case for objects created outside a
        ' DataContext.
        If ((Not (Me.PropertyChangedEvent) Is Nothing)) Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub


#End Region

End Class

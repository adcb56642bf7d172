' Maps one row of the dbo.velvatix_HR_EMPL_ASSET table to an object that LINQ to SQL can load,
' track and save. Each column is held in a private field and exposed through a property whose
' setter acts only when the value really changes. On a change the setter raises PropertyChanging,
' stores the value, then raises PropertyChanged with the column name, and it always runs these
' steps in that order. The Column attributes carry the database types and the key, while the
' setters themselves check nothing.
Imports Csla
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
''' <summary>
''' The Table name is the one LINQ to SQL puts in the SQL it generates, so renaming the class does
''' not change which table is read or written.
''' </summary>
<Table(Name:="dbo.velvatix_HR_EMPL_ASSET")> _
Public Class velvatix_HR_EMPL_ASSET
    Implements INotifyPropertyChanging, INotifyPropertyChanged


    Private _DTB As String
    ''' <summary>
    ''' DTB and LINE_ID together form the composite primary key; LINQ to SQL uses that pair to
    ''' identify a tracked object and does not allow either part to be changed on an object it is
    ''' already tracking. As a Char(3) column, a short value comes back padded with spaces, so "AB"
    ''' is read as "AB ".
    ''' </summary>
    <Column(Storage:="_DTB", DbType:="Char(3) NOT NULL", CanBeNull:=False, IsPrimaryKey:=True)> _
    Public Property DTB() As String
        Get
            Return Me._DTB
        End Get
        Set(ByVal value As String)
            ' String.Equals is ordinal and treats Nothing as equal only to Nothing, so a trimmed
            ' "AB" assigned over a padded "AB " counts as a change and raises both events.
            If (String.Equals(Me._DTB, value) = False) Then
                ' Changing must be raised while the old value is still in the field, so that a
                ' change tracker subscribed to it can record the original value; raising it after
                ' the assignment would record the new value, and the edit would not be seen as an
                ' update.
                Me.SendPropertyChanging()
                Me._DTB = value
                Me.SendPropertyChanged("DTB")
            End If
        End Set
    End Property

    Private _LINE_ID As Integer
    <Column(Storage:="_LINE_ID", DbType:="Int NOT NULL", IsPrimaryKey:=True)> _
    Public Property LINE_ID() As Integer
        Get
            Return Me._LINE_ID
        End Get
        Set(ByVal value As Integer)
            If ((Me._LINE_ID = value) = False) Then
                Me.SendPropertyChanging()
                Me._LINE_ID = value
                Me.SendPropertyChanged("LINE_ID")
            End If
        End Set
    End Property

    Private _EMPL_CODE As String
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

    Private _ASSET_CODE As String
    <Column(Storage:="_ASSET_CODE", DbType:="Char(15) NOT NULL", CanBeNull:=False)> _
    Public Property ASSET_CODE() As String
        Get
            Return Me._ASSET_CODE
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._ASSET_CODE, value) = False) Then
                Me.SendPropertyChanging()
                Me._ASSET_CODE = value
                Me.SendPropertyChanged("ASSET_CODE")
            End If
        End Set
    End Property

    Private _ASSET_NAME As String
    <Column(Storage:="_ASSET_NAME", DbType:="NVarChar(50) NOT NULL", CanBeNull:=False)> _
    Public Property ASSET_NAME() As String
        Get
            Return Me._ASSET_NAME
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._ASSET_NAME, value) = False) Then
                Me.SendPropertyChanging()
                Me._ASSET_NAME = value
                Me.SendPropertyChanged("ASSET_NAME")
            End If
        End Set
    End Property

    ''' <summary>
    ''' RECEIVING_DATE, RETURN_DATE and UPDATED are stored as plain integers, not as date types, so
    ''' no date checking or conversion happens here.
    ''' </summary>
    Private _RECEIVING_DATE As Integer
    <Column(Storage:="_RECEIVING_DATE", DbType:="Int NOT NULL")> _
    Public Property RECEIVING_DATE() As Integer
        Get
            Return Me._RECEIVING_DATE
        End Get
        Set(ByVal value As Integer)
            If ((Me._RECEIVING_DATE = value) = False) Then
                Me.SendPropertyChanging()
                Me._RECEIVING_DATE = value
                Me.SendPropertyChanged("RECEIVING_DATE")
            End If
        End Set
    End Property

    Private _RETURN_DATE As Integer
    <Column(Storage:="_RETURN_DATE", DbType:="Int NOT NULL")> _
    Public Property RETURN_DATE() As Integer
        Get
            Return Me._RETURN_DATE
        End Get
        Set(ByVal value As Integer)
            If ((Me._RETURN_DATE = value) = False) Then
                Me.SendPropertyChanging()
                Me._RETURN_DATE = value
                Me.SendPropertyChanged("RETURN_DATE")
            End If
        End Set
    End Property

    Private _NOTES As String
    ''' <summary>
    ''' NOTES may be up to 200 characters; a longer value is accepted by the setter and fails only
    ''' when the database write is attempted.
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
    ''' One shared instance with an empty property name is passed on every changing notification, so
    ''' this event never says which column is about to change; handlers that need the name must wait
    ''' for PropertyChanged.
    ''' </summary>
    Private Shared emptyChangingEventArgs As PropertyChangingEventArgs = New System.ComponentModel.PropertyChangingEventArgs(String.Empty)


    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Overridable Sub SendPropertyChanging()
        ' PropertyChangingEvent is the backing delegate VB generates for the event; it stays
        ' Nothing until a handler is attached, so a detached object pays no notification cost.
        If ((Not (Me.PropertyChangingEvent) Is Nothing)) Then
            RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Unlike the changing notification, this one allocates new arguments on each call so that it
    ''' can carry the name of the column that changed.
    ''' </summary>
    Protected Overridable Sub SendPropertyChanged(ByVal propertyName As [String])
        If ((Not (Me.PropertyChangedEvent) Is Nothing)) Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub


#End Region


End Class

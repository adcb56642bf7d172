Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Linq.Expressions


<Global.System.Data.Linq.Mapping.DatabaseAttribute(Name:="VELVATIX_HRM")>  _
Public Class LOOKUPsDataContext
	Inherits System.Data.Linq.DataContext
	
	Private Shared mappingSource As System.Data.Linq.Mapping.MappingSource = New System.Data.Linq.Mapping.AttributeMappingSource()
	
	Public Sub New()
		MyBase.New(My.MySettings.Default.ConStr, mappingSource)
	End Sub
	
	Public Sub New(ByVal connection As String)
		MyBase.New(connection, mappingSource)
	End Sub
	
	Public Sub New(ByVal connection As System.Data.IDbConnection)
		MyBase.New(connection, mappingSource)
	End Sub
	
	Public Sub New(ByVal connection As String, ByVal mappingSource As System.Data.Linq.Mapping.MappingSource)
		MyBase.New(connection, mappingSource)
	End Sub
	
	Public Sub New(ByVal connection As System.Data.IDbConnection, ByVal mappingSource As System.Data.Linq.Mapping.MappingSource)
		MyBase.New(connection, mappingSource)
	End Sub
	
	Public ReadOnly Property velvatix_LOOKUPs() As System.Data.Linq.Table(Of velvatix_LOOKUP)
		Get
			Return Me.GetTable(Of velvatix_LOOKUP)
		End Get
	End Property
	
	Public ReadOnly Property velvatix_LOOKUP_MAPs() As System.Data.Linq.Table(Of velvatix_LOOKUP_MAP)
		Get
			Return Me.GetTable(Of velvatix_LOOKUP_MAP)
		End Get
	End Property
	
	Public ReadOnly Property velvatix_CATEGORies() As System.Data.Linq.Table(Of velvatix_LOOKUP_CATEGORY)
		Get
			Return Me.GetTable(Of velvatix_LOOKUP_CATEGORY)
		End Get
	End Property
End Class

<Global.System.Data.Linq.Mapping.TableAttribute(Name:="dbo.velvatix_LOOKUP")>  _
Public Class velvatix_LOOKUP
	Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged
	
	Private Shared emptyChangingEventArgs As System.ComponentModel.PropertyChangingEventArgs = New System.ComponentModel.PropertyChangingEventArgs(String.Empty)
	
	Private _DTB As String
	
	Private _CATEGORY As String
	
	Private _CODE As String
	
	Private _LOOKUP_ALT As String
	
	Private _DESCRIPTN As String
	
	Private _DESCRIPTN1 As String
	
	Private _STATUS As String
	
	Public Sub New()
		MyBase.New
	End Sub
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_DTB", DbType:="Char(3) NOT NULL", CanBeNull:=false, IsPrimaryKey:=true)>  _
	Public Property DTB() As String
		Get
			Return Me._DTB
		End Get
		Set
			If (String.Equals(Me._DTB, value) = false) Then
				Me.SendPropertyChanging
				Me._DTB = value
				Me.SendPropertyChanged("DTB")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_CATEGORY", DbType:="Char(10) NOT NULL", CanBeNull:=false, IsPrimaryKey:=true)>  _
	Public Property LOOKUP_CATEGORY() As String
		Get
			Return Me._CATEGORY
		End Get
		Set
			If (String.Equals(Me._CATEGORY, value) = false) Then
				Me.SendPropertyChanging
				Me._CATEGORY = value
				Me.SendPropertyChanged("LOOKUP_CATEGORY")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_CODE", DbType:="Char(15) NOT NULL", CanBeNull:=false, IsPrimaryKey:=true)>  _
	Public Property CODE() As String
		Get
			Return Me._CODE
		End Get
		Set
			If (String.Equals(Me._CODE, value) = false) Then
				Me.SendPropertyChanging
				Me._CODE = value
				Me.SendPropertyChanged("CODE")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_LOOKUP_ALT", DbType:="Char(10) NOT NULL", CanBeNull:=false)>  _
	Public Property LOOKUP_ALT() As String
		Get
			Return Me._LOOKUP_ALT
		End Get
		Set
			If (String.Equals(Me._LOOKUP_ALT, value) = false) Then
				Me.SendPropertyChanging
				Me._LOOKUP_ALT = value
				Me.SendPropertyChanged("LOOKUP_ALT")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_DESCRIPTN", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)>  _
	Public Property DESCRIPTN() As String
		Get
			Return Me._DESCRIPTN
		End Get
		Set
			If (String.Equals(Me._DESCRIPTN, value) = false) Then
				Me.SendPropertyChanging
				Me._DESCRIPTN = value
				Me.SendPropertyChanged("DESCRIPTN")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_DESCRIPTN1", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)>  _
	Public Property DESCRIPTN1() As String
		Get
			Return Me._DESCRIPTN1
		End Get
		Set
			If (String.Equals(Me._DESCRIPTN1, value) = false) Then
				Me.SendPropertyChanging
				Me._DESCRIPTN1 = value
				Me.SendPropertyChanged("DESCRIPTN1")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_STATUS", DbType:="Char(10) NOT NULL", CanBeNull:=false)>  _
	Public Property STATUS() As String
		Get
			Return Me._STATUS
		End Get
		Set
			If (String.Equals(Me._STATUS, value) = false) Then
				Me.SendPropertyChanging
				Me._STATUS = value
				Me.SendPropertyChanged("STATUS")
			End If
		End Set
	End Property
	
	Public Event PropertyChanging As System.ComponentModel.PropertyChangingEventHandler Implements System.ComponentModel.INotifyPropertyChanging.PropertyChanging
	
	Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
	
	Protected Overridable Sub SendPropertyChanging()
		If (Not (Me.PropertyChangingEvent) Is Nothing) Then
			RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
		End If
	End Sub
	
	Protected Overridable Sub SendPropertyChanged(ByVal propertyName As String)
		If (Not (Me.PropertyChangedEvent) Is Nothing) Then
			RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
		End If
	End Sub
End Class

<Global.System.Data.Linq.Mapping.TableAttribute(Name:="dbo.velvatix_CATEGORY_MAP")>  _
Public Class velvatix_LOOKUP_MAP
	Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged
	
	Private Shared emptyChangingEventArgs As System.ComponentModel.PropertyChangingEventArgs = New System.ComponentModel.PropertyChangingEventArgs(String.Empty)
	
	Private _DTB As String
	
	Private _CATEGORY As String
	
	Private _FIELD_ID As String
	
	Public Sub New()
		MyBase.New
	End Sub
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_DTB", DbType:="Char(3) NOT NULL", CanBeNull:=false, IsPrimaryKey:=true)>  _
	Public Property DTB() As String
		Get
			Return Me._DTB
		End Get
		Set
			If (String.Equals(Me._DTB, value) = false) Then
				Me.SendPropertyChanging
				Me._DTB = value
				Me.SendPropertyChanged("DTB")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_CATEGORY", DbType:="Char(10) NOT NULL", CanBeNull:=false)>  _
	Public Property LOOKUP_CATEGORY() As String
		Get
			Return Me._CATEGORY
		End Get
		Set
			If (String.Equals(Me._CATEGORY, value) = false) Then
				Me.SendPropertyChanging
				Me._CATEGORY = value
				Me.SendPropertyChanged("LOOKUP_CATEGORY")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_FIELD_ID", DbType:="Char(20) NOT NULL", CanBeNull:=false, IsPrimaryKey:=true)>  _
	Public Property FIELD_ID() As String
		Get
			Return Me._FIELD_ID
		End Get
		Set
			If (String.Equals(Me._FIELD_ID, value) = false) Then
				Me.SendPropertyChanging
				Me._FIELD_ID = value
				Me.SendPropertyChanged("FIELD_ID")
			End If
		End Set
	End Property
	
	Public Event PropertyChanging As System.ComponentModel.PropertyChangingEventHandler Implements System.ComponentModel.INotifyPropertyChanging.PropertyChanging
	
	Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
	
	Protected Overridable Sub SendPropertyChanging()
		If (Not (Me.PropertyChangingEvent) Is Nothing) Then
			RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
		End If
	End Sub
	
	Protected Overridable Sub SendPropertyChanged(ByVal propertyName As String)
		If (Not (Me.PropertyChangedEvent) Is Nothing) Then
			RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
		End If
	End Sub
End Class

<Global.System.Data.Linq.Mapping.TableAttribute(Name:="dbo.velvatix_CATEGORY")>  _
Public Class velvatix_LOOKUP_CATEGORY
	Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged
	
	Private Shared emptyChangingEventArgs As System.ComponentModel.PropertyChangingEventArgs = New System.ComponentModel.PropertyChangingEventArgs(String.Empty)
	
	Private _DTB As String
	
	Private _CATEGORY As String
	
	Private _LOOKUP_TYPE As String
	
	Private _DESCRIPTN As String
	
	Private _HEADER As String
	
	Private _LINK_TO As String
	
	Private _LEN As Integer
	
	Public Sub New()
		MyBase.New
	End Sub
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_DTB", DbType:="Char(3) NOT NULL", CanBeNull:=false, IsPrimaryKey:=true)>  _
	Public Property DTB() As String
		Get
			Return Me._DTB
		End Get
		Set
			If (String.Equals(Me._DTB, value) = false) Then
				Me.SendPropertyChanging
				Me._DTB = value
				Me.SendPropertyChanged("DTB")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_CATEGORY", DbType:="Char(10) NOT NULL", CanBeNull:=false, IsPrimaryKey:=true)>  _
	Public Property LOOKUP_CATEGORY() As String
		Get
			Return Me._CATEGORY
		End Get
		Set
			If (String.Equals(Me._CATEGORY, value) = false) Then
				Me.SendPropertyChanging
				Me._CATEGORY = value
				Me.SendPropertyChanged("LOOKUP_CATEGORY")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_LOOKUP_TYPE", DbType:="Char(5) NOT NULL", CanBeNull:=false)>  _
	Public Property LOOKUP_TYPE() As String
		Get
			Return Me._LOOKUP_TYPE
		End Get
		Set
			If (String.Equals(Me._LOOKUP_TYPE, value) = false) Then
				Me.SendPropertyChanging
				Me._LOOKUP_TYPE = value
				Me.SendPropertyChanged("LOOKUP_TYPE")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_DESCRIPTN", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)>  _
	Public Property DESCRIPTN() As String
		Get
			Return Me._DESCRIPTN
		End Get
		Set
			If (String.Equals(Me._DESCRIPTN, value) = false) Then
				Me.SendPropertyChanging
				Me._DESCRIPTN = value
				Me.SendPropertyChanged("DESCRIPTN")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_HEADER", DbType:="NVarChar(15) NOT NULL", CanBeNull:=false)>  _
	Public Property HEADER() As String
		Get
			Return Me._HEADER
		End Get
		Set
			If (String.Equals(Me._HEADER, value) = false) Then
				Me.SendPropertyChanging
				Me._HEADER = value
				Me.SendPropertyChanged("HEADER")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_LINK_TO", DbType:="Char(10) NOT NULL", CanBeNull:=false)>  _
	Public Property LINK_TO() As String
		Get
			Return Me._LINK_TO
		End Get
		Set
			If (String.Equals(Me._LINK_TO, value) = false) Then
				Me.SendPropertyChanging
				Me._LINK_TO = value
				Me.SendPropertyChanged("LINK_TO")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_LEN", DbType:="Int NOT NULL")>  _
	Public Property LEN() As Integer
		Get
			Return Me._LEN
		End Get
		Set
			If ((Me._LEN = value)  _
						= false) Then
				Me.SendPropertyChanging
				Me._LEN = value
				Me.SendPropertyChanged("LEN")
			End If
		End Set
	End Property
	
	Public Event PropertyChanging As System.ComponentModel.PropertyChangingEventHandler Implements System.ComponentModel.INotifyPropertyChanging.PropertyChanging
	
	Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
	
	Protected Overridable Sub SendPropertyChanging()
		If (Not (Me.PropertyChangingEvent) Is Nothing) Then
			RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
		End If
	End Sub
	
	Protected Overridable Sub SendPropertyChanged(ByVal propertyName As String)
		If (Not (Me.PropertyChangedEvent) Is Nothing) Then
			RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
		End If
	End Sub
End Class

' Maps one image row of a property to a LINQ to SQL entity with change notification. Each setter
' compares the new value with the stored one. Only if they differ does it raise PropertyChanging,
' store the value, then raise PropertyChanged with the property name. LINQ to SQL listens to the
' first event to keep the original values it uses when building updates, and assigning a property
' its current value raises neither event.
Imports system.Data.Linq.Mapping
Imports System.ComponentModel

''' <summary>
''' Maps the dbo.velvatix_REM_PROPERTY_IMAGES table. DTB, SITE, PROPERTY_ID and IMAGE_ID together
''' form the key, so an image number only has to be unique within its database, site and property.
''' </summary>
<Global.System.Data.Linq.Mapping.TableAttribute(Name:="dbo.velvatix_REM_PROPERTY_IMAGES")> _
Public Class velvatix_REM_PROPERTY_IMAGE
	Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged
	
	''' <summary>
	''' Created once and shared by all instances; its empty property name tells listeners that
	''' something is changing but not which property.
	''' </summary>
	Private Shared emptyChangingEventArgs As PropertyChangingEventArgs = New PropertyChangingEventArgs(String.Empty)
	
	Private _DTB As String
	
	Private _SITE As String
	
	Private _PROPERTY_ID As String
	
	Private _IMAGE_ID As Integer
	
	Private _LOOKUP As String
	
	Private _NOTES As String
	
	Private _IMG As System.Data.Linq.Binary
	
	Public Sub New()
		MyBase.New
	End Sub
	
	''' <summary>
	''' Char(3) columns come back padded with spaces to three characters, and String.Equals is
	''' ordinal, so assigning "AB" over a loaded "AB " counts as a change.
	''' </summary>
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_DTB", DbType:="Char(3) NOT NULL", CanBeNull:=false, IsPrimaryKey:=true)>  _
	Public Property DTB() As String
		Get
			Return Me._DTB
		End Get
		Set
			If String.Equals(Me._DTB, value) = false Then
				Me.SendPropertyChanging
				Me._DTB = value
				Me.SendPropertyChanged("DTB")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_SITE", DbType:="Char(3) NOT NULL", CanBeNull:=false, IsPrimaryKey:=true)>  _
	Public Property SITE() As String
		Get
			Return Me._SITE
		End Get
		Set
			If String.Equals(Me._SITE, value) = false Then
				Me.SendPropertyChanging
				Me._SITE = value
				Me.SendPropertyChanged("SITE")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_PROPERTY_ID", DbType:="Char(15) NOT NULL", CanBeNull:=false, IsPrimaryKey:=true)>  _
	Public Property PROPERTY_ID() As String
		Get
			Return Me._PROPERTY_ID
		End Get
		Set
			If String.Equals(Me._PROPERTY_ID, value) = false Then
				Me.SendPropertyChanging
				Me._PROPERTY_ID = value
				Me.SendPropertyChanged("PROPERTY_ID")
			End If
		End Set
	End Property
	
	''' <summary>
	''' As a value type this needs no CanBeNull flag; a new instance holds 0 until IMAGE_ID is set.
	''' </summary>
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_IMAGE_ID", DbType:="Int NOT NULL", IsPrimaryKey:=true)>  _
	Public Property IMAGE_ID() As Integer
		Get
			Return Me._IMAGE_ID
		End Get
		Set
			If ((Me._IMAGE_ID = value)  _
						= false) Then
				Me.SendPropertyChanging
				Me._IMAGE_ID = value
				Me.SendPropertyChanged("IMAGE_ID")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_LOOKUP", DbType:="Char(10) NOT NULL", CanBeNull:=false)>  _
	Public Property LOOKUP() As String
		Get
			Return Me._LOOKUP
		End Get
		Set
			If String.Equals(Me._LOOKUP, value) = false Then
				Me.SendPropertyChanging
				Me._LOOKUP = value
				Me.SendPropertyChanged("LOOKUP")
			End If
		End Set
	End Property
	
	''' <summary>
	''' The 200-character limit is enforced only by the database when changes are submitted; this
	''' setter accepts any length.
	''' </summary>
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_NOTES", DbType:="NVarChar(200) NOT NULL", CanBeNull:=false)>  _
	Public Property NOTES() As String
		Get
			Return Me._NOTES
		End Get
		Set
			If String.Equals(Me._NOTES, value) = false Then
				Me.SendPropertyChanging
				Me._NOTES = value
				Me.SendPropertyChanged("NOTES")
			End If
		End Set
	End Property
	
	''' <summary>
	''' UpdateCheck.Never leaves the image column out of the optimistic-concurrency comparison on
	''' update, so the blob is not sent back in the WHERE clause.
	''' </summary>
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_IMG", DbType:="Image", UpdateCheck:=UpdateCheck.Never)>  _
	Public Property IMG() As System.Data.Linq.Binary
		Get
			Return Me._IMG
		End Get
		Set
			' The shared Equals treats two Nothing values as equal and otherwise compares the
			' Binary contents, so replacing an image with identical bytes raises no events.
			If (System.Data.Linq.Binary.Equals(Me._IMG, value) = false) Then
				Me.SendPropertyChanging
				Me._IMG = value
				Me.SendPropertyChanged("IMG")
			End If
		End Set
	End Property
	
	Public Event PropertyChanging As PropertyChangingEventHandler Implements INotifyPropertyChanging.PropertyChanging
	
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
	
	''' <summary>
	''' Runs before the field is assigned, so a listener can still read the old value.
	''' </summary>
	Protected Overridable Sub SendPropertyChanging()
		If ((Me.PropertyChangingEvent Is Nothing)  _
					= false) Then
			RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
		End If
	End Sub
	
	Protected Overridable Sub SendPropertyChanged(propertyName As String)
        If (Not (Me.PropertyChangedEvent Is Nothing)) Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If
	End Sub
End Class

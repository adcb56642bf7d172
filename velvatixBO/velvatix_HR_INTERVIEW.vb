' Maps each row of the dbo.velvatix_HR_INTERVIEW table to one object for LINQ to SQL, with one
' private field and one mapped property per column. Every setter compares the incoming value with
' the stored one and does nothing when they match. On a real change it raises PropertyChanging
' before storing and PropertyChanged with the property name after, so a DataContext can keep the
' original value and later send only altered rows to the database. DTB and LINE_NO together form
' the row's composite primary key.
Imports System.Data
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.ComponentModel
''' <summary>
''' The table name here is what the DataContext puts into the SQL it generates for queries, inserts,
''' updates and deletes of this type.
''' </summary>
<Global.System.Data.Linq.Mapping.TableAttribute(Name:="dbo.velvatix_HR_INTERVIEW")>  _
Public Class velvatix_HR_INTERVIEW
    Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' One shared instance with an empty property name is reused by every setter, so
    ''' PropertyChanging listeners learn which object is about to change but not which property.
    ''' </summary>
    Private Shared emptyChangingEventArgs As PropertyChangingEventArgs = New PropertyChangingEventArgs(String.Empty)

	''' <summary>
	''' After construction every String field is Nothing and every numeric field is zero. The string
	''' columns are all declared NOT NULL, so each string property needs a value before a new row is
	''' submitted.
	''' </summary>
	Public Sub New()
		MyBase.New()
	End Sub

	''' <summary>
	''' Char(3) is fixed-length, so SQL Server pads shorter values with spaces, and a value read
	''' back may carry trailing blanks.
	''' </summary>
	Private _DTB As String

	''' <summary>
	''' Combined with DTB, this forms the identity LINQ to SQL uses to cache and track the row.
	''' </summary>
	Private _LINE_NO As Integer

	Private _IV_TYPE As String

	Private _APPLY_TO As String

	Private _CDD_CODE As String

	''' <summary>
	''' Held as a plain Int column rather than a date type, so it stays zero until set.
	''' </summary>
	Private _IV_DATE As Integer

	Private _IV_TIME As String

	Private _IV_PLACE As String

	Private _INTERVIEWER As String

	Private _NOTES As String

	Private _IV_STATUS As String

	Private _SUMMARY As String

	Private _RATE As Decimal

	Private _EXT_DESC1 As String

	Private _EXT_DESC2 As String

	Private _EXT_DESC3 As String

	Private _EXT_DESC4 As String

	Private _VALUE1 As Decimal

	Private _VALUE2 As Decimal

	Private _VALUE3 As Decimal

	Private _VALUE4 As Decimal

	Private _EXT_DATE1 As Integer

	Private _EXT_DATE2 As Integer

	Private _EXT_DATE3 As Integer

	Private _EXT_DATE4 As Integer

	Private _UPDATED As Integer

	Private _UPDATED_BY As String

    Public Event PropertyChanging As PropertyChangingEventHandler Implements System.ComponentModel.INotifyPropertyChanging.PropertyChanging

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

	''' <summary>
	''' LINQ to SQL does not let identity members of a tracked object change, so moving a row to
	''' another key means deleting it and inserting a new one.
	''' </summary>
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_DTB", DbType:="Char(3) NOT NULL", CanBeNull:=false, IsPrimaryKey:=true)>  _
	Public Property DTB() As String
		Get
			Return Me._DTB
		End Get
		Set
			' Shared String.Equals accepts Nothing on either side and compares ordinally and
			' case-sensitively, so "abc" to "ABC", or Nothing to an empty string, counts as a
			' change. With Char padding, "AB" differs from a loaded "AB ".
			If (String.Equals(Me._DTB, value) = false) Then
				' This must run before the field is overwritten so a listening change tracker can
				' still capture the old value; after assignment it would snapshot the new one.
				Me.SendPropertyChanging
				Me._DTB = value
				Me.SendPropertyChanged("DTB")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_LINE_NO", DbType:="Int NOT NULL", IsPrimaryKey:=true)>  _
	Public Property LINE_NO() As Integer
		Get
			Return Me._LINE_NO
		End Get
		Set
			' Integer comparison: assigning the value already held raises no events, so the object
			' stays unmodified and causes no UPDATE.
			If ((Me._LINE_NO = value)  _
						= false) Then
				Me.SendPropertyChanging
				Me._LINE_NO = value
				Me.SendPropertyChanged("LINE_NO")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_IV_TYPE", DbType:="Char(10) NOT NULL", CanBeNull:=false)>  _
	Public Property IV_TYPE() As String
		Get
			Return Me._IV_TYPE
		End Get
		Set
			If (String.Equals(Me._IV_TYPE, value) = false) Then
				Me.SendPropertyChanging
				Me._IV_TYPE = value
				Me.SendPropertyChanged("IV_TYPE")
			End If
		End Set
	End Property

	''' <summary>
	''' NVarChar is variable-length Unicode, so unlike the Char columns this value comes back
	''' without padding.
	''' </summary>
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_APPLY_TO", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)>  _
	Public Property APPLY_TO() As String
		Get
			Return Me._APPLY_TO
		End Get
		Set
			If (String.Equals(Me._APPLY_TO, value) = false) Then
				Me.SendPropertyChanging
				Me._APPLY_TO = value
				Me.SendPropertyChanged("APPLY_TO")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_CDD_CODE", DbType:="Char(15) NOT NULL", CanBeNull:=false)>  _
	Public Property CDD_CODE() As String
		Get
			Return Me._CDD_CODE
		End Get
		Set
			If (String.Equals(Me._CDD_CODE, value) = false) Then
				Me.SendPropertyChanging
				Me._CDD_CODE = value
				Me.SendPropertyChanged("CDD_CODE")
			End If
		End Set
	End Property

	''' <summary>
	''' Same pattern as LINE_NO, but this column is not part of the key and may be changed freely.
	''' </summary>
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_IV_DATE", DbType:="Int NOT NULL")>  _
	Public Property IV_DATE() As Integer
		Get
			Return Me._IV_DATE
		End Get
		Set
			If ((Me._IV_DATE = value)  _
						= false) Then
				Me.SendPropertyChanging
				Me._IV_DATE = value
				Me.SendPropertyChanged("IV_DATE")
			End If
		End Set
	End Property

	''' <summary>
	''' Stored as Char(10) text, so values shorter than ten characters come back padded and compare
	''' unequal to the unpadded string.
	''' </summary>
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_IV_TIME", DbType:="Char(10) NOT NULL", CanBeNull:=false)>  _
	Public Property IV_TIME() As String
		Get
			Return Me._IV_TIME
		End Get
		Set
			If (String.Equals(Me._IV_TIME, value) = false) Then
				Me.SendPropertyChanging
				Me._IV_TIME = value
				Me.SendPropertyChanged("IV_TIME")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_IV_PLACE", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)>  _
	Public Property IV_PLACE() As String
		Get
			Return Me._IV_PLACE
		End Get
		Set
			If (String.Equals(Me._IV_PLACE, value) = false) Then
				Me.SendPropertyChanging
				Me._IV_PLACE = value
				Me.SendPropertyChanged("IV_PLACE")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_INTERVIEWER", DbType:="Char(15) NOT NULL", CanBeNull:=false)>  _
	Public Property INTERVIEWER() As String
		Get
			Return Me._INTERVIEWER
		End Get
		Set
			If (String.Equals(Me._INTERVIEWER, value) = false) Then
				Me.SendPropertyChanging
				Me._INTERVIEWER = value
				Me.SendPropertyChanged("INTERVIEWER")
			End If
		End Set
	End Property

	''' <summary>
	''' The setter does not check length; the 200-character limit is applied only by the database
	''' when the row is written.
	''' </summary>
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_NOTES", DbType:="NVarChar(200) NOT NULL", CanBeNull:=false)>  _
	Public Property NOTES() As String
		Get
			Return Me._NOTES
		End Get
		Set
			If (String.Equals(Me._NOTES, value) = false) Then
				Me.SendPropertyChanging
				Me._NOTES = value
				Me.SendPropertyChanged("NOTES")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_IV_STATUS", DbType:="Char(15) NOT NULL", CanBeNull:=false)>  _
	Public Property IV_STATUS() As String
		Get
			Return Me._IV_STATUS
		End Get
		Set
			If (String.Equals(Me._IV_STATUS, value) = false) Then
				Me.SendPropertyChanging
				Me._IV_STATUS = value
				Me.SendPropertyChanged("IV_STATUS")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_SUMMARY", DbType:="NVarChar(200) NOT NULL", CanBeNull:=false)>  _
	Public Property SUMMARY() As String
		Get
			Return Me._SUMMARY
		End Get
		Set
			If (String.Equals(Me._SUMMARY, value) = false) Then
				Me.SendPropertyChanging
				Me._SUMMARY = value
				Me.SendPropertyChanged("SUMMARY")
			End If
		End Set
	End Property

	''' <summary>
	''' The column keeps two decimal places, so 3.456 assigned here is saved by SQL Server as 3.46.
	''' After a reload it compares unequal to 3.456.
	''' </summary>
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_RATE", DbType:="Decimal(18,2) NOT NULL")>  _
	Public Property RATE() As Decimal
		Get
			Return Me._RATE
		End Get
		Set
			If ((Me._RATE = value)  _
						= false) Then
				Me.SendPropertyChanging
				Me._RATE = value
				Me.SendPropertyChanged("RATE")
			End If
		End Set
	End Property

	''' <summary>
	''' EXT_DESC1 to EXT_DESC4 are four parallel NVarChar(50) slots that share the same setter
	''' pattern and limits.
	''' </summary>
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_EXT_DESC1", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)>  _
	Public Property EXT_DESC1() As String
		Get
			Return Me._EXT_DESC1
		End Get
		Set
			If (String.Equals(Me._EXT_DESC1, value) = false) Then
				Me.SendPropertyChanging
				Me._EXT_DESC1 = value
				Me.SendPropertyChanged("EXT_DESC1")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_EXT_DESC2", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)>  _
	Public Property EXT_DESC2() As String
		Get
			Return Me._EXT_DESC2
		End Get
		Set
			If (String.Equals(Me._EXT_DESC2, value) = false) Then
				Me.SendPropertyChanging
				Me._EXT_DESC2 = value
				Me.SendPropertyChanged("EXT_DESC2")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_EXT_DESC3", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)>  _
	Public Property EXT_DESC3() As String
		Get
			Return Me._EXT_DESC3
		End Get
		Set
			If (String.Equals(Me._EXT_DESC3, value) = false) Then
				Me.SendPropertyChanging
				Me._EXT_DESC3 = value
				Me.SendPropertyChanged("EXT_DESC3")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_EXT_DESC4", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)>  _
	Public Property EXT_DESC4() As String
		Get
			Return Me._EXT_DESC4
		End Get
		Set
			If (String.Equals(Me._EXT_DESC4, value) = false) Then
				Me.SendPropertyChanging
				Me._EXT_DESC4 = value
				Me.SendPropertyChanged("EXT_DESC4")
			End If
		End Set
	End Property

	''' <summary>
	''' VALUE1 to VALUE4 are four parallel Decimal(18,2) slots with the same two-decimal rounding as
	''' RATE.
	''' </summary>
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_VALUE1", DbType:="Decimal(18,2) NOT NULL")>  _
	Public Property VALUE1() As Decimal
		Get
			Return Me._VALUE1
		End Get
		Set
			If ((Me._VALUE1 = value)  _
						= false) Then
				Me.SendPropertyChanging
				Me._VALUE1 = value
				Me.SendPropertyChanged("VALUE1")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_VALUE2", DbType:="Decimal(18,2) NOT NULL")>  _
	Public Property VALUE2() As Decimal
		Get
			Return Me._VALUE2
		End Get
		Set
			If ((Me._VALUE2 = value)  _
						= false) Then
				Me.SendPropertyChanging
				Me._VALUE2 = value
				Me.SendPropertyChanged("VALUE2")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_VALUE3", DbType:="Decimal(18,2) NOT NULL")>  _
	Public Property VALUE3() As Decimal
		Get
			Return Me._VALUE3
		End Get
		Set
			If ((Me._VALUE3 = value)  _
						= false) Then
				Me.SendPropertyChanging
				Me._VALUE3 = value
				Me.SendPropertyChanged("VALUE3")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_VALUE4", DbType:="Decimal(18,2) NOT NULL")>  _
	Public Property VALUE4() As Decimal
		Get
			Return Me._VALUE4
		End Get
		Set
			If ((Me._VALUE4 = value)  _
						= false) Then
				Me.SendPropertyChanging
				Me._VALUE4 = value
				Me.SendPropertyChanged("VALUE4")
			End If
		End Set
	End Property

	''' <summary>
	''' EXT_DATE1 to EXT_DATE4 are four parallel Int columns that default to zero, like IV_DATE.
	''' </summary>
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_EXT_DATE1", DbType:="Int NOT NULL")>  _
	Public Property EXT_DATE1() As Integer
		Get
			Return Me._EXT_DATE1
		End Get
		Set
			If ((Me._EXT_DATE1 = value)  _
						= false) Then
				Me.SendPropertyChanging
				Me._EXT_DATE1 = value
				Me.SendPropertyChanged("EXT_DATE1")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_EXT_DATE2", DbType:="Int NOT NULL")>  _
	Public Property EXT_DATE2() As Integer
		Get
			Return Me._EXT_DATE2
		End Get
		Set
			If ((Me._EXT_DATE2 = value)  _
						= false) Then
				Me.SendPropertyChanging
				Me._EXT_DATE2 = value
				Me.SendPropertyChanged("EXT_DATE2")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_EXT_DATE3", DbType:="Int NOT NULL")>  _
	Public Property EXT_DATE3() As Integer
		Get
			Return Me._EXT_DATE3
		End Get
		Set
			If ((Me._EXT_DATE3 = value)  _
						= false) Then
				Me.SendPropertyChanging
				Me._EXT_DATE3 = value
				Me.SendPropertyChanged("EXT_DATE3")
			End If
		End Set
	End Property

	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_EXT_DATE4", DbType:="Int NOT NULL")>  _
	Public Property EXT_DATE4() As Integer
		Get
			Return Me._EXT_DATE4
		End Get
		Set
			If ((Me._EXT_DATE4 = value)  _
						= false) Then
				Me.SendPropertyChanging
				Me._EXT_DATE4 = value
				Me.SendPropertyChanged("EXT_DATE4")
			End If
		End Set
	End Property

	''' <summary>
	''' Nothing in this class fills UPDATED or UPDATED_BY automatically, so callers must set them.
	''' </summary>
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_UPDATED", DbType:="Int NOT NULL")>  _
	Public Property UPDATED() As Integer
		Get
			Return Me._UPDATED
		End Get
		Set
			If ((Me._UPDATED = value)  _
						= false) Then
				Me.SendPropertyChanging
				Me._UPDATED = value
				Me.SendPropertyChanged("UPDATED")
			End If
		End Set
	End Property

	''' <summary>
	''' Char(5) pads shorter values with spaces when stored.
	''' </summary>
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_UPDATED_BY", DbType:="Char(5) NOT NULL", CanBeNull:=false)>  _
	Public Property UPDATED_BY() As String
		Get
			Return Me._UPDATED_BY
		End Get
		Set
			If (String.Equals(Me._UPDATED_BY, value) = false) Then
				Me.SendPropertyChanging
				Me._UPDATED_BY = value
				Me.SendPropertyChanged("UPDATED_BY")
			End If
		End Set
	End Property

	''' <summary>
	''' Overridable so a subclass can add work before a change. It always passes the shared
	''' empty-name args.
	''' </summary>
	Protected Overridable Sub SendPropertyChanging()
		' PropertyChangingEvent is the hidden delegate field Visual Basic generates for the event;
		' it is Nothing when no handler is attached.
		If((Not (Me.PropertyChangingEvent) Is Nothing) _
					= true) Then
			RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
		End If
	End Sub

	''' <summary>
	''' Called only after the field has been assigned, so handlers reading the property see the new
	''' value.
	''' </summary>
	Protected Overridable Sub SendPropertyChanged(ByVal propertyName As [String])
		If((Not (Me.PropertyChangedEvent) Is Nothing) _
					= true) Then
			' A new args object is built on each call so that it carries this property's name,
			' letting bound controls refresh only that property.
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
		End If
	End Sub
End Class

Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Data.Linq
Imports System.Data.Linq.Mapping

<System.Data.Linq.Mapping.DatabaseAttribute(Name:="HRM")> _
Partial Public Class HRMDataContext
	Inherits System.Data.Linq.DataContext
	
	Private Shared mappingSource As System.Data.Linq.Mapping.MappingSource = New AttributeMappingSource
	
	#Region "Extensibility Method Definitions"
	Partial Private Sub OnCreated()
	End Sub
	#End Region
	
	Public Sub New()
		MyBase.New(My.MySettings.Default.ConStr, mappingSource)
		OnCreated
	End Sub
	
	Public Sub New(ByVal connection As String)
		MyBase.New(connection, mappingSource)
		OnCreated
	End Sub
	
	Public Sub New(ByVal connection As System.Data.IDbConnection)
		MyBase.New(connection, mappingSource)
		OnCreated
	End Sub
	
	Public Sub New(ByVal connection As String, ByVal mappingSource As System.Data.Linq.Mapping.MappingSource)
		MyBase.New(connection, mappingSource)
		OnCreated
	End Sub
	
	Public Sub New(ByVal connection As System.Data.IDbConnection, ByVal mappingSource As System.Data.Linq.Mapping.MappingSource)
		MyBase.New(connection, mappingSource)
		OnCreated
	End Sub
	
	Public ReadOnly Property velvatix_HR_WLOs() As System.Data.Linq.Table(Of velvatix_HR_WLO)
		Get
			Return Me.GetTable(Of velvatix_HR_WLO)
		End Get
	End Property
	
	Public ReadOnly Property velvatix_HR_EMPL_CVs() As System.Data.Linq.Table(Of velvatix_HR_EMPL_CV)
		Get
			Return Me.GetTable(Of velvatix_HR_EMPL_CV)
		End Get
	End Property
	
	Public ReadOnly Property velvatix_HR_EMPL_ASSETs() As System.Data.Linq.Table(Of velvatix_HR_EMPL_ASSET)
		Get
			Return Me.GetTable(Of velvatix_HR_EMPL_ASSET)
		End Get
	End Property
	
	Public ReadOnly Property velvatix_HR_ESNs() As System.Data.Linq.Table(Of velvatix_HR_ESN)
		Get
			Return Me.GetTable(Of velvatix_HR_ESN)
		End Get
	End Property
	
	Public ReadOnly Property velvatix_HR_EHRs() As System.Data.Linq.Table(Of velvatix_HR_EHR)
		Get
			Return Me.GetTable(Of velvatix_HR_EHR)
		End Get
	End Property
	
	Public ReadOnly Property velvatix_HR_INTERVIEWs() As System.Data.Linq.Table(Of velvatix_HR_INTERVIEW)
		Get
			Return Me.GetTable(Of velvatix_HR_INTERVIEW)
		End Get
	End Property
End Class

<Table(Name:="dbo.velvatix_HR_WORKLOCATION")> _
Partial Public Class velvatix_HR_WLO
	Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged
	
	Private Shared emptyChangingEventArgs As PropertyChangingEventArgs = New PropertyChangingEventArgs(String.Empty)
	
	Private _DTB As String
	
	Private _WLO_ID As String
	
	Private _DESCRIPTN As String
	
	Private _LOOKUP As String
	
	Private _CLOSED As String
	
	Private _NOTES As String
	
	Private _SITE As String
	
	Private _DEPARTMENT As String
	
	Private _TEAM_ID As String
	
	Private _GROUP_ID As String
	
	Private _GL_ACCOUNT1 As String
	
	Private _GL_ACCOUNT2 As String
	
	Private _GL_ACCOUNT3 As String
	
	Private _GL_ACCOUNT4 As String
	
	Private _GL_ACCOUNT5 As String
	
	Private _COST_CENTER As String
	
	Private _ANAL_L0 As String
	
	Private _ANAL_L1 As String
	
	Private _ANAL_L2 As String
	
	Private _ANAL_L3 As String
	
	Private _ANAL_L4 As String
	
	Private _ANAL_L5 As String
	
	Private _ANAL_L6 As String
	
	Private _ANAL_L7 As String
	
	Private _ANAL_L8 As String
	
	Private _ANAL_L9 As String
	
	Private _UPDATED As Integer
	
	Private _UPDATED_BY As String
	
	Public Event PropertyChanging As PropertyChangingEventHandler Implements System.ComponentModel.INotifyPropertyChanging.PropertyChanging
	
	Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
	
	Public Sub New()
		MyBase.New
	End Sub
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_DTB", DbType:="Char(3) NOT NULL", CanBeNull:=false, IsPrimaryKey:=true)> _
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
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_WLO_ID", DbType:="Char(15) NOT NULL", CanBeNull:=false, IsPrimaryKey:=true)> _
	Public Property WLO_ID() As String
		Get
			Return Me._WLO_ID
		End Get
		Set
			If (String.Equals(Me._WLO_ID, value) = false) Then
				Me.SendPropertyChanging
				Me._WLO_ID = value
				Me.SendPropertyChanged("WLO_ID")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_DESCRIPTN", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)> _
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
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_LOOKUP", DbType:="NVarChar(10) NOT NULL", CanBeNull:=false)> _
	Public Property LOOKUP() As String
		Get
			Return Me._LOOKUP
		End Get
		Set
			If (String.Equals(Me._LOOKUP, value) = false) Then
				Me.SendPropertyChanging
				Me._LOOKUP = value
				Me.SendPropertyChanged("LOOKUP")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_CLOSED", DbType:="Char(1) NOT NULL")> _
	Public Property CLOSED() As String
		Get
			Return Me._CLOSED
		End Get
		Set
			If ((Me._CLOSED = value)  _
						= false) Then
				Me.SendPropertyChanging
				Me._CLOSED = value
				Me.SendPropertyChanged("CLOSED")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_NOTES", DbType:="NVarChar(200) NOT NULL", CanBeNull:=false)> _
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
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_SITE", DbType:="NChar(15) NOT NULL", CanBeNull:=false)> _
	Public Property SITE() As String
		Get
			Return Me._SITE
		End Get
		Set
			If (String.Equals(Me._SITE, value) = false) Then
				Me.SendPropertyChanging
				Me._SITE = value
				Me.SendPropertyChanged("SITE")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_DEPARTMENT", DbType:="NChar(15) NOT NULL", CanBeNull:=false)> _
	Public Property DEPARTMENT() As String
		Get
			Return Me._DEPARTMENT
		End Get
		Set
			If (String.Equals(Me._DEPARTMENT, value) = false) Then
				Me.SendPropertyChanging
				Me._DEPARTMENT = value
				Me.SendPropertyChanged("DEPARTMENT")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_TEAM_ID", DbType:="NChar(15) NOT NULL", CanBeNull:=false)> _
	Public Property TEAM_ID() As String
		Get
			Return Me._TEAM_ID
		End Get
		Set
			If (String.Equals(Me._TEAM_ID, value) = false) Then
				Me.SendPropertyChanging
				Me._TEAM_ID = value
				Me.SendPropertyChanged("TEAM_ID")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_GROUP_ID", DbType:="NChar(10) NOT NULL", CanBeNull:=false)> _
	Public Property GROUP_ID() As String
		Get
			Return Me._GROUP_ID
		End Get
		Set
			If (String.Equals(Me._GROUP_ID, value) = false) Then
				Me.SendPropertyChanging
				Me._GROUP_ID = value
				Me.SendPropertyChanged("GROUP_ID")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_GL_ACCOUNT1", DbType:="Char(15) NOT NULL", CanBeNull:=false)> _
	Public Property GL_ACCOUNT1() As String
		Get
			Return Me._GL_ACCOUNT1
		End Get
		Set
			If (String.Equals(Me._GL_ACCOUNT1, value) = false) Then
				Me.SendPropertyChanging
				Me._GL_ACCOUNT1 = value
				Me.SendPropertyChanged("GL_ACCOUNT1")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_GL_ACCOUNT2", DbType:="Char(15) NOT NULL", CanBeNull:=false)> _
	Public Property GL_ACCOUNT2() As String
		Get
			Return Me._GL_ACCOUNT2
		End Get
		Set
			If (String.Equals(Me._GL_ACCOUNT2, value) = false) Then
				Me.SendPropertyChanging
				Me._GL_ACCOUNT2 = value
				Me.SendPropertyChanged("GL_ACCOUNT2")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_GL_ACCOUNT3", DbType:="Char(15) NOT NULL", CanBeNull:=false)> _
	Public Property GL_ACCOUNT3() As String
		Get
			Return Me._GL_ACCOUNT3
		End Get
		Set
			If (String.Equals(Me._GL_ACCOUNT3, value) = false) Then
				Me.SendPropertyChanging
				Me._GL_ACCOUNT3 = value
				Me.SendPropertyChanged("GL_ACCOUNT3")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_GL_ACCOUNT4", DbType:="Char(15) NOT NULL", CanBeNull:=false)> _
	Public Property GL_ACCOUNT4() As String
		Get
			Return Me._GL_ACCOUNT4
		End Get
		Set
			If (String.Equals(Me._GL_ACCOUNT4, value) = false) Then
				Me.SendPropertyChanging
				Me._GL_ACCOUNT4 = value
				Me.SendPropertyChanged("GL_ACCOUNT4")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_GL_ACCOUNT5", DbType:="Char(15) NOT NULL", CanBeNull:=false)> _
	Public Property GL_ACCOUNT5() As String
		Get
			Return Me._GL_ACCOUNT5
		End Get
		Set
			If (String.Equals(Me._GL_ACCOUNT5, value) = false) Then
				Me.SendPropertyChanging
				Me._GL_ACCOUNT5 = value
				Me.SendPropertyChanged("GL_ACCOUNT5")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_COST_CENTER", DbType:="Char(15) NOT NULL", CanBeNull:=false)> _
	Public Property COST_CENTER() As String
		Get
			Return Me._COST_CENTER
		End Get
		Set
			If (String.Equals(Me._COST_CENTER, value) = false) Then
				Me.SendPropertyChanging
				Me._COST_CENTER = value
				Me.SendPropertyChanged("COST_CENTER")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ANAL_L0", DbType:="Char(15) NOT NULL", CanBeNull:=false)> _
	Public Property ANAL_L0() As String
		Get
			Return Me._ANAL_L0
		End Get
		Set
			If (String.Equals(Me._ANAL_L0, value) = false) Then
				Me.SendPropertyChanging
				Me._ANAL_L0 = value
				Me.SendPropertyChanged("ANAL_L0")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ANAL_L1", DbType:="Char(15) NOT NULL", CanBeNull:=false)> _
	Public Property ANAL_L1() As String
		Get
			Return Me._ANAL_L1
		End Get
		Set
			If (String.Equals(Me._ANAL_L1, value) = false) Then
				Me.SendPropertyChanging
				Me._ANAL_L1 = value
				Me.SendPropertyChanged("ANAL_L1")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ANAL_L2", DbType:="Char(15) NOT NULL", CanBeNull:=false)> _
	Public Property ANAL_L2() As String
		Get
			Return Me._ANAL_L2
		End Get
		Set
			If (String.Equals(Me._ANAL_L2, value) = false) Then
				Me.SendPropertyChanging
				Me._ANAL_L2 = value
				Me.SendPropertyChanged("ANAL_L2")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ANAL_L3", DbType:="Char(15) NOT NULL", CanBeNull:=false)> _
	Public Property ANAL_L3() As String
		Get
			Return Me._ANAL_L3
		End Get
		Set
			If (String.Equals(Me._ANAL_L3, value) = false) Then
				Me.SendPropertyChanging
				Me._ANAL_L3 = value
				Me.SendPropertyChanged("ANAL_L3")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ANAL_L4", DbType:="Char(15) NOT NULL", CanBeNull:=false)> _
	Public Property ANAL_L4() As String
		Get
			Return Me._ANAL_L4
		End Get
		Set
			If (String.Equals(Me._ANAL_L4, value) = false) Then
				Me.SendPropertyChanging
				Me._ANAL_L4 = value
				Me.SendPropertyChanged("ANAL_L4")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ANAL_L5", DbType:="Char(15) NOT NULL", CanBeNull:=false)> _
	Public Property ANAL_L5() As String
		Get
			Return Me._ANAL_L5
		End Get
		Set
			If (String.Equals(Me._ANAL_L5, value) = false) Then
				Me.SendPropertyChanging
				Me._ANAL_L5 = value
				Me.SendPropertyChanged("ANAL_L5")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ANAL_L6", DbType:="Char(15) NOT NULL", CanBeNull:=false)> _
	Public Property ANAL_L6() As String
		Get
			Return Me._ANAL_L6
		End Get
		Set
			If (String.Equals(Me._ANAL_L6, value) = false) Then
				Me.SendPropertyChanging
				Me._ANAL_L6 = value
				Me.SendPropertyChanged("ANAL_L6")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ANAL_L7", DbType:="Char(15) NOT NULL", CanBeNull:=false)> _
	Public Property ANAL_L7() As String
		Get
			Return Me._ANAL_L7
		End Get
		Set
			If (String.Equals(Me._ANAL_L7, value) = false) Then
				Me.SendPropertyChanging
				Me._ANAL_L7 = value
				Me.SendPropertyChanged("ANAL_L7")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ANAL_L8", DbType:="Char(15) NOT NULL", CanBeNull:=false)> _
	Public Property ANAL_L8() As String
		Get
			Return Me._ANAL_L8
		End Get
		Set
			If (String.Equals(Me._ANAL_L8, value) = false) Then
				Me.SendPropertyChanging
				Me._ANAL_L8 = value
				Me.SendPropertyChanged("ANAL_L8")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ANAL_L9", DbType:="Char(15) NOT NULL", CanBeNull:=false)> _
	Public Property ANAL_L9() As String
		Get
			Return Me._ANAL_L9
		End Get
		Set
			If (String.Equals(Me._ANAL_L9, value) = false) Then
				Me.SendPropertyChanging
				Me._ANAL_L9 = value
				Me.SendPropertyChanged("ANAL_L9")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_UPDATED", DbType:="Int NOT NULL")> _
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
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_UPDATED_BY", DbType:="Char(5) NOT NULL", CanBeNull:=false)> _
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
	
	Protected Overridable Sub SendPropertyChanging()
		If (Not (Me.PropertyChangingEvent) Is Nothing) Then
			RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
		End If
	End Sub
	
	Protected Overridable Sub SendPropertyChanged(ByVal propertyName As [String])
		If (Not (Me.PropertyChangedEvent) Is Nothing) Then
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
		End If
	End Sub
End Class

<Table(Name:="dbo.velvatix_HR_EMPL_CV")> _
Partial Public Class velvatix_HR_EMPL_CV
	Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged
	
	Private Shared emptyChangingEventArgs As PropertyChangingEventArgs = New PropertyChangingEventArgs(String.Empty)
	
	Private _DTB As String
	
	Private _PAGE_NO As Integer
	
	Private _EMPL_CODE As String
	
	Private _FROM_DATE As Integer
	
	Private _TO_DATE As Integer
	
	Private _WORK_POSITION As String
	
	Private _COMPANY As String
	
	Private _PROJECT As String
	
	Private _ACHIVEMENTS As String
	
	Private _REFERENCE As String
	
	Private _NOTES As String
	
	Private _UPDATED As Integer
	
	Private _UPDATED_BY As String
	
	Public Event PropertyChanging As PropertyChangingEventHandler Implements System.ComponentModel.INotifyPropertyChanging.PropertyChanging
	
	Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
	
	Public Sub New()
		MyBase.New
	End Sub
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_DTB", DbType:="Char(3) NOT NULL", CanBeNull:=false, IsPrimaryKey:=true)> _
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
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_PAGE_NO", DbType:="Int NOT NULL", IsPrimaryKey:=true)> _
	Public Property PAGE_NO() As Integer
		Get
			Return Me._PAGE_NO
		End Get
		Set
			If ((Me._PAGE_NO = value)  _
						= false) Then
				Me.SendPropertyChanging
				Me._PAGE_NO = value
				Me.SendPropertyChanged("PAGE_NO")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_EMPL_CODE", DbType:="Char(15) NOT NULL", CanBeNull:=false)> _
	Public Property EMPL_CODE() As String
		Get
			Return Me._EMPL_CODE
		End Get
		Set
			If (String.Equals(Me._EMPL_CODE, value) = false) Then
				Me.SendPropertyChanging
				Me._EMPL_CODE = value
				Me.SendPropertyChanged("EMPL_CODE")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_FROM_DATE", DbType:="Int NOT NULL")> _
	Public Property FROM_DATE() As Integer
		Get
			Return Me._FROM_DATE
		End Get
		Set
			If ((Me._FROM_DATE = value)  _
						= false) Then
				Me.SendPropertyChanging
				Me._FROM_DATE = value
				Me.SendPropertyChanged("FROM_DATE")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_TO_DATE", DbType:="Int NOT NULL")> _
	Public Property TO_DATE() As Integer
		Get
			Return Me._TO_DATE
		End Get
		Set
			If ((Me._TO_DATE = value)  _
						= false) Then
				Me.SendPropertyChanging
				Me._TO_DATE = value
				Me.SendPropertyChanged("TO_DATE")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_WORK_POSITION", DbType:="NVarChar(100) NOT NULL", CanBeNull:=false)> _
	Public Property WORK_POSITION() As String
		Get
			Return Me._WORK_POSITION
		End Get
		Set
			If (String.Equals(Me._WORK_POSITION, value) = false) Then
				Me.SendPropertyChanging
				Me._WORK_POSITION = value
				Me.SendPropertyChanged("WORK_POSITION")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_COMPANY", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)> _
	Public Property COMPANY() As String
		Get
			Return Me._COMPANY
		End Get
		Set
			If (String.Equals(Me._COMPANY, value) = false) Then
				Me.SendPropertyChanging
				Me._COMPANY = value
				Me.SendPropertyChanged("COMPANY")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_PROJECT", DbType:="NVarChar(100) NOT NULL", CanBeNull:=false)> _
	Public Property PROJECT() As String
		Get
			Return Me._PROJECT
		End Get
		Set
			If (String.Equals(Me._PROJECT, value) = false) Then
				Me.SendPropertyChanging
				Me._PROJECT = value
				Me.SendPropertyChanged("PROJECT")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ACHIVEMENTS", DbType:="NVarChar(200) NOT NULL", CanBeNull:=false)> _
	Public Property ACHIVEMENTS() As String
		Get
			Return Me._ACHIVEMENTS
		End Get
		Set
			If (String.Equals(Me._ACHIVEMENTS, value) = false) Then
				Me.SendPropertyChanging
				Me._ACHIVEMENTS = value
				Me.SendPropertyChanged("ACHIVEMENTS")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_REFERENCE", DbType:="NVarChar(100) NOT NULL", CanBeNull:=false)> _
	Public Property REFERENCE() As String
		Get
			Return Me._REFERENCE
		End Get
		Set
			If (String.Equals(Me._REFERENCE, value) = false) Then
				Me.SendPropertyChanging
				Me._REFERENCE = value
				Me.SendPropertyChanged("REFERENCE")
			End If
		End Set
	End Property
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_NOTES", DbType:="NVarChar(200) NOT NULL", CanBeNull:=false)> _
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
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_UPDATED", DbType:="Int NOT NULL")> _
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
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_UPDATED_BY", DbType:="Char(5) NOT NULL", CanBeNull:=false)> _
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
	
	Protected Overridable Sub SendPropertyChanging()
		If (Not (Me.PropertyChangingEvent) Is Nothing) Then
			RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
		End If
	End Sub
	
	Protected Overridable Sub SendPropertyChanged(ByVal propertyName As [String])
		If (Not (Me.PropertyChangedEvent) Is Nothing) Then
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
		End If
	End Sub
End Class

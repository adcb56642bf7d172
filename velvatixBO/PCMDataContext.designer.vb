#Region "Code d'assistance autogénéré par LINQ to SQL"
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Linq.Expressions



<Global.System.Data.Linq.Mapping.DatabaseAttribute(Name:="SUNDB_ZENDEZO")> _
Partial Public Class PCMDataContext
	Inherits System.Data.Linq.DataContext

	Private Shared mappingSource As System.Data.Linq.Mapping.MappingSource = New System.Data.Linq.Mapping.AttributeMappingSource()

#Region "Extensibilité des méthodes"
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

	Public ReadOnly Property velvatix_WBI_FORECASTs() As System.Data.Linq.Table(Of velvatix_WBI_FORECAST)
		Get
			Return Me.GetTable(Of velvatix_WBI_FORECAST)
		End Get
	End Property
End Class

#End Region

Imports System.ComponentModel
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Linq.Expressions
Imports System.Reflection




<Global.System.Data.Linq.Mapping.DatabaseAttribute(Name:="LANLETEC_LORVAZO")>  _
Partial Public Class REF_DATADataContext
    Inherits System.Data.Linq.DataContext
    
    Private Shared mappingSource As System.Data.Linq.Mapping.MappingSource = New System.Data.Linq.Mapping.AttributeMappingSource
    
#Region "Extensibility Method Definitions"
    Partial Private Sub OnCreated()
    End Sub
#End Region
    
    Public Sub New()
        MyBase.New(Global.velvatix.BO.My.MySettings.Default.LANLETEC_LORVAZOConnectionString, mappingSource)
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
    
    Public ReadOnly Property velvatix_RFMSCs() As System.Data.Linq.Table(Of velvatix_RFMSC)
        Get
            Return Me.GetTable(Of velvatix_RFMSC)
        End Get
    End Property
    
    Public ReadOnly Property SSINSTALs() As System.Data.Linq.Table(Of SSINSTAL)
        Get
            Return Me.GetTable(Of SSINSTAL)
        End Get
    End Property
    
    Public ReadOnly Property SSRFMSCs() As System.Data.Linq.Table(Of SSRFMSC)
        Get
            Return Me.GetTable(Of SSRFMSC)
        End Get
    End Property
    
    <Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.velvatix_RFMSC_InsertUpdate")>  _
    Public Function velvatix_RFMSC_InsertUpdate(<Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="VELVATIX_DB", DbType:="Char(3)")> ByVal velvaTix_DB As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="VELVATIX_TB", DbType:="Char(3)")> ByVal velvaTix_TB As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="KEY_FIELDS", DbType:="Char(61)")> ByVal kEY_FIELDS As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="LOOKUP", DbType:="Char(10)")> ByVal lOOKUP As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="UPDATED", DbType:="Char(8)")> ByVal uPDATED As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="PSM_DATA", DbType:="NText")> ByVal pSM_DATA As String) As Integer
        Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), velvaTix_DB, velvaTix_TB, kEY_FIELDS, lOOKUP, uPDATED, pSM_DATA)
        Return CType(result.ReturnValue,Integer)
    End Function
    
    <Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.velvatix_SSRFMSC_InsertUpdate")>  _
    Public Function velvatix_SSRFMSC_InsertUpdate(<Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="SUN_DB", DbType:="Char(3)")> ByVal sUN_DB As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="SUN_TB", DbType:="Char(3)")> ByVal sUN_TB As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="KEY_FIELDS", DbType:="Char(61)")> ByVal kEY_FIELDS As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="LOOKUP", DbType:="Char(10)")> ByVal lOOKUP As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="UPDATED", DbType:="Char(8)")> ByVal uPDATED As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="SUN_DATA", DbType:="NChar(939)")> ByVal sUN_DATA As String) As Integer
        Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), sUN_DB, sUN_TB, kEY_FIELDS, lOOKUP, uPDATED, sUN_DATA)
        Return CType(result.ReturnValue,Integer)
    End Function
    
    <Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.velvatix_SSINSTAL_InsertUpdate")>  _
    Public Function velvatix_SSINSTAL_InsertUpdate(<Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="INS_TB", DbType:="Char(3)")> ByVal iNS_TB As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="INS_KEY", DbType:="Char(61)")> ByVal iNS_KEY As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="SUN_DATA", DbType:="Char(960)")> ByVal sUN_DATA As String) As Integer
        Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), iNS_TB, iNS_KEY, sUN_DATA)
        Return CType(result.ReturnValue,Integer)
    End Function
End Class

<Global.System.Data.Linq.Mapping.TableAttribute(Name:="dbo.velvatix_RFMSC")>  _
Partial Public Class velvatix_RFMSC
    Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged
    
    Private Shared emptyChangingEventArgs As PropertyChangingEventArgs = New System.ComponentModel.PropertyChangingEventArgs(String.Empty)
    
    Private _VELVATIX_DB As String
    
    Private _VELVATIX_TB As String
    
    Private _KEY_FIELDS As String
    
    Private _LOOKUP As String
    
    Private _UPDATED As String
    
    Private _PSM_DATA As String
    
#Region "Extensibility Method Definitions"
    Partial Private Sub OnCreated()
    End Sub
#End Region
    
    Public Sub New()
        MyBase.New
        OnCreated
    End Sub
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_VELVATIX_DB", DbType:="Char(3) NOT NULL", CanBeNull:=false, IsPrimaryKey:=true)>  _
    Public Property VELVATIX_DB() As String
        Get
            Return Me._VELVATIX_DB
        End Get
        Set
            If (String.Equals(Me._VELVATIX_DB, value) = false) Then
                Me.SendPropertyChanging
                Me._VELVATIX_DB = value
                Me.SendPropertyChanged("VELVATIX_DB")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_VELVATIX_TB", DbType:="Char(3) NOT NULL", CanBeNull:=false, IsPrimaryKey:=true)>  _
    Public Property VELVATIX_TB() As String
        Get
            Return Me._VELVATIX_TB
        End Get
        Set
            If (String.Equals(Me._VELVATIX_TB, value) = false) Then
                Me.SendPropertyChanging
                Me._VELVATIX_TB = value
                Me.SendPropertyChanged("VELVATIX_TB")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_KEY_FIELDS", DbType:="Char(61) NOT NULL", CanBeNull:=false, IsPrimaryKey:=true)>  _
    Public Property KEY_FIELDS() As String
        Get
            Return Me._KEY_FIELDS
        End Get
        Set
            If (String.Equals(Me._KEY_FIELDS, value) = false) Then
                Me.SendPropertyChanging
                Me._KEY_FIELDS = value
                Me.SendPropertyChanged("KEY_FIELDS")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_LOOKUP", DbType:="Char(10) NOT NULL", CanBeNull:=false)>  _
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
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_UPDATED", DbType:="Char(8) NOT NULL", CanBeNull:=false)>  _
    Public Property UPDATED() As String
        Get
            Return Me._UPDATED
        End Get
        Set
            If (String.Equals(Me._UPDATED, value) = false) Then
                Me.SendPropertyChanging
                Me._UPDATED = value
                Me.SendPropertyChanged("UPDATED")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_PSM_DATA", DbType:="NText NOT NULL", CanBeNull:=false, UpdateCheck:=System.Data.Linq.Mapping.UpdateCheck.Never)>  _
    Public Property PSM_DATA() As String
        Get
            Return Me._PSM_DATA
        End Get
        Set
            If (String.Equals(Me._PSM_DATA, value) = false) Then
                Me.SendPropertyChanging
                Me._PSM_DATA = value
                Me.SendPropertyChanged("PSM_DATA")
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
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub
End Class

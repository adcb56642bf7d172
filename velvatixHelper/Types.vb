Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.VisualBasic.CompilerServices

Public Interface IInfo
    ReadOnly Property Code As String
    ReadOnly Property Description As String
    ReadOnly Property LookUp As String
End Interface

Public Interface IInfoStatus
    ReadOnly Property Status As Byte
End Interface

Public Enum InfoStatusEnum As Byte
    Active
    Suspended
    Closed
End Enum

Public Enum Status As Byte
    Current
    Suspended
    Null = 3
End Enum

Public Enum ActiveStatus As Byte
    Current = 1
    Suspense = 2
End Enum

''' <summary>A reference object as the user-interface parts see it (chain: ICMSReferenceObject,
''' IPartObject, IGenPartObject; older code implements members through the earlier names).</summary>
Public Interface ICMSReferenceObject
    Function myCommands() As String()
    Function myFullName() As String
    Function myName() As String
    Function myQueryList() As IList
End Interface

Public Interface IPartObject
    Inherits ICMSReferenceObject
    Function CloneBO(newId As String) As Object
End Interface

Public Interface IGenPartObject
    Inherits IPartObject
    Function GetBO(id As String) As Object
End Interface

Public Interface IAction
    Function CommandOf(shortcut As String) As String
End Interface

Public Interface IXML
    Function ToXMLRow() As XElement
End Interface

Public Interface IApprovable
    Sub Approve(notes As String)
    Sub Reject(notes As String)
End Interface

Public Interface IRepository
    Function LoadFromRepository(key As String, Optional decrypt As Boolean = False) As String
    Sub SaveToRepository(key As String, value As String, Optional encrypt As Boolean = False)
    Property ProductCode As String
    Sub SaveToRepositoryWithLookup(key As String, value As String, Optional encrypt As Boolean = False, Optional lookup As String = "")
    Sub DeleteItem(key As String)
    Function DataExists(key As String) As Boolean
    Function ReadLookup(key As String) As String
End Interface

Public Interface ITreeNode(Of T)
    ReadOnly Property HasChildren As Boolean
    ReadOnly Property IsRoot As Boolean
    Function MyChildren() As List(Of T)
    ReadOnly Property ToolTips As String
    ReadOnly Property Text As String
End Interface

''' <summary>Work that can be handed to a background processor.</summary>
Public Interface IProcess
    Function GetDataSize() As Integer
    Function GetProcessingData() As Object
    Function Process() As Csla.Core.BusinessBase
End Interface

''' <summary>Rule argument of the analysis-code rules: the property and its analysis category.</summary>
Public Class AnalRuleArg
    Inherits Csla.Validation.RuleArgs

    Private ReadOnly _analysisCategory As String

    Public Sub New(propertyName As String, analysisCategory As String)
        MyBase.New(propertyName)
        _analysisCategory = analysisCategory
    End Sub

    Public ReadOnly Property AnalysisCategory As String
        Get
            Return _analysisCategory
        End Get
    End Property
End Class

Public Module Action
    ''' <summary>The commands every reference object offers.</summary>
    Public Function StandardReferenceCommands() As String()
        Return {"Create", "Amend", "Examine", "Delete", "Copy"}
    End Function

    ''' <summary>The standard command a shortcut stands for ("E" gives "Examine"); an unknown
    ''' shortcut is returned as it is.</summary>
    Public Function CommandOf(shortcut As String) As String
        If String.IsNullOrEmpty(shortcut) Then Return ""
        Return If(StandardReferenceCommands.FirstOrDefault(Function(c) c.StartsWith(shortcut, StringComparison.OrdinalIgnoreCase)), shortcut)
    End Function
End Module

''' <summary>
''' The licence (serial) of the installation. No serial is installed with this build and none can
''' be read, so FetchSerialInfo returns Nothing and the licence checks refuse.
''' </summary>
<Serializable>
Public Class LanletecSerialInfo
    Private _expiryDate As Date
    Private _users As Integer
    Private _companyID As String = ""
    Private ReadOnly _modules As New List(Of String)
    Private _content As String = ""

    Private Sub New()
    End Sub

    Public Shared Function FetchSerialInfo() As LanletecSerialInfo
        Return Nothing
    End Function

    Public ReadOnly Property ExpiryDate As Date
        Get
            Return _expiryDate
        End Get
    End Property

    ''' <summary>Licensed number of users.</summary>
    Public ReadOnly Property Users As Integer
        Get
            Return _users
        End Get
    End Property

    Public ReadOnly Property CompanyID As String
        Get
            Return _companyID
        End Get
    End Property

    ''' <summary>Codes of the licensed modules ("XL" = SoldeLio).</summary>
    Public Function SerializedModules() As List(Of String)
        Return New List(Of String)(_modules)
    End Function

    Public Function GetSerializationContent() As String
        Return _content
    End Function
End Class

Public NotInheritable Class velvatixHash
    Private Sub New()
    End Sub

    ''' <summary>One-way hash: SHA-256 of the UTF-8 text, as lower-case hex (64 characters).</summary>
    Public Shared Function Hash(s As String) As String
        Using sha As SHA256 = SHA256.Create
            Return String.Concat(sha.ComputeHash(Encoding.UTF8.GetBytes(If(s, ""))).Select(Function(b) b.ToString("x2")))
        End Using
    End Function
End Class

''' <summary>Calls methods by name (late bound), instance or shared, on an object or a Type.</summary>
Public NotInheritable Class velvatixMethodCaller
    Private Sub New()
    End Sub

    Public Shared Function CallMethod(obj As Object, name As String, ParamArray args() As Object) As Object
        If TypeOf obj Is Type Then Return NewLateBinding.LateCall(Nothing, CType(obj, Type), name, args, Nothing, Nothing, Nothing, False)
        Return NewLateBinding.LateCall(obj, Nothing, name, args, Nothing, Nothing, Nothing, False)
    End Function

    ''' <summary>Like CallMethod, but Nothing when the object has no method of that name.</summary>
    Public Shared Function CallMethodIfImplemented(obj As Object, name As String, ParamArray args() As Object) As Object
        If obj Is Nothing Then Return Nothing
        Dim t As Type = If(TypeOf obj Is Type, CType(obj, Type), obj.GetType)
        If Not t.GetMethods(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static).Any(Function(m) String.Equals(m.Name, name, StringComparison.OrdinalIgnoreCase)) Then Return Nothing
        Return CallMethod(obj, name, args)
    End Function
End Class

Public NotInheritable Class velvatixAssemblies
    Private Sub New()
    End Sub

    ''' <summary>The loaded business-object assemblies (velvatixBO...).</summary>
    Public Shared Function GetLanletec_BO_Assemblies() As IEnumerable(Of Assembly)
        Return AppDomain.CurrentDomain.GetAssemblies.Where(Function(a) a.GetName.Name.StartsWith("velvatixBO", StringComparison.OrdinalIgnoreCase)).ToList
    End Function
End Class

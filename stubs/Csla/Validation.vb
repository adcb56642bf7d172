' Stand-in for CSLA .NET 3.x (not served here): validation rules, broken rules and common rules.
Imports System.Reflection
Imports System.Text.RegularExpressions

Namespace Csla.Validation

    Public Enum RuleSeverity
        [Error] = 0
        Warning = 1
        Information = 2
    End Enum

    Public Delegate Function RuleHandler(target As Object, e As RuleArgs) As Boolean
    Public Delegate Function RuleHandler(Of T, R As RuleArgs)(target As T, e As R) As Boolean

    <Serializable>
    Public Class ValidationException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
        Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub
    End Class

    ''' <summary>What a rule handler gets: the property it checks, and the outcome it reports back.</summary>
    Public Class RuleArgs
        Private ReadOnly _propertyName As String
        Private ReadOnly _friendlyName As String

        Public Sub New(propertyName As String)
            _propertyName = propertyName
        End Sub
        Public Sub New(propertyName As String, friendlyName As String)
            Me.New(propertyName)
            _friendlyName = friendlyName
        End Sub

        Public ReadOnly Property PropertyName As String
            Get
                Return _propertyName
            End Get
        End Property
        Friend ReadOnly Property PropertyFriendlyName As String
            Get
                Return If(String.IsNullOrEmpty(_friendlyName), _propertyName, _friendlyName)
            End Get
        End Property
        Public Property Description As String
        Public Property Severity As RuleSeverity = RuleSeverity.Error
        Public Property StopProcessing As Boolean

        Public Overrides Function ToString() As String
            Return _propertyName
        End Function
    End Class

    <Serializable>
    Public Class BrokenRule
        Friend Sub New(ruleName As String, e As RuleArgs)
            Me.RuleName = ruleName
            Description = e.Description
            [Property] = e.PropertyName
            Severity = e.Severity
        End Sub
        Friend ReadOnly Property RuleName As String
        Public ReadOnly Property Description As String
        Public ReadOnly Property [Property] As String
        Public ReadOnly Property Severity As RuleSeverity
        Public Overrides Function ToString() As String
            Return Description
        End Function
    End Class

    <Serializable>
    Public Class BrokenRulesCollection
        Inherits ObjectModel.Collection(Of BrokenRule)

        ''' <summary>
        ''' This collection derives from Collection(Of BrokenRule), so any caller can add or remove
        ''' entries. CSLA's BrokenRulesCollection is read-only to callers.
        ''' </summary>
        Friend Sub Remove(ruleName As String)
            For i As Integer = Count - 1 To 0 Step -1
                If Items(i).RuleName = ruleName Then RemoveAt(i)
            Next
        End Sub

        ''' <summary>
        ''' Here ErrorCount is a Friend method with no warning or information counterparts. In CSLA,
        ''' ErrorCount, WarningCount and InformationCount are public properties of the collection.
        ''' </summary>
        Friend Function ErrorCount() As Integer
            Return Items.Where(Function(r) r.Severity = RuleSeverity.Error).Count()
        End Function

        ''' <summary>The descriptions, one per line.</summary>
        Public Overrides Function ToString() As String
            Return String.Join(Environment.NewLine, Items.Select(Function(r) r.Description))
        End Function
    End Class

    ''' <summary>One rule: handler, arguments, priority and a name unique within its list.</summary>
    Friend NotInheritable Class RuleMethod
        Friend ReadOnly Handler As RuleHandler, Args As RuleArgs, Priority As Integer, Name As String
        Private ReadOnly _severity As RuleSeverity

        Friend Sub New(handler As RuleHandler, method As MethodInfo, args As RuleArgs, priority As Integer, index As Integer)
            Me.Handler = handler
            Me.Args = args
            Me.Priority = priority
            _severity = args.Severity
            Name = String.Format("rule://{0}/{1}/{2}", method.Name, args.PropertyName, index)
        End Sub

        ''' <summary>Runs the rule; returns the broken rule, or Nothing when it passes.</summary>
        Friend Function Invoke(target As Object, ByRef stopProcessing As Boolean) As BrokenRule
            SyncLock Me
                Args.Description = String.Empty
                Args.Severity = _severity
                Args.StopProcessing = False
                Dim ok As Boolean = Handler(target, Args)
                stopProcessing = Args.StopProcessing
                Return If(ok, Nothing, New BrokenRule(Name, Args))
            End SyncLock
        End Function
    End Class

    ''' <summary>Rules of one business type, added once by its AddBusinessRules.</summary>
    Friend NotInheritable Class RuleSet
        Friend ReadOnly Rules As New Dictionary(Of String, List(Of RuleMethod))(StringComparer.Ordinal)
        Friend ReadOnly Dependants As New Dictionary(Of String, List(Of String))(StringComparer.Ordinal)
        Friend ProcessThroughPriority As Integer
        Private _count As Integer

        Friend Sub Add(handler As RuleHandler, method As MethodInfo, args As RuleArgs, priority As Integer)
            Dim list As List(Of RuleMethod) = Nothing
            If Not Rules.TryGetValue(args.PropertyName, list) Then
                list = New List(Of RuleMethod)
                Rules.Add(args.PropertyName, list)
            End If
            _count += 1
            Dim rule As New RuleMethod(handler, method, args, priority, _count)
            ' Stable order: by priority, then in the order added.
            Dim at As Integer = list.FindIndex(Function(r) r.Priority > priority)
            If at < 0 Then list.Add(rule) Else list.Insert(at, rule)
        End Sub

        Friend Sub AddDependant(propertyName As String, dependantPropertyName As String)
            Dim list As List(Of String) = Nothing
            If Not Dependants.TryGetValue(propertyName, list) Then
                list = New List(Of String)
                Dependants.Add(propertyName, list)
            End If
            If Not list.Contains(dependantPropertyName) Then list.Add(dependantPropertyName)
        End Sub
    End Class

    ''' <summary>The rules of one business object and the rules it currently breaks.</summary>
    <Serializable>
    Public Class ValidationRules
        Private Shared ReadOnly _typeRules As New Dictionary(Of Type, RuleSet)

        <NonSerialized> Private _target As Object
        <NonSerialized> Private _shared As RuleSet
        <NonSerialized> Private _adding As RuleSet
        <NonSerialized> Private _instance As RuleSet
        Private ReadOnly _broken As New BrokenRulesCollection

        ''' <summary>Binds to the target; the first object of a type runs addTypeRules to fill the type's rules.</summary>
        Friend Sub SetTarget(target As Object, Optional addTypeRules As Action = Nothing)
            _target = target
            _instance = New RuleSet
            Dim t As Type = target.GetType()
            SyncLock _typeRules
                If _typeRules.TryGetValue(t, _shared) Then Return
                Dim rs As New RuleSet
                If addTypeRules IsNot Nothing Then
                    _adding = rs
                    Try
                        addTypeRules()
                    Finally
                        _adding = Nothing
                    End Try
                End If
                _typeRules.Add(t, rs)
                _shared = rs
            End SyncLock
        End Sub

        ' Rules added by AddBusinessRules belong to the type; any added later only to this object.
        Private ReadOnly Property TypeSet As RuleSet
            Get
                Return If(_adding, _instance)
            End Get
        End Property

        Friend ReadOnly Property BrokenRules As BrokenRulesCollection
            Get
                Return _broken
            End Get
        End Property

        Friend ReadOnly Property IsValid As Boolean
            Get
                Return _broken.ErrorCount() = 0
            End Get
        End Property

        ''' <summary>Once an Error rule of a property is broken, rules with a higher priority than this are skipped.</summary>
        Public Property ProcessThroughPriority As Integer
            Get
                Return If(_adding, _shared).ProcessThroughPriority
            End Get
            Set(value As Integer)
                Dim rs As RuleSet = If(_adding, _shared)
                rs.ProcessThroughPriority = value
            End Set
        End Property

        Public Sub AddRule(handler As RuleHandler, propertyName As String)
            AddRule(handler, New RuleArgs(propertyName), 0)
        End Sub
        Public Sub AddRule(handler As RuleHandler, propertyName As String, priority As Integer)
            AddRule(handler, New RuleArgs(propertyName), priority)
        End Sub
        Public Sub AddRule(handler As RuleHandler, args As RuleArgs)
            AddRule(handler, args, 0)
        End Sub
        Public Sub AddRule(handler As RuleHandler, args As RuleArgs, priority As Integer)
            TypeSet.Add(handler, handler.Method, args, priority)
        End Sub

        Public Sub AddRule(Of T)(handler As RuleHandler(Of T, RuleArgs), propertyName As String)
            AddRule(Of T, RuleArgs)(handler, New RuleArgs(propertyName), 0)
        End Sub
        Public Sub AddRule(Of T)(handler As RuleHandler(Of T, RuleArgs), propertyName As String, priority As Integer)
            AddRule(Of T, RuleArgs)(handler, New RuleArgs(propertyName), priority)
        End Sub
        Public Sub AddRule(Of T, R As RuleArgs)(handler As RuleHandler(Of T, R), args As R)
            AddRule(Of T, R)(handler, args, 0)
        End Sub
        Public Sub AddRule(Of T, R As RuleArgs)(handler As RuleHandler(Of T, R), args As R, priority As Integer)
            TypeSet.Add(Function(target, e) handler(DirectCast(target, T), DirectCast(e, R)), handler.Method, args, priority)
        End Sub

        Public Sub AddInstanceRule(handler As RuleHandler, propertyName As String)
            _instance.Add(handler, handler.Method, New RuleArgs(propertyName), 0)
        End Sub

        Public Sub AddDependantProperty(propertyName As String, dependantPropertyName As String)
            TypeSet.AddDependant(propertyName, dependantPropertyName)
        End Sub
        Public Sub AddDependantProperty(propertyName As String, dependantPropertyName As String, isBidirectional As Boolean)
            TypeSet.AddDependant(propertyName, dependantPropertyName)
            If isBidirectional Then TypeSet.AddDependant(dependantPropertyName, propertyName)
        End Sub

        ''' <summary>Checks every rule of every property.</summary>
        Public Sub CheckRules()
            Dim names As New HashSet(Of String)(_shared.Rules.Keys)
            names.UnionWith(_instance.Rules.Keys)
            For Each name As String In names
                CheckProperty(name)
            Next
        End Sub

        ''' <summary>Checks the rules of one property and of the properties that depend on it.</summary>
        Public Sub CheckRules(propertyName As String)
            CheckProperty(propertyName)
            For Each rs As RuleSet In {_shared, _instance}
                Dim deps As List(Of String) = Nothing
                If rs.Dependants.TryGetValue(propertyName, deps) Then deps.ForEach(AddressOf CheckProperty)
            Next
        End Sub

        Private Sub CheckProperty(propertyName As String)
            Dim rules As New List(Of RuleMethod), list As List(Of RuleMethod) = Nothing
            If _shared.Rules.TryGetValue(propertyName, list) Then rules.AddRange(list)
            If _instance.Rules.TryGetValue(propertyName, list) Then rules.AddRange(list)
            If rules.Count = 0 Then Return
            rules = rules.OrderBy(Function(r) r.Priority).ToList()
            Dim errorBroken As Boolean = False
            For Each rule As RuleMethod In rules
                _broken.Remove(rule.Name)
            Next
            For Each rule As RuleMethod In rules
                If errorBroken AndAlso rule.Priority > _shared.ProcessThroughPriority Then Exit For
                Dim stopNow As Boolean
                Dim broken As BrokenRule = rule.Invoke(_target, stopNow)
                If broken IsNot Nothing Then
                    _broken.Add(broken)
                    If broken.Severity = RuleSeverity.Error Then errorBroken = True
                End If
                If stopNow Then Exit For
            Next
        End Sub

    End Class

    Public NotInheritable Class CommonRules

        Private Sub New()
        End Sub

        Private Shared Function GetValue(target As Object, propertyName As String) As Object
            Dim p As PropertyInfo = target.GetType().GetProperty(propertyName, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
            Return p.GetValue(target, Nothing)
        End Function

        Public Shared Function StringRequired(target As Object, e As RuleArgs) As Boolean
            If String.IsNullOrEmpty(CStr(GetValue(target, e.PropertyName))) Then
                e.Description = String.Format("{0} required", e.PropertyFriendlyName)
                Return False
            End If
            Return True
        End Function

        Public Shared Function StringMaxLength(target As Object, e As RuleArgs) As Boolean
            Dim max As Integer = DirectCast(e, MaxLengthRuleArgs).MaxLength
            Dim value As String = CStr(GetValue(target, e.PropertyName))
            If value IsNot Nothing AndAlso value.Length > max Then
                e.Description = String.Format("{0} can not exceed {1} characters", e.PropertyFriendlyName, max)
                Return False
            End If
            Return True
        End Function

        Public Shared Function IntegerMaxValue(target As Object, e As RuleArgs) As Boolean
            Dim max As Integer = DirectCast(e, IntegerMaxValueRuleArgs).MaxValue
            If CInt(GetValue(target, e.PropertyName)) > max Then
                e.Description = String.Format("{0} can not exceed {1}", e.PropertyFriendlyName, max)
                Return False
            End If
            Return True
        End Function

        Public Shared Function RegExMatch(target As Object, e As RuleArgs) As Boolean
            Dim value As Object = GetValue(target, e.PropertyName)
            If Not DirectCast(e, RegExRuleArgs).RegEx.IsMatch(If(value Is Nothing, String.Empty, value.ToString())) Then
                e.Description = String.Format("{0} does not match regular expression", e.PropertyFriendlyName)
                Return False
            End If
            Return True
        End Function

        Public Class MaxLengthRuleArgs
            Inherits RuleArgs
            Public Sub New(propertyName As String, maxLength As Integer)
                MyBase.New(propertyName)
                Me.MaxLength = maxLength
            End Sub
            Public ReadOnly Property MaxLength As Integer
        End Class

        Public Class IntegerMaxValueRuleArgs
            Inherits RuleArgs
            Public Sub New(propertyName As String, maxValue As Integer)
                MyBase.New(propertyName)
                Me.MaxValue = maxValue
            End Sub
            Public ReadOnly Property MaxValue As Integer
        End Class

        Public Class RegExRuleArgs
            Inherits RuleArgs
            Public Sub New(propertyName As String, regex As String)
                MyBase.New(propertyName)
                Me.RegEx = New Regex(regex)
            End Sub
            Public ReadOnly Property RegEx As Regex
        End Class

    End Class

End Namespace

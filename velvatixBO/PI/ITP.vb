' Holds a user's default header values for an item pick movement, loaded from and saved to a keyed
' XML store instead of a database table. GetITP builds an instance, reads the XML saved for the
' current user and falls back to a shared entry, then runs validation. Save writes the same fields
' back as XML, always under the per-user key. Property setters share the CSLA pattern: check write
' permission, turn Nothing into an empty string, and raise a change only when the value differs. A
' single rule on MvmntType accepts only movement definitions whose Rit is "I" or "T".
Imports System.Xml.Serialization
Imports velvatix.Helper
Imports Csla
Imports System.Data.Linq.SqlClient
Imports System.Xml.Linq
Imports System.Resources
Imports ClientDBI

Namespace PI
''' <summary>
''' Serializable so CSLA can copy and transport the object. Only the movement type, account, asset,
''' location and analysis fields survive a Save/GetITP round trip.
''' </summary>
<Serializable()> Public Class ITP
    Inherits BusinessBase(Of ITP)

#Region "Data Definitions"
    ''' <summary>
    ''' Set once in the constructor from the current BE code in the context. It is neither persisted
    ''' nor exposed by any property.
    ''' </summary>
    Private _DTB As String = String.Empty

#Region "Header Data Fields"

    ''' <summary>
    ''' The only field with a validation rule. Every change through MvmntType re-runs
    ''' MovementTypeValidator via PropertyHasChanged.
    ''' </summary>
    Private _mvmntType As String = String.Empty

    ''' <summary>
    ''' Period, the two dates and the two references are not written by Save or read by GetITP, so a
    ''' loaded instance always starts with these at their initial values.
    ''' </summary>
    Private _period As New SmartPeriod
    ''' <summary>
    ''' Friend rather than Private, so other code in this assembly can set the movement date without
    ''' going through the property, its permission check or change tracking.
    ''' </summary>
    Friend _mvmntDate As SmartDate
    Private _mvmntRef As String = String.Empty
    Private _recptRef As String = String.Empty
    Private _auditDate As SmartDate

#End Region
    'header analysis data fields
    'header GL Code And AnalysisFields
    Private _accntCode As String = String.Empty
    ''' <summary>
    ''' From here to _analM9, each field is saved and restored under an XML element with exactly the
    ''' field's name.
    ''' </summary>
    Private _assetCode As String = String.Empty
    Private _assetSub As String = String.Empty
    Private _toLocation As String = String.Empty
    'header AnalysisFields
    Private _analM0 As String = String.Empty
    Private _analM1 As String = String.Empty
    Private _analM2 As String = String.Empty
    Private _analM3 As String = String.Empty
    Private _analM4 As String = String.Empty
    Private _analM5 As String = String.Empty
    Private _analM6 As String = String.Empty
    Private _analM7 As String = String.Empty
    Private _analM8 As String = String.Empty
    Private _analM9 As String = String.Empty

#End Region

    ''' <summary>
    ''' CanWriteProperty with True throws instead of returning False when the user may not write the
    ''' property. PropertyHasChanged then marks the object dirty and checks the rules for that
    ''' property name.
    ''' </summary>
    Public Property MvmntType() As String
        Get
            Return _mvmntType
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("MvmntType", True)
            If value Is Nothing Then value = String.Empty
            If Not _mvmntType.Equals(value) Then
                _mvmntType = value
                PropertyHasChanged("MvmntType")
            End If
        End Set
    End Property

    Public Property Period() As String
        Get
            Return _period.Text
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("Period", True)
            If value Is Nothing Then value = String.Empty
            ' The comparison uses SmartPeriod's own Equals against the raw string, not the Text
            ' value.
            If Not _period.Equals(value) Then
                _period.Text = value
                PropertyHasChanged("Period")
            End If
        End Set
    End Property

    Public Property MvmntDate() As String
        Get
            Return _mvmntDate.Text
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("MvmntDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _mvmntDate.Equals(value) Then
                ' The date is kept as a SmartDate, so the string is parsed when Text is assigned
                ' and reformatted by the getter.
                _mvmntDate.Text = value
                PropertyHasChanged("MvmntDate")
            End If
        End Set
    End Property

    Public Property MvmntRef() As String
        Get
            Return _mvmntRef
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("MvmntRef", True)
            If value Is Nothing Then value = String.Empty
            If Not _mvmntRef.Equals(value) Then
                _mvmntRef = value
                PropertyHasChanged("MvmntRef")
            End If
        End Set
    End Property

    Public Property RecptRef() As String
        Get
            Return _recptRef
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("RecptRef", True)
            If value Is Nothing Then value = String.Empty
            If Not _recptRef.Equals(value) Then
                _recptRef = value
                PropertyHasChanged("RecptRef")
            End If
        End Set
    End Property

    Public Property AuditDate() As String
        Get
            Return _auditDate.Text
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("AuditDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _auditDate.Equals(value) Then
                _auditDate.Text = value
                PropertyHasChanged("AuditDate")
            End If
        End Set
    End Property

#Region "Analysis Fields Properties"

    Public Property AccntCode() As String
        Get
            Return _accntCode
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("AccntCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _accntCode.Equals(value) Then
                _accntCode = value
                PropertyHasChanged("AccntCode")
            End If
        End Set
    End Property

    Public Property AssetCode() As String
        Get
            Return _assetCode
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("AssetCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _assetCode.Equals(value) Then
                _assetCode = value
                PropertyHasChanged("AssetCode")
            End If
        End Set
    End Property

    Public Property AssetSub() As String
        Get
            Return _assetSub
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("AssetSub", True)
            If value Is Nothing Then value = String.Empty
            If Not _assetSub.Equals(value) Then
                _assetSub = value
                PropertyHasChanged("AssetSub")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as the other setters, but without the CanWriteProperty call.
    ''' </summary>
    Public Property ToLocation() As String
        Get
            Return _toLocation
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _toLocation.Equals(value) Then
                _toLocation = value
                PropertyHasChanged("ToLocation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' AnalM0 to AnalM9 are ten free-text analysis codes with identical handling. Each one is
    ''' persisted individually by Save.
    ''' </summary>
    Public Property AnalM0() As String
        Get
            Return _analM0
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("AnalM0", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM0.Equals(value) Then
                _analM0 = value
                PropertyHasChanged("AnalM0")
            End If
        End Set
    End Property

    Public Property AnalM1() As String
        Get
            Return _analM1
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("AnalM1", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM1.Equals(value) Then
                _analM1 = value
                PropertyHasChanged("AnalM1")
            End If
        End Set
    End Property

    Public Property AnalM2() As String
        Get
            Return _analM2
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("AnalM2", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM2.Equals(value) Then
                _analM2 = value
                PropertyHasChanged("AnalM2")
            End If
        End Set
    End Property

    Public Property AnalM3() As String
        Get
            Return _analM3
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("AnalM3", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM3.Equals(value) Then
                _analM3 = value
                PropertyHasChanged("AnalM3")
            End If
        End Set
    End Property

    Public Property AnalM4() As String
        Get
            Return _analM4
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("AnalM4", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM4.Equals(value) Then
                _analM4 = value
                PropertyHasChanged("AnalM4")
            End If
        End Set
    End Property

    Public Property AnalM5() As String
        Get
            Return _analM5
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("AnalM5", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM5.Equals(value) Then
                _analM5 = value
                PropertyHasChanged("AnalM5")
            End If
        End Set
    End Property

    Public Property AnalM6() As String
        Get
            Return _analM6
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("AnalM6", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM6.Equals(value) Then
                _analM6 = value
                PropertyHasChanged("AnalM6")
            End If
        End Set
    End Property

    Public Property AnalM7() As String
        Get
            Return _analM7
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("AnalM7", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM7.Equals(value) Then
                _analM7 = value
                PropertyHasChanged("AnalM7")
            End If
        End Set
    End Property

    Public Property AnalM8() As String
        Get
            Return _analM8
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("AnalM8", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM8.Equals(value) Then
                _analM8 = value
                PropertyHasChanged("AnalM8")
            End If
        End Set
    End Property

    Public Property AnalM9() As String
        Get
            Return _analM9
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("AnalM9", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM9.Equals(value) Then
                _analM9 = value
                PropertyHasChanged("AnalM9")
            End If
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Returns a fixed string, so every ITP instance reports the same identity value to CSLA.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return "ItemPickHeader"
    End Function

    ''' <summary>
    ''' Ignores its argument. The integer 0 is converted to the declared String return, so the
    ''' caller always receives "0".
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As String
        Return 0
    End Function

#Region "Shared Rules"

    ''' <summary>
    ''' Looks up the movement definition for the current _mvmntType. The validator reads Rit and
    ''' MovementType from the returned MDInfo.
    ''' </summary>
    Public Function MTypeInfo() As MDInfo
        Return MDInfoList.GetMDinfo(_mvmntType)
    End Function

    ''' <summary>
    ''' Fails in two cases. An empty Rit means no definition was found, and the message is built
    ''' from the NOSUCHITEM resource with the MD label and the type code. A Rit other than "I" or
    ''' "T" fails with the issuing/transfer prompt. For example, Rit "I" passes, while Rit "R" fails
    ''' with the second message.
    ''' </summary>
    Private Shared Function MovementTypeValidator(ByVal target As Object, ByVal e As RuleArgs) As Boolean
        Dim pHead As ITP = CType(target, ITP)
        Dim mdInfo As MDInfo = pHead.MTypeInfo
        If String.IsNullOrEmpty(mdInfo.Rit) Then
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("MD"), mdInfo.MovementType)
            Return False
        End If
        ' The empty Then branch is the accepting path. Only the Else branch sets a description and
        ' rejects.
        If mdInfo.Rit = "I" OrElse mdInfo.Rit = "T" Then
        Else
            e.Description = SatResourceProxy.ResStr("Please select an Issuing/Transfer Movement")
            Return False
        End If
        Return True
    End Function

    Private Sub AddSharedCommonRules()
        ' The rule is attached only to MvmntType. It runs when that property changes or when
        ' CheckRules runs for the whole object, as GetITP does.
        ValidationRules.AddRule(AddressOf MovementTypeValidator, _
                                "MvmntType")
    End Sub

#End Region

    Protected Overrides Sub AddBusinessRules()
        ' Registers this class's rule before the base class adds its own.
        AddSharedCommonRules()
        MyBase.AddBusinessRules()
    End Sub

    ''' <summary>
    ''' Private, so instances come only from GetITP. That keeps _DTB set from the current context.
    ''' </summary>
    Private Sub New()

        _DTB = Helper.Context.velvatixContext.CurrentBECode()
    End Sub
    ''' <summary>
    ''' Factory that always returns an instance, even when nothing is stored or the stored XML is
    ''' bad. Fields without a saved value keep their empty-string defaults.
    ''' </summary>
    Public Shared Function GetITP() As ITP

        Dim result As New ITP
        ' The key is per user. For example, user code "U1" gives "ItemPickHeaderU1", the same key
        ' Save writes to.
        Dim pageCode As String = "ItemPickHeader" & Helper.Context.velvatixContext.CurrentUserCode()
        Dim repo As New RFMSCRepository
        ' Starts as an empty ITP element, so a failed parse below still leaves a root to query.
        Dim root As XElement = <ITP><%= "" %></ITP>
        ' Falls back to the shared "ItemPickHeader" entry when the user has none saved. Save never
        ' writes that shared entry.
        If Not repo.DataExists(pageCode) Then
            pageCode = "ItemPickHeader"
        End If

        ' If neither key exists, no field is read and all persisted fields stay empty.
        If repo.DataExists(pageCode) Then
            Dim xmlString As String = repo.LoadFromRepository(pageCode, False)
            Try
                ' A parse error is logged and swallowed. The empty root then gives no matching
                ' elements, so every field loads with no saved value.
                root = XElement.Parse(xmlString)

            Catch ex As Exception
                Helper.TextLogger.Log(ex)
            End Try

            ' Value on the Descendants sequence yields the first matching element's text, or
            ' Nothing when there is none; that result goes to Nz with String.Empty. Fields are
            ' assigned directly, bypassing setters, so no change is flagged while loading.
            result._mvmntType = Nz(root.Descendants(XName.Get("_mvmntType", "")).Value, String.Empty)
            result._accntCode = Nz(root.Descendants(XName.Get("_accntCode", "")).Value, String.Empty)
            result._assetCode = Nz(root.Descendants(XName.Get("_assetCode", "")).Value, String.Empty)
            result._assetSub = Nz(root.Descendants(XName.Get("_assetSub", "")).Value, String.Empty)
            result._toLocation = Nz(root.Descendants(XName.Get("_toLocation", "")).Value, String.Empty)
            result._analM0 = Nz(root.Descendants(XName.Get("_analM0", "")).Value, String.Empty)
            result._analM1 = Nz(root.Descendants(XName.Get("_analM1", "")).Value, String.Empty)
            result._analM2 = Nz(root.Descendants(XName.Get("_analM2", "")).Value, String.Empty)
            result._analM3 = Nz(root.Descendants(XName.Get("_analM3", "")).Value, String.Empty)
            result._analM4 = Nz(root.Descendants(XName.Get("_analM4", "")).Value, String.Empty)
            result._analM5 = Nz(root.Descendants(XName.Get("_analM5", "")).Value, String.Empty)
            result._analM6 = Nz(root.Descendants(XName.Get("_analM6", "")).Value, String.Empty)
            result._analM7 = Nz(root.Descendants(XName.Get("_analM7", "")).Value, String.Empty)
            result._analM8 = Nz(root.Descendants(XName.Get("_analM8", "")).Value, String.Empty)
            result._analM9 = Nz(root.Descendants(XName.Get("_analM9", "")).Value, String.Empty)

        End If

        ' Runs every rule once on the loaded values, so a stored movement type that is unknown or
        ' not "I"/"T" shows as broken as soon as the object is returned.
        result.ValidationRules.CheckRules()
        Return result
    End Function

    ''' <summary>
    ''' Replaces the CSLA save with a direct XML write to the repository. It returns the same
    ''' instance rather than a new copy.
    ''' </summary>
    Public Overrides Function Save() As ITP
        Dim pageCode As String = "ItemPickHeader" & Helper.Context.velvatixContext.CurrentUserCode()
        ' Element names must stay identical to the names GetITP queries, or the value will not be
        ' restored on the next load.
        Dim root As New XElement("ITP")
        root.Add(New XElement("_mvmntType", _mvmntType))
        root.Add(New XElement("_accntCode", _accntCode))
        root.Add(New XElement("_assetCode", _assetCode))
        root.Add(New XElement("_assetSub", _assetSub))
        root.Add(New XElement("_toLocation", _toLocation))
        root.Add(New XElement("_analM0", _analM0))
        root.Add(New XElement("_analM1", _analM1))
        root.Add(New XElement("_analM2", _analM2))
        root.Add(New XElement("_analM3", _analM3))
        root.Add(New XElement("_analM4", _analM4))
        root.Add(New XElement("_analM5", _analM5))
        root.Add(New XElement("_analM6", _analM6))
        root.Add(New XElement("_analM7", _analM7))
        root.Add(New XElement("_analM8", _analM8))
        root.Add(New XElement("_analM9", _analM9))
        ' The serialized text of the whole ITP element is what LoadFromRepository later returns
        ' for XElement.Parse.
        Dim xmlString As String = root.ToString()
        Dim repo As New RFMSCRepository
        repo.SaveToRepository(pageCode, xmlString, False)
        Return Me
    End Function

End Class

End Namespace

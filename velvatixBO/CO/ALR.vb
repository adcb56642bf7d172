' Keeps one persisted record keyed by AlrCode: ten boolean flags, a description, a ratio option
' and the XML text of a query definition, all stored as attributes of one XML element in a
' velvatix_RFMSC row. Rows are matched by the current BE code, the "ALR" table code and the key.
' Factory methods go through the CSLA data portal to create, fetch and delete, and Save first
' serializes the parsed MyQD back into that XML text before saving. MyQdText and MyQD share a
' lazily parsed cache, which the text setter clears. The flags decide which ANAL_T fields
' DecorateAnalysisCode adds to a query, and the constructor sets their defaults for a new object
' from LA.NDInfoList.
Imports Csla
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules

Namespace CO
<Serializable()> _
Public Class ALR
    Inherits BusinessBase(Of ALR)
    Implements IGenPartObject, IComparable


#Region " Business Methods "

    ''' <summary>
    ''' Business-entity code taken from the current context when the object is constructed; fetch,
    ''' insert and delete all filter rows by it.
    ''' </summary>
    Private _DTB As String = String.Empty
    ''' <summary>
    ''' Table code for this type: the VELVATIX_TB filter in every query, the root element name of
    ''' the stored XML, and the resource key used in error messages.
    ''' </summary>
    Friend Const zt As String = "ALR"

#Region " Persistent Fields "

    'Primary Key
    Private _alrCode As String = String.Empty
    '/Primary Key

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property AlrCode() As String
        Get
            Return _alrCode
        End Get
    End Property


    Private _descriptn As String = String.Empty
    ''' <summary>
    ''' Like the other string setters, this maps Nothing to an empty string, so the field never
    ''' holds Nothing and the Equals call is safe to make. PropertyHasChanged fires only on a real
    ''' change, so assigning the same text leaves IsDirty untouched.
    ''' </summary>
    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Descriptn", True)
            If value Is Nothing Then value = String.Empty

            If Not _descriptn.Equals(value) Then
                _descriptn = value
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property


    Private _myQd As String = String.Empty
    ''' <summary>
    ''' Raw XML text of the query definition, persisted as the _myQd attribute; MyQD parses it on
    ''' demand.
    ''' </summary>
    Public Property MyQdText() As String
        Get
            Return _myQd
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MyQdText", True)
            If value Is Nothing Then value = String.Empty

            If Not _myQd.Equals(value) Then
                _myQd = value
                _Qd = Nothing                '.............have to invalidate the parsed version
                PropertyHasChanged("MyQdText")
            End If
        End Set
    End Property


    ''' <summary>
    ''' T0 to T9 all follow this pattern: a False flag makes DecorateAnalysisCode add the matching
    ''' LA\ANAL_Tn field, and a True flag leaves it out.
    ''' </summary>
    Private _t0 As Boolean = False
    Public Property T0() As Boolean
        Get
            Return _t0
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("T0", True)

            If Not _t0.Equals(value) Then

                _t0 = value
                PropertyHasChanged("T0")
            End If
        End Set
    End Property

    Private _t1 As Boolean = False
    Public Property T1() As Boolean
        Get
            Return _t1
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("T1", True)


            If Not _t1.Equals(value) Then

                _t1 = value
                PropertyHasChanged("T1")
            End If
        End Set
    End Property


    Private _t2 As Boolean = False
    Public Property T2() As Boolean
        Get
            Return _t2
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("T2", True)

            If Not _t2.Equals(value) Then

                _t2 = value
                PropertyHasChanged("T2")
            End If
        End Set
    End Property


    Private _t3 As Boolean = False
    Public Property T3() As Boolean
        Get
            Return _t3
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("T3", True)


            If Not _t3.Equals(value) Then

                _t3 = value
                PropertyHasChanged("T3")
            End If
        End Set
    End Property


    Private _t4 As Boolean = False
    Public Property T4() As Boolean
        Get
            Return _t4
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("T4", True)


            If Not _t4.Equals(value) Then

                _t4 = value
                PropertyHasChanged("T4")
            End If
        End Set
    End Property


    Private _t5 As Boolean = False
    Public Property T5() As Boolean
        Get
            Return _t5
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("T5", True)

            If Not _t5.Equals(value) Then

                _t5 = value
                PropertyHasChanged("T5")
            End If
        End Set
    End Property


    Private _t6 As Boolean = False
    Public Property T6() As Boolean
        Get
            Return _t6
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("T6", True)


            If Not _t6.Equals(value) Then

                _t6 = value
                PropertyHasChanged("T6")
            End If
        End Set
    End Property


    Private _t7 As Boolean = False
    Public Property T7() As Boolean
        Get
            Return _t7
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("T7", True)


            If Not _t7.Equals(value) Then

                _t7 = value
                PropertyHasChanged("T7")
            End If
        End Set
    End Property


    Private _t8 As Boolean = False
    Public Property T8() As Boolean
        Get
            Return _t8
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("T8", True)


            If Not _t8.Equals(value) Then

                _t8 = value
                PropertyHasChanged("T8")
            End If
        End Set
    End Property

    Private _t9 As Boolean = False
    Public Property T9() As Boolean
        Get
            Return _t9
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("T9", True)


            If Not _t9.Equals(value) Then

                _t9 = value
                PropertyHasChanged("T9")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read-only; fetch fills it from the row's UPDATED column, and insert does not write it but
    ''' passes a value derived from Today to the stored procedure.
    ''' </summary>
    Private _updated As String = String.Empty
    Public ReadOnly Property Updated() As String
        Get
            Return _updated
        End Get
    End Property

    Private _ratioOption As String = String.Empty
    Public Property RatioOption() As String
        Get
            Return _ratioOption
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RatioOption", True)
            If value Is Nothing Then value = String.Empty

            If Not _ratioOption.Equals(value) Then
                _ratioOption = value
                PropertyHasChanged("RatioOption")
            End If
        End Set
    End Property

#End Region '   Persistent Fields

#Region " Foreign Key Fields "

#End Region '   Foreign Key fields

#Region " Calculated fields "
#End Region

#End Region '   Business Methods


#Region " Common para-object code "

    ''' <summary>
    ''' CSLA uses this as the object's identity; it is the key as stored, without trimming.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _alrCode
    End Function

    ''' <summary>
    ''' Compares the trimmed key with the trimmed ToString of the argument, so the argument is
    ''' treated as a key value. For example, code "AB " against "AB" gives 0, and against "AC" gives
    ''' -1.
    ''' </summary>
    Public Overloads Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim tmp As String = IDObject.ToString
        Dim ID As String = tmp.Trim
        If _alrCode.Trim < ID Then Return -1
        If _alrCode.Trim > ID Then Return 1
        Return 0
    End Function

#End Region

#Region " MyQD "

#Region " MyReports Implementation "
    ''' <summary>
    ''' Strips every selected field whose MyCode starts with "ANAL_T", then adds back only the
    ''' analysis fields whose flag is False. For example, with T3 False and every other flag True,
    ''' LA\ANAL_T3 is the only ANAL field added.
    ''' </summary>
    Public Sub DecorateAnalysisCode(ByRef pQD As SQLBuilder.QD)
        Dim myList As New List(Of SQLBuilder.Field)
        ' Matches are gathered first and removed in a second loop, so Selected is not modified
        ' while it is being enumerated.
        For Each anF As SQLBuilder.Field In pQD.Selected
            If anF.MyCode.StartsWith("ANAL_T") Then
                myList.Add(anF)
            End If
        Next

        For Each anF As SQLBuilder.Field In myList
            pQD.Selected.Remove(anF)
        Next

        If Not T0 Then pQD.AddSelectedField("LA\ANAL_T0")
        If Not T1 Then pQD.AddSelectedField("LA\ANAL_T1")
        If Not T2 Then pQD.AddSelectedField("LA\ANAL_T2")
        If Not T3 Then pQD.AddSelectedField("LA\ANAL_T3")
        If Not T4 Then pQD.AddSelectedField("LA\ANAL_T4")
        If Not T5 Then pQD.AddSelectedField("LA\ANAL_T5")
        If Not T6 Then pQD.AddSelectedField("LA\ANAL_T6")
        If Not T7 Then pQD.AddSelectedField("LA\ANAL_T7")
        If Not T8 Then pQD.AddSelectedField("LA\ANAL_T8")
        If Not T9 Then pQD.AddSelectedField("LA\ANAL_T9")
    End Sub
#End Region

    ''' <summary>
    ''' Cache of the parsed query. Nothing means _myQd is parsed the next time MyQD is read, and the
    ''' MyQdText setter resets it to that state.
    ''' </summary>
    Private _Qd As SQLBuilder.QD = Nothing
    Public Property MyQD() As SQLBuilder.QD
        Get
            ' Any failure while parsing or building from the text falls back to BlankQD, so
            ' unreadable text yields the default query instead of an exception.
            If _Qd Is Nothing Then
                Try
                    Dim x As Xml.Linq.XElement = XElement.Parse(_myQd)
                    _Qd = SQLBuilder.QD.GetQD(x)
                    _Qd.Descriptn = _descriptn.ToUnicode()                '...descriptn is always synched with local descriptn
                Catch ex As Exception
                    _Qd = BlankQD()
                End Try
            End If
            Return _Qd
        End Get
        Set(ByVal value As SQLBuilder.QD)
            ' Assigning Nothing stores the default query. This setter does not rewrite _myQd; Save
            ' serializes the query back into the text.
            If value Is Nothing Then value = BlankQD()
            _Qd = value
            PropertyHasChanged("MyQD")
        End Set
    End Property

    ''' <summary>
    ''' Builds the default query for this key: AnalQ0 set to "LA", SUM of LA\AMOUNT and LA\OTHER_AMT
    ''' selected, and a filter on LA\ACCNT_CODE with the arguments "A" and "Z".
    ''' </summary>
    Private Function BlankQD() As SQLBuilder.QD
        Dim tmpQD As SQLBuilder.QD = SQLBuilder.QD.BlankQD(_alrCode)

        tmpQD.Descriptn = _descriptn.ToUnicode()                '...descriptn is always synched with local descriptn
        tmpQD.AnalQ0 = "LA"
        tmpQD.AddSelectedAgregatedField("SUM", "LA\AMOUNT")
        tmpQD.AddSelectedAgregatedField("SUM", "LA\OTHER_AMT")
        tmpQD.AddFilter("LA\ACCNT_CODE", "", "A", "Z")
        Return tmpQD
    End Function
#End Region

#Region " Validation Rules "

    Private Sub AddSharedCommonRules()

    End Sub

    ''' <summary>
    ''' Rules come from the field metadata in ClassSchema(Of ALR): StringRequired at priority 0 for
    ''' required fields, RegExMatch at priority 1 for fields with a pattern, and
    ''' LKUInfoList.ContainsLiveCode at priority 2 for fields CATMAPInfoList recognises. CSLA runs
    ''' lower priorities first.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()

        AddSharedCommonRules()

        For Each cf As ClassField In ClassSchema(Of ALR)._fieldList
            If cf.Required Then ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, cf.FieldName, 0)
            If Not String.IsNullOrEmpty(cf.RegexPattern) Then ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs(cf.FieldName, cf.RegexPattern), 1)
            If CATMAPInfoList.ContainsCode(cf, Nothing) Then ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, cf.FieldName, 2)
        Next
        MyBase.AddBusinessRules()

    End Sub
#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Private, so instances come only from the factories or the data portal. Each flag defaults to
    ''' False when LA.NDInfoList contains its code ("T0" to "T9") and True otherwise; a successful
    ''' fetch then overwrites the flags with stored values.
    ''' </summary>
    Private Sub New()

        ' Captured here, so every data access uses the BE code of the context in which the object
        ' was constructed.
        _DTB = Context.velvatixContext.CurrentBECode


        If LA.NDInfoList.ContainsCode("T0") Then
            _t0 = False
        Else
            _t0 = True
        End If
        If LA.NDInfoList.ContainsCode("T1") Then
            _t1 = False
        Else
            _t1 = True
        End If
        If LA.NDInfoList.ContainsCode("T2") Then
            _t2 = False
        Else
            _t2 = True
        End If
        If LA.NDInfoList.ContainsCode("T3") Then
            _t3 = False
        Else
            _t3 = True
        End If
        If LA.NDInfoList.ContainsCode("T4") Then
            _t4 = False
        Else
            _t4 = True
        End If
        If LA.NDInfoList.ContainsCode("T5") Then
            _t5 = False
        Else
            _t5 = True
        End If
        If LA.NDInfoList.ContainsCode("T6") Then
            _t6 = False
        Else
            _t6 = True
        End If
        If LA.NDInfoList.ContainsCode("T7") Then
            _t7 = False
        Else
            _t7 = True
        End If
        If LA.NDInfoList.ContainsCode("T8") Then
            _t8 = False
        Else
            _t8 = True
        End If
        If LA.NDInfoList.ContainsCode("T9") Then
            _t9 = False
        Else
            _t9 = True
        End If

    End Sub

    ''' <summary>
    ''' Builds an object without the data portal, so the key stays empty and no rules are checked.
    ''' </summary>
    Public Shared Function BlankALR() As ALR
        Return New ALR()
    End Function

    ''' <summary>
    ''' Throws SecurityException with the NOACCESS message when a row already exists for the key,
    ''' which ExistsCommand checks in the database. Otherwise DataPortal_Create sets the key and
    ''' runs the rules. The key is used exactly as given, without trimming.
    ''' </summary>
    Public Shared Function NewALR(ByVal pAlrCode As String) As ALR
        If KeyDuplicated(pAlrCode) Then _
          Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr(zt)))
        Return DataPortal.Create(Of ALR)(New Criteria(pAlrCode))
    End Function

    ''' <summary>
    ''' Trims the ID first, so " X " and "X" create the same key.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As ALR
        Dim key As String = ID.Trim
        Return NewALR(key)
    End Function

    ''' <summary>
    ''' If no row matches, the returned object keeps its constructor defaults and an empty key
    ''' instead of failing. GetBO trims the ID; this method does not.
    ''' </summary>
    Public Shared Function GetALR(ByVal pAlrCode As String) As ALR
        Return DataPortal.Fetch(Of ALR)(New Criteria(pAlrCode))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As ALR
        Dim key As String = ID.Trim
        Return GetALR(key)
    End Function

    ''' <summary>
    ''' Removes every row matching the key under the current BE code.
    ''' </summary>
    Public Shared Sub DeleteALR(ByVal pAlrCode As String)
        DataPortal.Delete(New Criteria(pAlrCode))
    End Sub

    ''' <summary>
    ''' MyQD is parsed if needed and serialized into _myQd before saving, so the stored text matches
    ''' the edited query; if the text could not be parsed, the default query's XML is what gets
    ''' saved. The list cache is cleared on this side, and the server clears its own in
    ''' DataPortal_OnDataPortalInvokeComplete.
    ''' </summary>
    Public Overrides Function Save() As ALR
        If Not IsDirty Then Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not IsSavable Then Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr(zt)))

        ' Written to the field directly rather than through MyQdText, so the cached _Qd is kept
        ' and no change notification is raised.
        _myQd = MyQD.ToXElement("", "").ToString

        ApplyEdit()
        ALRInfoList.InvalidateCache()
        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' Copies the object through CSLA Clone, then gives the copy the trimmed new key and marks it
    ''' new, so its Save goes through DataPortal_Insert under that key.
    ''' </summary>
    Public Function CloneALR(ByVal ID As String) As ALR
        Dim item As ALR = MyBase.Clone
        item._alrCode = ID.Trim
        item.MarkNew()
        item.ApplyEdit()
        Return item
    End Function

#Region "Criteria"
    ''' <summary>
    ''' Carries the key to the data portal; it is Serializable so it can cross to a remote portal.
    ''' </summary>
    <Serializable()> _
         Private Class Criteria
        Public _alrCode As String = String.Empty
        Public Sub New(ByVal pAlrCode As String)
            _alrCode = pAlrCode
        End Sub
    End Class
#End Region

    ''' <summary>
    ''' RunLocal keeps creation on the calling side with no database access, and checking the rules
    ''' here reports broken rules on the new object immediately.
    ''' </summary>
    <Csla.RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _alrCode = criteria._alrCode
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' Reads the row matching BE code, table code and exact key, then rebuilds the fields from the
    ''' attributes of the XML in PSM_DATA.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using dC As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
            Dim B = From row In dC.DataContext.velvatix_RFMSCs _
              Where (row.VELVATIX_DB = _DTB) AndAlso (row.VELVATIX_TB = zt) AndAlso row.KEY_FIELDS = criteria._alrCode

            For Each theRow As velvatix_RFMSC In B
                Dim myData As String = theRow.PSM_DATA.TrimEnd
                _alrCode = theRow.KEY_FIELDS.Trim
                _updated = theRow.UPDATED.Trim
                ' If the XML or any value fails to convert, the failure is logged with the raw
                ' text and the fetch still returns. Fields read before the failure keep their new
                ' values, and the rest keep what they had. For example, a missing _t4 attribute
                ' becomes an empty string, CBool throws, and _t4 through _ratioOption keep their
                ' earlier values.
                Try
                    Dim tmp As XElement = XElement.Parse(myData)

                    _descriptn = (StrUtilities.Nz(tmp.@_descriptn, String.Empty)).Trim
                    ' CBool accepts the "true"/"false" text that SetAttributeValue writes for the
                    ' Boolean fields in DataPortal_Insert.
                    _t0 = CBool((StrUtilities.Nz(tmp.@_t0, String.Empty)).Trim)
                    _t1 = CBool((StrUtilities.Nz(tmp.@_t1, String.Empty)).Trim)
                    _t2 = CBool((StrUtilities.Nz(tmp.@_t2, String.Empty)).Trim)
                    _t3 = CBool((StrUtilities.Nz(tmp.@_t3, String.Empty)).Trim)
                    _t4 = CBool((StrUtilities.Nz(tmp.@_t4, String.Empty)).Trim)
                    _t5 = CBool((StrUtilities.Nz(tmp.@_t5, String.Empty)).Trim)
                    _t6 = CBool((StrUtilities.Nz(tmp.@_t6, String.Empty)).Trim)
                    _t7 = CBool((StrUtilities.Nz(tmp.@_t7, String.Empty)).Trim)
                    _t8 = CBool((StrUtilities.Nz(tmp.@_t8, String.Empty)).Trim)
                    _t9 = CBool((StrUtilities.Nz(tmp.@_t9, String.Empty)).Trim)
                    _myQd = (StrUtilities.Nz(tmp.@_myQd, String.Empty)).Trim
                    _ratioOption = (StrUtilities.Nz(tmp.@_ratioOption, String.Empty)).Trim


                Catch ex As Exception
                    TextLogger.Log("Parsing ALR failed. row data: {0}", myData)
                    TextLogger.Log(ex)
                    '...log bad data
                End Try
                Exit For                        '...only interested in the first/only BO
            Next
        End Using

    End Sub

    ''' <summary>
    ''' Serializes every persistent field except the key and Updated as attributes of one element
    ''' named by zt; the attribute names must match those DataPortal_Fetch reads. DataPortal_Update
    ''' calls this method too, so this one stored-procedure call serves both new and existing
    ''' objects.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using dC As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
            With dC.DataContext
                Dim keyF As String = _alrCode
                Dim child1 As New XElement(XName.Get(zt))
                ' Gives the element content, so it is written with a closing tag rather than as a
                ' self-closing element.
                child1.Add("")
                With child1
                    .SetAttributeValue("_descriptn", _descriptn)
                    .SetAttributeValue("_t0", _t0)
                    .SetAttributeValue("_t1", _t1)
                    .SetAttributeValue("_t2", _t2)
                    .SetAttributeValue("_t3", _t3)
                    .SetAttributeValue("_t4", _t4)
                    .SetAttributeValue("_t5", _t5)
                    .SetAttributeValue("_t6", _t6)
                    .SetAttributeValue("_t7", _t7)
                    .SetAttributeValue("_t8", _t8)
                    .SetAttributeValue("_t9", _t9)
                    .SetAttributeValue("_myQd", _myQd)
                    .SetAttributeValue("_ratioOption", _ratioOption)
                End With
                .velvatix_RFMSC_InsertUpdate(_DTB, zt, keyF, "", Today.ToSunDate(), child1.ToString)
            End With
        End Using
    End Sub
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' Deletes by this object's current key through the same path DeleteALR uses.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_alrCode))
    End Sub
    ''' <summary>
    ''' Deletes every row matching the filter, whereas DataPortal_Fetch reads only the first.
    ''' </summary>
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using dC As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
            Dim B = From row In dC.DataContext.velvatix_RFMSCs _
            Where (row.VELVATIX_DB = _DTB) AndAlso (row.VELVATIX_TB = zt) AndAlso row.KEY_FIELDS = criteria._alrCode
            dC.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(B)
            dC.DataContext.SubmitChanges()
        End Using
    End Sub

    ''' <summary>
    ''' Runs after each data portal call; on the server it clears the ALRInfoList cache so later
    ''' list reads see the change.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            ALRInfoList.InvalidateCache()
        End If
    End Sub

#End Region

#Region " Exists & KeyDuplicated "

    ''' <summary>
    ''' Answers from ALRInfoList, whereas KeyDuplicated queries the table directly through
    ''' ExistsCommand.
    ''' </summary>
    Public Shared Function Exists(ByVal pAlrCode As String) As Boolean
        Return ALRInfoList.ContainsCode(pAlrCode, Nothing)
    End Function

    Public Shared Function KeyDuplicated(ByVal pAlrCode As String) As Boolean
        Dim res As ExistsCommand = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand(pAlrCode))
        Return res.Exists
    End Function

    ''' <summary>
    ''' Command sent through the data portal. Its BE code is captured in the constructor on the
    ''' calling side and travels with the serialized object, so the query uses the caller's BE code.
    ''' </summary>
    <Serializable()> _
     Private Class ExistsCommand
        Inherits CommandBase

        Public _DTB As String = String.Empty
        Public _alrCode As String = String.Empty

        Private mExists As Boolean
        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property
        Public Sub New(ByVal pAlrCode As String)
            _DTB = Context.velvatixContext.CurrentBECode
            _alrCode = pAlrCode
        End Sub

        Protected Overrides Sub DataPortal_Execute()
            Using dC As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
                Dim B = From row In dC.DataContext.velvatix_RFMSCs _
                  Where (row.VELVATIX_DB = _DTB) AndAlso (row.VELVATIX_TB = zt) AndAlso row.KEY_FIELDS = _alrCode
                ' True when at least one row matches the BE code, table code and key, with the key
                ' compared untrimmed.
                mExists = (B.Count > 0)
            End Using
        End Sub
    End Class

#End Region

#Region " Inter - Object Implementation "
    ''' <summary>
    ''' Interface members forward to the typed clone and fetch methods; the GetBO path trims the id
    ''' before fetching.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return CloneALR(newId)
    End Function

    Public Function getBO1(ByVal id As String) As Object
        Return GetBO(id)
    End Function

    Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return getBO1(id)
    End Function

    ''' <summary>
    ''' Returns the standard reference commands followed by "|" and "Test".
    ''' </summary>
    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        Dim tmpList As List(Of String) = velvatix.Helper.Action.StandardReferenceCommands.ToList
        tmpList.Add("|")
        tmpList.Add("Test")
        Return tmpList.ToArray
    End Function

    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(ALR).ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        Return GetType(ALR).ToString.Leaf
    End Function

    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return ALRInfoList.GetALRInfoList()
    End Function
#End Region


End Class
End Namespace

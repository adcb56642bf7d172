' Stores source texts with up to five translations each in the velvatix_VOCABULARY table, keyed by
' text and scoped by the velvatixContext.CurrentBECode value captured when each object is
' constructed. VOCA is the editable CSLA object for one key, and VOCAs is the collection, loaded
' through the data portal and cached in a shared field. Every VOCA save or delete calls
' VOCAs.InvalidateCache, which drops the cache, reloads it and publishes a key-to-translation
' dictionary for the current culture into the CSLA client context. The collection also exports
' itself to XML and imports that format, and it saves any bound item as soon as the item is
' edited.
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace PS
''' <summary>
''' VOCA (editable root object).<br/>
''' This is generated base class.
''' </summary>
<Serializable()> _
Public Class VOCA
    Inherits BusinessBase(Of VOCA)
    Implements IComparable

#Region " Business Properties and Methods "
    ''' <summary>
    ''' Used when CSLA builds the object itself, as it does for DataPortal.Delete, so that _DTB is
    ''' set before any data access runs.
    ''' </summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode()
    End Sub
    ' define the main persistent property fetch by DataPortal
    'This property is also the Identifier
    Private _DTB As String = String.Empty
    ''' <summary>
    ''' Holds the key text; GetIdValue returns it, and the DataObjectField attribute marks it as the
    ''' primary key for data-binding designers.
    ''' </summary>
    Private _vocaItem As String = String.Empty
    <System.ComponentModel.DataObjectField(True, False)> _
        Public Property VocaItem() As String
        Get
            Return _vocaItem
        End Get
        Set(ByVal Value As String)
            ' With True as its second argument, CanWriteProperty raises an exception instead of
            ' returning False when writing is not allowed, so nothing below it runs for an
            ' unauthorized caller.
            CanWriteProperty("VocaItem", True)
            ' Nothing is stored as an empty string, so the Equals call below never runs on a null
            ' field and StringRequired sees an empty key.
            If Value Is Nothing Then Value = String.Empty
            If Not _vocaItem.Equals(Value) Then
                _vocaItem = Value
                ' Marks the object dirty and reruns the rules for this property, so clearing the
                ' key makes the object invalid and IsSavable then returns False.
                PropertyHasChanged("VocaItem")
            End If
        End Set
    End Property

#Region "Translate Property"
    ''' <summary>
    ''' Return translation sugguest to method VOCAs.GetVocabulary
    ''' </summary>
    ''' <param name="lang"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTranslation(Optional ByVal lang As String = "")
        ' The function has no declared return type and so returns Object, which is why callers
        ' such as the ListChanged handler wrap the result in CStr.
        If String.IsNullOrEmpty(lang) Then lang = My.Application.Culture.TwoLetterISOLanguageName
        ' FR/CA map to Translation4, RU to Translation3, VN/VI to Translation2, and EN/US/IV to
        ' Translation1. Any other code returns an empty string, so GetVocabulary leaves that entry
        ' out.
        Select Case lang.ToUpper
            Case "FR", "CA" : Return Me.French
            Case "RU" : Return Me.Russian
            Case "VN", "VI" : Return Me.Vietnamese
            Case "EN", "US", "IV" : Return Me.English
            Case Else : Return String.Empty
        End Select
    End Function
    ''' <summary>
    ''' Translation slot 1, exposed read-only as English and used for EN, US and IV in
    ''' GetTranslation.
    ''' </summary>
    Private _translation1 As String = String.Empty
    ''' <summary>
    ''' Translation1.
    ''' </summary>
    ''' <value>
    ''' The Translation1.
    ''' </value>
    ''' <returns>
    ''' The stored value in our Translation1 Value.
    ''' </returns>
    Public Property Translation1() As String
        Get
            Return Me._translation1
        End Get
        Set(ByVal Value As String)
            ' CanWriteProperty result and rights
            Me.CanWriteProperty("Translation1", True)
            ' Follows the same pattern as VocaItem: Nothing becomes empty, and only a real change
            ' marks the object dirty.
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not Me._translation1.Equals(Value) Then
                Me._translation1 = Value
                Me.PropertyHasChanged("Translation1")
            End If

        End Set
    End Property
    ''' <summary>
    ''' Read-only alias for slot 1, so code that chooses by language cannot change the stored value
    ''' through it.
    ''' </summary>
    Public ReadOnly Property English As String
        Get
            Return Me._translation1
        End Get
    End Property

    ''' <summary>
    ''' Translation slot 2, exposed as Vietnamese.
    ''' </summary>
    Private _translation2 As String = String.Empty
    ''' <summary>
    ''' Translation2.
    ''' </summary>
    ''' <value>
    ''' The Translation2.
    ''' </value>
    ''' <returns>
    ''' The stored value in our Translation2 Value.
    ''' </returns>
    Public Property Translation2() As String
        Get
            Return Me._translation2
        End Get
        Set(ByVal Value As String)
            ' CanWriteProperty result and rights
            Me.CanWriteProperty("Translation2", True)

            If Value Is Nothing Then
                Value = String.Empty
            End If

            If Not Me._translation2.Equals(Value) Then
                Me._translation2 = Value
                Me.PropertyHasChanged("Translation2")
            End If

        End Set
    End Property
    Public ReadOnly Property Vietnamese As String
        Get
            Return Me._translation2
        End Get
    End Property

    ''' <summary>
    ''' Translation slot 3, exposed as Russian.
    ''' </summary>
    Private _translation3 As String = String.Empty
    ''' <summary>
    ''' Translation3.
    ''' </summary>
    ''' <value>
    ''' The Translation3.
    ''' </value>
    ''' <returns>
    ''' The stored value in our Translation3 Value.
    ''' </returns>
    Public Property Translation3() As String
        Get
            Return Me._translation3
        End Get
        Set(ByVal Value As String)
            ' CanWriteProperty result and rights
            Me.CanWriteProperty("Translation3", True)

            If Value Is Nothing Then
                Value = String.Empty
            End If

            If Not Me._translation3.Equals(Value) Then
                Me._translation3 = Value
                Me.PropertyHasChanged("Translation3")
            End If

        End Set
    End Property
    Public ReadOnly Property Russian As String
        Get
            Return Me._translation3
        End Get
    End Property

    ''' <summary>
    ''' Translation slot 4, exposed as French.
    ''' </summary>
    Private _translation4 As String = String.Empty
    ''' <summary>
    ''' Translation4.
    ''' </summary>
    ''' <value>
    ''' The Translation4.
    ''' </value>
    ''' <returns>
    ''' The stored value in our Translation4 Value.
    ''' </returns>
    Public Property Translation4() As String
        Get
            Return Me._translation4
        End Get
        Set(ByVal Value As String)
            ' CanWriteProperty result and rights
            Me.CanWriteProperty("Translation4", True)

            If Value Is Nothing Then
                Value = String.Empty
            End If

            If Not Me._translation4.Equals(Value) Then
                Me._translation4 = Value
                Me.PropertyHasChanged("Translation4")
            End If

        End Set
    End Property
    Public ReadOnly Property French As String
        Get
            Return Me._translation4
        End Get
    End Property

    ''' <summary>
    ''' Slot 5 has no language alias and is never selected by GetTranslation, so it is filled only
    ''' by the six-argument TranslateText, AddTranslation or an XML import.
    ''' </summary>
    Private _translation5 As String = String.Empty
    ''' <summary>
    ''' Translation5.
    ''' </summary>
    ''' <value>
    ''' The Translation5.
    ''' </value>
    ''' <returns>
    ''' The stored value in our Translation5 Value.
    ''' </returns>
    Public Property Translation5() As String
        Get
            Return Me._translation5
        End Get
        Set(ByVal Value As String)
            ' CanWriteProperty result and rights
            Me.CanWriteProperty("Translation5", True)

            If Value Is Nothing Then
                Value = String.Empty
            End If

            If Not Me._translation5.Equals(Value) Then
                Me._translation5 = Value
                Me.PropertyHasChanged("Translation5")
            End If

        End Set
    End Property
#End Region

    ''' <summary>
    ''' Filled only by FetchObject; saving sends the current time to the database but leaves this
    ''' field unchanged.
    ''' </summary>
    Private _updated As velvatix.Helper.SmartDate = New velvatix.Helper.SmartDate
    ''' <summary>
    ''' Updated.
    ''' </summary>
    ''' <value>
    ''' The Updated.
    ''' </value>
    ''' <returns>
    ''' The stored value in our Updated Value.
    ''' </returns>
    Public ReadOnly Property Updated() As String
        Get
            Return Me._updated.Text
        End Get
    End Property

    ''' <summary>
    ''' Read-only and set only when the row is read back; saving sends
    ''' velvatixContext.CurrentUserCode instead.
    ''' </summary>
    Private _updatedBy As String = String.Empty
    ''' <summary>
    ''' UpdatedBy.
    ''' </summary>
    ''' <value>
    ''' The UpdatedBy.
    ''' </value>
    ''' <returns>
    ''' The stored value in our UpdatedBy Value.
    ''' </returns>
    Public ReadOnly Property UpdatedBy() As String
        Get
            Return Me._updatedBy
        End Get
    End Property

    ''' <summary>
    ''' Kept in its stored text form, "Y" or empty, rather than as a Boolean.
    ''' </summary>
    Private _suspend As String = String.Empty
    ''' <summary>
    ''' Suspend.
    ''' </summary>
    ''' <value>
    ''' The Suspend.
    ''' </value>
    ''' <returns>
    ''' The stored value in our Suspend Value.
    ''' </returns>
    Public Property Suspend() As Boolean
        Get
            ' The comparison ignores case, so a fetched "y" also reads as True.
            Return Me._suspend.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal Value As Boolean)
            Me.CanWriteProperty("Suspend", True)

            ' This comparison is case-sensitive; for a fetched "y", setting True sees False <>
            ' True, so it rewrites the field as "Y" and marks the object dirty.
            If (Me._suspend = "Y") <> Value Then
                If Value Then
                    Me._suspend = "Y"
                Else
                    Me._suspend = String.Empty
                End If
                Me.PropertyHasChanged("Suspend")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Override this method to return a unique identifying value for this object.
    ''' </summary>
    ''' <returns>The return value should be a unique string.</returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetIdValue() As Object
        ' The base class uses this value as the object's identity, so two VOCA objects with the
        ' same key count as the same object.
        Return _vocaItem
    End Function

    ''' <summary>
    ''' Orders objects by their trimmed key against the trimmed ToString of the argument, so "abc "
    ''' and " abc" compare as 0; the argument must not be Nothing.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim Idstr As String = IDObject.ToString
        Dim BBstr As String = Idstr.Trim

        ' Uses the Visual Basic string operators, so the result follows the file's Option Compare
        ' setting.
        If Me._vocaItem.Trim < BBstr Then
            Return -1
        ElseIf Me._vocaItem.Trim > BBstr Then
            Return 1
        Else
            Return 0
        End If
    End Function

    Private Sub AddSharedCommonRules()
        ' Requires a non-empty key; this is the only rule, so any object with a key and a change
        ' can be saved.
        ValidationRules.AddRule( _
            AddressOf Csla.Validation.CommonRules.StringRequired, "VocaItem")

    End Sub
    Protected Overrides Sub AddBusinessRules()
        ' The shared rules are added before the base call.
        AddSharedCommonRules()

        MyBase.AddBusinessRules()
    End Sub

    Public Overloads Shared Sub DeleteVOCA(ByVal key As String)
        ' CSLA builds a fresh VOCA on the server, whose constructor reads the context code, and
        ' runs DataPortal_Delete with this key.
        DataPortal.Delete(New Criteria(key))
        ' Clears and rebuilds the cached list, so the deleted key disappears from GetVocabulary.
        VOCAs.InvalidateCache()
    End Sub
    ''' <summary>
    ''' Translate into the language of the current culture
    ''' </summary>
    ''' <param name="original">The text need translation</param>
    ''' <param name="translated">Translated text</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function TranslateText(ByVal original As String, ByVal translated As String) As VOCA
        ' Only the slot for the current culture is filled; the other slots go to the stored
        ' procedure as empty strings.
        Dim vc = NewVOCA(original)
        ' Unlike GetTranslation, any culture not listed here, "DE" for example, writes
        ' Translation1 instead of leaving the text out.
        Select Case My.Application.Culture.TwoLetterISOLanguageName.ToUpper
            Case "RU" : vc.Translation3 = translated
            Case "VN", "VI" : vc.Translation2 = translated
            Case "FR", "CA" : vc.Translation4 = translated
            Case Else : vc.Translation1 = translated
        End Select
        ' Save returns a new instance when it writes, so the result, not vc, reflects the stored
        ' state.
        Return vc.Save()
    End Function
    ''' <summary>
    ''' Translate
    ''' </summary>
    ''' <param name="original"></param>
    ''' <param name="English"></param>
    ''' <param name="Vietnamese"></param>
    ''' <param name="Russian"></param>
    ''' <param name="French"></param>
    ''' <param name="Translation5"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function TranslateText(ByVal original As String, ByVal English As String, ByVal Vietnamese As String,
                                         ByVal Russian As String, ByVal French As String, ByVal Translation5 As String) As VOCA
        ' Writes all five slots at once, so an empty argument is saved as an empty translation.
        Dim vc = NewVOCA(original)
        vc.Translation1 = English
        vc.Translation2 = Vietnamese
        vc.Translation3 = Russian
        vc.Translation4 = French
        vc.Translation5 = Translation5
        Return vc.Save()
    End Function

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' The only way to create a new key, because the constructors are private; it is used by
    ''' TranslateText, AddTranslation and ReadVocas.
    ''' </summary>
    Friend Shared Function NewVOCA(pVocaItem As String) As VOCA
        Return New VOCA(pVocaItem)
    End Function

    ''' <summary>
    ''' Called for each row of the collection fetch; SuppressValidation skips the rule check for
    ''' bulk loads.
    ''' </summary>
    Friend Shared Function GetVOCA(ByVal dr As SafeDataReader, Optional ByVal SuppressValidation As Boolean = False) As VOCA
        Return New VOCA(dr, SuppressValidation)
    End Function

    Private Sub New(pVocaItem As String)
        _DTB = velvatixContext.CurrentBECode()
        _vocaItem = pVocaItem
        ' Running the rules at once means NewVOCA("") breaks StringRequired, so a later Save finds
        ' IsSavable False and returns without a database call.
        ValidationRules.CheckRules()
    End Sub

    Private Sub New(ByVal dr As SafeDataReader, Optional ByVal SuppressValidation As Boolean = False)
        _DTB = velvatixContext.CurrentBECode()
        ' Fetch marks the object old, so a freshly read item is neither new nor dirty and will not
        ' be written again unless it is edited.
        Fetch(dr)
        If Not SuppressValidation Then ValidationRules.CheckRules()
    End Sub

    Private Sub Fetch(ByVal dr As SafeDataReader)
        FetchObject(dr)
        MarkOld()
    End Sub

    Private Sub FetchObject(ByVal dr As SafeDataReader)
        ' TrailingEnd trimming removes padding on every column, so the Equals checks in the
        ' setters and ContainsVOCA compare the bare text.
        _vocaItem = dr.GetString("VOCA_ITEM").TrimEnd
        _translation1 = dr.GetString("TRANSLATION1").TrimEnd
        _translation2 = dr.GetString("TRANSLATION2").TrimEnd
        _translation3 = dr.GetString("TRANSLATION3").TrimEnd
        _translation4 = dr.GetString("TRANSLATION4").TrimEnd
        _translation5 = dr.GetString("TRANSLATION5").TrimEnd
        ' The integer UPDATED column is converted into the SmartDate text that Updated later
        ' returns.
        _updated.Text = dr.GetInt32("UPDATED")
        _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
        ' After the trim, the field is "Y" or some other value, which the Suspend getter reads
        ' case-insensitively.
        _suspend = dr.GetString("SUSPEND").TrimEnd
    End Sub

    Public Overrides Function Save() As VOCA
        ' A deleted object is returned unchanged here, so this override never sends a delete;
        ' deletes go through DeleteVOCA or the collection's DeleteSelf.
        If IsDeleted Then
            Return Me
        End If
        If Me.IsSavable Then
            ' Assigning to the function name sets the return value and still lets the cache be
            ' invalidated on the next line.
            Save = MyBase.Save()
            VOCAs.InvalidateCache()
        Else
            ' Covers an unchanged or invalid object, such as one with an empty key, so the caller
            ' gets the same instance back with nothing written.
            Return Me
        End If
    End Function

    ''' <summary>
    ''' Shared across all VOCA instances, so inserts from different objects in one process run one
    ''' at a time.
    ''' </summary>
    Private Shared _lockObj As Object = New Object

    Protected Overrides Sub DataPortal_Insert()
        SyncLock _lockObj
            ' ConnectionManager supplies the connection, and both Using blocks release the command
            ' and manager even when ExecuteNonQuery throws.
            Using cnm = ConnectionManager.GetManager
                Using cm = cnm.Connection.CreateSQLCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "velvatix_VOCA_InsertUpdate"
                    AddInsertParameters(cm)

                    cm.ExecuteNonQuery()

                End Using
            End Using
        End SyncLock
    End Sub

    Protected Overrides Sub DataPortal_Update()
        ' New and existing objects both go through the same insert-or-update stored procedure, so
        ' there is no separate update statement.
        DataPortal_Insert()
    End Sub

    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using cnm = ConnectionManager.GetManager
            Using cm = cnm.Connection.CreateSQLCommand
                ' The XML literal holds the SQL text, and .Value.Trim removes the whitespace
                ' around it before the command runs.
                cm.CommandText = <SqlText>DELETE velvatix_VOCABULARY WHERE DTB=@DTB AND VOCA_ITEM=@VOCA_ITEM </SqlText>.Value.Trim
                ' _DTB comes from the context when CSLA constructs the object, which scopes the
                ' delete to the current code.
                cm.Parameters.AddWithValue("@DTB", _DTB)
                cm.Parameters.AddWithValue("@VOCA_ITEM", criteria._vocaItem)
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The child save path, which uses a connection supplied by the collection's Update.
    ''' </summary>
    Friend Overloads Sub Insert(ByVal cn As SqlClient.SqlConnection)
        ' if we're not dirty then don't update the database
        If Not Me.IsDirty Then Return
        ' Uses the same stored procedure as DataPortal_Insert without taking the shared lock.
        ExecuteInsert(cn)
        MarkOld()
    End Sub

    Private Overloads Sub ExecuteInsert(ByVal cn As SqlClient.SqlConnection)
        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_VOCA_InsertUpdate"
            AddInsertParameters(cm)

            cm.ExecuteNonQuery()

        End Using
    End Sub

    Private Overloads Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
        ' Every text value is trimmed, so leading and trailing spaces in a key or translation
        ' never reach the table.
        cm.Parameters.AddWithValue("@DTB", _DTB)
        cm.Parameters.AddWithValue("@VOCA_ITEM", _vocaItem.Trim)
        cm.Parameters.AddWithValue("@TRANSLATION1", _translation1.Trim)
        cm.Parameters.AddWithValue("@TRANSLATION2", _translation2.Trim)
        cm.Parameters.AddWithValue("@TRANSLATION3", _translation3.Trim)
        cm.Parameters.AddWithValue("@TRANSLATION4", _translation4.Trim)
        cm.Parameters.AddWithValue("@TRANSLATION5", _translation5.Trim)
        ' The timestamp and user come from the clock and the context at save time, not from the
        ' Updated and UpdatedBy fields.
        cm.Parameters.AddWithValue("@UPDATED", Now.ToSunDate)
        cm.Parameters.AddWithValue("@UPDATED_BY", velvatixContext.CurrentUserCode)
        cm.Parameters.AddWithValue("@SUSPEND", _suspend.Trim)
    End Sub

    Friend Overloads Sub Update(ByVal cn As SqlClient.SqlConnection)
        ' if we're not dirty then don't update the database
        If Not Me.IsDirty Then Return
        ' Insert checks IsDirty again and calls MarkOld itself; both paths end in the same stored
        ' procedure.
        Insert(cn)
        MarkOld()
    End Sub

    Friend Overloads Sub DeleteSelf(ByVal cn As SqlClient.SqlConnection)
        ' if we're not dirty then don't update the database
        If Not Me.IsDirty Then Return
        ' if we're new then don't update the database
        If Me.IsNew Then Return

        ' Reads the code from the context at delete time instead of using _DTB from construction.
        Dim DTB = velvatixContext.CurrentBECode
        Dim sqlTxt = <Script>DELETE velvatix_VOCABULARY WHERE DTB=@DTB AND VOCA_ITEM=@VOCA_ITEM</Script>.Value

        Using sqlCm As SqlClient.SqlCommand = cn.CreateSQLCommand
            sqlCm.CommandText = sqlTxt.Trim
            sqlCm.Parameters.AddWithValue("@DTB", DTB)
            ' Unlike AddInsertParameters, the key is sent untrimmed, but fetched keys already have
            ' their trailing spaces removed.
            sqlCm.Parameters.AddWithValue("@VOCA_ITEM", _vocaItem)
            sqlCm.ExecuteNonQuery()
        End Using
    End Sub

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Carries only the key to DataPortal_Delete, and is serializable so that it can cross the data
    ''' portal.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _vocaItem As String = String.Empty

        Public Sub New(ByVal pVocaItem As String)
            _vocaItem = pVocaItem
        End Sub
    End Class

#End Region

End Class
''' <summary>
''' VOCAs (editable collection).<br/>
''' This is generated base class.
''' </summary>
''' <remarks>
''' The items of the collection are <see cref="VOCA"/> objects.
''' </remarks>
<Serializable()> _
Public Class VOCAs
    Inherits BusinessListBase(Of VOCAs, VOCA)
    Implements IQueryWorkSheet

    ''' <summary>
    ''' The process-wide cache that GetVOCAs returns; InvalidateCache sets it to Nothing so that the
    ''' next call fetches again.
    ''' </summary>
    Private Shared _list As VOCAs
    ''' <summary>
    ''' Serializes the cache reload in GetVOCAs and the row loading in DataPortal_Fetch.
    ''' </summary>
    Private Shared _lockObj As Object = New Object

#Region "Xml Import/Export"
    ''' <summary>
    ''' Export
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ToXML() As String
        ' Builds one dic element per item with the key and all five slots as attributes, the
        ' format that ReadVocas reads; the suspend flag is not exported.
        Dim xmlVOCAs = <Lanletec_Translation>
                           <%= From itm In Me
                               Select
                               <dic VocaItem=<%= itm.VocaItem %>
                                   Translation1=<%= itm.Translation1 %>
                                   Translation2=<%= itm.Translation2 %>
                                   Translation3=<%= itm.Translation3 %>
                                   Translation4=<%= itm.Translation4 %>
                                   Translation5=<%= itm.Translation5 %>></dic> %>
                       </Lanletec_Translation>.ToString
        Return xmlVOCAs
    End Function
    ''' <summary>
    ''' Add translate to nessesary dictionaries.
    ''' Throw exception if original text already exists.
    ''' </summary>
    ''' <param name="original"></param>
    ''' <param name="English"></param>
    ''' <param name="Vietnamese"></param>
    ''' <param name="Russian"></param>
    ''' <param name="French"></param>
    ''' <param name="translation5"></param>
    ''' <remarks></remarks>
    Public Sub AddTranslation(ByVal original As String, ByVal english As String, ByVal Vietnamese As String,
                              ByVal Russian As String, ByVal French As String, ByVal translation5 As String)
        ' The check ignores case, so "Save" is refused when "save" is already in the list.
        If Me.ContainsVOCA(original) Then
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Translation for {0} already exists"), original)
        Else
            Dim tr = VOCA.NewVOCA(original)
            tr.Translation1 = english
            tr.Translation2 = Vietnamese
            tr.Translation3 = Russian
            tr.Translation4 = French
            tr.Translation5 = translation5
            ' The saved instance replaces tr, so the list receives the object the data portal
            ' returned.
            tr = tr.Save()
            AddNewLine(tr)
        End If
    End Sub

    ''' <summary>
    ''' Scans every item and does not stop at the first match, so when keys differ only in case,
    ''' _voca ends up as the last match.
    ''' </summary>
    Public Overloads Function ContainsVOCA(ByVal pVoca As String, Optional ByRef _voca As VOCA = Nothing) As Boolean
        Dim result = False
        For Each vc In Me
            If vc.VocaItem.Equals(pVoca, StringComparison.OrdinalIgnoreCase) Then
                result = True
                _voca = vc
            End If
        Next
        Return result
    End Function

    Friend Sub AddNewLine(ByVal _line As VOCA)
        If _line Is Nothing Then Return
        ' Skips Nothing and any key already present, ignoring case, so the collection never holds
        ' two items for one key.
        If Not Me.ContainsVOCA(_line.VocaItem) Then Me.Add(_line)
    End Sub

#End Region

#Region " Factory Methods "
    Friend Shared Function NewVOCAs() As VOCAs
        Dim VOCAs As New VOCAs
        Return VOCAs
    End Function
    Public Shared Function EmptyVOCAs() As VOCAs
        Return New VOCAs
    End Function

    Public Shared Function GetVOCAs() As VOCAs
        ' The cache is skipped and reloaded on every call while the context code equals the
        ' literal "***".
        If _list Is Nothing OrElse velvatixContext.CurrentBECode() = "***" Then
            SyncLock _lockObj
                ' CSLA builds the collection through the private constructor, so the fetch uses
                ' the context code at the moment of loading.
                _list = Csla.DataPortal.Fetch(Of VOCAs)(New FilterCriteria)
            End SyncLock
        End If
        Return _list
    End Function

    ''' <summary>
    ''' Each dic element is saved on its own; an element that fails is logged by key and the loop
    ''' goes on to the next one.
    ''' </summary>
    Public Shared Sub ReadVocas(ByVal text As String)
        Dim vocas = GetVOCAs()
        Dim xml = XElement.Parse(text)
        Dim addedValue As VOCA = Nothing
        For Each dic In xml.Descendants("dic")
            Try
                ' A missing attribute yields Nothing, which the setters turn into an empty string;
                ' a missing VocaItem gives an invalid object that Save returns without writing.
                Dim vc = VOCA.NewVOCA(dic.@VocaItem)
                vc.Translation1 = dic.@Translation1
                vc.Translation2 = dic.@Translation2
                vc.Translation3 = dic.@Translation3
                vc.Translation4 = dic.@Translation4
                vc.Translation5 = dic.@Translation5
                ' Each successful save calls InvalidateCache, so every imported element reloads
                ' the full list and rebuilds the vocabulary.
                vc.Save()
            Catch ex As Exception
                TextLogger.Log("Error reading dic {0}", dic.@VocaItem)
            End Try
        Next
    End Sub

    Private _DTB As String = String.Empty
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode()
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Carries no values and only selects this fetch overload; the scope comes from _DTB.
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        SyncLock _lockObj

            ' Turned off while rows are added so that bound controls and the ListChanged handler
            ' are not notified once per row; the setting is restored after the connection closes.
            RaiseListChangedEvents = False
            Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
                cn.Open()
                Using cm = cn.CreateSQLCommand()
                    Dim SQLSt = <SqlText>SELECT * FROM velvatix_VOCABULARY WHERE DTB=@DTB</SqlText>.Value.Trim
                    cm.CommandText = SQLSt
                    cm.Parameters.AddWithValue("@DTB", _DTB)

                    Using dr = New SafeDataReader(cm.ExecuteReader)
                        While dr.Read
                            ' Each row becomes an old, non-dirty VOCA with its rules checked.
                            Dim obj = VOCA.GetVOCA(dr)
                            Me.Add(obj)
                        End While
                    End Using
                End Using
            End Using
            RaiseListChangedEvents = True
        End SyncLock
    End Sub

    Friend Overloads Sub Update(ByVal cn As SqlClient.SqlConnection)
        RaiseListChangedEvents = False

        ' Deleted items are removed first, then DeletedList is cleared so that the same rows are
        ' not deleted on the next call.
        For Each obj As VOCA In Me.DeletedList
            obj.DeleteSelf(cn)
        Next
        Me.DeletedList.Clear()

        For Each obj As VOCA In Me
            ' New items and changed existing items both reach the same stored procedure; Insert
            ' and Update differ only in how often they call MarkOld.
            If obj.IsNew Then
                obj.Insert(cn)
            Else
                obj.Update(cn)
            End If
        Next

        RaiseListChangedEvents = True
    End Sub

    Public Function CommandOf(shortcut As String) As String Implements IQueryWorkSheet.CommandOf
        ' Passes the shortcut lookup to the shared Action helper.
        Return velvatix.Helper.Action.CommandOf(shortcut)
    End Function

    Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
        Return String.Empty
    End Function
    Public Function IconName() As String Implements IQueryWorkSheet.IconName
        Return "Dictionary"
    End Function
    Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
        Return "Vocabulary"
    End Function

    Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
        ' The order of these names is the order the worksheet receives; "Seperator" is passed as
        ' written.
        Return New String() _
          {"Create",
          "Amend",
          "Delete",
          "Seperator",
           "TransferIn",
           "TransferOut",
           "ExtInfo"
           }
    End Function
    Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
        ' Returns the full type name of VOCA, the same string that UnlockAll passes to
        ' LOCK.UnLockClass.
        Return GetType(VOCA).ToString
    End Function
    Public Function PostRevision(Optional zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision

        ' Always returns 0, because this worksheet has no revision to post.
        Return 0

    End Function

    Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll
        LOCK.UnLockClass(GetType(VOCA).ToString)
    End Sub

#End Region

#Region "Utilities"
    ''' <summary>
    ''' Process ListChanged
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub VOCAs_ListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs) Handles Me.ListChanged
        ' Any edit of an item in the list saves it at once. The user vocabulary then receives
        ' the translation for the current culture for that key.
        If e.ListChangedType = ComponentModel.ListChangedType.ItemChanged Then
            ' NewIndex is the position of the changed item in this list.
            Dim voc = Item(e.NewIndex)
            If voc.IsSavable Then
                ' The pending edit is committed before the save, and the saved result is not put
                ' back into the list.
                voc.ApplyEdit()
                voc.Save()
                If SatResourceProxy.UserVocabulary.ContainsKey(voc.VocaItem) Then
                    ' GetTranslation without an argument uses the current culture, so an
                    ' unsupported culture stores an empty string under this key.
                    SatResourceProxy.UserVocabulary.Item(voc.VocaItem) = CStr(voc.GetTranslation())
                Else
                    SatResourceProxy.UserVocabulary.Add(voc.VocaItem, CStr(voc.GetTranslation()))
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Return a dictionary of vocabulary
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function GetVocabulary() As Dictionary(Of String, String)
        Dim vc = GetVOCAs()
        Dim dic As New Dictionary(Of String, String)
        ' Read once, so every entry is looked up for the same language.
        Dim lang = My.Application.Culture.TwoLetterISOLanguageName
        Dim translate
        For Each trans In vc
            translate = trans.GetTranslation(lang)
            ' The first item for a key wins, and empty translations are left out; on a Vietnamese
            ' culture, an item with only an English text does not appear.
            If Not dic.ContainsKey(trans.VocaItem) AndAlso Not String.IsNullOrEmpty(translate) Then
                dic.Add(trans.VocaItem, translate)
            End If
        Next
        ' The dictionary uses the default case-sensitive comparer, so "Save" and "save" stay
        ' separate keys.
        Return dic
    End Function

    Public Shared Sub InvalidateCache()
        Try
            ' Clearing the field makes GetVocabulary below call GetVOCAs, which fetches the list
            ' again immediately.
            _list = Nothing
            SatResourceProxy.InvalidateCache()
            ' Publishes the rebuilt dictionary under "_Vocabulary_"; any exception in these steps
            ' is caught and ignored, so a failed reload leaves the cache empty without telling the
            ' caller.
            Csla.ApplicationContext.ClientContext("_Vocabulary_") = GetVocabulary()
        Catch ex As Exception
        End Try
    End Sub
#End Region

End Class

End Namespace

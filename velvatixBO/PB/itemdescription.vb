' Maps item description reference records between a shared reference table and editable and
' read-only business objects. Each record sits in an SSRFMSC row picked out by the current
' business entity code in SUN_DB, the constant "ITD" in SUN_TB, and a KEY_FIELDS string that
' ClassSchema(Of ID) packs from the five key parts. The non-key values are packed the same way
' into SUN_DATA. ID loads rows with LINQ to SQL, writes them through one stored procedure for both
' insert and update, and clears the IDInfoList cache on save. IDInfo decodes the same row layout
' into a read-only entry for lists and lookups, with "itemCode:recordNumber" as the identity both
' classes parse.
Imports System.ComponentModel

Imports Csla
Imports System.Data.SqlClient
Imports Csla.Validation
Imports System.Data
Imports System.Data.Linq
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess
Imports System.Linq
Imports System.Linq.Expressions


Namespace PB

    ''' <summary>
    ''' Editable object for one item description. Its key fields are read-only once loaded and
    ''' change only through the factories, CloneID or a fetch.
    ''' </summary>
    <Serializable()> _
    Public Class ID
        Inherits BusinessBase(Of ID)
        Implements velvatix.Helper.IGenPartObject

#Region " Constants "
        ''' <summary>
        ''' Table discriminator written to and matched against SUN_TB, so this class only sees rows
        ''' tagged with this value.
        ''' </summary>
        Friend Const _SUNTB As String = "ITD"
#End Region

#Region " Business Methods "

        ''' <summary>
        ''' Business entity code captured when the object is constructed. Every query, insert and
        ''' delete filters on it through SUN_DB.
        ''' </summary>
        Private _DTB As String = String.Empty
        Private _itemCode As String = String.Empty

        <DataObjectField(True, False)> _
        Public ReadOnly Property ItemCode() As String
            Get
                CanReadProperty("ItemCode", True)
                Return _itemCode
            End Get
        End Property


        Private _addressCode As String = String.Empty

        <DataObjectField(True, False)> _
        Public ReadOnly Property AddressCode() As String
            Get
                CanReadProperty("AddressCode", True)
                Return _addressCode
            End Get
        End Property


        Private _analCat As String = String.Empty

        <DataObjectField(True, False)> _
        Public ReadOnly Property AnalCat() As String
            Get
                CanReadProperty("AnalCat", True)
                Return _analCat
            End Get
        End Property


        Private _analCode As String = String.Empty

        <DataObjectField(True, False)> _
        Public ReadOnly Property AnalCode() As String
            Get
                CanReadProperty("AnalCode", True)
                Return _analCode
            End Get
        End Property


        Private _recordNumber As String = String.Empty

        <DataObjectField(True, False)> _
        Public ReadOnly Property RecordNumber() As String
            Get
                CanReadProperty("RecordNumber", True)
                Return _recordNumber
            End Get
        End Property

        Private _lookup As String = String.Empty

        Public Property Lookup() As String
            Get
                CanReadProperty("Lookup", True)
                Return _lookup
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Lookup", True)
                ' Null is stored as an empty string so that the Equals call below and the packing
                ' into SUN_DATA never see Nothing.
                If value Is Nothing Then value = String.Empty
                ' PropertyHasChanged is called only on a real change, so assigning the same text
                ' leaves IsDirty untouched.
                If Not _lookup.Equals(value) Then
                    _lookup = value
                    PropertyHasChanged("Lookup")
                End If
            End Set
        End Property

        Private _descriptn As String = String.Empty

        Public Property Descriptn() As String
            Get
                CanReadProperty("Descriptn", True)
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

        Private _additionalCode As String = String.Empty

        Public Property AdditionalCode() As String
            Get
                CanReadProperty("AdditionalCode", True)
                Return _additionalCode
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AdditionalCode", True)
                If value Is Nothing Then value = String.Empty
                If Not _additionalCode.Equals(value) Then
                    _additionalCode = value
                    PropertyHasChanged("AdditionalCode")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Identity has the form "item:record", for example "ABC:2". NewBO, GetBO, CloneBO and
        ''' IDInfo.CompareTo split this same form.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return String.Format("{0}:{1}", _itemCode, _recordNumber)
        End Function

#End Region

#Region " Validation Rules "

        Private Sub AddSharedCommonRules()
            ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "ItemCode")
            ' AddressCode and AnalCat must appear in the code lists of the two info lists, so an
            ' empty or unknown code makes the object invalid.
            ValidationRules.AddRule(AddressOf velvatix.BO.LA.CLInfoList.ContainsCode, "AddressCode")
            ValidationRules.AddRule(AddressOf velvatix.BO.LA.NDInfoList.ContainsCode, "AnalCat")
            ' The pattern allows exactly one character from 1 to 4, so "2" passes while "02", "5"
            ' and "" fail.
            ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs("RecordNumber", "^[1234]$"))
        End Sub

        Protected Overrides Sub AddBusinessRules()

            AddSharedCommonRules()

            MyBase.AddBusinessRules()
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private, so instances come only from the factories or the data portal. The entity code
        ''' is read at construction, not at save.
        ''' </summary>
        Private Sub New()
            _DTB = Context.velvatixContext.CurrentBECode
        End Sub

        ''' <summary>
        ''' Returns an object that skips DataPortal_Create, so no key is set and the rules have not
        ''' been checked.
        ''' </summary>
        Public Shared Function BlankID() As ID
            Return New ID()
        End Function
        Public Shared Function NewID(ByVal itemCode As String, _
                         ByVal recordNumber As String) As ID
            Return DataPortal.Create(Of ID)(New Criteria(itemCode, _
                                recordNumber))
        End Function
        Public Shared Function NewBO(ByVal ID As String) As ID
            ' The first match is the text before the first colon. For "ABC:2" it gives "ABC".
            ' Without a colon, the whole string is the item code.
            Dim icX = System.Text.RegularExpressions.Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString
            ' NextMatch picks up the text after the colon, here "2". When there is no colon it
            ' finds nothing and yields an empty record number, which the RegEx rule then rejects.
            Dim rnX = System.Text.RegularExpressions.Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString
            Return NewID(icX, _
                            rnX)
        End Function

        Public Shared Function GetID(ByVal itemCode As String, _
                         ByVal recordNumber As String) As ID
            Return DataPortal.Fetch(Of ID)(New Criteria(itemCode, _
                                recordNumber))
        End Function
        ''' <summary>
        ''' Splits an "item:record" identity the same way as NewBO and then fetches from the
        ''' database.
        ''' </summary>
        Public Shared Function GetBO(ByVal ID As String) As ID
            Dim icX = System.Text.RegularExpressions.Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString
            Dim rnX = System.Text.RegularExpressions.Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString
            Return GetID(icX, _
                            rnX)
        End Function

        ''' <summary>
        ''' Deletes directly by key without loading the object first.
        ''' </summary>
        Public Shared Sub DeleteID(ByVal itemCode As String, _
                         ByVal recordNumber As String)
            DataPortal.Delete(New Criteria(itemCode, _
                               recordNumber))
        End Sub

        Public Overloads Overrides Function Save() As ID
            ' Both checks run before anything is written. An unchanged object or one that breaks a
            ' rule raises ValidationException with a localized message.
            If Not Me.IsDirty Then Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            If Not Me.IsSavable Then Throw New ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("ItemDescription")))

            ' Commits pending edit levels so the saved state holds the current values. The info
            ' list cache is cleared before the base save so the next list read reloads from the
            ' table.
            Me.ApplyEdit()

            ' >> INVALIDATE CACHE within Save before return
            IDInfoList.InvalidateCache()
            ' <<
            Return MyBase.Save()
        End Function


        ''' <summary>
        ''' Copies this object under a new key. The non-key values come from the clone, and
        ''' AddressCode, AnalCat and AnalCode are carried over from this object.
        ''' </summary>
        Public Function CloneID(ByVal itemCode As String, _
                        ByVal recordNumber As String) As ID
            Dim idNew As ID = MyBase.Clone

            idNew._itemCode = itemCode
            idNew._addressCode = AddressCode
            idNew._analCat = AnalCat
            idNew._analCode = AnalCode
            idNew._recordNumber = recordNumber

            ' Marked new so that saving the copy takes the insert path instead of being treated as
            ' an existing row.
            idNew.MarkNew()

            ' The rules are rerun because the key values were assigned straight to fields, which
            ' bypasses the property rule checks.
            idNew.ValidationRules.CheckRules()

            Return idNew
        End Function


        ''' <summary>
        ''' Carries the key between the factories and the data portal methods. Only the item code
        ''' and record number come from the caller.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria

            Public ItemCode As String = String.Empty
            Public AddressCode As String = String.Empty
            Public AnalCat As String = String.Empty
            Public AnalCode As String = String.Empty
            Public RecordNumber As String = String.Empty

            Public Sub New(ByVal itemCode As String, _
             ByVal recordNumber As String)

                Me.ItemCode = itemCode
                Me.AddressCode = AddressCode
                Me.AnalCat = AnalCat
                Me.AnalCode = AnalCode
                Me.RecordNumber = recordNumber
            End Sub

            ''' <summary>
            ''' Builds the KEY_FIELDS text with the same five calls in the same order as
            ''' AddInsertParameters. A fetch or delete matches only rows whose key was packed
            ''' identically.
            ''' </summary>
            Public Function KeyFields() As String
                '  concatenate key values for this object
                Dim kvx As String = String.Empty

                ClassSchema(Of ID).SetSubData("_itemCode", Me.ItemCode, kvx)
                ClassSchema(Of ID).SetSubData("_addressCode", Me.AddressCode, kvx)
                ClassSchema(Of ID).SetSubData("_analCat", Me.AnalCat, kvx)
                ClassSchema(Of ID).SetSubData("_analCode", Me.AnalCode, kvx)
                ClassSchema(Of ID).SetSubData("_recordNumber", Me.RecordNumber, kvx)
                Return kvx
            End Function

        End Class

#End Region

#Region " Data Access "

        ''' <summary>
        ''' RunLocal keeps creation on the calling side. It only copies the key and evaluates the
        ''' rules, with no database access.
        ''' </summary>
        <RunLocal()> _
        Private Sub DataPortal_Create(ByVal criteria As Criteria)

            _itemCode = criteria.ItemCode
            _addressCode = criteria.AddressCode
            _analCat = criteria.AnalCat
            _analCode = criteria.AnalCode
            _recordNumber = criteria.RecordNumber

            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' Raw SUN_DATA of the last fetched row, trimmed at the end, from which Descriptn and
        ''' AdditionalCode are unpacked.
        ''' </summary>
        Private _data As String = String.Empty

        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()

                ' The query is materialized with ToList so the rows are read while the data
                ' context is still open.
                Dim q = (From _ID As SSRFMSC In ctx.DataContext.SSRFMSCs _
                         Where _ID.SUN_DB = _DTB AndAlso _
                     _ID.SUN_TB = _SUNTB AndAlso _
                     _ID.KEY_FIELDS = criteria.KeyFields).ToList

                ' If no row matches, all fields keep their empty defaults. If several match, the
                ' values of the last row win.
                For Each row In q
                    _data = row.SUN_DATA.TrimEnd()

                    _itemCode = ClassSchema(Of ID).GetSubData("_itemCode", row.KEY_FIELDS).Trim()
                    _addressCode = ClassSchema(Of ID).GetSubData("_addressCode", row.KEY_FIELDS).Trim()
                    _analCat = ClassSchema(Of ID).GetSubData("_analCat", row.KEY_FIELDS).Trim()
                    _analCode = ClassSchema(Of ID).GetSubData("_analCode", row.KEY_FIELDS).Trim()
                    _recordNumber = ClassSchema(Of ID).GetSubData("_recordNumber", row.KEY_FIELDS).Trim()
                    _lookup = row.LOOKUP.TrimEnd()
                    ' The non-key values are unpacked from SUN_DATA rather than KEY_FIELDS,
                    ' mirroring the two strings built on insert.
                    _descriptn = ClassSchema(Of ID).GetSubData("_descriptn", _data).Trim()
                    _additionalCode = ClassSchema(Of ID).GetSubData("_additionalCode", _data).Trim()
                Next
            End Using
        End Sub

        ' insert
        Protected Overrides Sub DataPortal_Insert()
            ' The connection manager supplies the connection and releases it when the Using block
            ' ends.
            Using cn As ConnectionManager = ConnectionManager.GetManager()
                ExecuteInsert(cn.Connection)
            End Using
        End Sub


        Private Sub ExecuteInsert(ByVal cn As SqlConnection)
            Using cmd As SqlCommand = cn.CreateSQLCommand()
                cmd.CommandType = CommandType.StoredProcedure
                ' >> INSERT COMMAND
                cmd.CommandText = "velvatix_SSRFMSC_InsertUpdate"
                ' <<

                AddInsertParameters(cmd)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Parameters sent to the stored procedure: the scope columns, the lookup, today's date as
        ''' UPDATED, and the packed key and data strings.
        ''' </summary>
        Private Sub AddInsertParameters(ByVal cm As SqlCommand)

            cm.Parameters.AddWithValue("@SUN_DB", _DTB)
            cm.Parameters.AddWithValue("@SUN_TB", _SUNTB)

            cm.Parameters.AddWithValue("@LOOKUP", _lookup)
            cm.Parameters.AddWithValue("@UPDATED", New velvatix.Helper.SmartDate(Date.Today).DBValue)

            ' Key parts are packed one by one into kvx in a fixed order that Criteria.KeyFields
            ' must match for later reads.
            Dim kvx As String = String.Empty

            ClassSchema(Of ID).SetSubData("_itemCode", _itemCode, kvx)
            ClassSchema(Of ID).SetSubData("_addressCode", _addressCode, kvx)
            ClassSchema(Of ID).SetSubData("_analCat", _analCat, kvx)
            ClassSchema(Of ID).SetSubData("_analCode", _analCode, kvx)
            ClassSchema(Of ID).SetSubData("_recordNumber", _recordNumber, kvx)

            cm.Parameters.AddWithValue("@KEY_FIELDS", kvx)
            ' Descriptn and AdditionalCode are packed into dvx, which is stored as SUN_DATA and
            ' unpacked again by Fetch and IDInfo.
            Dim dvx As String = String.Empty

            ClassSchema(Of ID).SetSubData("_descriptn", _descriptn, dvx)
            ClassSchema(Of ID).SetSubData("_additionalCode", _additionalCode, dvx)

            cm.Parameters.AddWithValue("@SUN_DATA", dvx)
        End Sub

        ' update
        Protected Overrides Sub DataPortal_Update()
            ' An update runs the same command and parameters as an insert, so both call the same
            ' stored procedure.
            DataPortal_Insert()
        End Sub

        ''' <summary>
        ''' Rebuilds a criteria from the current key so that deleting a loaded object follows the
        ''' same path as the shared DeleteID.
        ''' </summary>
        Protected Overrides Sub DataPortal_DeleteSelf()
            DataPortal_Delete(New Criteria(_itemCode, _
                                           _recordNumber))
        End Sub


        Private Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()

                Dim dbctx = ctx.DataContext

                Dim _ID = From _id2 As SSRFMSC In dbctx.SSRFMSCs _
                    Where _id2.SUN_DB = _DTB AndAlso _
                    _id2.SUN_TB = _SUNTB AndAlso _
                    _id2.KEY_FIELDS = criteria.KeyFields

                ' Deletes every row matching the scope and key. No match means nothing is deleted,
                ' and no error is raised.
                dbctx.SSRFMSCs.DeleteAllOnSubmit(_ID)
                dbctx.SubmitChanges()
            End Using
        End Sub


#End Region

#Region " Shared Additions "

        ''' <summary>
        ''' Checks the cached info list rather than the database, so the answer reflects the list as
        ''' last loaded.
        ''' </summary>
        Public Shared Function Exists(ByVal ID As String) As Boolean
            Dim srcItemCode As String = ID
            Dim idTemp As IDInfo = Nothing

            Return IDInfoList.ContainsID(srcItemCode, idTemp)

        End Function

        ''' <summary>
        ''' Queries the database directly. The key string is packed from only the item code and
        ''' record number.
        ''' </summary>
        Public Shared Function Exists(ByVal itemCode As String, _
                                             ByVal recordNumber As String) As Boolean
            Dim kfX As String = String.Empty

            ClassSchema(Of ID).SetSubData("_itemCode", itemCode, kfX)
            ClassSchema(Of ID).SetSubData("_recordNumber", recordNumber, kfX)

            ' Builds the SQL text from an XML literal. Single quotes in the entity code and key
            ' are doubled so they stay inside the SQL string literals.
            Dim gscX = <script>
            SELECT count(*) FROM SSRFMSC WHERE SUN_DB = '<%= Replace(Context.velvatixContext.CurrentBECode, "'", "''") %>' AND SUN_TB = '<%= _SUNTB %>' AND KEY_FIELDS = '<%= Replace(kfX, "'", "''") %>'
                                      </script>.Value.Trim

            ' A count above zero means at least one matching row exists for the current entity.
            Return SQLCommander.GetScalarInteger(gscX, "") > 0

        End Function

#End Region

#Region "IGenPartObject"

        Public Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
            ' Splits "item:record" into matches, as in NewBO. The value must contain a colon,
            ' because a single match makes the rSet(1) lookup throw.
            Dim rSet As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(newId, "(?<=[\:])[^\:]*|^[^\:]*")

            Dim icX As String = rSet(0).Value.Trim
            Dim rnX As String = rSet(1).Value.Trim

            Return CloneID(icX, rnX)
        End Function

        Function getBO1(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
            Return GetBO(id)
        End Function

        ''' <summary>
        ''' Supplies the standard reference command set for this object to the generic handler.
        ''' </summary>
        Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
            Return StandardReferenceCommands()
        End Function

        Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
            Return Me.GetType.ToString
        End Function

        Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
            Return "ID"
        End Function

        ''' <summary>
        ''' The generic query list is the shared IDInfoList for this type.
        ''' </summary>
        Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
            Return IDInfoList.GetIDInfoList
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Read-only form of an item description, built from a table row or as a bare placeholder, and
    ''' used by IDInfoList.
    ''' </summary>
    <Serializable()> _
    Public Class IDInfo
        Inherits ReadOnlyBase(Of IDInfo)
        Implements velvatix.Helper.IInfo
        Implements IComparable

#Region " Business Methods "

        Private _itemCode As String = String.Empty

        <DataObjectField(True, False)> _
        Public ReadOnly Property ItemCode() As String
            Get
                Return _itemCode
            End Get
        End Property

        ''' <summary>
        ''' Code returns the item code, so the generic IInfo consumers see the item code as the
        ''' code, without the record number.
        ''' </summary>
        Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
            Get
                Return _itemCode
            End Get
        End Property

        Private _addressCode As String = String.Empty

        <DataObjectField(True, False)> _
        Public ReadOnly Property AddressCode() As String
            Get
                Return _addressCode
            End Get
        End Property

        Private _analCat As String = String.Empty

        <DataObjectField(True, False)> _
        Public ReadOnly Property AnalCat() As String
            Get
                Return _analCat
            End Get
        End Property

        Private _analCode As String = String.Empty

        <DataObjectField(True, False)> _
        Public ReadOnly Property AnalCode() As String
            Get
                Return _analCode
            End Get
        End Property

        Private _recordNumber As String = String.Empty

        <DataObjectField(True, False)> _
        Public ReadOnly Property RecordNumber() As String
            Get
                Return _recordNumber
            End Get
        End Property

        Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
            Get
                Return _lookup
            End Get
        End Property

        Private _lookup As String = String.Empty

        Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
            Get
                Return _descriptn
            End Get
        End Property
        Private _descriptn As String = String.Empty

        Private _additionalCode As String = String.Empty

        Public ReadOnly Property AdditionalCode() As String
            Get
                Return _additionalCode
            End Get
        End Property

        ''' <summary>
        ''' Same "item:record" identity as ID, so an info entry and its editable object share one
        ''' key form.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return String.Format("{0}:{1}", _itemCode, _recordNumber)
        End Function

#End Region

#Region " IComparable "

        ''' <summary>
        ''' Orders by item code and then by record number. The argument's ToString is split at the
        ''' colon. For example, ABC/2 compared with "ABC:3" returns -1.
        ''' </summary>
        Public Function CompareTo(ByVal ID As Object) As Integer Implements IComparable.CompareTo
            Dim icX = System.Text.RegularExpressions.Regex.Match(ID.ToString, "(?<=[\:])[^\:]*|^[^\:]*").ToString
            Dim rnX = System.Text.RegularExpressions.Regex.Match(ID.ToString, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString

            ' Both parts are compared as strings with the VB comparison operators, so record
            ' numbers sort as text rather than as numbers.
            If _itemCode < icX Then
                Return -1
            ElseIf _itemCode > icX Then
                Return 1
            Else
                If _recordNumber < rnX Then
                    Return -1
                ElseIf _recordNumber > rnX Then
                    Return 1
                Else
                    Return 0
                End If
            End If

        End Function

        ' >> INVALIDATE CACHE
        Public Sub InvalidateCache()
            ' Clears the shared list cache, as ID.Save does, so the next list read reloads rows.
            IDInfoList.InvalidateCache()
        End Sub
#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The result starts as an instance holding only the item code, with every other field
        ''' empty. It is passed to IDInfoList.ContainsID with the combined "Code:SubCode" key.
        ''' </summary>
        Friend Shared Function GetIDInfo(ByVal Code As String, ByVal SubCode As String) As IDInfo
            Dim resX As New IDInfo(Code)
            IDInfoList.ContainsID(String.Format("{0}:{1}", Code, SubCode), resX)
            Return resX
        End Function

        Friend Shared Function GetIDInfo(ByVal dr As SSRFMSC) As IDInfo
            Return New IDInfo(dr)
        End Function

        ''' <summary>
        ''' Decodes a table row the same way as ID's fetch: the key parts from KEY_FIELDS and the
        ''' description fields from SUN_DATA trimmed at the end.
        ''' </summary>
        Private Sub New(ByVal dr As SSRFMSC)
            _itemCode = ClassSchema(Of ID).GetSubData("_itemCode", dr.KEY_FIELDS).Trim()
            _addressCode = ClassSchema(Of ID).GetSubData("_addressCode", dr.KEY_FIELDS).Trim()
            _analCat = ClassSchema(Of ID).GetSubData("_analCat", dr.KEY_FIELDS).Trim()
            _analCode = ClassSchema(Of ID).GetSubData("_analCode", dr.KEY_FIELDS).Trim()
            _recordNumber = ClassSchema(Of ID).GetSubData("_recordNumber", dr.KEY_FIELDS).Trim()
            _lookup = dr.LOOKUP.TrimEnd()
            Dim _data As String = dr.SUN_DATA.TrimEnd()
            _descriptn = ClassSchema(Of ID).GetSubData("_descriptn", _data).Trim()
            _additionalCode = ClassSchema(Of ID).GetSubData("_additionalCode", _data).Trim()
        End Sub

        ''' <summary>
        ''' Placeholder used by the lookup factory. Only the item code is set, after passing it
        ''' through StrUtilities.Nz with an empty default.
        ''' </summary>
        Private Sub New(ByVal ItemCode As String)
            _itemCode = StrUtilities.Nz(ItemCode, String.Empty)
        End Sub


#End Region

    End Class

End Namespace

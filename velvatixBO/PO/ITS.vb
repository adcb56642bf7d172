' Represents one item-and-ranking record as an editable CSLA business object. It loads the record
' from the SSRFITS table through a LINQ data context and writes it back through one
' insert-or-update stored procedure. The key is item code plus ranking, and queries also filter on
' a database code held in _DTB. The combined key travels as an "itemCode:ranking" string, and
' several factories split it with the same regular expression. NewITS first asks the database
' through ExistsCommand whether the key is taken; fetch, save and delete then go through the CSLA
' data portal, and each server-side portal call clears the ITSInfoList cache that Exists and
' myQueryList read from.
Imports System.Data
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports System.Text.RegularExpressions
Imports velvatix.BO.DataAccess
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.BusinessRules

Namespace PO

#Region "Base Business Object"
    <Serializable()> _
    Partial Public Class ITS
        Inherits BusinessBase(Of ITS)
        Implements IGenPartObject, IComparable

#Region "Business Properties and Methods with own DataPortal"

#Region "Initialze"
        Dim _DTB As String
        Private _itemCode As String
        Private _ranking As String
        Private _lookup As String
        Private _updated As String
        Private _descriptn1 As String
        Private _suppItemCode As String
        ''' <summary>
        ''' Held as a number, but exposed through LeadTime as a zero-padded string.
        ''' </summary>
        Private _leadTime As Integer
        ''' <summary>
        ''' Holds both text and a parsed value. PurchCost rounds the value when it is written and
        ''' when it is read; MinQty rounds only when it is read.
        ''' </summary>
        Private _purchCost As SmartFloat
        Private _unitPurch As String
        Private _minQty As SmartFloat
        Private _wholeUnit As String
        Private _supplier As String
        Private _descriptn2 As String
#End Region

#Region "Properties"
        ''' <summary>
        ''' Marked as a key field for data binding; together with Ranking it forms the identity from
        ''' GetIdValue. The property is read-only, so only DataPortal_Create, DataPortal_Fetch and
        ''' CloneITS assign it.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property ItemCode() As String
            Get
                Return _itemCode
            End Get
        End Property
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property Ranking() As String
            Get
                Return _ranking
            End Get
        End Property
        Public Property Lookup() As String
            Get
                Return _lookup
            End Get
            Set(Value As String)
                CanWriteProperty("Lookup", True)
                ' Nothing becomes an empty string so the equality check and the later Trim in
                ' AddInsertParameters have a value to work on. PropertyHasChanged runs only on a
                ' real change, so assigning the same text leaves the object clean; the other text
                ' setters follow the same pattern.
                If Value Is Nothing Then Value = String.Empty
                If Not _lookup.Equals(Value) Then
                    _lookup = Value
                    PropertyHasChanged("Lookup")
                End If
            End Set
        End Property
        Public Property Updated() As String
            Get
                Return _updated
            End Get
            Set(Value As String)
                CanWriteProperty("Updated", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _updated.Equals(Value) Then
                    _updated = Value
                    PropertyHasChanged("Updated")
                End If
            End Set
        End Property
        Public Property Descriptn1() As String
            Get
                Return _descriptn1
            End Get
            Set(Value As String)
                CanWriteProperty("Descriptn1", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _descriptn1.Equals(Value) Then
                    _descriptn1 = Value
                    PropertyHasChanged("Descriptn1")
                End If
            End Set
        End Property
        Public Property SuppItemCode() As String
            Get
                Return _suppItemCode
            End Get
            Set(Value As String)
                CanWriteProperty("SuppItemCode", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _suppItemCode.Equals(Value) Then
                    _suppItemCode = Value
                    PropertyHasChanged("SuppItemCode")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Exposed as text so it binds like the other fields. The getter pads to at least four
        ''' digits, so 7 reads as "0007" and 12345 stays "12345". The setter turns Nothing into "0"
        ''' and converts with CInt, so non-numeric text throws and "7.6" becomes 8.
        ''' </summary>
        Public Property LeadTime() As String
            Get
                Return String.Format("{0:0000}", _leadTime)
            End Get
            Set(Value As String)
                CanWriteProperty("LeadTime", True)
                If Value Is Nothing Then Value = 0
                If Not _leadTime.Equals(CInt(Value)) Then
                    _leadTime = Value
                    PropertyHasChanged("LeadTime")
                End If
            End Set
        End Property
        Public Property PurchCost() As String
            Get
                ' Returns the rounded value. The setter also stores the rounded Float, so the
                ' stored number already matches what this getter shows.
                Return _purchCost.Float.RoundBV()
            End Get
            Set(Value As String)
                CanWriteProperty("PurchCost", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _purchCost.Equals(Value) Then
                    _purchCost.Text = Value
                    _purchCost.Float = _purchCost.Float.RoundBV()
                    PropertyHasChanged("PurchCost")
                End If
            End Set
        End Property
        Public Property UnitPurch() As String
            Get
                Return _unitPurch
            End Get
            Set(Value As String)
                CanWriteProperty("UnitPurch", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _unitPurch.Equals(Value) Then
                    _unitPurch = Value
                    PropertyHasChanged("UnitPurch")
                End If
            End Set
        End Property
        Public Property MinQty() As String
            Get
                ' Rounded only on read: unlike PurchCost, the setter does not round the stored
                ' Float, so only the displayed value is rounded.
                Return _minQty.Float.RoundBV()
            End Get
            Set(Value As String)
                CanWriteProperty("MinQty", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _minQty.Equals(Value) Then
                    _minQty.Text = Value
                    PropertyHasChanged("MinQty")
                End If
            End Set
        End Property
        Public Property WholeUnit() As String
            Get
                Return _wholeUnit
            End Get
            Set(Value As String)
                CanWriteProperty("WholeUnit", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _wholeUnit.Equals(Value) Then
                    _wholeUnit = Value
                    PropertyHasChanged("WholeUnit")
                End If
            End Set
        End Property

        Public Property Supplier() As String
            Get
                Return _supplier
            End Get
            Set(Value As String)
                CanWriteProperty("Supplier", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _supplier.Equals(Value) Then
                    _supplier = Value
                    PropertyHasChanged("Supplier")
                End If
            End Set
        End Property

        Public Property Descriptn2() As String
            Get
                Return _descriptn2
            End Get
            Set(Value As String)
                CanWriteProperty("Descriptn2", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _descriptn2.Equals(Value) Then
                    _descriptn2 = Value
                    PropertyHasChanged("Descriptn2")
                End If
            End Set
        End Property

#End Region

#Region "Id and Compare"
        ''' <summary>
        ''' Identity CSLA uses for equality: the trimmed item code, a colon, then the ranking
        ''' untrimmed. For example, item "A100  " with ranking "01" gives "A100:01", the same shape
        ''' the ID parsers below split apart.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return String.Format("{0}:{1}", _itemCode.Trim, _ranking)
        End Function

        ''' <summary>
        ''' Orders by item code, then by ranking, against the ID string from the argument's
        ''' ToString. The regex yields the text before the first colon and then each colon-separated
        ''' piece, so "A100:01" gives "A100" and "01", and any further pieces are ignored. An ID
        ''' with no colon gives only one match, so reading ms(1) throws. Both sides are trimmed and
        ''' compared with VB string operators, so the Option Compare setting decides how case is
        ''' handled.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            Dim s As String
            s = IDObject.ToString
            Dim ms As MatchCollection
            Dim _itemCode_s As String, _ranking_s As String
            ms = Regex.Matches(s, "(?<=[\:])[^\:]*|^[^\:]*")
            _itemCode_s = ms(0).Value.Trim
            _ranking_s = ms(1).Value.Trim
            If _itemCode.Trim < _itemCode_s Then Return -1
            If _itemCode.Trim > _itemCode_s Then Return 1
            If _ranking.Trim < _ranking_s Then Return -1
            If _ranking.Trim > _ranking_s Then Return 1
            Return 0
        End Function
#End Region

#Region "Validation"
        Private Shared Function SupplierValidator(target As Object, e As RuleArgs) As Boolean
            Return True
        End Function

#End Region

#Region "Business Rules"

        ''' <summary>
        ''' Rules fixed for this class: Supplier is checked against CLInfoList codes, ItemCode
        ''' through IRInfoList.OptionalCode, and UnitPurch against LOOKUPInfoList system codes. The
        ''' AnalRuleArg passes both the property name and "UNIT_CODE" to that last rule.
        ''' </summary>
        Private Sub AddSharedCommonRules()
            ValidationRules.AddRule(AddressOf SupplierValidator, "Supplier")
            ValidationRules.AddRule(AddressOf velvatix.BO.LA.CLInfoList.ContainsCode, "Supplier")
            ValidationRules.AddRule(AddressOf velvatix.BO.PB.IRInfoList.OptionalCode, "ItemCode")
            ValidationRules.AddRule(Of ITS, AnalRuleArg)(AddressOf LOOKUPInfoList.ContainsSysCode, _
                New AnalRuleArg("UnitPurch", "UNIT_CODE"))
        End Sub

        ''' <summary>
        ''' Adds the fixed rules first, then one or two rules per schema field. Fields flagged
        ''' Required get a required-string check at priority 0, and fields with a pattern get a
        ''' regex check at priority 1. A field with both is therefore tested for presence before
        ''' format. Base-class rules are added last.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()
            For Each _field As ClassField In ClassSchema(Of ITS)._fieldList
                If _field.Required Then
                    ValidationRules.AddRule(AddressOf CommonRules.StringRequired, _field.FieldName, 0)
                End If

                If Not String.IsNullOrEmpty(_field.RegexPattern) Then
                    ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
                        New CommonRules.RegExRuleArgs(_field.FieldName, _field.RegexPattern), 1)
                End If
            Next
            MyBase.AddBusinessRules()
        End Sub

#End Region

#Region "Factory Methods"
        ''' <summary>
        ''' Builds an instance directly, without the data portal, so no key is set and no rule is
        ''' checked until something triggers them.
        ''' </summary>
        Public Shared Function BlankITS() As ITS
            Return New ITS()
        End Function

        ''' <summary>
        ''' Refuses a key that already exists in the database, raising an access error with the
        ''' NOACCESS resource text. Otherwise it creates through the data portal, so
        ''' DataPortal_Create sets the key and runs every rule.
        ''' </summary>
        Public Shared Function NewITS(ByVal pItemCode As String, ByVal pRanking As String) As ITS
            If KeyDuplicated(pItemCode, pRanking) Then
                Throw New System.Security.SecurityException( _
                    String.Format(ResStr("NOACCESS"), ResStr("ITS")))
            End If

            Return DataPortal.Create(Of ITS)(New Criteria(pItemCode, pRanking))
        End Function

        ''' <summary>
        ''' Accepts the "itemCode:ranking" form produced by GetIdValue. Both parts are trimmed
        ''' before use, and an ID without a colon throws when the second match is read.
        ''' </summary>
        Public Shared Function NewBO(ByVal ID As String) As ITS
            Dim ms As MatchCollection
            Dim _itemCode As String, _ranking As String
            ms = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
            _itemCode = ms(0).Value.Trim
            _ranking = ms(1).Value.Trim
            Return NewITS(_itemCode, _ranking)
        End Function

        ''' <summary>
        ''' If no row matches, DataPortal_Fetch assigns nothing, and the object comes back with its
        ''' key and values unset instead of raising an error.
        ''' </summary>
        Public Shared Function GetITS(ByVal pItemCode As String, ByVal pRanking As String) As ITS
            Return DataPortal.Fetch(Of ITS)(New Criteria(pItemCode, pRanking))
        End Function

        Public Shared Function GetBO(ByVal ID As String) As ITS
            Dim ms As MatchCollection
            Dim _itemCode As String, _ranking As String
            ms = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
            _itemCode = ms(0).Value.Trim
            _ranking = ms(1).Value.Trim
            Return GetITS(_itemCode, _ranking)
        End Function

        ''' <summary>
        ''' Deletes by key without loading the object first. DataPortal_Delete removes every
        ''' matching row and does nothing when none match.
        ''' </summary>
        Public Shared Sub DeleteITS(ByVal pItemCode As String, ByVal pRanking As String)
            DataPortal.Delete(New Criteria(pItemCode, pRanking))
        End Sub
 
#End Region

#Region "Save"
        ''' <summary>
        ''' Throws a ValidationException for an unchanged or invalid object. It then commits pending
        ''' edits with ApplyEdit and clears the list cache before the portal call, so the next list
        ''' read reloads. MyBase.Save returns the saved instance, which callers should use in place
        ''' of this one.
        ''' </summary>
        Public Overloads Overrides Function Save() As ITS
            If Not IsDirty Then
                Throw New ValidationException(ResStr("NOTDIRTY"))
            End If
            If Not IsSavable Then
                Throw New ValidationException(String.Format(ResStr("INVALID"), ResStr("ITS")))
            End If
            ApplyEdit()
            ITSInfoList.InvalidateCache()
            Return MyBase.Save()
  
        End Function
        ''' <summary>
        ''' Copies this object through CSLA's Clone and gives the copy the new key, stored
        ''' untrimmed. MarkNew also marks the copy dirty, so Save accepts it with no further edits.
        ''' Unlike NewITS, no KeyDuplicated check is made.
        ''' </summary>
        Public Function CloneITS(ByVal pItemCode As String, ByVal pRanking As String) As ITS
            Dim _clone As ITS
            _clone = MyBase.Clone
            _clone._itemCode = pItemCode
            _clone._ranking = pRanking
            _clone.MarkNew()
            _clone.ApplyEdit()
            Return _clone
        End Function

        ''' <summary>
        ''' Splits the ID the same way NewBO and GetBO do before cloning.
        ''' </summary>
        Public Function CloneITS(ByVal ID As String) As ITS
            Dim ms As MatchCollection
            Dim _itemCode As String, _ranking As String
            ms = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
            _itemCode = ms(0).Value.Trim
            _ranking = ms(1).Value.Trim
            Return CloneITS(_itemCode, _ranking)
        End Function


#End Region

#Region "DataPortal"

#Region "Criteria"
        ''' <summary>
        ''' Carries the key across the data portal, so it must stay serializable.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Public _itemCode As String = String.Empty
            Public _ranking As String = String.Empty

            Public Sub New(ByVal pItemCode As String, ByVal pRanking As String)
                _itemCode = pItemCode
                _ranking = pRanking
            End Sub
        End Class
#End Region
  
#Region "Create"
        ''' <summary>
        ''' RunLocal keeps creation on the caller's side with no database access. The key is copied
        ''' in and all rules are checked, so the new object's broken rules are known immediately.
        ''' </summary>
        <RunLocal()> _
        Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
            _itemCode = criteria._itemCode
            _ranking = criteria._ranking
            ValidationRules.CheckRules()
        End Sub
#End Region

#Region "Fetch"
        ''' <summary>
        ''' Selects rows matching _DTB and the key and trims every text column. LEAD_TIME's trimmed
        ''' text reaches the integer field by implicit conversion, so non-numeric text there throws.
        ''' Cost and quantity go into their SmartFloat text untrimmed. With no matching row nothing
        ''' is assigned; with several rows, the last one read wins.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using _ctx As ContextManager(Of ICDataContext) = ContextManager(Of ICDataContext).GetDataContext
                Dim _row As IQueryable(Of SSRFITS)
                _row = From _ITS In _ctx.DataContext.SSRFITS _
                       Where _ITS.SUN_DB = _DTB _
                        AndAlso _ITS.ITEM_CODE = criteria._itemCode _
                        AndAlso _ITS.RANKING = criteria._ranking _
                       Select _ITS

                For Each _rowResult As SSRFITS In _row
                    _itemCode = _rowResult.ITEM_CODE.Trim
                    _ranking = _rowResult.RANKING.Trim
                    _lookup = _rowResult.LOOKUP.Trim
                    _updated = _rowResult.UPDATED.Trim
                    _descriptn1 = _rowResult.DESCRIPTN_1.Trim
                    _suppItemCode = _rowResult.SUPP_ITEM_CODE.Trim
                    _leadTime = _rowResult.LEAD_TIME.Trim
                    _purchCost.Text = _rowResult.PURCH_COST
                    _unitPurch = _rowResult.UNIT_PURCH.Trim
                    _minQty.Text = _rowResult.MIN_QTY
                    _wholeUnit = _rowResult.WHOLE_UNIT.Trim
                    _supplier = _rowResult.SUPPLIER.Trim
                    _descriptn2 = _rowResult.DESCRIPTN_2.Trim
                Next
            End Using
        End Sub
#End Region

#Region "Insert"
        ''' <summary>
        ''' Sends every field to one stored procedure. DataPortal_Update calls this too, so the same
        ''' procedure serves both new and existing records. The connection and the command are both
        ''' disposed when done.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()
            Using _mgr = ConnectionManager.GetManager
                Using _cm As SqlCommand = _mgr.Connection.CreateSQLCommand
                    _cm.CommandType = CommandType.StoredProcedure
                    _cm.CommandText = "velvatix_ITS_InsertUpdate"
                    AddInsertParameters(_cm)
                    _cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Private Sub AddInsertParameters(ByVal cm As SqlCommand)
            cm.Parameters.AddWithValue("@SUN_DB", _DTB)
            cm.Parameters.AddWithValue("@ITEM_CODE", _itemCode.Trim)
            cm.Parameters.AddWithValue("@RANKING", _ranking)

            cm.Parameters.AddWithValue("@LOOKUP", _lookup.Trim)
            cm.Parameters.AddWithValue("@UPDATED", _updated.Trim)
            cm.Parameters.AddWithValue("@DESCRIPTN_1", _descriptn1.Trim)
            cm.Parameters.AddWithValue("@SUPP_ITEM_CODE", _suppItemCode.Trim)
            cm.Parameters.AddWithValue("@LEAD_TIME", LeadTime)
            cm.Parameters.AddWithValue("@PURCH_COST", _purchCost.DBValue)
            cm.Parameters.AddWithValue("@UNIT_PURCH", _unitPurch.Trim)
            cm.Parameters.AddWithValue("@MIN_QTY", _minQty.DBValue)
            cm.Parameters.AddWithValue("@WHOLE_UNIT", _wholeUnit)
            cm.Parameters.AddWithValue("@SUPPLIER", _supplier.Trim)
            cm.Parameters.AddWithValue("@DESCRIPTN_2", _descriptn2.Trim)
 
        End Sub

#End Region

#Region "Update"
        ''' <summary>
        ''' Reuses the insert path, so inserts and updates differ only inside the stored procedure.
        ''' </summary>
        Protected Overrides Sub DataPortal_Update()
            DataPortal_Insert()
        End Sub
#End Region

#Region "Self Delete"
        ''' <summary>
        ''' Uses the key and _DTB this object holds, so it removes the same rows DeleteITS would
        ''' remove for that key.
        ''' </summary>
        Protected Overrides Sub DataPortal_DeleteSelf()
            DataPortal_Delete(New Criteria(_itemCode, _ranking))
        End Sub

#End Region

#Region "Delete"
        ''' <summary>
        ''' Queries the matching rows with LINQ to SQL, queues them all for deletion and submits
        ''' once. If the key matches nothing, the submit has nothing to do.
        ''' </summary>
        Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using _ctx As ContextManager(Of ICDataContext) = ContextManager(Of ICDataContext).GetDataContext
                Dim _row As IQueryable(Of SSRFITS)
                _row = From _ITS In _ctx.DataContext.SSRFITS _
                       Where _ITS.SUN_DB = _DTB _
                        AndAlso _ITS.ITEM_CODE = criteria._itemCode _
                        AndAlso _ITS.RANKING = criteria._ranking _
                       Select _ITS
                _ctx.DataContext.SSRFITS.DeleteAllOnSubmit(_row)
                _ctx.DataContext.SubmitChanges()
            End Using
        End Sub
#End Region

#Region " Update object to Cache "
        ''' <summary>
        ''' Runs after each data portal call on this object, fetch included, but only where the call
        ''' ran on the server. A server-side save or delete therefore leaves the ITSInfoList cache
        ''' empty there for the next read.
        ''' </summary>
        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
            If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
                ITSInfoList.InvalidateCache()
            End If
        End Sub
#End Region

#End Region

#Region "Statis Factory for validation"
        ''' <summary>
        ''' Answers from ITSInfoList rather than the database, so the result reflects whatever that
        ''' list currently holds. KeyDuplicated asks the database directly.
        ''' </summary>
        Public Shared Function Exists(ByVal pItemCode As String, ByVal pRanking As String) As Boolean
            Return ITSInfoList.ContainsCode(pItemCode, pRanking)
        End Function

        Public Shared Function Exists(ByVal ID As String) As Boolean
            Return ITSInfoList.ContainsID(ID)
        End Function

        ''' <summary>
        ''' Runs ExistsCommand through the data portal and returns its answer; NewITS uses this to
        ''' block duplicate keys.
        ''' </summary>
        Public Shared Function KeyDuplicated(ByVal pItemCode As String, ByVal pRanking As String) As Boolean
            Dim Result As ExistsCommand
            Result = DataPortal.Execute(Of ExistsCommand)( _
                New ExistsCommand(pItemCode, pRanking))
            Return Result.Exists
        End Function
#End Region

#Region "ExistsCommand"
        ''' <summary>
        ''' Counts matching rows wherever the data portal runs it and brings the answer back in
        ''' mExists.
        ''' </summary>
        <Serializable()> _
        Private Class ExistsCommand
            Inherits CommandBase

            Public _DTB As String = String.Empty
            Public _itemCode As String = String.Empty
            Public _ranking As String = String.Empty

            Private mExists As Boolean
            Public ReadOnly Property Exists() As Boolean
                Get
                    Return mExists
                End Get
            End Property

            ''' <summary>
            ''' CurrentBECode is read here, where the command is built. The caller's value therefore
            ''' travels with the serialized command instead of being read where the command
            ''' executes.
            ''' </summary>
            Public Sub New(ByVal pItemCode As String, ByVal pRanking As String)
                _DTB = velvatixContext.CurrentBECode
                _itemCode = pItemCode
                _ranking = pRanking
            End Sub

            Protected Overrides Sub DataPortal_Execute()
                Using _ctx As ContextManager(Of ICDataContext) = ContextManager(Of ICDataContext).GetDataContext
                    Dim _rows As IQueryable(Of SSRFITS)
                    _rows = From _row In _ctx.DataContext.SSRFITS _
                           Where _row.SUN_DB = _DTB _
                            AndAlso _row.ITEM_CODE = _itemCode _
                            AndAlso _row.RANKING = _ranking _
                           Select _row
                    ' Any matching row means the key is taken.
                    mExists = (_rows.Count > 0)
                End Using
            End Sub
        End Class
#End Region

#Region "IGenPartObject"
        ''' <summary>
        ''' Expects newId in "itemCode:ranking" form, which CloneITS(ID) splits.
        ''' </summary>
        Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
            Return Me.CloneITS(newId)
        End Function

        Public Function getBO1(ByVal id As String) As Object
            Return ITS.GetBO(id)
        End Function

        ''' <summary>
        ''' Forwards to the public getBO1, which loads a fresh object by ID rather than returning
        ''' this one.
        ''' </summary>
        Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements IGenPartObject.GetBO
            Return getBO1(id)
        End Function

        Public Function myCommands() As String() Implements IGenPartObject.myCommands
            Return Action.StandardReferenceCommands
        End Function


        ''' <summary>
        ''' Namespace-qualified name of this type.
        ''' </summary>
        Public Function myFullName() As String Implements IGenPartObject.myFullName
            Return GetType(ITS).ToString
        End Function

        ''' <summary>
        ''' The Leaf extension applied to the full type name.
        ''' </summary>
        Public Function myName() As String Implements IGenPartObject.myName
            Return GetType(ITS).ToString.Leaf
        End Function

        ''' <summary>
        ''' Returns the cached list that DataPortal_OnDataPortalInvokeComplete clears after
        ''' server-side portal calls.
        ''' </summary>
        Public Function myQueryList() As IList Implements IGenPartObject.myQueryList
            Return ITSInfoList.GetITSInfoList
        End Function
 
#End Region

#End Region

    End Class
#End Region
End Namespace

' Defines one labor line of a work order: who works, for how many hours, at what rate, plus three
' spare dates, descriptions and values, persisted through CSLA to a table named velvatix_EAM_WPL
' with the suffix held in _DTB. A line can stand alone and use the DataPortal_ methods, or live as
' a child inside WPLList, which saves it through Insert, Update and DeleteSelf on the parent's
' connection. Both paths send inserts and updates to the same "_InsertUpdate" stored procedure.
' Changing LaborCode fills the name, rate and sometimes the vendor from lookup lists. Validation
' warns when both labor code and labor name are empty.
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports System.Text
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports Csla.Validation
Imports Csla.Validation.CommonRules
Imports System.ComponentModel
Imports System.Drawing

Namespace EAM

    <Serializable()> _
    Partial Public Class WPL
        Inherits BusinessBase(Of WPL)
        Implements IComparable


        ''' <summary>
        ''' Suffix appended to velvatix_EAM_WPL in every SQL statement and procedure name built
        ''' here. WPLList copies it from the parent work order before a child save, so it must be
        ''' set before any database call.
        ''' </summary>
        Friend _DTB As String

#Region " Business Properties "

        ''' <summary>
        ''' Line number, which is also the object's identity. WPLList gives new lines a temporary
        ''' negative value.
        ''' </summary>
        Friend _lineNo As Integer
        ''' <summary>
        ''' DataObjectField(True, False) marks this as the primary key and not an identity column.
        ''' </summary>
        <System.ComponentModel.DataObjectFieldAttribute(True, False)> _
        Public ReadOnly Property LineNo() As Integer
            Get
                Return _lineNo
            End Get
        End Property
        Friend _woNum As String
        Public Property WoNum() As String
            Get
                Return _woNum
            End Get
            Set(ByVal value As String)
                CanWriteProperty("WoNum", True)
                If value Is Nothing Then value = String.Empty
                If Not _woNum.Equals(value) Then
                    _woNum = value
                    PropertyHasChanged("WoNum")
                End If
            End Set
        End Property

        Friend _taskNum As String
        Public Property TaskNum() As String
            Get
                Return _taskNum
            End Get
            Set(ByVal value As String)
                CanWriteProperty("TaskNum", True)
                If value Is Nothing Then value = String.Empty
                If Not _taskNum.Equals(value) Then
                    _taskNum = value
                    PropertyHasChanged("TaskNum")
                End If
            End Set
        End Property

        Private _laborCode As String
        Public Property LaborCode() As String
            Get
                Return _laborCode
            End Get
            Set(ByVal value As String)
                CanWriteProperty("LaborCode", True)
                If value Is Nothing Then value = String.Empty
                If Not _laborCode.Equals(value) Then
                    _laborCode = value
                    PropertyHasChanged("LaborCode")
                End If
            End Set
        End Property

        Private _laborName As String
        Public Property LaborName() As String
            Get
                Return _laborName
            End Get
            Set(ByVal value As String)
                CanWriteProperty("LaborName", True)
                If value Is Nothing Then value = String.Empty
                If Not _laborName.Equals(value) Then
                    _laborName = value
                    PropertyHasChanged("LaborName")
                End If
            End Set
        End Property

        Private _craftQty As Integer
        Public Property CraftQty() As Integer
            Get
                Return _craftQty
            End Get
            Set(ByVal value As Integer)
                CanWriteProperty("CraftQty", True)
                If Not _craftQty.Equals(value) Then
                    _craftQty = value
                    PropertyHasChanged("CraftQty")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Kept as a Decimal but exposed as a String, so callers read and write text while LineCost
        ''' and Amount use the numeric value.
        ''' </summary>
        Friend _hours As Decimal
        Public Property Hours() As String
            Get
                Return _hours
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Hours", True)
                ' Nz turns a missing value into 0 before the comparison and the CDec conversion.
                value = Nz(value, 0)
                If Not _hours.Equals(value) Then
                    _hours = CDec(value)
                    PropertyHasChanged("Hours")
                End If
            End Set
        End Property

        Private _rate As SmartFloat
        Public Property Rate() As String
            Get
                Return _rate.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Rate", True)
                If value Is Nothing Then value = String.Empty
                If Not _rate.Equals(value) Then
                    _rate.Text = value
                    PropertyHasChanged("Rate")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Hours times rate times crafts, formatted through SmartFloat. For example, 2.5 hours at a
        ''' rate of 40 with 3 crafts gives 300.
        ''' </summary>
        Public ReadOnly Property LineCost() As String
            Get
                Dim tmp As New SmartFloat(_hours * _rate.Float * _craftQty)
                Return tmp.SignedText
            End Get
        End Property

        ''' <summary>
        ''' Same product as LineCost, returned as a Decimal so callers can add up lines without
        ''' parsing text.
        ''' </summary>
        Public Function Amount() As Decimal
            Return _hours * _rate.Float * _craftQty
        End Function

        Private _vendor As String
        Public Property Vendor() As String
            Get
                Return _vendor
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Vendor", True)
                If value Is Nothing Then value = String.Empty
                If Not _vendor.Equals(value) Then
                    _vendor = value
                    PropertyHasChanged("Vendor")
                End If
            End Set
        End Property

        Private _wpDate1 As SmartDate
        Public Property WpDate1() As String
            Get
                Return _wpDate1.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("WpDate1", True)
                If value Is Nothing Then value = String.Empty
                If Not _wpDate1.Equals(value) Then
                    _wpDate1.Text = value
                    PropertyHasChanged("WpDate1")
                End If
            End Set
        End Property

        Private _wpDate2 As SmartDate
        Public Property WpDate2() As String
            Get
                Return _wpDate2.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("WpDate2", True)
                If value Is Nothing Then value = String.Empty
                If Not _wpDate2.Equals(value) Then
                    _wpDate2.Text = value
                    PropertyHasChanged("WpDate2")
                End If
            End Set
        End Property

        Private _wpDate3 As SmartDate
        Public Property WpDate3() As String
            Get
                Return _wpDate3.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("WpDate3", True)
                If value Is Nothing Then value = String.Empty
                If Not _wpDate3.Equals(value) Then
                    _wpDate3.Text = value
                    PropertyHasChanged("WpDate3")
                End If
            End Set
        End Property

        Private _wpExtDesc1 As String
        Public Property WpExtDesc1() As String
            Get
                Return _wpExtDesc1
            End Get
            Set(ByVal value As String)
                CanWriteProperty("WpExtDesc1", True)
                If value Is Nothing Then value = String.Empty
                If Not _wpExtDesc1.Equals(value) Then
                    _wpExtDesc1 = value
                    PropertyHasChanged("WpExtDesc1")
                End If
            End Set
        End Property

        Private _wpExtDesc2 As String
        Public Property WpExtDesc2() As String
            Get
                Return _wpExtDesc2
            End Get
            Set(ByVal value As String)
                CanWriteProperty("WpExtDesc2", True)
                If value Is Nothing Then value = String.Empty
                If Not _wpExtDesc2.Equals(value) Then
                    _wpExtDesc2 = value
                    PropertyHasChanged("WpExtDesc2")
                End If
            End Set
        End Property

        Private _wpExtDesc3 As String
        Public Property WpExtDesc3() As String
            Get
                Return _wpExtDesc3
            End Get
            Set(ByVal value As String)
                CanWriteProperty("WpExtDesc3", True)
                If value Is Nothing Then value = String.Empty
                If Not _wpExtDesc3.Equals(value) Then
                    _wpExtDesc3 = value
                    PropertyHasChanged("WpExtDesc3")
                End If
            End Set
        End Property

        Private _wpValue1 As SmartFloat
        Public Property WpValue1() As String
            Get
                Return _wpValue1.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("WpValue1", True)
                If value Is Nothing Then value = String.Empty
                If Not _wpValue1.Equals(value) Then
                    _wpValue1.Text = value
                    PropertyHasChanged("WpValue1")
                End If
            End Set
        End Property

        Private _wpValue2 As SmartFloat
        Public Property WpValue2() As String
            Get
                Return _wpValue2.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("WpValue2", True)
                If value Is Nothing Then value = String.Empty
                If Not _wpValue2.Equals(value) Then
                    _wpValue2.Text = value
                    PropertyHasChanged("WpValue2")
                End If
            End Set
        End Property

        Private _wpValue3 As SmartFloat
        Public Property WpValue3() As String
            Get
                Return _wpValue3.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("WpValue3", True)
                If value Is Nothing Then value = String.Empty
                If Not _wpValue3.Equals(value) Then
                    _wpValue3.Text = value
                    PropertyHasChanged("WpValue3")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Shared by every instance in the process, so the SyncLock in DataPortal_Insert lets only
        ''' one stand-alone save reach the stored procedure at a time.
        ''' </summary>
        Private Shared _lockObj As New Object()

#End Region

#Region " Object Factory Methods "

        ''' <summary>
        ''' CSLA uses this value as the object's identity, so two lines with the same line number
        ''' count as the same object.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _lineNo
        End Function

        Public Function CompareTo(ByVal IDObject As Object) As Integer _
            Implements IComparable.CompareTo
            Dim objectID As String = IDObject.ToString
            Dim compareToID As Integer = objectID.Trim.ToInteger
            If _lineNo < compareToID Then
                Return -1
            ElseIf _lineNo > compareToID Then
                Return 1
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Public entry point so WPLList can run every rule on a freshly added line and show
        ''' warnings at once.
        ''' </summary>
        Public Sub CheckRules()

            ValidationRules.CheckRules()

        End Sub

        ''' <summary>
        ''' Fails only when both LaborCode and LaborName are empty, so entering either one is
        ''' enough.
        ''' </summary>
        Private Shared Function Labor_Validator(ByVal target As Object, ByVal e As RuleArgs) As Boolean
            Dim woplrow As WPL = DirectCast(target, WPL)
            If String.IsNullOrEmpty(woplrow.LaborCode) AndAlso String.IsNullOrEmpty(woplrow.LaborName) Then
                e.Description = ResStr("Labor code or Labor Name must be entered")
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' The validator is attached to both properties with Warning severity, so a missing labor
        ''' code or name does not make the object unsavable by itself. The bidirectional dependency
        ''' rechecks each property whenever the other changes, so filling in one clears the warning
        ''' on both.
        ''' </summary>
        Private Sub AddSharedCommonRules()
            ValidationRules.AddRule(AddressOf Labor_Validator, "LaborCode", RuleSeverity.Warning)
            ValidationRules.AddRule(AddressOf Labor_Validator, "LaborName", RuleSeverity.Warning)
            ValidationRules.AddDependantProperty("LaborCode", "LaborName", True)
        End Sub

        ''' <summary>
        ''' Adds rules from the class schema's field list. Required fields get an Error rule and
        ''' regex patterns a Warning rule. A field found in CATMAPInfoList is checked against live
        ''' lookup codes. Only when it is not found there does LaborCode get checked against
        ''' CRFInfoList, so a field never gets both lookup rules.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()

            For Each field As BusinessRules.ClassField In BusinessRules.ClassSchema(Of WPL)._fieldList
                If field.Required Then _
                    ValidationRules.AddRule(AddressOf StringRequired, field.FieldName, RuleSeverity.Error)
                If Not String.IsNullOrEmpty(field.RegexPattern) Then _
                    ValidationRules.AddRule(AddressOf RegExMatch, New RegExRuleArgs(field.FieldName, field.RegexPattern), RuleSeverity.Warning)
                If CATMAPInfoList.ContainsCode(field.FieldName, Nothing) Then
                    ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, field.FieldName, RuleSeverity.Information)
                ElseIf field.FieldName = "LaborCode" Then
                    ValidationRules.AddRule(AddressOf CRFInfoList.ContainsCode, field.FieldName, RuleSeverity.Information)
                End If
            Next

            MyBase.AddBusinessRules()

        End Sub

        ''' <summary>
        ''' Returns an unsaved, rule-free instance without going through the data portal.
        ''' </summary>
        Public Shared Function BlankWPL() As WPL

            Return New WPL()

        End Function

        ''' <summary>
        ''' Refuses a line number that already exists in the table by throwing the access-denied
        ''' message rather than a duplicate-key error. Otherwise it creates the object through
        ''' DataPortal_Create.
        ''' </summary>
        Public Shared Function NewWPL(ByVal pLineNo As String) As WPL

            If KeyDuplicated(pLineNo) Then
                Throw New System.Security.SecurityException( _
                     String.Format(ResStr("NOACCESS"), ResStr("WPL")))
            End If

            Return DataPortal.Create(Of WPL)(New Criteria(pLineNo))

        End Function

        ''' <summary>
        ''' Trims the ID before creating, so " 12 " and "12" give the same line.
        ''' </summary>
        Public Shared Function NewBO(ByVal ID As String) As WPL
            Dim objectID As String = ID.Trim
            Return NewWPL(objectID)
        End Function

        Public Shared Function GetWPL(ByVal pLineNo As String) As WPL

            Return DataPortal.Fetch(Of WPL)(New Criteria(pLineNo))

        End Function

        ''' <summary>
        ''' Trims the ID before fetching. An unknown line number comes back as an object that was
        ''' never marked old.
        ''' </summary>
        Public Shared Function GetBO(ByVal ID As String) As WPL
            Dim objectID As String = ID.Trim
            Return GetWPL(objectID)
        End Function

        Public Shared Sub DeleteWPL(ByVal pLineNo As String)

            DataPortal.Delete(New Criteria(pLineNo))

        End Sub

        ''' <summary>
        ''' Rejects an unchanged object and one whose rules are broken before CSLA sees it.
        ''' ApplyEdit commits any open edit level so the saved copy holds the current values.
        ''' </summary>
        Public Overrides Function Save() As WPL

            If Not IsDirty Then
                Throw New ValidationException(ResStr("NOTDIRTY"))
            End If
            If Not IsSavable Then
                Throw New ValidationException( _
                          String.Format(ResStr("INVALID"), ResStr("WPL")))
            End If
            ApplyEdit()
            Return MyBase.Save()

        End Function

        ''' <summary>
        ''' Copies every field into a new object under a different line number. MarkNew makes the
        ''' next save insert it rather than treat it as the source row, and ApplyEdit commits the
        ''' copied state.
        ''' </summary>
        Public Function CloneWPL(ByVal ID As String) As WPL

            Dim obj As WPL = Me.Clone
            Dim objectID As String = ID.Trim
            obj._lineNo = objectID
            obj.MarkNew()
            obj.ApplyEdit()
            Return obj

        End Function

        ''' <summary>
        ''' Marks the new line as a child so it is saved only through its list. WPLList.AddNewLine
        ''' sets the line number and work order number afterwards.
        ''' </summary>
        Friend Shared Function NewChildWPL(Optional ByVal pLineNo As String = "0") As WPL

            Dim aWPL As New WPL

            aWPL.MarkAsChild()
            Return aWPL

        End Function

        ''' <summary>
        ''' Builds a child straight from the current reader row, optionally without running
        ''' validation so large loads stay cheap.
        ''' </summary>
        Friend Shared Function GetChildWPL(ByVal dr As SafeDataReader, Optional ByVal SuppressValidation As Boolean = False) As WPL

            Return New WPL(dr, SuppressValidation)

        End Function

        Friend Sub SetAsNew()
            MarkNew()

        End Sub

        ''' <summary>
        ''' Carries the line number through the data portal. The string is converted with ToInteger,
        ''' so every stand-alone operation works on an integer key.
        ''' </summary>
        <Serializable()> Private Class Criteria
            Public _lineNo As Integer
            Public Sub New(ByVal pLineNo As String)
                _lineNo = pLineNo.ToInteger
            End Sub

        End Class

        ''' <summary>
        ''' RunLocal keeps creation on the client because it needs no database. Running the rules
        ''' right away lets a new object show its broken rules before any edit.
        ''' </summary>
        <RunLocal()> _
        Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)

            _lineNo = criteria._lineNo
            ValidationRules.CheckRules()

        End Sub

        ''' <summary>
        ''' Reads the row with the requested line number from the table for the current _DTB suffix.
        ''' If no row matches, the object keeps its created state and is not marked old.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As WPL.Criteria)

            Using cn As ConnectionManager = ConnectionManager.GetManager
                Using cm As SqlCommand = CreateSQLCommand(cn.Connection)
                    cm.CommandText = <SqlText>SELECT * FROM velvatix_EAM_WPL<%= _DTB %> WHERE LINE_NO = <%= criteria._lineNo %></SqlText>.Value.Trim
                    Using dr As New SafeDataReader(cm.ExecuteReader)
                        If dr.Read Then
                            FetchObject(dr)
                            MarkOld()
                        End If

                    End Using
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Stand-alone insert and update both use the same stored procedure, whose name is built
        ''' from the fixed prefix, the _DTB suffix and "_InsertUpdate".
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()
            SyncLock _lockObj
                Using cn As ConnectionManager = ConnectionManager.GetManager
                    Using cm As SqlCommand = CreateSQLCommand(cn.Connection)
                        cm.CommandType = CommandType.StoredProcedure
                        cm.CommandText = <script><%= "velvatix_EAM_WPL" %><%= _DTB %><%= "_InsertUpdate" %></script>
                        AddInsertParameters(cm)
                        cm.ExecuteNonQuery()
                    End Using
                End Using
            End SyncLock
        End Sub

        ''' <summary>
        ''' Routed to DataPortal_Insert because the stored procedure handles both new and existing
        ''' rows.
        ''' </summary>
        Protected Overrides Sub DataPortal_Update()

            DataPortal_Insert()

        End Sub

        ''' <summary>
        ''' Deletes by this object's own line number through the same path as the shared DeleteWPL.
        ''' </summary>
        Protected Overrides Sub DataPortal_DeleteSelf()

            DataPortal_Delete(New Criteria(_lineNo))

        End Sub

        ''' <summary>
        ''' Removes the row for the criteria's line number from the table for the current _DTB
        ''' suffix.
        ''' </summary>
        Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using cn As ConnectionManager = ConnectionManager.GetManager
                Dim scriptString As String
                scriptString = <Script>DELETE velvatix_EAM_WPL<%= _DTB %> WHERE LINE_NO=<%= criteria._lineNo %></Script>.Value
                Using cm As SqlCommand = CreateSQLCommand(cn.Connection)
                    cm.CommandText = scriptString.Trim
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#Region " Data Access "

        ''' <summary>
        ''' Loads a row and marks the object as persisted, so a later save updates instead of
        ''' inserting.
        ''' </summary>
        Private Sub Fetch(ByVal dr As SafeDataReader)

            FetchObject(dr)
            MarkOld()

        End Sub

        ''' <summary>
        ''' Copies one reader row into the fields. Text columns are trimmed at the end to drop
        ''' trailing padding. The three date columns come back as integers and are assigned as
        ''' SmartDate text.
        ''' </summary>
        Private Sub FetchObject(ByVal dr As SafeDataReader)

            _lineNo = dr.GetInt32("LINE_NO")
            _woNum = dr.GetString("WO_NUM").TrimEnd
            _taskNum = dr.GetString("TASK_NUM").TrimEnd
            _laborCode = dr.GetString("LABOR_CODE").TrimEnd
            _laborName = dr.GetString("LABOR_NAME").TrimEnd
            _craftQty = dr.GetInt32("CRAFT_QTY")
            _hours = dr.GetDecimal("HOURS")
            _rate.Text = dr.GetDecimal("RATE")
            _vendor = dr.GetString("VENDOR").TrimEnd
            _wpDate1.Text = dr.GetInt32("WP_DATE1")
            _wpDate2.Text = dr.GetInt32("WP_DATE2")
            _wpDate3.Text = dr.GetInt32("WP_DATE3")
            _wpExtDesc1 = dr.GetString("WP_EXT_DESC1").TrimEnd
            _wpExtDesc2 = dr.GetString("WP_EXT_DESC2").TrimEnd
            _wpExtDesc3 = dr.GetString("WP_EXT_DESC3").TrimEnd
            _wpValue1.Text = dr.GetDecimal("WP_VALUE1")
            _wpValue2.Text = dr.GetDecimal("WP_VALUE2")
            _wpValue3.Text = dr.GetDecimal("WP_VALUE3")

        End Sub

        ''' <summary>
        ''' Child save used by WPLList on the parent's connection. An unchanged line is skipped.
        ''' Afterwards MarkOld clears the new and dirty flags so the next save does not resend it.
        ''' </summary>
        Friend Sub Insert(ByVal cn As SqlConnection)

            If Not IsDirty Then Exit Sub

            Using cm As SqlCommand = cn.CreateSQLCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = <script><%= "velvatix_EAM_WPL" %><%= _DTB %><%= "_InsertUpdate" %></script>
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()
            End Using

            MarkOld()

        End Sub

        ''' <summary>
        ''' Fills the parameters shared by every insert and update. Strings are trimmed at both
        ''' ends, and dates and floats go through DBValue so that empty values reach the database as
        ''' its own representation.
        ''' </summary>
        Private Sub AddInsertParameters(ByVal cm As SqlCommand)
            cm.Parameters.AddWithValue("@LINE_NO", _lineNo)
            cm.Parameters.AddWithValue("@WO_NUM", _woNum.Trim)
            cm.Parameters.AddWithValue("@TASK_NUM", _taskNum.Trim)
            cm.Parameters.AddWithValue("@LABOR_CODE", _laborCode.Trim)
            cm.Parameters.AddWithValue("@LABOR_NAME", _laborName.Trim)
            cm.Parameters.AddWithValue("@CRAFT_QTY", _craftQty)
            cm.Parameters.AddWithValue("@HOURS", _hours)
            cm.Parameters.AddWithValue("@RATE", _rate.DBValue)
            cm.Parameters.AddWithValue("@VENDOR", _vendor.Trim)
            cm.Parameters.AddWithValue("@WP_DATE1", _wpDate1.DBValue)
            cm.Parameters.AddWithValue("@WP_DATE2", _wpDate2.DBValue)
            cm.Parameters.AddWithValue("@WP_DATE3", _wpDate3.DBValue)
            cm.Parameters.AddWithValue("@WP_EXT_DESC1", _wpExtDesc1.Trim)
            cm.Parameters.AddWithValue("@WP_EXT_DESC2", _wpExtDesc2.Trim)
            cm.Parameters.AddWithValue("@WP_EXT_DESC3", _wpExtDesc3.Trim)
            cm.Parameters.AddWithValue("@WP_VALUE1", _wpValue1.DBValue)
            cm.Parameters.AddWithValue("@WP_VALUE2", _wpValue2.DBValue)
            cm.Parameters.AddWithValue("@WP_VALUE3", _wpValue3.DBValue)
        End Sub

        ''' <summary>
        ''' The stored procedure is an upsert, so updating an existing child is the same call as
        ''' inserting one.
        ''' </summary>
        Friend Sub Update(ByVal cn As SqlConnection)

            Insert(cn)
            MarkOld()

        End Sub

        ''' <summary>
        ''' A line that was never stored, or one with no pending change, has nothing to delete.
        ''' After the row is removed, MarkNew makes the object insert again if it is saved later.
        ''' </summary>
        Friend Sub DeleteSelf(ByVal cn As SqlConnection)

            If Not IsDirty Then Exit Sub
            If IsNew Then Exit Sub

            Dim scriptString As String
            scriptString = <Script>DELETE velvatix_EAM_WPL<%= _DTB %> WHERE LINE_NO=<%= _lineNo %></Script>.Value

            Using cm As SqlCommand = cn.CreateSQLCommand
                cm.CommandText = scriptString.Trim
                cm.ExecuteNonQuery()
            End Using
            MarkNew()

        End Sub

        ''' <summary>
        ''' Checks whether a line number is already stored, using the same query as KeyDuplicated.
        ''' </summary>
        Public Shared Function Exists(ByVal pLineNo As String) As Boolean
            Return KeyDuplicated(pLineNo)
        End Function

        ''' <summary>
        ''' Counts rows with the integer form of the line number. This query takes its table suffix
        ''' from the current context's CurrentBECode rather than from _DTB. Any count above zero
        ''' means the key is taken.
        ''' </summary>
        Public Shared Function KeyDuplicated(ByVal pLineNo As String) As Boolean
            Dim cmdText As String
            cmdText = <SqlText>SELECT COUNT(*) FROM velvatix_EAM_WPL<%= Context.velvatixContext.CurrentBECode %> WHERE LINE_NO =<%= pLineNo.ToInteger %></SqlText>.Value.Trim
            Return SQLCommander.GetScalarInteger(cmdText, "") > 0
        End Function

#End Region

#End Region

#Region " Business & UI method "
        ''' <summary>
        ''' Removing before adding leaves exactly one subscription no matter how many changes
        ''' happen, so the lookup handler never runs twice for one change.
        ''' </summary>
        Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)
            RemoveHandler PropertyChanged, AddressOf WPL_PropertyChanged
            AddHandler PropertyChanged, AddressOf WPL_PropertyChanged
            MyBase.PropertyHasChanged(propertyName)
        End Sub

        ''' <summary>
        ''' Exceptions are logged and swallowed so a failing lookup never blocks the edit that
        ''' triggered it. Setting LaborName, Rate and Vendor raises changes with other names, so
        ''' this handler does not loop.
        ''' </summary>
        Private Sub WPL_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            Try
                Select Case e.PropertyName
                    ' CRFInfoList is checked first and supplies only name and rate. LBOInfoList is
                    ' used only when the code is not in CRFInfoList, and it also supplies the
                    ' vendor. An unknown code leaves the other fields unchanged.
                    Case "LaborCode"
                        'Try CRFInfoList First then try LBOInfoList
                        Dim LBOrow As LBOInfo = Nothing
                        Dim row As CRFInfo = Nothing
                        If CRFInfoList.ContainsCode(LaborCode, row) Then
                            LaborName = row.Descriptn
                            Rate = row.PayRate
                        ElseIf LBOInfoList.ContainsCode(LaborCode, LBOrow) Then
                            LaborName = LBOrow.Descriptn
                            Rate = LBOrow.PayRate
                            Vendor = LBOrow.Vendor
                        End If

                End Select
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Does nothing for a null task. Otherwise it takes the task number and turns the task's
        ''' estimated duration into hours, so a 90-minute duration gives 1.5.
        ''' </summary>
        Public Sub CopyDataFromTask(ByVal task As TSK)
            If task Is Nothing Then Exit Sub

            TaskNum = task.TaskNum
            With Me
                .Hours = task.SEstDuration.TotalHours
            End With
        End Sub
#End Region

    End Class

End Namespace

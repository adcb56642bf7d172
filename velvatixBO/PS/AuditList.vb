Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.ComponentModel
Imports Csla

Namespace PS
#Region "AUDITING"

    ''' <summary>
    ''' Worksheet of AUD rows, one per business-object class, whose Audit field is "Y" when auditing
    ''' is on for that class.
    ''' </summary>
    Public Class AuditList : Inherits List(Of AUD) : Implements IQueryWorkSheet

        ''' <summary>
        ''' Shared by every AuditList, so any instance, or the cache reload, overwrites it; Save
        ''' compares it with the current code before writing.
        ''' </summary>
        Private Shared _DTB As String = String.Empty ' BE code
        ''' <summary>
        ''' Maps an enabled type code to its stored flag; Nothing means the next GetAuditingDic call
        ''' reloads it from the repository.
        ''' </summary>
        Private Shared _auditingDic As Dictionary(Of String, String) = Nothing


        ''' <summary>
        ''' Besides recording the business entity, each construction clears the shared cache, so the
        ''' next lookup reads the repository again.
        ''' </summary>
        Private Sub New()
            _DTB = velvatixContext.CurrentBECode()
            InvalidateCache()
        End Sub

        ''' <summary>
        ''' Returns an empty list; callers fill it through LoadData.
        ''' </summary>
        Public Shared Function EmptyAuditList() As AuditList
            Return New AuditList
        End Function


        ''' <summary>
        ''' Scans the executing assembly first and then the one containing UsrMan.OD, adding an AUD
        ''' for each class whose immediate base type name starts with "BusinessBase", which also
        ''' matches generic bases such as BusinessBase(Of T). Only the direct base is checked, so
        ''' deeper subclasses are skipped. A schema name already seen is not added again, so the
        ''' executing assembly wins on a clash.
        ''' </summary>
        Private Sub Build()
            Dim loadedClasses As New Dictionary(Of String, Boolean)
            Dim ASM As System.Reflection.Assembly
            ASM = System.Reflection.Assembly.GetExecutingAssembly

            For Each t As Type In ASM.GetTypes
                If t.IsClass AndAlso (t.BaseType IsNot Nothing) AndAlso t.BaseType.Name.StartsWith("BusinessBase") Then
                    Dim TypeCode As String = t.ToClassSchemaName
                    ' Only the keys of loadedClasses matter; the Boolean value is never read.
                    If loadedClasses.ContainsKey(TypeCode) = False Then
                        loadedClasses.Add(TypeCode, False)
                        Dim aud As New AUD(t, False)
                        Me.Add(aud)
                    End If
                End If
            Next

            ASM = System.Reflection.Assembly.GetAssembly(GetType(UsrMan.OD))

            For Each t As Type In ASM.GetTypes
                If t.IsClass AndAlso (t.BaseType IsNot Nothing) AndAlso t.BaseType.Name.StartsWith("BusinessBase") Then
                    Dim TypeCode As String = t.ToClassSchemaName
                    If loadedClasses.ContainsKey(TypeCode) = False Then
                        loadedClasses.Add(TypeCode, False)
                        Dim aud As New AUD(t, False)
                        Me.Add(aud)
                    End If
                End If
            Next
        End Sub


        ''' <summary>
        ''' Pass False to refresh only the Audit flags of rows already in the list; Build appends
        ''' and does not clear existing rows.
        ''' </summary>
        Public Sub LoadData(Optional ByVal NeedBuild As Boolean = True)
            If NeedBuild Then
                Me.Build()
            End If

            ' A row gets "Y" only when its TypeCode is an exact, case-sensitive key of the enabled
            ' dictionary; every other row is reset to empty.
            Dim AuditingDic As Dictionary(Of String, String) = AuditList.GetAuditingDic
            For Each aud In Me
                If AuditingDic.ContainsKey(aud.TypeCode) Then
                    aud.Audit = "Y"
                Else
                    aud.Audit = String.Empty
                End If

            Next
        End Sub

        ''' <summary>
        ''' Returns a new list holding the same AUD objects (a case-sensitive substring match on
        ''' code or name), so edits made through the result change these rows too. An empty search
        ''' matches every row. Building the result also clears the shared cache.
        ''' </summary>
        Public Function SearchFor(ByVal search As String) As AuditList
            Dim BOs As New AuditList
            For Each BO As AUD In Me
                If BO.TypeCode.Contains(search) _
                        OrElse BO.TypeName.Contains(search) _
                        OrElse BO.TypeName.Contains(search) _
                        OrElse BO.TypeCode.Contains(search) Then
                    BOs.Add(BO)
                End If
            Next
            Return BOs
        End Function

        ''' <summary>
        ''' Lets other code ask whether a type is audited; the dictionary is loaded lazily for
        ''' whatever business entity is current.
        ''' </summary>
        Public Shared Function Audit(ByVal pTypeName As String) As Boolean
            Return GetAuditingDic.ContainsKey(pTypeName)

        End Function
        ''' <summary>
        ''' Stops with a business-rule error if the business entity changed since _DTB was set.
        ''' Otherwise it stores only the marked rows and returns how many there were: with three
        ''' rows of which two are "Y", the saved XML holds two aud elements and the result is 2.
        ''' </summary>
        Public Function Save() As Integer
            If _DTB.Equals(velvatixContext.CurrentBECode) = False Then
                ExceptionThower.BusinessRuleStop(ResStr("Editing Audit trail setup is created for Business Entity {0}. You are in {1} now."), _
                    _DTB, velvatixContext.CurrentBECode)
            End If
            Dim br As New RFMSCRepository
            ' Unmarked types are stored by their absence, which matches fillDic keeping only "Y"
            ' entries.
            Dim KeyLIST = (From row In Me Where row.Audit = "Y").ToList
            ' Each element carries the type code in t and the flag in a, which here is always "Y".
            Dim AuditingData As XElement = <Auditing><%= From row In KeyLIST Select <aud t=<%= row.TypeCode %> a=<%= row.Audit %>></aud> %></Auditing>
            br.SaveToRepository("Auditing", Compressor.Compress(AuditingData.ToString), False)
            Return KeyLIST.Count

        End Function

        ''' <summary>
        ''' Reloads when the cache is empty or belongs to another business entity, and moves _DTB to
        ''' the current code; callers get the shared instance itself, not a copy.
        ''' </summary>
        Private Shared Function GetAuditingDic() As Dictionary(Of String, String)
            If _auditingDic Is Nothing OrElse _DTB.Equals(velvatixContext.CurrentBECode) = False Then
                _DTB = velvatixContext.CurrentBECode
                _auditingDic = New Dictionary(Of String, String)
                Dim BR As New RFMSCRepository
                Dim rawData As String = BR.LoadFromRepository("Auditing", False)
                ' Data is decompressed before parsing; fillDic leaves the dictionary empty when
                ' there is no data.
                fillDic(Compressor.Decompress(rawData), _auditingDic)
            End If
            Return _auditingDic
        End Function

        ''' <summary>
        ''' Collects each aud element at any depth whose trimmed t is non-empty and whose a equals
        ''' "Y" in any case, keeping a as written. A type is added the first time it appears with a
        ''' "Y"; later entries for it are ignored.
        ''' </summary>
        Private Shared Sub fillDic(ByVal rawData As String, ByVal pDic As Dictionary(Of String, String))
            Try
                Dim t As String
                Dim a As String
                If String.IsNullOrEmpty(rawData) Then Exit Sub
                Dim xdata As XElement = XElement.Parse(rawData)

                For Each e As XElement In xdata...<aud>
                    t = DNz(e.@t, String.Empty).Trim
                    a = DNz(e.@a, String.Empty).Trim
                    If String.IsNullOrEmpty(t) = False Then
                        If pDic.ContainsKey(t) = False Then
                            If a.Equals("Y", StringComparison.OrdinalIgnoreCase) Then
                                pDic.Add(t, a)
                            End If
                        End If
                    End If
                Next
            Catch ex As Exception
                TextLogger.Log("Error when parsing field CanRead data.")
                TextLogger.Log(ex.Message)
                TextLogger.Log(rawData)
            End Try
        End Sub

        Public Function CommandOf(ByVal shortcut As String) As String Implements IQueryWorkSheet.CommandOf
            Return Global.velvatix.Helper.Action.CommandOf(shortcut)
        End Function

        Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
            Return ResStr("Mark item to enable audit trail")

        End Function

        Public Function IconName() As String Implements IQueryWorkSheet.IconName
            Return "Audit"
        End Function

        Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
            Return "Audittrail"
        End Function

        Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
            Return New String() {"Amend", "SaveQD", "Seperator", "Report", "Excel", "|", "ClearDown"}
        End Function

        ''' <summary>
        ''' Names the worksheet by the schema name of the AUD row type.
        ''' </summary>
        Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
            Return GetType(AUD).ToClassSchemaName

        End Function

        ''' <summary>
        ''' Clears the cache after saving so the next Audit call reads the setting just stored;
        ''' zPostOption is not used, and the boxed row count is returned.
        ''' </summary>
        Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
            Dim v = Save()
            InvalidateCache()
            Return v
        End Function

        ''' <summary>
        ''' Only the dictionary is dropped; _DTB keeps its value until the next reload.
        ''' </summary>
        Public Shared Sub InvalidateCache()
            _auditingDic = Nothing
        End Sub

        Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll
            ' NOTHING
        End Sub
    End Class


#End Region

End Namespace

''' <summary>
''' Locks live in velvatix_LOCKS and are matched by class name plus the hash of the object's
''' ToString text, not by the text itself. Class names come from GetType.ToString, the full type
''' name.
''' </summary>
Public Class LOCK
    ''' <summary>
    ''' Lock the object by the class name and the object Id.
    ''' </summary>
    ''' <returns>True when succeeded, False when locked by another user</returns>
    Public Shared Function LockObject(ByVal pObj As Object, ByRef LockedBy As String) As Boolean
        ' A missing object counts as locked without writing any row.
        If pObj Is Nothing Then

            Return True
        End If
        Dim className = pObj.GetType.ToString
        Dim id As String = pObj.ToString
        Return LockObjectById(id, className, LockedBy)
    End Function

    ''' <summary>
    ''' If the same user already holds the lock, it returns True without inserting a second row. If
    ''' another user holds it, it returns False and reports that user. Otherwise it inserts a row
    ''' and the caller becomes the holder.
    ''' </summary>
    Public Shared Function LockObjectById(ByVal pObjId As String, ByVal className As String, ByRef LockedBy As String) As Boolean
        Dim al As XNamespace = XNamespace.Get("")
        Dim al_Script As XName = al.GetName("Script")
        Dim hash As Integer = pObjId.GetHashCode
        Dim lockedUser As String = String.Empty
        Dim curUser As String = velvatixContext.CurrentUserCode
        If IsLockedByID(pObjId, className, lockedUser) Then
            If lockedUser = curUser Then
                LockedBy = curUser
                Return True
            Else
                LockedBy = lockedUser
                Return False
            End If
        End If

        ' XElement.Value joins the text children, so this builds the SQL string; the integer hash
        ' is written unquoted and text values pass through SqlStr, so a class name A'B becomes
        ' 'A''B'.
        Dim InsertLockData11 As XElement = _
            New XElement(al_Script,
                "INSERT INTO [dbo].[velvatix_LOCKS] ([CLASS_NAME],[HASH],[USER_ID]) VALUES ('",
                SqlStr(className),
                "',",
                hash,
                ",'",
                SqlStr(curUser),
                "')"
        )
        Dim sqlCreate As String = InsertLockData11.Value.Trim

        ' The row count from the insert is not checked; success is reported regardless.
        SQLCommander.RunInsertUpdate(sqlCreate, String.Empty, 0)

        LockedBy = curUser
        Return True

    End Function

    ''' <summary>
    ''' A missing object is never locked, and LockedBy is then left unchanged.
    ''' </summary>
    Public Shared Function IsLocked(ByVal pObj As Object, ByRef LockedBy As String) As Boolean
        If pObj Is Nothing Then
            Return False
        End If
        Dim className = pObj.GetType.ToString
        Dim id As String = pObj.ToString

        Return IsLockedByID(id, className, LockedBy)

    End Function

    ''' <summary>
    ''' Any non-empty USER_ID found for the class and hash means locked. The Nothing returned
    ''' otherwise converts to False, and LockedBy is only written when a lock exists.
    ''' </summary>
    Public Shared Function IsLockedByID(ByVal pObjId As String, ByVal className As String, ByRef LockedBy As String) As Boolean
        Dim al As XNamespace = XNamespace.Get("")
        Dim al_Script As XName = al.GetName("Script")
        Dim hash As Integer = pObjId.GetHashCode
        Dim lockedUser = SQLCommander.GetScalarString(New XElement(al_Script,
                                                                   "SELECT USER_ID FROM [dbo].[velvatix_LOCKS] WHERE [CLASS_NAME]='",
                                                                   SqlStr(className),
                                                                   "' AND [HASH]=",
                                                                   hash).Value.Trim, String.Empty)
        If String.IsNullOrEmpty(lockedUser) = False Then
            LockedBy = lockedUser
            Return True
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlock user's lock by class name
    ''' </summary>
    Public Shared Function UnLockUser(ByVal pUser As String, ByVal ClassName As String) As Integer
        Dim al As XNamespace = XNamespace.Get("")
        Dim al_Script As XName = al.GetName("Script")

        Dim DeleteLockData As XElement = _
            New XElement(al_Script,
                "DELETE [dbo].[velvatix_LOCKS] WHERE [CLASS_NAME]='",
                SqlStr(ClassName),
                "' AND [USER_ID]='",
                SqlStr(pUser),
                "'")
        Dim sqlCreate As String = DeleteLockData.Value.Trim
        Return SQLCommander.RunInsertUpdate(sqlCreate, String.Empty, 0)
    End Function

    ''' <summary>
    ''' Removes the locks of all users on the class.
    ''' </summary>
    Public Shared Function UnLockClass(ByVal ClassName As String) As Integer
        Dim al As XNamespace = XNamespace.Get("")
        Dim al_Script As XName = al.GetName("Script")

        Dim DeleteLockData As XElement = _
            New XElement(al_Script,
                "DELETE [dbo].[velvatix_LOCKS] WHERE [CLASS_NAME]='",
                SqlStr(ClassName),
                "'")
        Dim sqlCreate As String = DeleteLockData.Value.Trim
        Return SQLCommander.RunInsertUpdate(sqlCreate, String.Empty, 0)
    End Function

    ''' <summary>
    ''' Releases all of the current user's locks on the object's class, not just this object. A
    ''' missing object returns the default value 0.
    ''' </summary>
    Public Shared Function UnLock(ByVal pObj As Object) As Integer
        If pObj Is Nothing Then Exit Function

        Dim pUser As String = velvatixContext.CurrentUserCode

        Return UnLockUser(pUser, pObj.GetType.ToString)
    End Function

    ''' <summary>
    ''' Removes the lock on this object whoever holds it. A missing object returns 0 before any SQL
    ''' is built.
    ''' </summary>
    Public Shared Function ForceUnLockObject(ByVal pObj As Object) As Integer
        Dim al As XNamespace = XNamespace.Get("")
        Dim al_Script As XName = al.GetName("Script")

        If pObj Is Nothing Then Exit Function

        Dim hash As Integer = pObj.ToString.GetHashCode
        Dim ClassName = pObj.GetType.ToString

        Dim DeleteLockData As XElement = _
           New XElement(al_Script,
               "DELETE [dbo].[velvatix_LOCKS] WHERE [HASH]=",
               hash,
               " AND [CLASS_NAME]='",
               SqlStr(ClassName),
               "'")
        Dim sqlCreate As String = DeleteLockData.Value.Trim
        Return SQLCommander.RunInsertUpdate(sqlCreate, String.Empty, 0)

    End Function

    ''' <summary>
    ''' Turns Nothing into empty text and doubles single quotes so the value can sit inside a quoted
    ''' SQL literal.
    ''' </summary>
    Private Shared Function SqlStr(ByVal value As String) As String
        Return If(value, String.Empty).Replace("'", "''")
    End Function

End Class

''' <summary>
''' Converts an object to XML. Nothing gives an empty Audit element, IXML objects convert
''' themselves, and a DataTable becomes a t element of row elements. Anything else becomes one aud
''' element per item, with an attribute per column. When there is exactly one item, that aud element
''' is returned without its Audit wrapper, so a single object gives aud and a list of three gives
''' Audit with three children.
''' </summary>
Public Class OBJ2XML
    Public Shared Function DoConvert(ByVal Obj As Object) As XElement
        Dim tableName As XName = XNamespace.Get("").GetName("Audit")
        Dim rowName As XName = XNamespace.Get("").GetName("aud")
        Dim XML = New XElement(tableName, "")
        If Obj Is Nothing Then Return XML
        If TypeOf Obj Is IXML Then
            Return DirectCast(Obj, IXML).ToXMLRow
        End If
        If TypeOf (Obj) Is DataTable Then
            Return DataTable2XML(Obj)
        End If
        Dim items As IList = GetIList(Obj)
        Dim Cols As List(Of String) = GetColumns(Obj)

        For i As Integer = 0 To items.Count - 1
            Dim newRow As XElement = New XElement(rowName, "")
            For Each col In Cols
                ' Any failure on one attribute, such as a column name that is not a valid XML
                ' name, drops just that attribute.
                Try
                    newRow.SetAttributeValue(col, GetField(items.Item(i), col))
                Catch ex As Exception

                End Try
            Next
            XML.Add(newRow)
        Next
        If XML.Elements.Count = 1 Then Return XML.Elements.First
        Return XML
    End Function

    ''' <summary>
    ''' Use DataBinder approach to fetch the list.
    ''' </summary>
    Private Shared Function GetIList(ByVal source As Object) As IList
        If TypeOf source Is IListSource Then  ' DataTable is here.
            Return DirectCast(source, IListSource).GetList
        End If
        If TypeOf source Is IList Then  ' List is here
            Return source
        End If
        Dim al As ArrayList = New ArrayList
        al.Add(source)
        Return al
    End Function

    ''' <summary>
    ''' MyColumnHeaders supplies column names with their indexes; each DataRow becomes a row element
    ''' whose values pass through DNz with an empty-text default.
    ''' </summary>
    Private Shared Function DataTable2XML(ByVal dt As DataTable) As XElement
        Dim tableName As XName = XNamespace.Get("").GetName("t")
        Dim cols = dt.MyColumnHeaders

        Return New XElement(tableName, From r As DataRow In dt.Rows Select DataRow2XML(r, cols))
    End Function

    Private Shared Function DataRow2XML(ByVal dr As DataRow, cols As Dictionary(Of String, Integer)) As XElement
        Dim rowName As XName = XNamespace.Get("").GetName("row")
        Dim XML = New XElement(rowName, "")

        For Each col In cols
            XML.SetAttributeValue(col.Key, DNz(dr(col.Value), String.Empty))
        Next
        Return XML
    End Function

    ''' <summary>
    ''' A DataView gives its table's column names. Any other enumerable gives the readable
    ''' properties of its item type, as found by Csla's GetChildItemType. A single object gives its
    ''' own readable properties.
    ''' </summary>
    Private Shared Function GetColumns(ByVal source As Object) As List(Of String)
        ' First try a DataView.
        Dim sourceDataViewlistSource As IListSource = TryCast(source, IListSource)
        Dim sourceDataViewlist As Object = If(sourceDataViewlistSource IsNot Nothing, _
                                              sourceDataViewlistSource.GetList, _
                                              source)
        Dim dataView As DataView = TryCast(sourceDataViewlist, DataView)
        If (dataView IsNot Nothing) Then
            Return ScanDataView(sourceDataViewlist)
        End If

        ' Then try an IEnumerable
        Dim sourceEnumerableList As IEnumerable = TryCast(sourceDataViewlist, IEnumerable)
        If (sourceEnumerableList IsNot Nothing) Then
            ' Get the item type of the list.
            Dim sourceType As Type = Csla.Utilities.GetChildItemType(sourceDataViewlist.GetType)
            Return ScanObject(sourceType)
        Else
            Return ScanObject(sourceDataViewlist.GetType)
        End If
    End Function

    ''' <summary>
    ''' Column names come back in the table's column order.
    ''' </summary>
    Private Shared Function ScanDataView(ByVal ds As DataView) As List(Of String)
        Dim tempResult As List(Of String) = New List(Of String)
        For i = 0 To ds.Table.Columns.Count - 1
            tempResult.Add(ds.Table.Columns(i).ColumnName)
        Next
        Return tempResult
    End Function

    ''' <summary>
    ''' Keeps only properties that have a getter; a type with no public properties yields an empty
    ''' list.
    ''' </summary>
    Private Shared Function ScanObject(ByVal sourceType As Type) As List(Of String)
        Dim tempResult As List(Of String) = New List(Of String)
        Dim items() = sourceType.GetProperties
        If UBound(items) >= 0 Then
            For i = 0 To UBound(items)
                If items(i).CanRead Then
                    tempResult.Add(items(i).Name)
                End If
            Next
        End If
        Return tempResult
    End Function

    ''' <summary>
    ''' A DataRowView is read by column name. A primitive or string item yields its own text,
    ''' whatever the field name. Otherwise the property is read by reflection, and a missing or
    ''' write-only property, or any error such as a Nothing value, gives empty text.
    ''' </summary>
    Private Shared Function GetField(ByVal obj As Object, ByVal fieldName As String) As String
        Dim rv As DataRowView = TryCast(obj, DataRowView)
        If rv IsNot Nothing Then
            Return rv.Item(fieldName).ToString
        End If

        If TypeOf obj Is ValueType AndAlso obj.GetType.IsPrimitive Then
            Return obj.ToString
        End If
        If TypeOf obj Is String Then
            Return obj.ToString
        End If
        Try
            Dim objectType As Type = obj.GetType
            Dim pInfo As PropertyInfo = objectType.GetProperty(fieldName)
            If pInfo Is Nothing OrElse pInfo.CanRead = False Then
                Return String.Empty
            End If
            Return pInfo.GetValue(obj, Nothing).ToString
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
End Class


Namespace SoldeLio
    ''' <summary>
    ''' Its base type name starts with "BusinessBase", so AuditList.Build lists this class; every
    ''' instance reports the same fixed id.
    ''' </summary>
    Public Class Excel : Inherits BusinessBase(Of Excel)

        Protected Overrides Function GetIdValue() As Object
            Return "ExcelAddin"
        End Function

    End Class

End Namespace
''' <summary>
''' Setters turn Nothing into empty text, so Cmd, Args and WindowMode never return Nothing.
''' </summary>
Public Class UrlParameter
    Private _cmd As String = String.Empty
    Private _args As String = String.Empty
    Private _windowMode As String = String.Empty
    Private _obj As Object

    Public Property Cmd() As String
        Get
            Return _cmd
        End Get
        Set(ByVal value As String)
            _cmd = Nz(value, String.Empty)
        End Set
    End Property

    Public Property Args() As String
        Get
            Return _args
        End Get
        Set(ByVal value As String)
            _args = Nz(value, String.Empty)
        End Set
    End Property

    Public Property WindowMode() As String
        Get
            Return _windowMode
        End Get
        Set(ByVal value As String)
            _windowMode = Nz(value, String.Empty)
        End Set
    End Property

    Public Property Obj() As Object
        Get
            Return _obj
        End Get
        Set(ByVal value As Object)
            _obj = value
        End Set
    End Property

    Public Shared Function Url2Paremeter(ByVal url As String, Optional ByVal params As Dictionary(Of String, String) = Nothing, _
                                         Optional ByVal pObj As Object = Nothing) As UrlParameter
        Dim up As New UrlParameter
        If url.MatchesRegExp("^lanletec\:\/\/", True) Then
            Dim cmdName As String = Regex.Match(url, "(?<=lanletec\:\/\/)[^\?]+").Value
            Dim strParm As String = Regex.Match(url, "(?<=\?).+").Value
            ' The matches are taken once from the unreplaced text, so a value that contains
            ' brackets is not expanded again. A placeholder with no entry in params is replaced by
            ' its bare name, dropping the brackets.
            For Each m As Match In Regex.Matches(strParm, "(?<=\[)[^\]]+")
                Dim field As String = m.Value, repwith As String = field
                If params IsNot Nothing AndAlso params.ContainsKey(field) Then
                    repwith = params(field)
                End If
                strParm = strParm.Replace(field.BoxBracket, repwith)
            Next
            ' Fields are set directly; regex values are never Nothing, but pObj may be.
            up._cmd = cmdName
            up._args = strParm
            up._obj = pObj
            Dim dic As Dictionary(Of String, String) = strParm.SplitToParaDic(True)
            ' WindowMode is set only when the parsed arguments contain a window key; otherwise it
            ' stays empty.
            If dic.ContainsKey("window") Then
                up.WindowMode = dic.Item("window")
            End If
        End If
        Return up
    End Function

End Class

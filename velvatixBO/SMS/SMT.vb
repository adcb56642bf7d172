' SMT is an editable business object for an SMS text template, and SMTInfo is a read-only view of
' the same data. Each template is one row of velvatix_RFMSC, found by business-entity code, the
' table tag "SMT" and the template code, and its body is stored compressed. The shared factories
' go through the CSLA DataPortal to the DataPortal_* methods, and saves, deletes and server-side
' portal calls clear the SMTInfoList cache. SMTInfo turns a template into message text:
' GenerateMessageBody first calls GenerateSMSBody, which fills caller, user and date placeholders,
' and then fills the recipient fields P1 to P20 and the key columns.
Option Strict Off
Option Explicit On

Imports velvatix.BO.DataAccess
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.Param
Imports velvatix.BO.Mail
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports CALRITRA
Imports System.IO
Imports System.Text.RegularExpressions



Namespace SMS
    ''' <summary>
    ''' The template code is the identity (GetIdValue) and the sort key (CompareTo). The entity code
    ''' captured at construction limits every read, write and delete to that entity.
    ''' </summary>
    <Serializable()> _
        Public Class SMT
        Inherits Csla.BusinessBase(Of SMT)
        Implements IGenPartObject, IComparable



#Region " Business Properties and Methods "

        ' private fields
        Private _DTB As String = String.Empty
        Private _SITE As String = String.Empty

        ' VELVATIX_TB value 
        Friend Const STR_SMT = "SMT"

        ' DB Global Variables
        Private _templateCode As String = String.Empty
        ''' <summary>
        ''' _dag maps to the LOOKUP column, _updated to UPDATED and _body to the decompressed
        ''' PSM_DATA. The key goes to KEY_FIELDS.
        ''' </summary>
        Private _dag As String = String.Empty
        Private _updated As String = String.Empty
        Private _body As String = String.Empty

        ' public property read access
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property TemplateCode() As String
            Get
                Return _templateCode
            End Get
        End Property

        Public Property Dag() As String
            Get
                Return _dag
            End Get
            Set(ByVal Value As String)
                ' Passing True makes CSLA throw when the current user may not write Dag, rather
                ' than just returning False.
                CanWriteProperty("Dag", True)
                ' Nothing becomes an empty string so that Equals below cannot fail on a null, and
                ' the stored value is never Nothing.
                If Value Is Nothing Then Value = String.Empty
                ' The object is marked dirty only on a real change. Setting the same value leaves
                ' IsDirty unchanged, and Save then rejects the object as not dirty.
                If Not _dag.Equals(Value) Then
                    _dag = Value
                    PropertyHasChanged("Dag")
                End If

            End Set
        End Property


        ''' <summary>
        ''' This is read-only here and filled only by a fetch. DataPortal_Insert writes
        ''' Today.ToSunDate to the row but does not update this field in memory.
        ''' </summary>
        Public ReadOnly Property Updated() As String
            Get
                Return _updated
            End Get

        End Property

        Public Property Body() As String
            Get
                Return _body
            End Get

            Set(ByVal Value As String)
                ' treat nothing keys as empty strings
                Value = Nz(Value, String.Empty)
                ' Unlike Dag, Body does no write-permission check. Nz maps Nothing to an empty
                ' string before the change test.
                If Not _body.Equals(Value) Then
                    _body = Value
                    PropertyHasChanged("Body")
                End If
            End Set
        End Property

        ''' <summary>
        ''' CSLA uses this value for equality, so two SMT objects with the same template code count
        ''' as the same object.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _templateCode
        End Function

        ''' <summary>
        ''' Both sides are trimmed before comparing. For example, a key "T1 " against the argument "
        ''' T1" returns 0. The argument is read through ToString, so Nothing throws here.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            ' somebody passed me a key to compare with the actual object key
            Dim ss As String = IDObject.ToString
            Dim ss1 As String = ss.Trim
            If _templateCode.Trim < ss1 Then
                Return -1
            ElseIf _templateCode.Trim > ss1 Then
                Return 1
            Else
                Return 0
            End If
        End Function

        Private Sub AddSharedCommonRules()

        End Sub
        ''' <summary>
        ''' The shared rule set is empty, so validity depends only on the rules the base class adds.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()
            MyBase.AddBusinessRules()
        End Sub

        ''' <summary>
        ''' The entity code and site are read from the context when the object is built. A fetched,
        ''' created or cloned object keeps the entity that was current at that moment.
        ''' </summary>
        Private Sub New()
            ' prevent direct creation
            _DTB = velvatixContext.CurrentBECode
            _SITE = velvatixContext.MySite
        End Sub

        ''' <summary>
        ''' This builds an instance directly and skips the data portal, so DataPortal_Create's rule
        ''' check never runs and the key stays empty.
        ''' </summary>
        Public Shared Function BlankSMT() As SMT
            Return New SMT()
        End Function

        ''' <summary>
        ''' The database is checked first for the code under the current entity. If it is already
        ''' there, a SecurityException with the NOACCESS message is thrown, and no object is
        ''' created.
        ''' </summary>
        Public Shared Function NewSMT(ByVal pTemplateCode As String) As SMT
            ' constructor for BO creation
            ' check for duplication
            If KeyDuplicated(pTemplateCode) Then
                Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr(STR_SMT)))
            End If
            ' proceed creation
            Return DataPortal.Create(Of SMT)(New Criteria(pTemplateCode))
        End Function
        ' entry point for common procedures
        Public Shared Function NewBO(ByVal ID As String) As SMT

            ' Only the NewBO and GetBO entry points trim the ID. For example, " T1 " becomes "T1",
            ' while NewSMT and GetSMT pass the code through unchanged.
            Dim ss As String = ID.Trim
            Return NewSMT(ss)
        End Function

        ''' <summary>
        ''' If no row matches, the result is still an object, with an empty key and empty fields. No
        ''' exception is raised.
        ''' </summary>
        Public Shared Function GetSMT(ByVal pTemplateCode As String) As SMT
            ' retrieve an existing record
            Return DataPortal.Fetch(Of SMT)(New Criteria(pTemplateCode))
        End Function
        ' entry point for common procedures
        Public Shared Function GetBO(ByVal ID As String) As SMT

            Dim ss As String = ID.Trim
            Return GetSMT(ss)
        End Function

        ''' <summary>
        ''' Deleting by criteria needs no fetch first. The cache is cleared by
        ''' DataPortal_OnDataPortalInvokeComplete when the delete runs on the server.
        ''' </summary>
        Public Shared Sub DeleteSMT(ByVal pTemplateCode As String)
            ' delete does not need a data retrieval
            ' a criteria based procedure will do
            DataPortal.Delete(New Criteria(pTemplateCode))
        End Sub

        ''' <summary>
        ''' Saving an unchanged or invalid object throws a ValidationException. The cache is cleared
        ''' before the base save runs, so it is also cleared when the save itself fails.
        ''' </summary>
        Public Overrides Function Save() As SMT
            If Not IsDirty Then Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            If Not IsSavable Then Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr(STR_SMT)))
            ' update collective properties, if any
            ApplyEdit()
            ' invalidate SMT cache
            SMTInfoList.InvalidateCache()
            Return MyBase.Save()
        End Function

        ''' <summary>
        ''' The base Clone makes a deep copy, including the entity code. The copy gets the trimmed
        ''' new key and MarkNew, so saving it inserts a new row, and its rules are re-run for the
        ''' new key.
        ''' </summary>
        Public Function CloneSMT(ByVal ID As String) As SMT
            ' prepare a clone suitable for creation
            Dim bo As SMT
            bo = MyBase.Clone()
            Dim ss As String = ID.Trim
            bo._templateCode = ss
            bo.MarkNew()
            bo.ValidationRules.CheckRules()
            ' update collective properties, if any
            bo.ApplyEdit()
            Return bo
        End Function


        ' data access section
        <Serializable()> _
            Private Class Criteria
            ' add as many dat members as criteria expected for unique identification
            Public _templateCode As String = String.Empty

            ''' <summary>
            ''' The criteria carry only the key. The entity code comes from the _DTB of the object
            ''' that runs the portal method.
            ''' </summary>
            Public Sub New(ByVal pTemplateCode As String)
                _templateCode = pTemplateCode
            End Sub

        End Class

        ''' <summary>
        ''' RunLocal runs creation where it is called, with no server round trip. Only the key is
        ''' set and the rules checked, and the database is not read.
        ''' </summary>
        <RunLocal()> _
            Private Shadows Sub DataPortal_Create(ByVal criteria As Criteria)
            ' set a new (blank) BO
            _templateCode = criteria._templateCode
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' The key is compared exactly, without trimming, while the stored columns are trimmed
        ''' after reading. If several rows match, the last one wins, and if none match, all fields
        ''' keep their defaults.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)

            Using CH = ContextManager(Of REF_DATADataContext).GetDataContext
                Dim data = From _SMT In CH.DataContext.velvatix_RFMSCs _
                    Where _SMT.VELVATIX_DB = _DTB _
                    AndAlso _SMT.VELVATIX_TB = STR_SMT _
                    AndAlso _SMT.KEY_FIELDS = criteria._templateCode
                For Each _SMT In data
                    _templateCode = _SMT.KEY_FIELDS.Trim()
                    _dag = _SMT.LOOKUP.Trim()
                    _updated = _SMT.UPDATED.Trim()
                    _body = Compressor.Decompress(_SMT.PSM_DATA.Trim())
                Next
            End Using
        End Sub

        ''' <summary>
        ''' The whole row is written in one call, with the current date (ToSunDate) and the
        ''' compressed body. DataPortal_Update reuses this method, so inserts and updates take the
        ''' same path.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()
            Using CH = ContextManager(Of REF_DATADataContext).GetDataContext
                Dim opk As String
                opk = _templateCode
                CH.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, STR_SMT, opk, _dag, Today.ToSunDate, Compressor.Compress(_body))
            End Using
        End Sub

        ''' <summary>
        ''' An update writes the row exactly as an insert does.
        ''' </summary>
        Protected Overrides Sub DataPortal_Update()

            DataPortal_Insert()

        End Sub

        ''' <summary>
        ''' Deleting a loaded object reuses the criteria delete with the object's own key.
        ''' </summary>
        Protected Overrides Sub DataPortal_DeleteSelf()
            DataPortal_Delete(New Criteria(_templateCode))
        End Sub

        ''' <summary>
        ''' The entity and key go in as parameters, with Nothing turned into an empty string. Only
        ''' the constant table tag is embedded in the SQL text.
        ''' </summary>
        Private Shadows Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using CM As ConnectionManager = ConnectionManager.GetManager()
                Using cm1 As SqlCommand = CM.Connection.CreateSQLCommand
                    cm1.CommandText = <SqlText>DELETE velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND  VELVATIX_TB='<%= STR_SMT %>' AND KEY_FIELDS=@KEY_FIELDS</SqlText>.Value.Trim
                    cm1.Parameters.AddWithValue("@VELVATIX_DB", If(_DTB, String.Empty))
                    cm1.Parameters.AddWithValue("@KEY_FIELDS", If(criteria._templateCode, String.Empty))
                    cm1.ExecuteNonQuery()
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' After any portal operation that runs on the server, the server's SMTInfoList cache is
        ''' cleared so later lists reload from the database.
        ''' </summary>
        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
            ' invalidate SMT cache
            If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then SMTInfoList.InvalidateCache()
        End Sub
#End Region


#Region " Common Functions "

        ''' <summary>
        ''' This checks the cached SMTInfoList, not the database, and the found SMTInfo is thrown
        ''' away. Use KeyDuplicated for a direct database check.
        ''' </summary>
        Public Shared Function Exists(ByVal pTemplateCode As String) As Boolean
            ' allows to verify existance in cache
            Dim sc As String = pTemplateCode
            Dim info As SMTInfo = Nothing
            Return SMTInfoList.ContainsCode(sc, info)


        End Function

        ''' <summary>
        ''' The values are written into the SQL text, so single quotes are doubled. For example,
        ''' O'Brien becomes O''Brien. This check uses the context's current entity, not an
        ''' instance's captured _DTB.
        ''' </summary>
        Public Shared Function KeyDuplicated(ByVal pTemplateCode As String) As Boolean
            ' allow to verify existance directly on db 
            ' true is good and stands for duplicate key situation

            ' set up sql statement
            Dim sqlStatement As String = <SQLText>SELECT COUNT(*) FROM velvatix_RFMSC WHERE VELVATIX_DB='<%= If(velvatixContext.CurrentBECode, String.Empty).Replace("'", "''") %>' AND  VELVATIX_TB='<%= STR_SMT %>' AND KEY_FIELDS='<%= If(pTemplateCode, String.Empty).Replace("'", "''") %>'</SQLText>.Value.Trim
            ' A count above zero means the key already exists for this entity, and NewSMT then
            ' refuses to create it.
            Dim rowCount As Integer = SQLCommander.GetScalarInteger(sqlStatement, "")
            Return (rowCount > 0)
        End Function

#End Region


#Region " implementation of IGenPartObject Interface "


        ''' <summary>
        ''' These IGenPartObject members let generic reference-data code clone, fetch and list SMT
        ''' objects without knowing the type.
        ''' </summary>
        Public Overloads Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
            Return Me.CloneSMT(newId)
        End Function

        Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
            Return SMT.GetBO(id)
        End Function


        Public Function myCommands() As String() Implements IGenPartObject.myCommands
            ' The standard reference command set is returned, as used by the generic reference
            ' screens.
            Return StandardReferenceCommands()
        End Function


        Public Function myFullName() As String Implements IGenPartObject.myFullName
            Return GetType(SMT).ToString
        End Function


        Public Function myName() As String Implements IGenPartObject.myName
            Return GetType(SMT).ToString.Leaf
        End Function


        ''' <summary>
        ''' The query list is the cached SMTInfoList, so it can be stale until the cache is cleared.
        ''' </summary>
        Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
            Return SMTInfoList.GetSMTInfoList
        End Function

#End Region

    End Class

    ''' <summary>
    ''' This read-only view is filled from the same velvatix_RFMSC row as SMT. Through IInfo, Code
    ''' is the template code, LookUp is Dag and Description is the whole decompressed body.
    ''' </summary>
    <Serializable()> _
        Public Class SMTInfo
        Inherits Csla.ReadOnlyBase(Of SMTInfo)
        Implements IComparable, IInfo

        ' this is the simple "compressed" object

        Private _templateCode As String = String.Empty
        Private _updated As String = String.Empty
        Private _dag As String = String.Empty
        Private _body As String = String.Empty

        Public ReadOnly Property TemplateCode() As String
            Get
                Return _templateCode
            End Get
        End Property

        Public ReadOnly Property Updated() As String
            Get
                Return _updated
            End Get
        End Property

        Public ReadOnly Property Dag() As String
            Get
                Return _dag
            End Get
        End Property

        ''' <summary>
        ''' Body is a function here rather than a property. It returns the decompressed template
        ''' text used by the generators below.
        ''' </summary>
        Public Function Body() As String
            Return _body
        End Function

        Protected Overrides Function GetIdValue() As Object
            Return _templateCode
        End Function

        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            Dim ss As String = IDObject.ToString
            Dim ss1 As String = ss.Trim
            If _templateCode.Trim < ss1 Then
                Return -1
            ElseIf _templateCode.Trim > ss1 Then
                Return 1
            Else
                Return 0
            End If
        End Function

        Public ReadOnly Property Code() As String Implements IInfo.Code
            Get
                Return _templateCode
            End Get
        End Property

        Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
            Get
                Return _dag
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements IInfo.Description
            Get
                Return _body
            End Get
        End Property

        Public Sub InvalidateCache()
            SMTInfoList.InvalidateCache()
        End Sub

        ''' <summary>
        ''' Shown callers build these from rows through this method, since the row constructor is
        ''' private.
        ''' </summary>
        Friend Shared Function GetSMTInfo(ByVal dr As velvatix_RFMSC) As SMTInfo
            Return New SMTInfo(dr)
        End Function

        ''' <summary>
        ''' Only the key is set, so the body is empty and both generators return an empty string for
        ''' this object.
        ''' </summary>
        Friend Shared Function EmptySMTInfo(Optional ByVal pTemplateCode As String = "") As SMTInfo
            ' fake object with the given key only
            Dim tmp = New SMTInfo()
            With tmp
                ._templateCode = pTemplateCode
            End With
            Return tmp
        End Function

        ''' <summary>
        ''' The mapping is the same as in SMT.DataPortal_Fetch: fields are trimmed and PSM_DATA is
        ''' decompressed.
        ''' </summary>
        Private Sub New(ByVal _row As velvatix_RFMSC)
            ' only BO can create a BOInfo object
            ' and only SB class
            _templateCode = _row.KEY_FIELDS.Trim
            _dag = _row.LOOKUP.Trim
            _updated = _row.UPDATED.Trim
            _body = Compressor.Decompress(_row.PSM_DATA.Trim)
        End Sub

        Private Sub New()
            ' fake creator rather than shared as Empty is needed by EmptyBOInfo
        End Sub

        ''' <summary>
        ''' GenerateSMSBody runs first, so caller values and the user and date placeholders are
        ''' filled before the recipient fields. A dictionary key named like P1 is therefore replaced
        ''' before the recipient value is applied.
        ''' </summary>
        Public Function GenerateMessageBody(ByVal pReceipient As Receipient, Optional ByVal dic As Dictionary(Of String, String) = Nothing) As String
            Dim msgbody As String
            msgbody = GenerateSMSBody(dic)

            Dim mtchs As MatchCollection

            ' A token is text in braces made of letters, digits, commas, underscores or dots. For
            ' example, "{Order.No}" matches, but "{a b}" does not match because of the space.
            mtchs = Regex.Matches(msgbody, "\{[A-Za-z0-9,_,\.]+\}")

            ' The found tokens are lower-cased, so the presence checks below ignore the case of
            ' the template text.
            Dim lista = (From m In mtchs.Cast(Of Match)() Select m.Value.ToLower).ToList

            If lista.Contains("{p10}") Then
                msgbody = Regex.Replace(msgbody, "\{P10\}", pReceipient.P10)
            End If
            If lista.Contains("{p1}") Then
                msgbody = Regex.Replace(msgbody, "\{P1\}", pReceipient.P1)
            End If
            If lista.Contains("{p2}") Then
                msgbody = Regex.Replace(msgbody, "\{P2\}", pReceipient.P2)
            End If
            If lista.Contains("{p3}") Then
                msgbody = Regex.Replace(msgbody, "\{P3\}", pReceipient.P3)
            End If
            If lista.Contains("{p4}") Then
                msgbody = Regex.Replace(msgbody, "\{P4\}", pReceipient.P4)
            End If
            If lista.Contains("{p5}") Then
                msgbody = Regex.Replace(msgbody, "\{P5\}", pReceipient.P5)
            End If
            If lista.Contains("{p6}") Then
                msgbody = Regex.Replace(msgbody, "\{P6\}", pReceipient.P6)
            End If
            If lista.Contains("{p7}") Then
                msgbody = Regex.Replace(msgbody, "\{P7\}", pReceipient.P7)
            End If
            If lista.Contains("{p8}") Then
                msgbody = Regex.Replace(msgbody, "\{P8\}", pReceipient.P8)
            End If
            If lista.Contains("{p9}") Then
                msgbody = Regex.Replace(msgbody, "\{P9\}", pReceipient.P9)
            End If

            If lista.Contains("{p11}") Then
                msgbody = Regex.Replace(msgbody, "\{P11\}", pReceipient.P11)
            End If


            If lista.Contains("{p12}") Then
                msgbody = Regex.Replace(msgbody, "\{P12\}", pReceipient.P12)
            End If


            If lista.Contains("{p13}") Then
                msgbody = Regex.Replace(msgbody, "\{P13\}", pReceipient.P13)
            End If


            If lista.Contains("{p14}") Then
                msgbody = Regex.Replace(msgbody, "\{P14\}", pReceipient.P14)
            End If


            If lista.Contains("{p15}") Then
                msgbody = Regex.Replace(msgbody, "\{P15\}", pReceipient.P15)
            End If

            If lista.Contains("{p16}") Then
                msgbody = Regex.Replace(msgbody, "\{P16\}", pReceipient.P16)
            End If


            If lista.Contains("{p17}") Then
                msgbody = Regex.Replace(msgbody, "\{P17\}", pReceipient.P17)
            End If

            If lista.Contains("{p18}") Then
                msgbody = Regex.Replace(msgbody, "\{P18\}", pReceipient.P18)
            End If

            If lista.Contains("{p19}") Then
                msgbody = Regex.Replace(msgbody, "\{P19\}", pReceipient.P19)
            End If

            If lista.Contains("{p20}") Then
                msgbody = Regex.Replace(msgbody, "\{P20\}", pReceipient.P20)
            End If
            ' Key and KeyCols are always replaced, without a presence check, and in any letter
            ' case. Both tokens get the recipient's KeyCols value.
            msgbody = Regex.Replace(msgbody, "\{Key\}|\{KeyCols\}", pReceipient.KeyCols, RegexOptions.IgnoreCase)


            Return msgbody
        End Function

        ''' <summary>
        ''' Replacements run in a fixed order: dictionary entries first, then user id, employee
        ''' code, timestamp and date. A dictionary entry with key "d" therefore fills {d} before the
        ''' built-in date can.
        ''' </summary>
        Public Function GenerateSMSBody(ByVal dic As Dictionary(Of String, String)) As String
            Dim msgbody As String
            msgbody = Me.Body
            Dim mtchs As MatchCollection

            mtchs = Regex.Matches(msgbody, "\{[A-Za-z0-9,_,\.]+\}")

            ' The token list is built once from the raw body. A built-in token that appears only
            ' inside a substituted value is not in the list, so it is left as it is.
            Dim lista = (From m In mtchs.Cast(Of Match)() Select m.Value.ToLower).ToList

            If dic IsNot Nothing Then
                For Each prm In dic
                    ' A dictionary key is used only if its lower-cased brace form was found in the
                    ' body. For example, key "Name" with value "Ann" turns "Hi {NAME}" into "Hi
                    ' Ann".
                    If lista.Contains("{" + prm.Key.ToLower + "}") Then
                        msgbody = Regex.Replace(msgbody, "\{" + prm.Key + "\}", prm.Value, RegexOptions.IgnoreCase)
                    End If
                Next
            End If

            If lista.Contains("{userid}") Then
                msgbody = Regex.Replace(msgbody, "\{UserId\}", velvatixContext.CurrentUserCode(), RegexOptions.IgnoreCase)
            End If

            If lista.Contains("{useremplcode}") Then
                msgbody = Regex.Replace(msgbody, "\{UserEmplCode\}", velvatixContext.EmplCode(), RegexOptions.IgnoreCase)
            End If

            If lista.Contains("{t}") Then
                ' {t} becomes the local time as yyyy-MM-dd HH:mm:ss, and {d} below becomes the
                ' date part only.
                msgbody = Regex.Replace(msgbody, "\{t\}", String.Format("{0:yyyy-MM-dd HH:mm:ss}", Now), RegexOptions.IgnoreCase)
            End If

            If lista.Contains("{d}") Then
                msgbody = Regex.Replace(msgbody, "\{d\}", String.Format("{0:yyyy-MM-dd}", Now), RegexOptions.IgnoreCase)
            End If


            Return msgbody
        End Function

       
    End Class

End Namespace

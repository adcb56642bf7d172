' Defines a child business object for one room of a property and the child list that loads,
' numbers and saves a parent PRO's rooms. The list's Fetch queries rows that match the parent's
' DTB, SITE and PropertyId and wraps each row through PRR.GetPRR, which copies trimmed values and
' marks the room old. On save, the list's Update deletes the rooms held in DeletedList first. It
' then stamps each remaining room with the parent's PropertyId, derives keys where needed, and
' sends dirty rooms through one insert-or-update stored procedure. Each room captures
' CurrentBECode and MySite when it is constructed and sends them as @DTB and @SITE.
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.BO.BusinessRules
Imports System.Data
Imports System.Data.SqlClient
Imports velvatix.BO.DataAccess
Imports System.Linq
Imports System.Xml.Linq

Namespace RE
''' <summary>
''' One room row, editable only as a child of PRRs, which supplies the connection for every database
''' call.
''' </summary>
<Serializable()> _
Public Class PRR
    Inherits BusinessBase(Of PRR)
    Implements velvatix.Helper.IInfo
    Implements IComparable

    Private _DTB As String = String.Empty
    Private _SITE As String = String.Empty

    <System.ComponentModel.DataObjectField(True, True)> _
    Public ReadOnly Property AutoId() As Integer
        Get
            Return _autoId
        End Get
    End Property
    ''' <summary>
    ''' Friend so that PRRs can assign the derived key before saving; it is also the identity
    ''' returned by GetIdValue.
    ''' </summary>
    Friend _autoId As Integer
    Public ReadOnly Property PropertyId() As String
        Get
            Return _propertyId
        End Get
    End Property
    Friend _propertyId As String = String.Empty
    ''' <summary>
    ''' The setter is Friend so only code in the assembly, such as PRRs.AddNewLine, assigns room
    ''' numbers.
    ''' </summary>
    Public Property RoomNo() As Integer
        Get
            Return _roomNo
        End Get
        Friend Set(ByVal Value As Integer)
            CanWriteProperty("RoomNo", True)
            If Not _roomNo.Equals(Value) Then
                _roomNo = Value
                PropertyHasChanged("RoomNo")
            End If
        End Set
    End Property
    Private _roomNo As Integer

    Public Property RoomType() As String
        Get
            Return _roomType
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("RoomType", True)
            ' Nothing is turned into an empty string so the field stays non-null for the Equals
            ' comparison here and the Trim calls made when saving.
            If Value Is Nothing Then Value = String.Empty
            If Not _roomType.Equals(Value) Then
                _roomType = Value
                PropertyHasChanged("RoomType")
            End If
        End Set
    End Property
    Private _roomType As String = String.Empty

    Public Property Dimensions() As String
        Get
            Return _dimensions
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Dimensions", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _dimensions.Equals(Value) Then
                _dimensions = Value
                PropertyHasChanged("Dimensions")
            End If
        End Set
    End Property
    Private _dimensions As String = String.Empty

    Public Property Floor() As String
        Get
            Return _floor
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Floor", True)
            Value = Nz(Value, String.Empty)
            If Not _floor.Equals(Value) Then
                _floor = Value
                PropertyHasChanged("Floor")
            End If
        End Set
    End Property
    Private _floor As String = String.Empty

    Public Property Comments() As String
        Get
            Return _comments
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Comments", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _comments.Equals(Value) Then
                _comments = Value
                PropertyHasChanged("Comments")
            End If
        End Set
    End Property
    Private _comments As String = String.Empty

    Protected Overrides Function GetIdValue() As Object
        Return _autoId
    End Function
    ''' <summary>
    ''' The argument is treated as an id value, not another PRR: its text is trimmed and converted
    ''' with CInt, so " 42 " compares as 42, while non-numeric text or Nothing throws.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim sIDObject As String = IDObject.ToString()
        Dim iIDObject As Integer = CInt(sIDObject.Trim())

        If Me._autoId < iIDObject Then
            Return -1
        ElseIf Me._autoId > iIDObject Then
            Return 1
        Else
            Return 0
        End If
    End Function


    Private Sub AddSharedCommonRules()
        ValidationRules.AddRule(AddressOf RTPInfoList.ContainsCode, "RoomType")
    End Sub

    ''' <summary>
    ''' Rules are registered per schema field with priorities 0, 1 and 2 (required, regex pattern,
    ''' lookup code), so the required check is ordered before the others. The lookup rule is added
    ''' only when CATMAPInfoList.ContainsCode reports the field name, and RoomType always gets the
    ''' RTPInfoList rule.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()

        AddSharedCommonRules()


        For Each FieldItem As ClassField In ClassSchema(Of PRR)._fieldList

            If FieldItem.Required = True Then
                ValidationRules.AddRule( _
                    AddressOf CommonRules.StringRequired, _
                    FieldItem.FieldName, 0)
            End If

            If Not String.IsNullOrEmpty(FieldItem.RegexPattern) Then
                Dim args As New CommonRules.RegExRuleArgs(FieldItem.FieldName, FieldItem.RegexPattern)
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, args, 1)
            End If

            If CATMAPInfoList.ContainsCode(FieldItem.FieldName, Nothing) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, FieldItem.FieldName, 2)
            End If

        Next
        MyBase.AddBusinessRules()
    End Sub


    Friend Shared Function NewPRR(ByVal pPropertyId As String) As PRR
        Return New PRR(pPropertyId)
    End Function
    Friend Shared Function GetPRR(ByVal dr As velvatix_REM_PROPERTY_ROOM) As PRR
        Return New PRR(dr)
    End Function
    ''' <summary>
    ''' A new room starts with only its PropertyId set; checking rules immediately surfaces broken
    ''' rules, such as a required field, before any edit.
    ''' </summary>
    Private Sub New(ByVal pPropertyId As String)
        _DTB = velvatixContext.CurrentBECode
        _SITE = velvatixContext.MySite

        _propertyId = pPropertyId
        ValidationRules.CheckRules()
        MarkAsChild()
    End Sub
    ''' <summary>
    ''' MarkAsChild comes before Fetch, and rules are checked after Fetch so they run against the
    ''' loaded values.
    ''' </summary>
    Private Sub New(ByVal dr As velvatix_REM_PROPERTY_ROOM)
        _DTB = velvatixContext.CurrentBECode
        _SITE = velvatixContext.MySite

        MarkAsChild()
        Fetch(dr)
        ValidationRules.CheckRules()
    End Sub
    Friend Sub MarkAsNew()
        MyBase.MarkNew()
    End Sub
    ''' <summary>
    ''' Assigns fields directly, bypassing the setters, so loading raises no PropertyHasChanged;
    ''' MarkOld then clears the new and dirty flags.
    ''' </summary>
    Private Sub Fetch(ByVal _row As velvatix_REM_PROPERTY_ROOM)
        _autoId = _row.AUTO_ID
        _propertyId = _row.PROPERTY_ID.Trim()
        _roomNo = _row.ROOM_NO
        _roomType = _row.ROOM_TYPE.Trim()
        _dimensions = _row.DIMENSIONS.Trim()
        _floor = _row.FLOOR.Trim()
        _comments = _row.COMMENTS.Trim()

        MarkOld()
    End Sub

    <Serializable()> _
    Private Class Criteria
        Public _autoId As Integer
    End Class

    ''' <summary>
    ''' A room that is not dirty is skipped; after a successful execute it is marked old, so a
    ''' second save sends nothing.
    ''' </summary>
    Friend Sub Insert(ByVal cn As SqlConnection)
        If Not IsDirty() Then Return
        ExecuteInsert(cn)
        MarkOld()
    End Sub

    Private Sub ExecuteInsert(ByVal cn As SqlConnection)
        Using cm As SqlCommand = cn.CreateSQLCommand()

            cm.CommandType = CommandType.StoredProcedure
            ' New and existing rooms both use this one procedure; Update reaches it through
            ' Insert.
            cm.CommandText = "velvatix_PRR_InsertUpdate"

            AddInsertParameters(cm)

            cm.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' String values are trimmed before sending, except Floor, which is sent as stored.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlCommand)
        cm.Parameters.AddWithValue("@DTB", _DTB)
        cm.Parameters.AddWithValue("@SITE", _SITE)
        cm.Parameters.AddWithValue("@AUTO_ID", _autoId)
        cm.Parameters.AddWithValue("@PROPERTY_ID", _propertyId.Trim())
        cm.Parameters.AddWithValue("@ROOM_NO", _roomNo)
        cm.Parameters.AddWithValue("@ROOM_TYPE", _roomType.Trim())
        cm.Parameters.AddWithValue("@DIMENSIONS", _dimensions.Trim())
        cm.Parameters.AddWithValue("@FLOOR", _floor)
        cm.Parameters.AddWithValue("@COMMENTS", _comments.Trim())
    End Sub
    ''' <summary>
    ''' Takes the same path as Insert.
    ''' </summary>
    Friend Sub Update(ByVal cn As SqlConnection)
        If Not IsDirty() Then Return
        Me.Insert(cn)
        MarkOld()
    End Sub

    ''' <summary>
    ''' A new room was never stored, so there is nothing to delete. DTB is read from the current
    ''' context at delete time, while SITE is the value captured at construction.
    ''' </summary>
    Friend Sub DeleteSelf(ByVal cn As SqlConnection)

        If Me.IsNew Then Exit Sub

        Dim markerDTB As String = velvatixContext.CurrentBECode
        Dim markerSITE As String = _SITE

        Dim eleScript As XElement = _
        New XElement("Script", _
                     "DELETE FROM velvatix_REM_PROPERTY_ROOMS " & _
                     "WHERE DTB=@DTB AND SITE=@SITE AND AUTO_ID=@AUTO_ID" _
                    )

        ' The XElement only holds the SQL text; Value returns that text.
        Dim sSQLCommand As String = eleScript.Value
        Using cm As SqlCommand = cn.CreateSQLCommand()

            cm.CommandType = CommandType.Text
            cm.CommandText = sSQLCommand.Trim
            cm.Parameters.AddWithValue("@DTB", markerDTB)
            cm.Parameters.AddWithValue("@SITE", markerSITE)
            cm.Parameters.AddWithValue("@AUTO_ID", _autoId)
            cm.ExecuteNonQuery()

        End Using

        ' Marking the room new afterwards records that it no longer exists in the table.
        MyBase.MarkNew()
    End Sub

    Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
        Get
            ' The room number as text, for example 3 gives "3".
            Return CStr(_roomNo)
        End Get
    End Property
    Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
        Get
            Return _comments
        End Get
    End Property

    Public Sub InvalidateCache()

    End Sub

    Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
        Get
            Return _propertyId
        End Get
    End Property

    ''' <summary>
    ''' Builds one PRR element with an attribute per property; numeric values are written as their
    ''' text form.
    ''' </summary>
    Friend Function ToXMLRow() As XElement

        Dim row As New XElement("PRR")

        row.Add(New XAttribute("AutoId", AutoId))
        row.Add(New XAttribute("Comments", Comments))
        row.Add(New XAttribute("Dimensions", Dimensions))
        row.Add(New XAttribute("Floor", Floor))
        row.Add(New XAttribute("PropertyId", PropertyId))
        row.Add(New XAttribute("RoomNo", RoomNo))
        row.Add(New XAttribute("RoomType", RoomType))

        Return row
    End Function

End Class

<Serializable()> _
Public Class PRRs
    Inherits BusinessListBase(Of PRRs, PRR)
    ''' <summary>
    ''' Supplies the PropertyId for new rooms and the DTB, SITE and PropertyId filter when loading;
    ''' when it is Nothing, AddNewCore falls back to the base behaviour.
    ''' </summary>
    Friend _parent As PRO = Nothing


    ''' <summary>
    ''' Called when bound controls add a row; the new room gets the parent's PropertyId and the next
    ''' room number.
    ''' </summary>
    Protected Overrides Function AddNewCore() As Object

        If Not _parent Is Nothing Then
            Dim newILX As PRR = PRR.NewPRR(_parent.PropertyId)
            AddNewLine(newILX)
            Return newILX
        Else
            Return MyBase.AddNewCore()
        End If

    End Function
    ''' <summary>
    ''' The new room gets the highest existing RoomNo plus one, or 1 when the list is empty. For
    ''' example, rooms 1, 2 and 5 give 6, so gaps are not refilled. A Nothing line is ignored.
    ''' </summary>
    Friend Sub AddNewLine(ByVal _line As PRR)
        If _line Is Nothing Then Exit Sub

        Dim _max As Integer = 1
        If Me.Count > 0 Then
            Dim linesCollection As IList(Of Integer) = _
            Me.Select(Of Integer)(Function(line) line.RoomNo).ToList()
            _max = linesCollection.Max() + 1
        End If

        _line.RoomNo = _max

        MyBase.Add(_line)
    End Sub

    Friend Shared Function NewPRRs(ByVal parent As PRO) As PRRs
        Return New PRRs(parent)
    End Function
    Friend Shared Function GetPRRs(ByVal ctx As ContextManager(Of REDataContext), ByVal parent As PRO) As PRRs
        Return New PRRs(ctx, parent)
    End Function
    Private Sub New(ByVal parent As PRO)
        _parent = parent
        MarkAsChild()
    End Sub
    Private Sub New(ByVal ctx As ContextManager(Of REDataContext), ByVal parent As PRO)
        _parent = parent
        MarkAsChild()
        Fetch(ctx)
    End Sub
    Private Sub Fetch(ByVal ctx As ContextManager(Of REDataContext))
        ' List-changed events are suppressed so bound controls are not notified once per loaded
        ' row; rows arrive ordered by ROOM_NO.
        Me.RaiseListChangedEvents = False

        Dim loadQuery = From _PRR In ctx.DataContext.velvatix_REM_PROPERTY_ROOMs() _
                        Where _PRR.DTB = _parent.DTB _
                        AndAlso _PRR.SITE = _parent.SITE _
                        AndAlso _PRR.PROPERTY_ID = _parent.PropertyId _
                        Order By _PRR.ROOM_NO _
                   Select _PRR

        For Each row As velvatix_REM_PROPERTY_ROOM In loadQuery
            Dim PRR_line As PRR = PRR.GetPRR(row)
            MyBase.Add(PRR_line)
        Next
        Me.RaiseListChangedEvents = True
    End Sub
    Friend Sub Update(ByVal cn As SqlConnection, ByVal parent As PRO)

        Me.RaiseListChangedEvents = False

        ' Deletes run before inserts, so a deleted room's AutoId is already gone from the table
        ' when new rooms' keys are checked for collisions.
        For Each _item As PRR In DeletedList
            _item.DeleteSelf(cn)
        Next

        ' Clearing the deleted rooms prevents a later save from deleting them again.
        DeletedList.Clear()

        For Each _item As PRR In Me
            ' Each room takes the parent's current PropertyId before its key is derived, so
            ' PROPERTY_ID and a new room's AutoId follow the parent.
            _item._propertyId = parent.PropertyId
            If _item.IsNew Then
                _item._autoId = String.Format("{0}.{1}", _item.PropertyId, _item.RoomNo).GetHashCode
                ' A hash that a stored room of another property or room number already holds is
                ' stepped past, so the insert-or-update procedure never overwrites that room. The
                ' stored row of this same room keeps its key, so a re-import updates it in place.
                Using cm As SqlCommand = cn.CreateSQLCommand()
                    cm.CommandText = "SELECT COUNT(*) FROM velvatix_REM_PROPERTY_ROOMS WHERE DTB=@DTB AND SITE=@SITE AND AUTO_ID=@AUTO_ID AND NOT (PROPERTY_ID=@PROPERTY_ID AND ROOM_NO=@ROOM_NO)"
                    cm.Parameters.AddWithValue("@DTB", parent.DTB)
                    cm.Parameters.AddWithValue("@SITE", parent.SITE)
                    cm.Parameters.AddWithValue("@PROPERTY_ID", _item.PropertyId.Trim())
                    cm.Parameters.AddWithValue("@ROOM_NO", _item.RoomNo)
                    cm.Parameters.AddWithValue("@AUTO_ID", _item._autoId)
                    ' For example, if the hash is 500 and 500 belongs to another property's room,
                    ' 501 is tried next, and so on until no other room holds the key.
                    While CInt(cm.ExecuteScalar()) > 0
                        _item._autoId += 1
                        cm.Parameters("@AUTO_ID").Value = _item._autoId
                    End While
                End Using
                _item.Insert(cn)
            Else
                ' Existing rooms keep the AutoId they were loaded with, so renumbering a room or
                ' moving it to another property does not change the key sent. It is only derived
                ' when missing.
                If _item._autoId = 0 Then
                    _item._autoId = String.Format("{0}.{1}", _item.PropertyId, _item.RoomNo).GetHashCode
                End If
                _item.Update(cn)
            End If
        Next
        ' Events are re-enabled at the end; if a database call throws partway through, they stay
        ' suppressed.
        Me.RaiseListChangedEvents = True
    End Sub

End Class
End Namespace

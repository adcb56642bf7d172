' Keeps an editable child record keyed by an item code and a page number, with nine line slots
' (item code, location and quantity each) and a subtotals string, plus the child list that loads
' and saves these records. ASTCList.Fetch reads each row of a SafeDataReader through GetASTC,
' which fills the fields directly and marks the record old. Saving goes through ASTCList.Update,
' which the parent calls with an open SqlConnection and itself as parent. Update deletes removed
' records first, then inserts new ones and updates existing ones. Every write takes the database
' name from the parent's _DTB field, and insert and update send the same stored procedure.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.BO.DataAccess

Namespace PI
''' <summary>
''' Both constructors mark the record as a child, so it is saved only through ASTCList.Update and
''' never on its own.
''' </summary>
<Serializable()> _
Public Class ASTC
    Inherits BusinessBase(Of ASTC)

#Region " Business Properties and Methods "

    '''''''''the working db
    Private _DTB As String = String.Empty

    ''' <summary>
    ''' First half of the key. It is set only by the constructor or FetchObject, since ItemCode has
    ''' no setter.
    ''' </summary>
    Private _itemCode As String = String.Empty
    ''' <summary>
    ''' DataObjectField(True, False) marks ItemCode as a primary key that is not an identity column,
    ''' for data-bound designers and controls.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property ItemCode() As String
        Get
            ' With True as the second argument, CSLA throws when the current user may not read the
            ' property instead of returning False. Every getter and setter in this class passes
            ' True.
            CanReadProperty("ItemCode", True)
            Return _itemCode
        End Get
    End Property

    ''' <summary>
    ''' Second half of the key. With _itemCode it forms the identity string from GetIdValue and the
    ''' key sent to the delete procedure.
    ''' </summary>
    Private _page As Int16 = 0
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property Page() As Int16
        Get
            CanReadProperty("Page", True)
            Return _page
        End Get
    End Property
    ''' <summary>
    ''' Item code of slot 1. Slots 2 to 9 repeat this property, location and quantity pattern, and
    ''' each suffix maps to the column and procedure parameter with the same suffix.
    ''' </summary>
    Public Property ItemCodeL1() As String
        Get
            CanReadProperty("ItemCodeL1", True)
            Return _itemCodeL1
        End Get
        Set(ByVal Value As String)
            ' Throws when the current user may not write the property, before any value is stored.
            CanWriteProperty("ItemCodeL1", True)
            ' Nothing is stored as an empty string, so the Equals call below and the later
            ' database parameter never receive Nothing.
            If Value Is Nothing Then Value = String.Empty
            ' PropertyHasChanged runs only on a real change. Assigning the same text therefore
            ' does not mark the object dirty or cause a needless save on the next Update.
            If Not _itemCodeL1.Equals(Value) Then
                _itemCodeL1 = Value
                ' In CSLA this re-checks the rules for the property, marks the object dirty and
                ' raises PropertyChanged for bound controls.
                PropertyHasChanged("ItemCodeL1")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Because it starts as an empty string rather than Nothing, the first Equals call in the
    ''' setter above cannot fail.
    ''' </summary>
    Private _itemCodeL1 As String = String.Empty
    Private _locationL1 As String = String.Empty
    Public Property LocationL1() As String
        Get
            CanReadProperty("LocationL1", True)
            Return _locationL1
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("LocationL1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _locationL1.Equals(Value) Then
                _locationL1 = Value
                PropertyHasChanged("LocationL1")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Decimal setters skip the Nothing step, since a Decimal cannot be Nothing.
    ''' </summary>
    Private _quantityL1 As Decimal = 0
    Public Property QuantityL1() As Decimal
        Get
            CanReadProperty("QuantityL1", True)
            Return _quantityL1
        End Get
        Set(ByVal Value As Decimal)
            CanWriteProperty("QuantityL1", True)
            ' Decimal.Equals compares numeric value, not scale. Assigning 1.00 over a stored 1.0
            ' counts as no change and leaves the object clean.
            If Not _quantityL1.Equals(Value) Then
                _quantityL1 = Value
                PropertyHasChanged("QuantityL1")
            End If
        End Set
    End Property

    Public Property ItemCodeL2() As String
        Get
            CanReadProperty("ItemCodeL2", True)
            Return _itemCodeL2
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ItemCodeL2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _itemCodeL2.Equals(Value) Then
                _itemCodeL2 = Value
                PropertyHasChanged("ItemCodeL2")
            End If
        End Set
    End Property

    Private _itemCodeL2 As String = String.Empty
    Private _locationL2 As String = String.Empty
    Public Property LocationL2() As String
        Get
            CanReadProperty("LocationL2", True)
            Return _locationL2
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("LocationL2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _locationL2.Equals(Value) Then
                _locationL2 = Value
                PropertyHasChanged("LocationL2")
            End If
        End Set
    End Property

    Private _quantityL2 As Decimal = 0
    Public Property QuantityL2() As Decimal
        Get
            CanReadProperty("QuantityL2", True)
            Return _quantityL2
        End Get
        Set(ByVal Value As Decimal)
            CanWriteProperty("QuantityL2", True)
            If Not _quantityL2.Equals(Value) Then
                _quantityL2 = Value
                PropertyHasChanged("QuantityL2")
            End If
        End Set
    End Property

    Public Property ItemCodeL3() As String
        Get
            CanReadProperty("ItemCodeL3", True)
            Return _itemCodeL3
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ItemCodeL3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _itemCodeL3.Equals(Value) Then
                _itemCodeL3 = Value
                PropertyHasChanged("ItemCodeL3")
            End If
        End Set
    End Property

    Private _itemCodeL3 As String = String.Empty
    Private _locationL3 As String = String.Empty
    Public Property LocationL3() As String
        Get
            CanReadProperty("LocationL3", True)
            Return _locationL3
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("LocationL3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _locationL3.Equals(Value) Then
                _locationL3 = Value
                PropertyHasChanged("LocationL3")
            End If
        End Set
    End Property

    Private _quantityL3 As Decimal = 0
    Public Property QuantityL3() As Decimal
        Get
            CanReadProperty("QuantityL3", True)
            Return _quantityL3
        End Get
        Set(ByVal Value As Decimal)
            CanWriteProperty("QuantityL3", True)
            If Not _quantityL3.Equals(Value) Then
                _quantityL3 = Value
                PropertyHasChanged("QuantityL3")
            End If
        End Set
    End Property

    Public Property ItemCodeL4() As String
        Get
            CanReadProperty("ItemCodeL4", True)
            Return _itemCodeL4
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ItemCodeL4", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _itemCodeL4.Equals(Value) Then
                _itemCodeL4 = Value
                PropertyHasChanged("ItemCodeL4")
            End If
        End Set
    End Property

    Private _itemCodeL4 As String = String.Empty
    Private _locationL4 As String = String.Empty
    Public Property LocationL4() As String
        Get
            CanReadProperty("LocationL4", True)
            Return _locationL4
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("LocationL4", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _locationL4.Equals(Value) Then
                _locationL4 = Value
                PropertyHasChanged("LocationL4")
            End If
        End Set
    End Property

    Private _quantityL4 As Decimal = 0
    Public Property QuantityL4() As Decimal
        Get
            CanReadProperty("QuantityL4", True)
            Return _quantityL4
        End Get
        Set(ByVal Value As Decimal)
            CanWriteProperty("QuantityL4", True)
            If Not _quantityL4.Equals(Value) Then
                _quantityL4 = Value
                PropertyHasChanged("QuantityL4")
            End If
        End Set
    End Property

    Public Property ItemCodeL5() As String
        Get
            CanReadProperty("ItemCodeL5", True)
            Return _itemCodeL5
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ItemCodeL5", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _itemCodeL5.Equals(Value) Then
                _itemCodeL5 = Value
                PropertyHasChanged("ItemCodeL5")
            End If
        End Set
    End Property

    Private _itemCodeL5 As String = String.Empty
    Private _locationL5 As String = String.Empty
    Public Property LocationL5() As String
        Get
            CanReadProperty("LocationL5", True)
            Return _locationL5
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("LocationL5", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _locationL5.Equals(Value) Then
                _locationL5 = Value
                PropertyHasChanged("LocationL5")
            End If
        End Set
    End Property

    Private _quantityL5 As Decimal = 0
    Public Property QuantityL5() As Decimal
        Get
            CanReadProperty("QuantityL5", True)
            Return _quantityL5
        End Get
        Set(ByVal Value As Decimal)
            CanWriteProperty("QuantityL5", True)
            If Not _quantityL5.Equals(Value) Then
                _quantityL5 = Value
                PropertyHasChanged("QuantityL5")
            End If
        End Set
    End Property

    Public Property ItemCodeL6() As String
        Get
            CanReadProperty("ItemCodeL6", True)
            Return _itemCodeL6
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ItemCodeL6", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _itemCodeL6.Equals(Value) Then
                _itemCodeL6 = Value
                PropertyHasChanged("ItemCodeL6")
            End If
        End Set
    End Property

    Private _itemCodeL6 As String = String.Empty
    Private _locationL6 As String = String.Empty
    Public Property LocationL6() As String
        Get
            CanReadProperty("LocationL6", True)
            Return _locationL6
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("LocationL6", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _locationL6.Equals(Value) Then
                _locationL6 = Value
                PropertyHasChanged("LocationL6")
            End If
        End Set
    End Property

    Private _quantityL6 As Decimal = 0
    Public Property QuantityL6() As Decimal
        Get
            CanReadProperty("QuantityL6", True)
            Return _quantityL6
        End Get
        Set(ByVal Value As Decimal)
            CanWriteProperty("QuantityL6", True)
            If Not _quantityL6.Equals(Value) Then
                _quantityL6 = Value
                PropertyHasChanged("QuantityL6")
            End If
        End Set
    End Property

    Public Property ItemCodeL7() As String
        Get
            CanReadProperty("ItemCodeL7", True)
            Return _itemCodeL7
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ItemCodeL7", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _itemCodeL7.Equals(Value) Then
                _itemCodeL7 = Value
                PropertyHasChanged("ItemCodeL7")
            End If
        End Set
    End Property

    Private _itemCodeL7 As String = String.Empty
    Private _locationL7 As String = String.Empty
    Public Property LocationL7() As String
        Get
            CanReadProperty("LocationL7", True)
            Return _locationL7
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("LocationL7", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _locationL7.Equals(Value) Then
                _locationL7 = Value
                PropertyHasChanged("LocationL7")
            End If
        End Set
    End Property

    Private _quantityL7 As Decimal = 0
    Public Property QuantityL7() As Decimal
        Get
            CanReadProperty("QuantityL7", True)
            Return _quantityL7
        End Get
        Set(ByVal Value As Decimal)
            CanWriteProperty("QuantityL7", True)
            If Not _quantityL7.Equals(Value) Then
                _quantityL7 = Value
                PropertyHasChanged("QuantityL7")
            End If
        End Set
    End Property

    Public Property ItemCodeL8() As String
        Get
            CanReadProperty("ItemCodeL8", True)
            Return _itemCodeL8
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ItemCodeL8", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _itemCodeL8.Equals(Value) Then
                _itemCodeL8 = Value
                PropertyHasChanged("ItemCodeL8")
            End If
        End Set
    End Property

    Private _itemCodeL8 As String = String.Empty
    Private _locationL8 As String = String.Empty
    Public Property LocationL8() As String
        Get
            CanReadProperty("LocationL8", True)
            Return _locationL8
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("LocationL8", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _locationL8.Equals(Value) Then
                _locationL8 = Value
                PropertyHasChanged("LocationL8")
            End If
        End Set
    End Property

    Private _quantityL8 As Decimal = 0
    Public Property QuantityL8() As Decimal
        Get
            CanReadProperty("QuantityL8", True)
            Return _quantityL8
        End Get
        Set(ByVal Value As Decimal)
            CanWriteProperty("QuantityL8", True)
            If Not _quantityL8.Equals(Value) Then
                _quantityL8 = Value
                PropertyHasChanged("QuantityL8")
            End If
        End Set
    End Property

    Public Property ItemCodeL9() As String
        Get
            CanReadProperty("ItemCodeL9", True)
            Return _itemCodeL9
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ItemCodeL9", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _itemCodeL9.Equals(Value) Then
                _itemCodeL9 = Value
                PropertyHasChanged("ItemCodeL9")
            End If
        End Set
    End Property

    Private _itemCodeL9 As String = String.Empty
    Private _locationL9 As String = String.Empty
    Public Property LocationL9() As String
        Get
            CanReadProperty("LocationL9", True)
            Return _locationL9
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("LocationL9", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _locationL9.Equals(Value) Then
                _locationL9 = Value
                PropertyHasChanged("LocationL9")
            End If
        End Set
    End Property

    Private _quantityL9 As Decimal = 0
    Public Property QuantityL9() As Decimal
        Get
            CanReadProperty("QuantityL9", True)
            Return _quantityL9
        End Get
        Set(ByVal Value As Decimal)
            CanWriteProperty("QuantityL9", True)
            If Not _quantityL9.Equals(Value) Then
                _quantityL9 = Value
                PropertyHasChanged("QuantityL9")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter stores the text as given, only turning Nothing into an empty string. FetchObject
    ''' trims it when loading, but the setter does not trim.
    ''' </summary>
    Private _subTotals As String = String.Empty
    Public Property SubTotals() As String
        Get
            CanReadProperty("SubTotals", True)
            Return _subTotals
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("SubTotals", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _subTotals.Equals(Value) Then
                _subTotals = Value
                PropertyHasChanged("SubTotals")
            End If
        End Set
    End Property
#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' Returns "itemCode:page", so item A100 on page 3 gives "A100:3". CSLA uses this value for the
    ''' object's equality and hash code, and CompareTo parses the same format.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object

        Return String.Format("{0}:{1}", _
            _itemCode, _
            _page)

    End Function

    ''' <summary>
    ''' Orders this record against an ID string in GetIdValue's format: first by item code as text,
    ''' then by page.
    ''' </summary>
    Public Overloads Function CompareTo(ByVal ID As Object) As Integer
        ' The first match is the text before the first colon. At position 0 the lookbehind fails,
        ' so '^[^\:]*' takes "A100" from "A100:3".
        Dim code2 = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString()
        ' NextMatch finds the next run that follows a colon, so "A100:3" gives "3". With more
        ' colons, only the second segment is used, and it stays a string.
        Dim page2 = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch().ToString()

        ' Item codes are compared as strings. Equal codes fall through to the page comparison.
        If _itemCode < code2 Then
            Return -1
        ElseIf _itemCode > code2 Then
            Return 1
        Else
            ' _page is numeric and page2 is a string, so this relies on Visual Basic's implicit
            ' conversion of page2 to a number. "3" compares as 3, and text that is not a number
            ' fails to convert.
            If _page < page2 Then
                Return -1
            ElseIf _page > page2 Then
                Return 1
            Else
                Return 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Add object-level rules.
    ''' </summary>
    Private Sub AddSharedCommonRules()

    End Sub

    ''' <summary>
    ''' Adds this class's rules before the base rules. AddSharedCommonRules adds none, so CheckRules
    ''' in the constructors has no rules of this class to evaluate.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()

        MyBase.AddBusinessRules()


    End Sub
#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Create a new instance of the <see cref="ASTC" /> class.
    ''' </summary>
    ''' <returns>A reference to the created <see cref="ASTC" /> object.</returns>
    Friend Shared Function NewASTC(ByVal itemCode As String, ByVal page As Int16) As ASTC

        ' Creates an unsaved record whose key is fixed from the start. Only the record's owner in
        ' this assembly can call it.
        Return New ASTC(itemCode, page)

    End Function

    ''' <summary>
    ''' Create a new <see cref="ASTC" /> object from the
    ''' given SafeDataReader.
    ''' </summary>
    ''' <param name="dr">The SafeDataReader to use.</param>
    ''' <returns>A reference to the fetched <see cref="ASTC" />.</returns>
    Friend Shared Function GetASTC(ByVal dr As SafeDataReader) As ASTC

        ' Reads the reader's current row. The caller must already have advanced the reader, as
        ' ASTCList.Fetch does with dr.Read.
        Return New ASTC(dr)

    End Function

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Constructor is Private so the type cannot be instantiated by the client.
    ''' The NewASTC factory method should be used to create a new object.
    ''' </summary>
    Private Sub New(ByVal itemCode As String, ByVal page As Int16)

        ' The key is assigned before CheckRules so that the rules see the final item code and
        ' page.
        _itemCode = itemCode
        _page = page
        ValidationRules.CheckRules()
        ' As a child, the record is saved only by its parent list; calling Save on it directly is
        ' refused by CSLA.
        MarkAsChild()

    End Sub

    ''' <summary>
    ''' Constructor is Private so the type cannot be instantiated by the client.
    ''' </summary>
    Private Sub New(ByVal dr As SafeDataReader)
        ' Marked as a child before loading, so Fetch's MarkOld leaves a child record that is
        ' neither new nor dirty.
        MarkAsChild()
        Fetch(dr)

    End Sub

#End Region

#Region " Data Access "

    Private Sub Fetch(ByVal dr As SafeDataReader)

        ' Fields are assigned directly, bypassing the setters, so loading raises no
        ' PropertyHasChanged and does not dirty the object.
        FetchObject(dr)
        'Mark the object as unchanged
        MarkOld()
        ' MarkOld clears IsNew and IsDirty, so a fetched record that is never edited is skipped by
        ' Insert and Update.
        ValidationRules.CheckRules()


    End Sub

    Private Sub FetchObject(ByVal dr As SafeDataReader)
        ' Every string column is trimmed on load, so padded database text such as "A100  " becomes
        ' "A100". SafeDataReader returns an empty string or 0 for DBNull, so null columns load as
        ' defaults.
        _itemCode = dr.GetString("ITEM_CODE").Trim
        ' PAGE is read with GetInt16, so the column must hold values that fit a 16-bit integer.
        _page = dr.GetInt16("PAGE")
        _itemCodeL1 = dr.GetString("ITEM_CODE_L1").Trim
        _locationL1 = dr.GetString("LOCATION_L1").Trim
        _quantityL1 = dr.GetDecimal("QUANTITY_L1")
        _itemCodeL2 = dr.GetString("ITEM_CODE_L2").Trim
        _locationL2 = dr.GetString("LOCATION_L2").Trim
        _quantityL2 = dr.GetDecimal("QUANTITY_L2")
        _itemCodeL3 = dr.GetString("ITEM_CODE_L3").Trim
        _locationL3 = dr.GetString("LOCATION_L3").Trim
        _quantityL3 = dr.GetDecimal("QUANTITY_L3")
        _itemCodeL4 = dr.GetString("ITEM_CODE_L4").Trim
        _locationL4 = dr.GetString("LOCATION_L4").Trim
        _quantityL4 = dr.GetDecimal("QUANTITY_L4")
        _itemCodeL5 = dr.GetString("ITEM_CODE_L5").Trim
        _locationL5 = dr.GetString("LOCATION_L5").Trim
        _quantityL5 = dr.GetDecimal("QUANTITY_L5")
        _itemCodeL6 = dr.GetString("ITEM_CODE_L6").Trim
        _locationL6 = dr.GetString("LOCATION_L6").Trim
        _quantityL6 = dr.GetDecimal("QUANTITY_L6")
        _itemCodeL7 = dr.GetString("ITEM_CODE_L7").Trim
        _locationL7 = dr.GetString("LOCATION_L7").Trim
        _quantityL7 = dr.GetDecimal("QUANTITY_L7")
        _itemCodeL8 = dr.GetString("ITEM_CODE_L8").Trim
        _locationL8 = dr.GetString("LOCATION_L8").Trim
        _quantityL8 = dr.GetDecimal("QUANTITY_L8")
        _itemCodeL9 = dr.GetString("ITEM_CODE_L9").Trim
        _locationL9 = dr.GetString("LOCATION_L9").Trim
        _quantityL9 = dr.GetDecimal("QUANTITY_L9")
        ' The reader's result set must contain all 31 columns named here, or GetOrdinal inside
        ' SafeDataReader fails.
        _subTotals = dr.GetString("SUB_TOTALS").Trim
    End Sub

    ''' <summary>
    ''' Inserts a new record. It is skipped when nothing changed, and it is marked old afterwards so
    ''' the next save treats it as existing.
    ''' </summary>
    Friend Sub Insert(ByVal cn As SqlConnection, ByVal parent As AST)

        If Not Me.IsDirty Then Exit Sub
        ExecuteInsert(cn, parent)

        ' Runs only after ExecuteNonQuery returns. A database error leaves the record new and
        ' dirty, so the next save tries again.
        MarkOld()
    End Sub

    ''' <summary>
    ''' Runs on the caller's open connection. Using disposes the command but leaves the connection
    ''' open for the other records in the same save.
    ''' </summary>
    Private Sub ExecuteInsert(ByVal cn As SqlConnection, ByVal parent As AST)
        Using cmd As SqlCommand = DataPortalExtensions.CreateSQLCommand(cn)
            cmd.CommandType = CommandType.StoredProcedure
            ' Insert and update both use this procedure and send the same parameters.
            cmd.CommandText = "velvatix_AS_InsertUpdate"
            AddInsertParameters(cmd, parent)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Adds 31 parameters: the parent's database name, the two key parts, nine slots of item code,
    ''' location and quantity, then subtotals. AddWithValue infers SQL types from the values, so
    ''' Int16 becomes smallint and Decimal becomes decimal.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlCommand, ByVal parent As AST)

        ' The name comes from the parent's _DTB, not this record's own field, so every child in
        ' one save targets the parent's database.
        cm.Parameters.AddWithValue("@SUN_DB", parent._DTB)

        cm.Parameters.AddWithValue("@ITEM_CODE", _itemCode)

        cm.Parameters.AddWithValue("@PAGE", _page)

        cm.Parameters.AddWithValue("@ITEM_CODE_L1", _itemCodeL1)

        cm.Parameters.AddWithValue("@LOCATION_L1", _locationL1)

        cm.Parameters.AddWithValue("@QUANTITY_L1", _quantityL1)

        cm.Parameters.AddWithValue("@ITEM_CODE_L2", _itemCodeL2)

        cm.Parameters.AddWithValue("@LOCATION_L2", _locationL2)

        cm.Parameters.AddWithValue("@QUANTITY_L2", _quantityL2)

        cm.Parameters.AddWithValue("@ITEM_CODE_L3", _itemCodeL3)

        cm.Parameters.AddWithValue("@LOCATION_L3", _locationL3)

        cm.Parameters.AddWithValue("@QUANTITY_L3", _quantityL3)

        cm.Parameters.AddWithValue("@ITEM_CODE_L4", _itemCodeL4)

        cm.Parameters.AddWithValue("@LOCATION_L4", _locationL4)

        cm.Parameters.AddWithValue("@QUANTITY_L4", _quantityL4)

        cm.Parameters.AddWithValue("@ITEM_CODE_L5", _itemCodeL5)

        cm.Parameters.AddWithValue("@LOCATION_L5", _locationL5)

        cm.Parameters.AddWithValue("@QUANTITY_L5", _quantityL5)

        cm.Parameters.AddWithValue("@ITEM_CODE_L6", _itemCodeL6)

        cm.Parameters.AddWithValue("@LOCATION_L6", _locationL6)

        cm.Parameters.AddWithValue("@QUANTITY_L6", _quantityL6)

        cm.Parameters.AddWithValue("@ITEM_CODE_L7", _itemCodeL7)

        cm.Parameters.AddWithValue("@LOCATION_L7", _locationL7)

        cm.Parameters.AddWithValue("@QUANTITY_L7", _quantityL7)

        cm.Parameters.AddWithValue("@ITEM_CODE_L8", _itemCodeL8)

        cm.Parameters.AddWithValue("@LOCATION_L8", _locationL8)

        cm.Parameters.AddWithValue("@QUANTITY_L8", _quantityL8)

        cm.Parameters.AddWithValue("@ITEM_CODE_L9", _itemCodeL9)

        cm.Parameters.AddWithValue("@LOCATION_L9", _locationL9)

        cm.Parameters.AddWithValue("@QUANTITY_L9", _quantityL9)

        cm.Parameters.AddWithValue("@SUB_TOTALS", _subTotals)

    End Sub

    ''' <summary>
    ''' Saves an existing record through the same procedure as Insert. The dirty checks skip
    ''' unchanged records, and MarkOld afterwards clears the dirty flag.
    ''' </summary>
    Friend Sub Update(ByVal cn As SqlConnection, ByVal parent As AST)

        If Not Me.IsDirty Then Exit Sub

        If Not MyBase.IsDirty Then Exit Sub

        ExecuteUpdate(cn, parent)

        MarkOld()
    End Sub

    ''' <summary>
    ''' Sends the same procedure and parameters as ExecuteInsert. Insert and update differ only in
    ''' the state checks and flags around the call.
    ''' </summary>
    Private Sub ExecuteUpdate(ByVal cn As SqlConnection, ByVal parent As AST)
        Using cmd As SqlCommand = DataPortalExtensions.CreateSQLCommand(cn)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "velvatix_AS_InsertUpdate"
            AddInsertParameters(cmd, parent)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Deletes a removed record. CSLA's deletion marking makes the object dirty, so a removed
    ''' record normally passes the first check. A record that was never saved has no row and is
    ''' skipped.
    ''' </summary>
    Friend Sub DeleteSelf(ByVal cn As SqlConnection, ByVal parent As AST)

        ' if we're not dirty then don't update the database
        If Not Me.IsDirty Then Exit Sub

        ' if we're new then don't update the database
        If Me.IsNew Then Exit Sub

        ExecuteDelete(cn, parent)
        ' After the row is gone, MarkNew makes the object new again, so saving it again would
        ' insert it.
        MarkNew()
    End Sub

    ''' <summary>
    ''' Deletes by the database name, item code and page only. The line slots and subtotals are not
    ''' sent.
    ''' </summary>
    Private Sub ExecuteDelete(ByVal cn As SqlConnection, ByVal parent As AST)
        Using cmd As SqlCommand = DataPortalExtensions.CreateSQLCommand(cn)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "velvatix_AS_Delete"
            cmd.Parameters.AddWithValue("@SUN_DB", parent._DTB)
            cmd.Parameters.AddWithValue("@ITEM_CODE", _itemCode)
            cmd.Parameters.AddWithValue("@PAGE", _page)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

#End Region

End Class

''' <summary>
''' Collection of ASTC records. Both constructors mark it as a child, so only its parent loads it
''' and saves it, through Fetch and Update.
''' </summary>
<Serializable()> _
Public Class ASTCList
    Inherits BusinessListBase(Of ASTCList, ASTC)

#Region "factory"
    ''' <summary>
    ''' Empty list for a parent whose records are not loaded from the database.
    ''' </summary>
    Friend Shared Function NewASTCList() As ASTCList

        Return New ASTCList
    End Function

    ''' <summary>
    ''' Loads a list from all remaining rows of the reader.
    ''' </summary>
    Friend Shared Function GetASTCList(ByVal dr As SafeDataReader) As ASTCList

        Return New ASTCList(dr)
    End Function

#End Region

#Region "Constructors"

    Private Sub New()
        MarkAsChild()
    End Sub


    Private Sub New(ByVal dr As SafeDataReader)
        MarkAsChild()
        Fetch(dr)
    End Sub

#End Region

#Region "Data Access "

    ''' <summary>
    ''' Turns off list change events while loading so bound controls are not notified once per row,
    ''' then turns them back on.
    ''' </summary>
    Private Sub Fetch(ByVal dr As SafeDataReader)

        Me.RaiseListChangedEvents = False
        While dr.Read()
            ' Each row becomes one record marked as old, so a fresh list has nothing to save.
            Me.Add(ASTC.GetASTC(dr))
        End While
        Me.RaiseListChangedEvents = True
    End Sub


    ''' <summary>
    ''' Saves the whole list in one pass on the parent's connection, passing the parent on to each
    ''' record for its database name.
    ''' </summary>
    Friend Sub Update(ByVal cn As SqlConnection, ByVal parent As AST)
        Me.RaiseListChangedEvents = False

        ' Removed records are deleted first. A key that is removed and re-added in the same edit
        ' therefore ends up as the newly saved row.
        For Each obj As ASTC In DeletedList
            obj.DeleteSelf(cn, parent)
        Next
        ' Clearing after the loop stops deleted records from being deleted again on the next save.
        ' An exception inside the loop skips this Clear.
        Me.DeletedList.Clear()

        For Each obj As ASTC In Me
            ' IsNew chooses between Insert and Update. Both then skip records that are not dirty.
            If obj.IsNew Then
                obj.Insert(cn, parent)
            Else
                obj.Update(cn, parent)
            End If
        Next
        ' Reached only when every save above completes. An exception leaves list change events
        ' turned off.
        Me.RaiseListChangedEvents = True
    End Sub


#End Region

End Class
End Namespace

Imports System.Data.SqlClient
Imports velvatix.Helper.Context

Namespace DM
    ''' <summary>
    ''' One row of velvatix_DOCLINK: the document DOC_ID linked to a reference such as "CA#1000".
    ''' Saved on its own, or as a child of DOLs through Insert, Update and DeleteSelf.
    ''' </summary>
    <Serializable()> Public Class DOL
        Inherits Csla.BusinessBase(Of DOL)

        ''' <summary>
        ''' Taken from the current business unit when the object is constructed, never from a row.
        ''' Fetch, Update and DeleteSelf filter on it and Insert writes it, so a link keeps the unit
        ''' that was current when it was built.
        ''' </summary>
        Private _DTB As String = velvatixContext.CurrentBECode
        ''' <summary>
        ''' Zero until FetchObject reads a row or Insert stores the identity value, so every unsaved
        ''' link reports 0 from Id and GetIdValue.
        ''' </summary>
        Private _id As Integer
        ''' <summary>
        ''' Friend, so code elsewhere in the assembly can set the document directly; such writes
        ''' skip the DocId setter and so do not mark the link dirty.
        ''' </summary>
        Friend _docId As Integer
        Private _transType As String = String.Empty
        Private _reference As String = String.Empty
        Private _title As String = String.Empty
        Private _keywords As String = String.Empty
        Private _comments As String = String.Empty
        ''' <summary>
        ''' Ten analysis values; index i is read from and written to column ANAL_Di, e.g. _anal(3)
        ''' is ANAL_D3. Starting each slot as an empty string keeps SetText's Equals call from
        ''' meeting Nothing.
        ''' </summary>
        Private _anal() As String = {"", "", "", "", "", "", "", "", "", ""}

        ''' <summary>
        ''' Marks Id as the primary key and identity field for data-bound designers; the database
        ''' assigns it, hence no setter.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, True)>
        Public ReadOnly Property Id As Integer
            Get
                Return _id
            End Get
        End Property

        Public Property DocId As Integer
            Get
                Return _docId
            End Get
            Set(value As Integer)
                If _docId <> value Then
                    _docId = value
                    PropertyHasChanged("DocId")
                End If
            End Set
        End Property

        Public Property TransType As String
            Get
                Return _transType
            End Get
            Set(value As String)
                SetText(_transType, value, "TransType")
            End Set
        End Property

        Public Property Reference As String
            Get
                Return _reference
            End Get
            Set(value As String)
                SetText(_reference, value, "Reference")
            End Set
        End Property

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                SetText(_title, value, "Title")
            End Set
        End Property

        Public Property Keywords As String
            Get
                Return _keywords
            End Get
            Set(value As String)
                SetText(_keywords, value, "Keywords")
            End Set
        End Property

        Public Property Comments As String
            Get
                Return _comments
            End Get
            Set(value As String)
                SetText(_comments, value, "Comments")
            End Set
        End Property

        ''' <summary>
        ''' AnalD0 to AnalD9 each front one slot of _anal, the digit in the name being the array
        ''' index.
        ''' </summary>
        Public Property AnalD0 As String
            Get
                Return _anal(0)
            End Get
            Set(value As String)
                SetText(_anal(0), value, "AnalD0")
            End Set
        End Property

        Public Property AnalD1 As String
            Get
                Return _anal(1)
            End Get
            Set(value As String)
                SetText(_anal(1), value, "AnalD1")
            End Set
        End Property

        Public Property AnalD2 As String
            Get
                Return _anal(2)
            End Get
            Set(value As String)
                SetText(_anal(2), value, "AnalD2")
            End Set
        End Property

        Public Property AnalD3 As String
            Get
                Return _anal(3)
            End Get
            Set(value As String)
                SetText(_anal(3), value, "AnalD3")
            End Set
        End Property

        Public Property AnalD4 As String
            Get
                Return _anal(4)
            End Get
            Set(value As String)
                SetText(_anal(4), value, "AnalD4")
            End Set
        End Property

        Public Property AnalD5 As String
            Get
                Return _anal(5)
            End Get
            Set(value As String)
                SetText(_anal(5), value, "AnalD5")
            End Set
        End Property

        Public Property AnalD6 As String
            Get
                Return _anal(6)
            End Get
            Set(value As String)
                SetText(_anal(6), value, "AnalD6")
            End Set
        End Property

        Public Property AnalD7 As String
            Get
                Return _anal(7)
            End Get
            Set(value As String)
                SetText(_anal(7), value, "AnalD7")
            End Set
        End Property

        Public Property AnalD8 As String
            Get
                Return _anal(8)
            End Get
            Set(value As String)
                SetText(_anal(8), value, "AnalD8")
            End Set
        End Property

        Public Property AnalD9 As String
            Get
                Return _anal(9)
            End Get
            Set(value As String)
                SetText(_anal(9), value, "AnalD9")
            End Set
        End Property

        ''' <summary>The link table has no group column; links are grouped for access by their transaction type.</summary>
        Public ReadOnly Property DataAccessGroup As String
            Get
                Return _transType
            End Get
        End Property

        ''' <summary>
        ''' Shared by every text setter; ByRef lets it write the backing field or an _anal element
        ''' in place. Nothing becomes an empty string, so values and SQL parameters are never null,
        ''' and the comparison is ordinal and case-sensitive, so "abc" to "ABC" counts as a change.
        ''' </summary>
        Private Sub SetText(ByRef field As String, value As String, name As String)
            If value Is Nothing Then value = String.Empty
            If Not field.Equals(value) Then
                field = value
                PropertyHasChanged(name)
            End If
        End Sub

        Protected Overrides Function GetIdValue() As Object
            Return _id
        End Function

        ''' <summary>
        ''' Exposes the protected MarkOld so callers can flag a link as already stored, making its
        ''' next save run Update instead of Insert.
        ''' </summary>
        Public Sub MarkAsOld()
            MarkOld()
        End Sub

        ''' <summary>Path of the linked document (velvatix_DOC.URL); empty when there is none.</summary>
        Public Function GetDocURL() As String
            ' Opens its own connection on each call and looks the document up by ID only, without
            ' the business unit filter the link queries use; surrounding spaces are trimmed from
            ' the path.
            Using ctx = ConnectionManager.GetManager
                Using cm = ctx.Connection.CreateSQLCommand
                    cm.CommandText = "SELECT URL FROM velvatix_DOC WHERE ID=@ID"
                    cm.Parameters.AddWithValue("@ID", _docId)
                    Return DNz(cm.ExecuteScalar, String.Empty).Trim
                End Using
            End Using
        End Function

#Region " Factory Methods "
        Private Sub New()
        End Sub

        ''' <summary>A new link; with isRoot False it is a child of DOLs.</summary>
        Public Shared Function NewDOL(Optional ByVal isRoot As Boolean = True) As DOL
            Dim result As New DOL
            ' MarkAsChild must run before any edit; a child cannot be saved on its own and is
            ' written through the Friend methods below.
            If Not isRoot Then result.MarkAsChild()
            Return result
        End Function

        Public Shared Function GetDOL(ByVal id As Integer) As DOL
            Return Csla.DataPortal.Fetch(Of DOL)(New Criteria(id))
        End Function

        ''' <summary>A child of DOLs from a row holding the velvatix_DOCLINK columns.</summary>
        Friend Shared Function GetDOL(ByVal dr As Csla.Data.SafeDataReader) As DOL
            ' Marked as a child before loading; the reader must already be positioned on a row,
            ' since FetchObject reads without calling Read.
            Dim result As New DOL
            result.MarkAsChild()
            result.FetchObject(dr)
            Return result
        End Function
#End Region

#Region " Data Access "
        ''' <summary>
        ''' Serializable so it can cross the data portal with the fetch request.
        ''' </summary>
        <Serializable()> Private Class Criteria
            Public _id As Integer
            Public Sub New(ByVal id As Integer)
                _id = id
            End Sub
        End Class

        ''' <summary>An unknown id leaves an empty link (no document, empty URL).</summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using ctx = ConnectionManager.GetManager
                Using cm = ctx.Connection.CreateSQLCommand
                    ' Filtering on DTB as well means an ID that belongs to another business unit
                    ' finds no row.
                    cm.CommandText = "SELECT * FROM velvatix_DOCLINK WHERE DTB=@DTB AND ID=@ID"
                    cm.Parameters.AddWithValue("@DTB", _DTB)
                    cm.Parameters.AddWithValue("@ID", criteria._id)
                    Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader)
                        ' Only the first row is read; with none, every field keeps its initial
                        ' value.
                        If dr.Read Then FetchObject(dr)
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Assigns the fields directly rather than through the setters, so loading raises no change
        ''' notifications. SafeDataReader returns an empty string for a null text column and 0 for a
        ''' null number, so Trim never meets Nothing.
        ''' </summary>
        Private Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)
            _id = dr.GetInt32("ID")
            _docId = dr.GetInt32("DOC_ID")
            _transType = dr.GetString("TRANS_TYPE").Trim
            _reference = dr.GetString("REFERENCE").Trim
            For i As Integer = 0 To 9
                _anal(i) = dr.GetString("ANAL_D" & i).Trim
            Next
            _title = dr.GetString("TITLE").Trim
            _keywords = dr.GetString("KEYWORDS").Trim
            _comments = dr.GetString("COMMENTS").Trim
        End Sub

        ''' <summary>
        ''' A root save opens its own connection and delegates to the same Friend method a parent
        ''' would call.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()
            Using ctx = ConnectionManager.GetManager
                Insert(ctx.Connection)
            End Using
        End Sub

        Protected Overrides Sub DataPortal_Update()
            Using ctx = ConnectionManager.GetManager
                Update(ctx.Connection)
            End Using
        End Sub

        Protected Overrides Sub DataPortal_DeleteSelf()
            Using ctx = ConnectionManager.GetManager
                DeleteSelf(ctx.Connection)
            End Using
        End Sub

        Private Sub AddParameters(ByVal cm As SqlCommand)
            cm.Parameters.AddWithValue("@DTB", _DTB)
            cm.Parameters.AddWithValue("@DOC_ID", _docId)
            cm.Parameters.AddWithValue("@TRANS_TYPE", _transType)
            cm.Parameters.AddWithValue("@REFERENCE", _reference)
            For i As Integer = 0 To 9
                cm.Parameters.AddWithValue("@ANAL_D" & i, _anal(i))
            Next
            cm.Parameters.AddWithValue("@TITLE", _title)
            cm.Parameters.AddWithValue("@KEYWORDS", _keywords)
            cm.Parameters.AddWithValue("@COMMENTS", _comments)
            cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate)
            cm.Parameters.AddWithValue("@UPDATED_BY", velvatixContext.CurrentUserCode)
        End Sub

        ''' <summary>
        ''' Parameter names are derived from this list by prefixing "@", so each entry must match a
        ''' name added in AddParameters. DTB and ID stay out: DTB is written separately on insert
        ''' and only filters on update, and ID is an identity column.
        ''' </summary>
        Private Const Columns As String = "DOC_ID,TRANS_TYPE,REFERENCE,ANAL_D0,ANAL_D1,ANAL_D2,ANAL_D3,ANAL_D4,ANAL_D5,ANAL_D6,ANAL_D7,ANAL_D8,ANAL_D9,TITLE,KEYWORDS,COMMENTS,UPDATED,UPDATED_BY"

        ''' <summary>The new ID comes from the identity column.</summary>
        Friend Sub Insert(ByVal cn As SqlConnection)
            Using cm = cn.CreateSQLCommand
                ' For "DOC_ID,TRANS_TYPE" the Replace gives "DOC_ID,@TRANS_TYPE" and the format's
                ' "@{1}" adds the leading "@", giving "@DOC_ID,@TRANS_TYPE". SCOPE_IDENTITY in the
                ' same batch returns the ID created in this scope.
                cm.CommandText = String.Format("INSERT INTO velvatix_DOCLINK (DTB,{0}) VALUES (@DTB,@{1}); SELECT CAST(SCOPE_IDENTITY() AS int)", Columns, Columns.Replace(",", ",@"))
                AddParameters(cm)
                _id = CInt(cm.ExecuteScalar)
            End Using
            ' Clears the new and dirty flags so the next save of this object runs Update.
            MarkOld()
        End Sub

        Friend Sub Update(ByVal cn As SqlConnection)
            If Not IsDirty Then Return
            Using cm = cn.CreateSQLCommand
                ' Builds "DOC_ID=@DOC_ID,TRANS_TYPE=@TRANS_TYPE,..." from the same list, so an
                ' update never changes DTB or ID.
                cm.CommandText = "UPDATE velvatix_DOCLINK SET " & String.Join(",", Columns.Split(","c).Select(Function(c) c & "=@" & c)) & " WHERE DTB=@DTB AND ID=@ID"
                AddParameters(cm)
                cm.Parameters.AddWithValue("@ID", _id)
                cm.ExecuteNonQuery()
            End Using
            MarkOld()
        End Sub

        Friend Sub DeleteSelf(ByVal cn As SqlConnection)
            ' A link that was never inserted has no row to delete.
            If Not IsNew Then
                Using cm = cn.CreateSQLCommand
                    cm.CommandText = "DELETE FROM velvatix_DOCLINK WHERE DTB=@DTB AND ID=@ID"
                    cm.Parameters.AddWithValue("@DTB", _DTB)
                    cm.Parameters.AddWithValue("@ID", _id)
                    cm.ExecuteNonQuery()
                End Using
            End If
            ' Flags the object as new again, so saving it later inserts a fresh row and gets a new
            ' ID.
            MarkNew()
        End Sub
#End Region
    End Class
End Namespace

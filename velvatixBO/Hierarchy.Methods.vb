' Persists a Hierarchy business object to SQL Server through the CSLA data portal and exposes it
' to the application's helper interfaces. Save checks dirty and savable state, clears the
' HierarchyInfoList cache and hands off to the portal, which then calls the create, fetch, insert,
' update or delete method here. Once a portal call finishes on the server, the cache is cleared
' again. Every statement names its table by appending the business-entity code held in _DTB to
' velvatix_HIERARCHY, so an object reads and writes the table of the code it was built under.
' Insert and update share the _InsertUpdate stored procedure and the same parameter set; they
' differ only in that insert first assigns the next H_ID.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.BO.DataAccess

Partial Public Class Hierarchy
#Region " Save Override "
      ''' <summary>
      ''' Refuses to save an unchanged or invalid object by throwing a ValidationException that
      ''' carries a resource text, so the portal is only reached with real edits that pass the
      ''' rules.
      ''' </summary>
      Public Overrides Function Save() As Hierarchy

          ' if we're not dirty then don't update the database
          If Not IsDirty Then
              Throw New Validation.ValidationException _
                  (ResStr("NOTDIRTY"))
          End If

          ' if we're not valid, then don't let's update the database
          If Not IsSavable Then
              Throw New Validation.ValidationException _
                 (String.Format(ResStr("INVALID"), ResStr("Hierarchy")))
          End If

          ' ApplyEdit commits any pending edit level before the save. The HierarchyInfoList cache
          ' is dropped here so readers on this side reload after the change.
          ApplyEdit()
          HierarchyInfoList.InvalidateCache()

          ' save the object to the database
          Return MyBase.Save()

      End Function
#End Region

#Region " Clone "
  ''' <summary>
  ''' Produces an unsaved copy. The clone gets id 0, held as the text "0", and is marked new, so
  ''' saving it goes through DataPortal_Insert, which replaces that id with the next free one.
  ''' </summary>
  Public Function CloneHierarchy(ByVal pHId As String) As Hierarchy
    Dim boCopy As Hierarchy = Clone()
    boCopy._hId = 0
    boCopy.MarkNew()
    boCopy.ApplyEdit()
    Return boCopy
  End Function

      ''' <summary>
      ''' Always clones with id 0; the real id is only decided when the copy is inserted.
      ''' </summary>
      Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
          Return CloneHierarchy(0)
      End Function

#End Region

#Region "Data Access Methods - Ansync "

#Region " Create "

      ''' <summary>
      ''' RunLocal keeps creation on the calling side with no database access. The id comes from the
      ''' criteria, and the rules are checked at once so a new object shows its broken rules before
      ''' any edit.
      ''' </summary>
      <RunLocal()> _
      Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)

          _hId = criteria._hId

          ValidationRules.CheckRules()

      End Sub


#End Region

#Region " Fetch "
      ''' <summary>
      ''' Reads the single row whose H_ID matches the criteria id after ToInteger, with the id
      ''' written into the SQL text between quotes. When no row matches, the fields keep their
      ''' defaults and the object is not marked old.
      ''' </summary>
      Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)

          Using cn As ConnectionManager = ConnectionManager.GetManager
              Using vCM As SqlCommand = cn.Connection.CreateSQLCommand
                  ' XElement.Value joins the pieces into one text, so with a code such as 01 in
                  ' _DTB the table becomes velvatix_HIERARCHY01. Trim then drops the trailing
                  ' space.
                  vCM.CommandText = _
                      New XElement("SqlText",
                                   "SELECT * FROM velvatix_HIERARCHY",
                                   _DTB,
                                   " WHERE H_ID= '",
                                   criteria._hId.ToInteger,
                                   "' ").Value.Trim

                  Using dr As New SafeDataReader(vCM.ExecuteReader)
                      If dr.Read Then
                          FetchObject(dr)
                          ' MarkOld makes a later Save go to DataPortal_Update instead of
                          ' DataPortal_Insert.
                          MarkOld()
                      End If
                  End Using
              End Using
    End Using

      End Sub

      ''' <summary>
      ''' Copies one row into the fields, so the reader must already be positioned on a row.
      ''' Trailing blanks are cut from every text column. The integer H_ID and PARENT_ID become text
      ''' because their fields are strings.
      ''' </summary>
      Private Sub FetchObject(ByVal dr As SafeDataReader)


          _hId = dr.GetInt32("H_ID")
          _parentId = dr.GetInt32("PARENT_ID")
          _hCode = dr.GetString("H_CODE").TrimEnd
          _descriptn = dr.GetString("DESCRIPTN").TrimEnd
          _dataType = dr.GetString("DATA_TYPE").TrimEnd
          _dataId = dr.GetString("DATA_ID").TrimEnd
          _filterRule = dr.GetString("FILTER_RULE").TrimEnd
          _hType = dr.GetString("H_TYPE").TrimEnd
          _hNc0 = dr.GetString("H_NC0").TrimEnd
          _hNc1 = dr.GetString("H_NC1").TrimEnd
          _hNc2 = dr.GetString("H_NC2").TrimEnd
          _hNc3 = dr.GetString("H_NC3").TrimEnd
          _hNc4 = dr.GetString("H_NC4").TrimEnd
          _hNc5 = dr.GetString("H_NC5").TrimEnd
          _hNc6 = dr.GetString("H_NC6").TrimEnd
          _hNc7 = dr.GetString("H_NC7").TrimEnd
          _hNc8 = dr.GetString("H_NC8").TrimEnd
          _hNc9 = dr.GetString("H_NC9").TrimEnd
          _value1 = dr.GetDecimal("VALUE_1")
          _value2 = dr.GetDecimal("VALUE_2")
          _value3 = dr.GetDecimal("VALUE_3")
          _value4 = dr.GetDecimal("VALUE_4")
          _value5 = dr.GetDecimal("VALUE_5")
          _updated = dr.GetInt32("UPDATED")
          _updatedBy = dr.GetString("UPDATED_BY").TrimEnd

      End Sub
#End Region

#Region "DataPortal_Insert, Update & DeleteSelf"
      ''' <summary>
      ''' Shared by all instances, so inserts made in this process run one at a time.
      ''' </summary>
      Private Shared _lockObj As New Object()

      ''' <summary>
      ''' Takes the highest H_ID in the table, adds one and then writes through the stored
      ''' procedure, all inside the lock so two inserts here cannot read the same maximum. For
      ''' example, MAX 41 gives H_ID 42; when DNz yields its 0 fallback for an empty table, the
      ''' first row gets 1.
      ''' </summary>
      Protected Overrides Sub DataPortal_Insert()

          SyncLock _lockObj

              Dim numstr As String
              Using cn As ConnectionManager = ConnectionManager.GetManager
                  Using vCM As SqlCommand = cn.Connection.CreateSQLCommand
                      vCM.CommandType = CommandType.Text
                      vCM.CommandText =
                          New XElement("SqlText",
                                       "SELECT MAX(H_ID) FROM velvatix_HIERARCHY",
                                       _DTB).Value.Trim

                      numstr = StrUtilities.DNz(vCM.ExecuteScalar, 0)
                      ' VB adds the text and the number numerically and stores the sum back in the
                      ' field as text.
                      _hId = numstr + 1

                  End Using
                  Using vSP As SqlCommand = cn.Connection.CreateSQLCommand
                      vSP.CommandType = CommandType.StoredProcedure
                      ' The procedure name joins the table name, _DTB and the _InsertUpdate
                      ' suffix, for example velvatix_HIERARCHY01_InsertUpdate.
                      vSP.CommandText = _
                            New XElement("script",
                                         "velvatix_HIERARCHY",
                                         _DTB,
                                         "_InsertUpdate").Value
                      AddInsertParameters(vSP)
                      vSP.ExecuteNonQuery()
                  End Using
              End Using ' ConnectionManager
    End SyncLock
  End Sub

  ''' <summary>
  ''' Used by both insert and update, so the two send the same parameter set. Text values are
  ''' trimmed. DataType and DataId are read through their properties, so an attached data item
  ''' supplies its schema name and its ToString in place of the stored fields.
  ''' </summary>
  Private Sub AddInsertParameters(ByVal cm As SqlCommand)

    cm.Parameters.AddWithValue("@H_ID", _hId.Trim)
    cm.Parameters.AddWithValue("@PARENT_ID", _parentId.Trim)
    cm.Parameters.AddWithValue("@H_CODE", _hCode.Trim)
    cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
    cm.Parameters.AddWithValue("@DATA_TYPE", DataType.Trim)
    cm.Parameters.AddWithValue("@DATA_ID", DataId.Trim)
    cm.Parameters.AddWithValue("@FILTER_RULE", _filterRule.Trim)
    cm.Parameters.AddWithValue("@H_TYPE", _hType.Trim)
    cm.Parameters.AddWithValue("@H_NC0", _hNc0.Trim)
    cm.Parameters.AddWithValue("@H_NC1", _hNc1.Trim)
    cm.Parameters.AddWithValue("@H_NC2", _hNc2.Trim)
    cm.Parameters.AddWithValue("@H_NC3", _hNc3.Trim)
    cm.Parameters.AddWithValue("@H_NC4", _hNc4.Trim)
    cm.Parameters.AddWithValue("@H_NC5", _hNc5.Trim)
    cm.Parameters.AddWithValue("@H_NC6", _hNc6.Trim)
    cm.Parameters.AddWithValue("@H_NC7", _hNc7.Trim)
    cm.Parameters.AddWithValue("@H_NC8", _hNc8.Trim)
    cm.Parameters.AddWithValue("@H_NC9", _hNc9.Trim)
    cm.Parameters.AddWithValue("@VALUE_1", _value1)
    cm.Parameters.AddWithValue("@VALUE_2", _value2)
    cm.Parameters.AddWithValue("@VALUE_3", _value3)
    cm.Parameters.AddWithValue("@VALUE_4", _value4)
    cm.Parameters.AddWithValue("@VALUE_5", _value5)
    cm.Parameters.AddWithValue("@UPDATED", _updated)
    cm.Parameters.AddWithValue("@UPDATED_BY", _updatedBy.Trim)

  End Sub

  ''' <summary>
  ''' Sends the same procedure and parameters as insert but keeps the current H_ID instead of taking
  ''' a new one.
  ''' </summary>
  Protected Overrides Sub DataPortal_Update()

    Using cn As ConnectionManager = ConnectionManager.GetManager
      Using vSP As SqlCommand = cn.Connection.CreateSQLCommand
        vSP.CommandType = CommandType.StoredProcedure
        vSP.CommandText = _
                          New XElement("script",
                                       "velvatix_HIERARCHY",
                                       _DTB,
                                       "_InsertUpdate").Value
        AddInsertParameters(vSP)
        vSP.ExecuteNonQuery()
      End Using
    End Using 'ConnectionManager
  End Sub

  ''' <summary>
  ''' Deletes by this object's own id, through the same path as a delete by criteria.
  ''' </summary>
  Protected Overrides Sub DataPortal_DeleteSelf()

    DataPortal_Delete(New Criteria(_hId))

  End Sub

      ''' <summary>
      ''' Removes the row whose H_ID matches the criteria id; the SQL text is built the same way as
      ''' the fetch text.
      ''' </summary>
      Private Sub DataPortal_Delete(ByVal criteria As Criteria)

          Using cn As ConnectionManager = ConnectionManager.GetManager
              Using vCM As SqlCommand = cn.Connection.CreateSQLCommand
                  vCM.CommandText = _
                      New XElement("SqlText",
                                   "DELETE velvatix_HIERARCHY",
                                   _DTB,
                                   " WHERE H_ID= '",
                                   criteria._hId.ToInteger,
                                   "' ").Value.Trim
                  vCM.ExecuteNonQuery()
              End Using
    End Using ' ConnectionManager

      End Sub

#End Region

#End Region

#Region " Data Access Methods - Sync "


      ''' <summary>
      ''' Runs the delete on the caller's connection and uses no ConnectionManager. Opening and
      ''' closing that connection, and any transaction on it, are left to the caller.
      ''' </summary>
      Friend Overloads Sub DeleteSelf(ByVal cn As SqlConnection)
          Using vCM = cn.CreateSQLCommand
              vCM.CommandText =
                  New XElement("SqlText",
                               "DELETE velvatix_HIERARCHY",
                               _DTB,
                               " WHERE H_ID= '",
                               _hId.ToInteger,
                               "' ").Value.Trim
              vCM.ExecuteNonQuery()
          End Using
      End Sub

      ''' <summary>
      ''' Clears the HierarchyInfoList cache after every portal call that ran on the server, so
      ''' server-side lists do not keep rows from before a save or delete.
      ''' </summary>
      Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
          If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
              HierarchyInfoList.InvalidateCache()
          End If

      End Sub

      ''' <summary>
      ''' Builds an object from a reader row that a list has already positioned, without going
      ''' through the portal. It marks the object old so that saving it updates rather than inserts.
      ''' Rules are checked unless the caller suppresses them.
      ''' </summary>
      Friend Overloads Shared Function GetHierarchy(ByVal dr As SafeDataReader, Optional ByVal SuppressValidation As Boolean = False) As Hierarchy
          Dim vNewObj As New Hierarchy(dr, SuppressValidation)
          If Not SuppressValidation Then
              vNewObj.ValidationRules.CheckRules()
          End If
          vNewObj.MarkOld()
          Return vNewObj
      End Function

      ''' <summary>
      ''' _DTB is set before FetchObject so the object is tied to the current business-entity code.
      ''' </summary>
      Private Sub New(ByVal dr As SafeDataReader, Optional ByVal SuppressValidation As Boolean = False)
          _DTB = Context.velvatixContext.CurrentBECode
          FetchObject(dr)
      End Sub

#End Region

#Region " Exists "
  ''' <summary>
  ''' Answers from HierarchyInfoList.ContainsCode rather than by querying the table.
  ''' </summary>
  Public Shared Function Exists(ByVal pHId As String) As Boolean

    Return HierarchyInfoList.ContainsCode(pHId)

  End Function
#End Region

#Region " KeyDuplicated "
  ''' <summary>
  ''' Counts the rows that have this id in the current code's table by a direct query; any count
  ''' above zero means the key is already taken.
  ''' </summary>
  Public Shared Function KeyDuplicated(ByVal pHId As String) As Boolean

    Dim cmd As String = New XElement("SqlText",
                                     "SELECT COUNT(*) FROM velvatix_HIERARCHY",
                                     Context.velvatixContext.CurrentBECode,
                                     "  WHERE H_ID= ", pHId.ToInteger).Value.Trim

    Return SQLCommander.GetScalarInteger(cmd, "") > 0

  End Function
#End Region

#Region " Interface "
      Public Function getBO1(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
          Return GetBO(id)
      End Function

      Public Function myCommands() As String() _
          Implements velvatix.Helper.ICMSReferenceObject.myCommands
          Return StandardReferenceCommands()
      End Function

      Public Function myFullName() As String _
          Implements velvatix.Helper.ICMSReferenceObject.myFullName
          Return GetType(Hierarchy).ToString
      End Function

      Public Function myName() As String _
        Implements velvatix.Helper.ICMSReferenceObject.myName
          Return GetType(Hierarchy).ToString.Leaf
      End Function

      Public Function myQueryList() As System.Collections.IList _
      Implements Helper.ICMSReferenceObject.myQueryList
          Return HierarchyInfoList.GetHierarchyInfoList
      End Function

      ''' <summary>
      ''' Joins the transaction type and HCode with a # between them.
      ''' </summary>
      Public Function Get_DOL_Reference() As String _
          Implements IDocLink.Get_DOL_Reference
          Return String.Format("{0}#{1}", Get_TransType(), _hCode)
      End Function

      Public Function Get_TransType() As String _
          Implements IDocLink.Get_TransType
          Return String.Format(Me.GetType.ToString.Leaf)
      End Function
#End Region

      Public Shared Sub TransferIn(ByVal fileName As String, ByVal HCode As String)

      End Sub

  End Class

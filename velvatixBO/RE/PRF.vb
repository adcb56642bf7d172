' Holds one feature line of a property: an identity (AutoId), the owning PropertyId, a FeatureId,
' a FeatureType and a description. Rows are read from the velvatix_REM_PROPERTY_FEATURE data row
' type and written back over an open SqlConnection, with the list class driving Insert, Update and
' DeleteSelf. Each instance captures the current DTB and SITE codes from velvatixContext when it
' is built, and those two codes lead every write and delete it issues. Validation rules come from
' the field schema, and the IInfo members expose the line as a code and description lookup.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Validation
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.ContextManagerData

Namespace RE


    <Serializable> _
    Public Class PRF
        Inherits BusinessBase(Of PRF)
        Implements System.IComparable
        Implements IInfo

#Region " Business Methods "

        ''' <summary>
        ''' Set once from velvatixContext in either constructor; sent as the first key column on
        ''' insert and delete.
        ''' </summary>
        Private _DTB As String = String.Empty
        Private _SITE As String = String.Empty
        ''' <summary>
        ''' Friend so the owning list can assign the key before saving a new line.
        ''' </summary>
        Friend _autoId As Int32
        ''' <summary>
        ''' Friend so the owning list can copy the parent's PropertyId into each line.
        ''' </summary>
        Friend _propertyId As String = String.Empty
        Private _featureId As String = String.Empty
        Private _featureType As FeatureType
        Private _descriptn As String = String.Empty

#Region " Standard Properties "


        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property AutoId() As Int32
            Get
                Return _autoId
            End Get
        End Property
        Public ReadOnly Property PropertyId() As String
            Get
                Return _propertyId
            End Get
        End Property
        Public Property FeatureId() As String
            Get
                Return _featureId
            End Get
            Set(ByVal value As String)
                ' Passing True makes CanWriteProperty throw when writing is not allowed, so the
                ' setter never changes the field silently.
                CanWriteProperty("FeatureId", True)
                ' Nothing becomes empty, so Equals below is never called on Nothing and the field
                ' is never Nothing.
                If value Is Nothing Then value = String.Empty
                If Not _featureId.Equals(value) Then
                    _featureId = value
                    PropertyHasChanged("FeatureId")
                End If
            End Set
        End Property
        Public Property FeatureType() As FeatureType
            Get
                Return _featureType
            End Get
            Set(ByVal value As FeatureType)
                ' PropertyHasChanged runs only on a real change, so setting the same value leaves
                ' the dirty state alone.
                If Not _featureType.Equals(value) Then
                    _featureType = value
                    PropertyHasChanged("FeatureType")
                End If
            End Set
        End Property
        Public Property Descriptn() As String
            Get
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
#End Region
        ''' <summary>
        ''' The framework identifies the object by AutoId; a line made by NewPRF holds 0 until the
        ''' list derives one during save.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object

            Return _autoId

        End Function
#Region "Comparison"

        ''' <summary>
        ''' Compares the trimmed FeatureId with the argument's ToString, trailing spaces removed and
        ''' Nothing treated as empty; a FeatureId of "GAR " against "GAR" gives 0.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo

            Dim curIDObject As String = If(IDObject Is Nothing, String.Empty, IDObject.ToString.TrimEnd)

            Return _featureId.Trim.CompareTo(curIDObject)

        End Function

#End Region

#End Region

#Region " Validation Rules "

        Private Sub AddSharedCommonRules()


        End Sub

        ''' <summary>
        ''' Builds rules from the PRF field schema with priorities 0, 1 and 2: required text, then
        ''' the field's regex, then LKUInfoList.ContainsLiveCode for fields that
        ''' CATMAPInfoList.ContainsCode reports.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()

            For Each myField As ClassField In ClassSchema(Of PRF)._fieldList
                If myField.Required Then ValidationRules.AddRule(AddressOf CommonRules.StringRequired, myField.FieldName, 0)
                If Not String.IsNullOrEmpty(myField.RegexPattern) Then ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(myField.FieldName, myField.RegexPattern), 1)
                If CATMAPInfoList.ContainsCode(myField.FieldName, Nothing) Then ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, myField.FieldName, 2)
            Next
            MyBase.AddBusinessRules()

        End Sub
#End Region

#Region " Factory Methods "

        Public Shared Function NewPRF(ByVal pFeatureId As String) As PRF
            Return New PRF(pFeatureId)
        End Function
        Friend Shared Function GetPRF(ByVal dr As velvatix_REM_PROPERTY_FEATURE, Optional ByVal SuppressValidation As Boolean = False) As PRF
            Return New PRF(dr, SuppressValidation)
        End Function

        ''' <summary>
        ''' Checking rules right away lets a new line report its broken rules before any edit.
        ''' </summary>
        Private Sub New(ByVal pFeatureId As String)
            ' Require use of factory methods
            _DTB = velvatixContext.CurrentBECode
            _SITE = velvatixContext.MySite
            _featureId = pFeatureId
            ValidationRules.CheckRules()
            MarkAsChild()
        End Sub

        Private Sub New(ByVal dr As velvatix_REM_PROPERTY_FEATURE, Optional ByVal SuppressValidation As Boolean = False)
            ' Require use of factory methods
            _DTB = velvatixContext.CurrentBECode
            _SITE = velvatixContext.MySite
            ' Marked as a child before Fetch, so the object is saved through its parent list.
            MarkAsChild()
            Fetch(dr)
            ' Callers loading many rows can pass True to skip the rule check.
            If Not SuppressValidation Then ValidationRules.CheckRules()
        End Sub

        Friend Sub MarkAsNew()
            MyBase.MarkNew()
        End Sub
        Private Sub Fetch(ByVal dr As velvatix_REM_PROPERTY_FEATURE)
            ' Use FetchObject to load the values from dr into the business object. 
            FetchObject(dr)

            ' After loading, the object is marked old so that IsNew is False and the next save
            ' takes the update path rather than the insert path.
            MarkOld()

        End Sub

        Private Sub FetchObject(ByVal dr As velvatix_REM_PROPERTY_FEATURE)

            _autoId = dr.AUTO_ID
            _propertyId = dr.PROPERTY_ID.TrimEnd
            _featureId = dr.FEATURE_ID.TrimEnd
            ' The trimmed text is cast to the enum, so the column must hold the enum's number; "2
            ' " becomes 2.
            _featureType = CType(dr.FEATURE_TYPE.TrimEnd, FeatureType)
            _descriptn = dr.DESCRIPTN.TrimEnd

        End Sub

        ''' <summary>
        ''' Skips clean objects, then marks the object old so a second save does nothing until it
        ''' changes again.
        ''' </summary>
        Friend Sub Insert(ByVal cn As SqlConnection)
            ' if we're not dirty then don't update the database
            If Not IsDirty Then Exit Sub
            ExecuteInsert(cn)
            MarkOld()
        End Sub
        ''' <summary>
        ''' New and existing lines go through the same stored procedure, because Update calls
        ''' Insert.
        ''' </summary>
        Private Sub ExecuteInsert(ByVal cn As SqlConnection)
            Using cm As SqlCommand = cn.CreateSQLCommand

                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "velvatix_PRF_InsertUpdate"

                AddInsertParameters(cm)
                cm.ExecuteNonQuery()

            End Using
        End Sub

        Private Sub AddInsertParameters(ByVal cm As SqlCommand)
            cm.Parameters.AddWithValue("@DTB", _DTB)
            cm.Parameters.AddWithValue("@SITE", _SITE)
            cm.Parameters.AddWithValue("@AUTO_ID", _autoId)
            cm.Parameters.AddWithValue("@PROPERTY_ID", _propertyId.Trim)
            cm.Parameters.AddWithValue("@FEATURE_ID", _featureId.Trim)
            ' The enum value is passed as is; FetchObject reads it back as its number.
            cm.Parameters.AddWithValue("@FEATURE_TYPE", _featureType)
            cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
        End Sub

        ''' <summary>
        ''' Routes through Insert, which repeats the dirty check before writing.
        ''' </summary>
        Friend Sub Update(ByVal cn As SqlConnection)

            If Not IsDirty Then Exit Sub
            Insert(cn)
            MarkOld()
        End Sub

        Friend Sub DeleteSelf(ByVal cn As SqlConnection)
            ' A new object has no stored row, so there is nothing to delete.
            If IsNew Then Exit Sub
            ' The DTB key is the one captured when the object was built, held in _DTB.
            Dim DBCode As String = _DTB
            Dim cmd As String = <Script>
DELETE FROM velvatix_REM_PROPERTY_FEATURES WHERE DTB=@DTB AND SITE = @SITE 
    AND AUTO_ID = @AUTO_ID</Script>.Value

            Using command As SqlCommand = cn.CreateSQLCommand
                command.CommandType = CommandType.Text
                command.CommandText = cmd.Trim
                command.Parameters.AddWithValue("@DTB", DBCode)
                command.Parameters.AddWithValue("@SITE", _SITE)
                command.Parameters.AddWithValue("@AUTO_ID", _autoId)
                command.ExecuteNonQuery()
            End Using
            ' After the row is removed the object is marked new, so IsNew reports that it has no
            ' stored row.
            MyBase.MarkNew()
        End Sub
        ''' <summary>
        ''' Deletes through LINQ to SQL, matching the instance's own DTB and SITE and the AutoId
        ''' carried in the criteria, then submits in one call.
        ''' </summary>
        Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using cm = ContextManager(Of REDataContext).GetDataContext
                With cm.DataContext
                    Dim y = From _PRF In .velvatix_REM_PROPERTY_FEATUREs
                               Where _PRF.DTB = _DTB AndAlso _PRF.SITE = _SITE AndAlso _PRF.AUTO_ID = criteria._autoId
                    .velvatix_REM_PROPERTY_FEATUREs.DeleteAllOnSubmit(y)
                    .SubmitChanges()

                End With
            End Using
            MarkNew()
        End Sub
#End Region

#Region "Info Interface "
        ''' <summary>
        ''' Code maps to FeatureId and LookUp to PropertyId, so a lookup can find a feature's text
        ''' within a property.
        ''' </summary>
        Public ReadOnly Property Code As String Implements IInfo.Code
            Get
                Return _featureId
            End Get
        End Property

        Public ReadOnly Property Description As String Implements IInfo.Description
            Get
                Return _descriptn
            End Get
        End Property
        Public Sub InvalidateCache()
        End Sub

        Public ReadOnly Property LookUp As String Implements IInfo.LookUp
            Get
                Return _propertyId
            End Get
        End Property

#End Region
        <Serializable> _
        Private Class Criteria
            Public _autoId As Int32
        End Class

        ''' <summary>
        ''' Writes one element per line, with FeatureType as its integer value rather than its name.
        ''' </summary>
        Friend Function ToXMLRow() As XElement
            Return <PRF AutoId=<%= AutoId %>
                       Descriptn=<%= Descriptn %>
                       FeatureId=<%= FeatureId %>
                       FeatureType=<%= CInt(FeatureType) %>
                       PropertyId=<%= PropertyId %>
                   />
        End Function

    End Class

End Namespace

' Holds twenty-one free-text settings for the current business entity, stored together as one
' compressed XML record in a shared reference table. The factory methods go through the CSLA data
' portal with an empty Criteria, because the record key comes from the entity code and two
' constants. Fetch reads the single matching row, decompresses it and copies its attributes into
' the backing fields. Insert and update both rebuild the XML from those fields, compress it and
' send it to the same stored procedure. The property setters mark the object dirty only on a real
' change, and Save depends on that to decide whether there is anything to save.
Imports Csla
Imports Csla.Validation
Imports System.Linq
Imports System.Xml.Linq
Imports velvatix.Helper

Namespace LA

    ''' <summary>
    ''' Parameters Business Object (editable root object).
    ''' </summary>
    <Serializable()> _
    Public Class Parameters
        Inherits BusinessBase(Of Parameters)
        Implements Helper.IGenPartObject

#Region " Contants For the key of the parameters "
        ''' <summary>
        ''' Entity code captured by the constructor; it is the first of the three key columns used
        ''' by both DataPortal_Fetch and DataPortal_Insert.
        ''' </summary>
        Private _DTB As String = String.Empty
        ''' <summary>
        ''' Table code, the second key column. Fetch, Insert and ExistsCommand all match on it.
        ''' </summary>
        Public Const ZPL As String = "PAR"
        ''' <summary>
        ''' Key text, the third key column. The spelling is stored in existing rows, so changing it
        ''' would make Fetch and Exists stop finding them.
        ''' </summary>
        Public Const thekey As String = "LA_Paremeters"
#End Region

#Region " Business Properties and Methods "

#Region " LA_Paremeters "

        ''' <summary>
        ''' None of the parameter fields ever holds Nothing: each starts empty and its setter
        ''' replaces Nothing with an empty string. DataPortal_Insert relies on this, because it
        ''' calls Trim on every field.
        ''' </summary>
        Private _parameter0 As String = String.Empty
        ''' <summary>
        ''' Gets and sets the Parameter0 property.
        ''' </summary>
        Public Property Parameter0() As String
            Get
                Return _parameter0
            End Get
            Set(ByVal value As String)
                ' Turning Nothing into an empty string before the comparison means that assigning
                ' Nothing to an empty property is not a change and does not mark the object dirty.
                If value Is Nothing Then value = String.Empty
                ' String.Equals is ordinal and case-sensitive, so changing "abc" to "ABC" counts
                ' as a change, while assigning the same text again does nothing.
                If Not _parameter0.Equals(value) Then
                    _parameter0 = value
                    ' Marks the object dirty and reruns any validation rules for this property
                    ' name, so the string must match the property name exactly.
                    PropertyHasChanged("Parameter0")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Parameter1 through Parameter20 repeat Parameter0's pattern. Check that each one passes
        ''' its own name to PropertyHasChanged, or the wrong property's rules and change
        ''' notification will fire.
        ''' </summary>
        Private _parameter1 As String = String.Empty
        ''' <summary>
        ''' Gets and sets the Parameter1 property.
        ''' </summary>
        Public Property Parameter1() As String
            Get
                Return _parameter1
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _parameter1.Equals(value) Then
                    _parameter1 = value
                    PropertyHasChanged("Parameter1")
                End If
            End Set
        End Property

        Private _parameter2 As String = String.Empty
        ''' <summary>
        ''' Gets and sets the Parameter2 property.
        ''' </summary>
        Public Property Parameter2() As String
            Get
                Return _parameter2
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _parameter2.Equals(value) Then
                    _parameter2 = value
                    PropertyHasChanged("Parameter2")
                End If
            End Set
        End Property

        Private _parameter3 As String = String.Empty
        ''' <summary>
        ''' Gets and sets the Parameter3 property.
        ''' </summary>
        Public Property Parameter3() As String
            Get
                Return _parameter3
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _parameter3.Equals(value) Then
                    _parameter3 = value
                    PropertyHasChanged("Parameter3")
                End If
            End Set
        End Property

        Private _parameter4 As String = String.Empty
        ''' <summary>
        ''' Gets and sets the Parameter4 property.
        ''' </summary>
        Public Property Parameter4() As String
            Get
                Return _parameter4
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _parameter4.Equals(value) Then
                    _parameter4 = value
                    PropertyHasChanged("Parameter4")
                End If
            End Set
        End Property

        Private _parameter5 As String = String.Empty
        ''' <summary>
        ''' Gets and sets the Parameter5 property.
        ''' </summary>
        Public Property Parameter5() As String
            Get
                Return _parameter5
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _parameter5.Equals(value) Then
                    _parameter5 = value
                    PropertyHasChanged("Parameter5")
                End If
            End Set
        End Property

        Private _parameter6 As String = String.Empty
        ''' <summary>
        ''' Gets and sets the Parameter6 property.
        ''' </summary>
        Public Property Parameter6() As String
            Get
                Return _parameter6
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _parameter6.Equals(value) Then
                    _parameter6 = value
                    PropertyHasChanged("Parameter6")
                End If
            End Set
        End Property

        Private _parameter7 As String = String.Empty
        ''' <summary>
        ''' Gets and sets the Parameter7 property.
        ''' </summary>
        Public Property Parameter7() As String
            Get
                Return _parameter7
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _parameter7.Equals(value) Then
                    _parameter7 = value
                    PropertyHasChanged("Parameter7")
                End If
            End Set
        End Property

        Private _parameter8 As String = String.Empty
        ''' <summary>
        ''' Gets and sets the Parameter8 property.
        ''' </summary>
        Public Property Parameter8() As String
            Get
                Return _parameter8
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _parameter8.Equals(value) Then
                    _parameter8 = value
                    PropertyHasChanged("Parameter8")
                End If
            End Set
        End Property

        Private _parameter9 As String = String.Empty
        ''' <summary>
        ''' Gets and sets the Parameter9 property.
        ''' </summary>
        Public Property Parameter9() As String
            Get
                Return _parameter9
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _parameter9.Equals(value) Then
                    _parameter9 = value
                    PropertyHasChanged("Parameter9")
                End If
            End Set
        End Property

        Private _parameter10 As String = String.Empty
        ''' <summary>
        ''' Gets and sets the Parameter10 property.
        ''' </summary>
        Public Property Parameter10() As String
            Get
                Return _parameter10
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _parameter10.Equals(value) Then
                    _parameter10 = value
                    PropertyHasChanged("Parameter10")
                End If
            End Set
        End Property

        Private _parameter11 As String = String.Empty
        ''' <summary>
        ''' Gets and sets the Parameter11 property.
        ''' </summary>
        Public Property Parameter11() As String
            Get
                Return _parameter11
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _parameter11.Equals(value) Then
                    _parameter11 = value
                    PropertyHasChanged("Parameter11")
                End If
            End Set
        End Property

        Private _parameter12 As String = String.Empty
        ''' <summary>
        ''' Gets and sets the Parameter12 property.
        ''' </summary>
        Public Property Parameter12() As String
            Get
                Return _parameter12
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _parameter12.Equals(value) Then
                    _parameter12 = value
                    PropertyHasChanged("Parameter12")
                End If
            End Set
        End Property

        Private _parameter13 As String = String.Empty
        ''' <summary>
        ''' Gets and sets the Parameter13 property.
        ''' </summary>
        Public Property Parameter13() As String
            Get
                Return _parameter13
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _parameter13.Equals(value) Then
                    _parameter13 = value
                    PropertyHasChanged("Parameter13")
                End If
            End Set
        End Property

        Private _parameter14 As String = String.Empty
        ''' <summary>
        ''' Gets and sets the Parameter14 property.
        ''' </summary>
        Public Property Parameter14() As String
            Get
                Return _parameter14
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _parameter14.Equals(value) Then
                    _parameter14 = value
                    PropertyHasChanged("Parameter14")
                End If
            End Set
        End Property

        Private _parameter15 As String = String.Empty
        ''' <summary>
        ''' Gets and sets the Parameter15 property.
        ''' </summary>
        Public Property Parameter15() As String
            Get
                Return _parameter15
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _parameter15.Equals(value) Then
                    _parameter15 = value
                    PropertyHasChanged("Parameter15")
                End If
            End Set
        End Property

        Private _parameter16 As String = String.Empty
        ''' <summary>
        ''' Gets and sets the Parameter16 property.
        ''' </summary>
        Public Property Parameter16() As String
            Get
                Return _parameter16
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _parameter16.Equals(value) Then
                    _parameter16 = value
                    PropertyHasChanged("Parameter16")
                End If
            End Set
        End Property

        Private _parameter17 As String = String.Empty
        ''' <summary>
        ''' Gets and sets the Parameter17 property.
        ''' </summary>
        Public Property Parameter17() As String
            Get
                Return _parameter17
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _parameter17.Equals(value) Then
                    _parameter17 = value
                    PropertyHasChanged("Parameter17")
                End If
            End Set
        End Property

        Private _parameter18 As String = String.Empty
        ''' <summary>
        ''' Gets and sets the Parameter18 property.
        ''' </summary>
        Public Property Parameter18() As String
            Get
                Return _parameter18
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _parameter18.Equals(value) Then
                    _parameter18 = value
                    PropertyHasChanged("Parameter18")
                End If
            End Set
        End Property

        Private _parameter19 As String = String.Empty
        ''' <summary>
        ''' Gets and sets the Parameter19 property.
        ''' </summary>
        Public Property Parameter19() As String
            Get
                Return _parameter19
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _parameter19.Equals(value) Then
                    _parameter19 = value
                    PropertyHasChanged("Parameter19")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Parameter20 is the last one. Adding another parameter needs a field, a property, a read
        ''' line in DataPortal_Fetch and a write line in DataPortal_Insert, all using the same
        ''' attribute name.
        ''' </summary>
        Private _parameter20 As String = String.Empty
        ''' <summary>
        ''' Gets and sets the Parameter20 property.
        ''' </summary>
        Public Property Parameter20() As String
            Get
                Return _parameter20
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _parameter20.Equals(value) Then
                    _parameter20 = value
                    PropertyHasChanged("Parameter20")
                End If
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Holds the decompressed XML text after a fetch and the compressed text after an insert.
        ''' It is typed Object, not String.
        ''' </summary>
        Dim _data As Object = String.Empty


#End Region

        ''' <summary>
        ''' Every instance reports the same identity, which fits one settings record per entity
        ''' code.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return String.Format("Parameters")
        End Function


        ''' <summary>
        ''' The entity code is read once, from whatever context is current where the instance is
        ''' constructed. Later changes to the current entity do not change which record this object
        ''' reads or writes.
        ''' </summary>
        Private Sub New()
            _DTB = Context.velvatixContext.CurrentBECode
            ' require use of factory methods
        End Sub

#Region " Factory Methods "
        ''' <summary>
        ''' Builds the object directly instead of through the data portal, so DataPortal_Create and
        ''' its initial rule check do not run.
        ''' </summary>
        Public Shared Function BlankParameters() As Parameters
            Return New Parameters
        End Function

        ''' <summary>
        ''' Runs DataPortal_Create on the calling side because of the RunLocal attribute, so the
        ''' only effect is the initial rule check.
        ''' </summary>
        Public Shared Function NewParameters() As Parameters
            Return DataPortal.Create(Of Parameters)(New Criteria())
        End Function

        ''' <summary>
        ''' The ID is ignored; this overload gives the interface-style callers a uniform signature.
        ''' </summary>
        Public Shared Function NewBO(ByVal ID As String) As Parameters
            Return NewParameters()
        End Function

        ''' <summary>
        ''' If no row matches the key, the fetched object still comes back, with every parameter
        ''' empty.
        ''' </summary>
        Public Shared Function GetParameters() As Parameters
            Return DataPortal.Fetch(Of Parameters)(New Criteria())
        End Function

        ''' <summary>
        ''' The ID is ignored, as in NewBO; there is only one record per entity code.
        ''' </summary>
        Public Shared Function GetBO(ByVal ID As String) As Parameters
            Return GetParameters()
        End Function

        Public Shared Sub DeleteParameters()
            DataPortal.Delete(New Criteria())
        End Sub

        ''' <summary>
        ''' Unlike the base Save, this throws a ValidationException when nothing has changed, so
        ''' callers must check IsDirty or catch the exception.
        ''' </summary>
        Public Overrides Function Save() As Parameters
            If Not Me.IsDirty Then
                ' the object hasn't been changed - no need to save
                Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            End If
            ' IsSavable also covers validity, so a broken rule stops the save here with a
            ' resource-based message.
            If Not Me.IsSavable Then
                Throw New ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("HRM Settings")))
            End If
            ' The cache is invalidated before the write is attempted, so it is cleared even if the
            ' save then fails.
            ParametersInfo.InvalidateCache()
            ' Commits the current edit level so that the saved state includes the edits in
            ' progress.
            ApplyEdit()
            Return MyBase.Save
        End Function

#End Region


#Region " Data access "

        ''' <summary>
        ''' Carries no data, because the key is built from _DTB and the constants. It must be
        ''' serializable so the data portal can transport it.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Public Sub New()
            End Sub
        End Class

        ' called to create a new object
        <RunLocal()> _
        Private Sub DataPortal_Create(ByVal criteria As Criteria)
            ' Evaluates the validation rules once, so IsValid and IsSavable are meaningful before
            ' the user edits anything.
            ValidationRules.CheckRules()
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using CM = ContextManager(Of REF_DATADataContext).GetDataContext
                ' Take 1 limits the loop below to zero or one row. With no row, every field keeps
                ' its empty default.
                Dim q = From _par In CM.DataContext.velvatix_RFMSCs _
                        Where _par.VELVATIX_DB = _DTB AndAlso _par.VELVATIX_TB = ZPL AndAlso _par.KEY_FIELDS = thekey _
                        Take 1

                For Each r As velvatix_RFMSC In q
                    ' Trailing whitespace is removed from the stored text before decompression.
                    ' Decompression is outside the Try, so its exceptions reach the caller instead
                    ' of being logged.
                    _data = Compressor.Decompress(r.PSM_DATA.TrimEnd)
                    ' A parse or read failure is logged and swallowed. Fields assigned before the
                    ' failure keep their new values and the rest stay empty; for example, an error
                    ' while reading the fifth attribute leaves only Parameter0 to Parameter3
                    ' loaded.
                    Try

                        Dim dt As XElement = XElement.Parse(_data)
                        ' The attribute axis returns Nothing when an attribute is missing, so rows
                        ' written before a parameter existed go through dnz with an empty
                        ' fallback. Assigning the fields directly, not through the setters, keeps
                        ' a freshly fetched object from being marked dirty.
                        _parameter0 = dnz(dt.@_parameter0, String.Empty).Trim
                        _parameter1 = dnz(dt.@_parameter1, String.Empty).Trim
                        _parameter2 = dnz(dt.@_parameter2, String.Empty).Trim
                        _parameter3 = dnz(dt.@_parameter3, String.Empty).Trim
                        _parameter4 = dnz(dt.@_parameter4, String.Empty).Trim
                        _parameter5 = dnz(dt.@_parameter5, String.Empty).Trim
                        _parameter6 = dnz(dt.@_parameter6, String.Empty).Trim
                        _parameter7 = dnz(dt.@_parameter7, String.Empty).Trim
                        _parameter8 = dnz(dt.@_parameter8, String.Empty).Trim
                        _parameter9 = dnz(dt.@_parameter9, String.Empty).Trim
                        _parameter10 = dnz(dt.@_parameter10, String.Empty).Trim
                        _parameter11 = dnz(dt.@_parameter11, String.Empty).Trim
                        _parameter12 = dnz(dt.@_parameter12, String.Empty).Trim
                        _parameter13 = dnz(dt.@_parameter13, String.Empty).Trim
                        _parameter14 = dnz(dt.@_parameter14, String.Empty).Trim
                        _parameter15 = dnz(dt.@_parameter15, String.Empty).Trim
                        _parameter16 = dnz(dt.@_parameter16, String.Empty).Trim
                        _parameter17 = dnz(dt.@_parameter17, String.Empty).Trim
                        _parameter18 = dnz(dt.@_parameter18, String.Empty).Trim
                        _parameter19 = dnz(dt.@_parameter19, String.Empty).Trim
                        _parameter20 = dnz(dt.@_parameter20, String.Empty).Trim

                    Catch ex As Exception
                        TextLogger.Log(ex)
                    End Try
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Builds a single element with one attribute per parameter. The attribute names must match
        ''' the ones DataPortal_Fetch reads, or saved values come back empty.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()
            Using SCCM = ContextManager(Of REF_DATADataContext).GetDataContext
                With Me
                    ' Fetch reads only the attributes, so the root element name is never checked.
                    Dim dt As New XElement("dt")

                    ' Every value is trimmed on write, so " a " is stored and later fetched as
                    ' "a"; leading and trailing spaces never survive a round trip.
                    dt.Add(New XAttribute("_parameter0", _parameter0.Trim))
                    dt.Add(New XAttribute("_parameter1", _parameter1.Trim))
                    dt.Add(New XAttribute("_parameter2", _parameter2.Trim))
                    dt.Add(New XAttribute("_parameter3", _parameter3.Trim))
                    dt.Add(New XAttribute("_parameter4", _parameter4.Trim))
                    dt.Add(New XAttribute("_parameter5", _parameter5.Trim))
                    dt.Add(New XAttribute("_parameter6", _parameter6.Trim))
                    dt.Add(New XAttribute("_parameter7", _parameter7.Trim))
                    dt.Add(New XAttribute("_parameter8", _parameter8.Trim))
                    dt.Add(New XAttribute("_parameter9", _parameter9.Trim))
                    dt.Add(New XAttribute("_parameter10", _parameter10.Trim))
                    dt.Add(New XAttribute("_parameter11", _parameter11.Trim))
                    dt.Add(New XAttribute("_parameter12", _parameter12.Trim))
                    dt.Add(New XAttribute("_parameter13", _parameter13.Trim))
                    dt.Add(New XAttribute("_parameter14", _parameter14.Trim))
                    dt.Add(New XAttribute("_parameter15", _parameter15.Trim))
                    dt.Add(New XAttribute("_parameter16", _parameter16.Trim))
                    dt.Add(New XAttribute("_parameter17", _parameter17.Trim))
                    dt.Add(New XAttribute("_parameter18", _parameter18.Trim))
                    dt.Add(New XAttribute("_parameter19", _parameter19.Trim))
                    dt.Add(New XAttribute("_parameter20", _parameter20.Trim))


                    ' Inside With Me, ._data is this object's own field. It keeps the compressed
                    ' payload after the save.
                    ._data = Compressor.Compress(dt.ToString)
                    ' Passes the three key columns, an empty string, today's date converted by
                    ' ToSunDate, and the compressed XML to the stored procedure.
                    SCCM.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, ZPL, thekey, String.Empty, Today.ToSunDate, _data)
                End With
            End Using
        End Sub

        ''' <summary>
        ''' New and existing objects take the same write path, so the stored procedure must handle
        ''' both an absent and a present row.
        ''' </summary>
        Protected Overrides Sub DataPortal_Update()
            DataPortal_Insert()
        End Sub

        ''' <summary>
        ''' Routes a delete of this instance to the criteria-based delete with a fresh Criteria.
        ''' </summary>
        Protected Overrides Sub DataPortal_DeleteSelf()
            DataPortal_Delete(New Criteria())
        End Sub

        Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        End Sub
#End Region

#Region " Shared Methods "

        ''' <summary>
        ''' Checks if the object exists in the database.
        ''' </summary>
        Public Shared Function Exists() As Boolean
            ' Gives the same result as KeyDuplicated; both names exist for callers that expect
            ' either one.
            Return KeyDuplicated()
        End Function

        ''' <summary>
        ''' Checks if the object exists in the database.
        ''' </summary>
        Public Shared Function KeyDuplicated() As Boolean
            ' The command is built on the calling side, so its constructor captures the caller's
            ' current entity code before the data portal runs it.
            Dim cmd = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand)
            Return cmd.Exists
        End Function
#End Region

#Region " Existance Test done directly against the database "

        <Serializable()> _
        Private Class ExistsCommand
            Inherits CommandBase
            ''' <summary>
            ''' The command keeps its own copy of the entity code because it is a separate
            ''' serializable object; it reads ZPL and thekey from the outer class.
            ''' </summary>
            Public _DTB As String = String.Empty
            Sub New()
                _DTB = Context.velvatixContext.CurrentBECode
            End Sub
            Private mExists As Boolean

            Public ReadOnly Property Exists() As Boolean
                Get
                    Return mExists
                End Get
            End Property

            Protected Overrides Sub DataPortal_Execute()
                Using SCCM = ContextManager(Of REF_DATADataContext).GetDataContext
                    Dim query = From cs In SCCM.DataContext.velvatix_RFMSCs _
                                Where cs.VELVATIX_DB = _DTB AndAlso cs.VELVATIX_TB = ZPL AndAlso cs.KEY_FIELDS = thekey
                    ' Counts every matching row, so both one row and duplicate rows give True, and
                    ' zero rows gives False.
                    mExists = query.Count > 0
                End Using
            End Sub
        End Class
#End Region


#Region " to uniformise the process of copying sub components"

        ''' <summary>
        ''' Returns a newly fetched instance, not Me, and ignores the id.
        ''' </summary>
        Public Function getBO1(ByVal id As String) As Object
            Return GetBO(id)
        End Function

        ''' <summary>
        ''' The interface's GetBO is routed through the public getBO1 so both entry points behave
        ''' the same way.
        ''' </summary>
        Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
            Return getBO1(id)
        End Function

        ''' <summary>
        ''' Returns this same instance and ignores newId. A caller that treats the result as a copy
        ''' will share and change the original's state.
        ''' </summary>
        Public Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
            Return Me
        End Function
        ''' <summary>
        ''' Returns Nothing, so callers of the interface must handle a null list for this object.
        ''' </summary>
        Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
            Return Nothing
        End Function

        ''' <summary>
        ''' Appends "LA" to the result of Leaf applied to the full type name.
        ''' </summary>
        Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
            Return Leaf(GetType(Parameters).ToString) & "LA"
        End Function

        ''' <summary>
        ''' The namespace-qualified type name, with no suffix.
        ''' </summary>
        Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
            Return GetType(Parameters).ToString
        End Function

        ''' <summary>
        ''' The only command offered to the generic callers of this object.
        ''' </summary>
        Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
            Return New String() {"Amend"}
        End Function


#End Region


    End Class

End Namespace

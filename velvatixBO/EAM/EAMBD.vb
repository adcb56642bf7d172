' Loads, edits and saves one settings record per business entity code, and provides a separate
' read-only copy of the same settings. Both classes capture the current entity code when they are
' constructed. They use it to find the velvatix_RFMSC row whose VELVATIX_DB and KEY_FIELDS equal
' that code and whose VELVATIX_TB is "EAM". Fetching splits the row's PSM_DATA text into ten AnalM
' labels and two Y-or-blank switches through ClassSchema(Of EAMBD).GetSubData. Saving writes each
' field back with SetSubData and passes the text to velvatix_RFMSC_InsertUpdate, after clearing
' EAMBDInfo's shared field. Exists counts matching rows with a plain SQL query.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports System.Collections.Generic
Imports velvatix.BO.BusinessRules
Imports System.Data.Linq.SqlClient
Imports velvatix.Helper.Enumerations

Namespace EAM
#Region " Business Object "
    ''' <summary>
    ''' Editable settings for one business entity. The ten labels and two switches are stored
    ''' together as one packed text record in velvatix_RFMSC, under table code "EAM".
    ''' </summary>
    <Serializable()> _
    Public Class EAMBD
        Inherits BusinessBase(Of EAMBD)
        Implements IGenPartObject

#Region " Business Rules "

        ''' <summary>
        ''' The id embeds the entity code captured in the constructor, so for a code of ABC it reads
        ''' EAM-ABC; two objects built under the same code share an id.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return String.Format("EAM-{0}", _DTB)
        End Function

#End Region

#Region " Properties "

        ''' <summary>
        ''' Set once from velvatixContext in the constructor and used as the key by every query and
        ''' write, so a later change to the context's current code does not move an existing object
        ''' to another record.
        ''' </summary>
        Private _DTB As String = String.Empty
        ''' <summary>
        ''' Table code used both in the fetch filter and as an argument to the insert/update
        ''' procedure.
        ''' </summary>
        Private Const SUNTB As String = "EAM"

#Region "_analM0"
        ''' <summary>
        ''' Labels start empty and, after a fetch, hold the trimmed piece stored under this same
        ''' literal name; the name appears in both DataPortal_Fetch and DataPortal_Insert, so
        ''' renaming it means changing both.
        ''' </summary>
        Private _analM0 As String = String.Empty

        Public Property AnalM0() As String
            Get
                Return _analM0
            End Get
            Set(ByVal value As String)
                ' With True as its argument, CanWriteProperty throws instead of returning False
                ' when writing is not allowed, so a refused set never reaches the assignment.
                CanWriteProperty(True)
                ' Nothing becomes an empty string, so the field never holds a null for the Equals
                ' call, the later trims or the writes.
                If value Is Nothing Then value = String.Empty
                ' String.Equals compares ordinally and case-sensitively, so changing only the
                ' letter case counts as a change, while assigning the current value again leaves
                ' the object clean.
                If Not _analM0.Equals(value) Then
                    _analM0 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property
#End Region

#Region "_analM1"
        Private _analM1 As String = String.Empty

        Public Property AnalM1() As String
            Get
                Return _analM1
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analM1.Equals(value) Then
                    _analM1 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property
#End Region

#Region "_analM2"
        Private _analM2 As String = String.Empty

        Public Property AnalM2() As String
            Get
                Return _analM2
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analM2.Equals(value) Then
                    _analM2 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property
#End Region

#Region "_analM3"
        Private _analM3 As String = String.Empty

        Public Property AnalM3() As String
            Get
                Return _analM3
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analM3.Equals(value) Then
                    _analM3 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property
#End Region

#Region "_analM4"
        Private _analM4 As String = String.Empty

        Public Property AnalM4() As String
            Get
                Return _analM4
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analM4.Equals(value) Then
                    _analM4 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property
#End Region

#Region "_analM5"
        Private _analM5 As String = String.Empty

        Public Property AnalM5() As String
            Get
                Return _analM5
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analM5.Equals(value) Then
                    _analM5 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property
#End Region

#Region "_analM6"
        Private _analM6 As String = String.Empty

        Public Property AnalM6() As String
            Get
                Return _analM6
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analM6.Equals(value) Then
                    _analM6 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property
#End Region

#Region "_analM7"
        Private _analM7 As String = String.Empty

        Public Property AnalM7() As String
            Get
                Return _analM7
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analM7.Equals(value) Then
                    _analM7 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property
#End Region

#Region "_analM8"
        Private _analM8 As String = String.Empty

        Public Property AnalM8() As String
            Get
                Return _analM8
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analM8.Equals(value) Then
                    _analM8 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property
#End Region

#Region "_analM9"
        ''' <summary>
        ''' AnalM9 is the last label; fetch and insert handle all ten in the same order, so a new
        ''' label needs a field, a property and a line in both methods.
        ''' </summary>
        Private _analM9 As String = String.Empty

        Public Property AnalM9() As String
            Get
                Return _analM9
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analM9.Equals(value) Then
                    _analM9 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property
#End Region

#Region "_calculateMeter1Average"
        ''' <summary>
        ''' Starts as Y, so a newly created object reports True, and so does a fetched one when no
        ''' matching row exists.
        ''' </summary>
        Private _calculateMeter1Average As String = "Y"

        Public Property CalculateMeter1Average() As Boolean
            Get
                ' Any stored text other than y or Y reads as False; for example, a fetched empty
                ' piece gives False, while a stored lower-case y gives True.
                Return _calculateMeter1Average.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty(True)
                ' Only an assignment that changes the switch stores the value and marks the
                ' object dirty. Only "Y" or an empty string is ever
                ' stored, never "N".
                If CalculateMeter1Average <> value Then
                    _calculateMeter1Average = If(value, "Y", String.Empty)
                    PropertyHasChanged()
                End If
            End Set
        End Property
#End Region

#Region "_calculateMeter2Average"
        Private _calculateMeter2Average As String = "Y"

        Public Property CalculateMeter2Average() As Boolean
            Get
                Return _calculateMeter2Average.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty(True)
                ' Compares against the Boolean getter, so when a lower-case y is stored, setting
                ' True counts as no change and does not rewrite it as Y.
                If CalculateMeter2Average <> value Then
                    _calculateMeter2Average = If(value, "Y", String.Empty)
                    PropertyHasChanged()
                End If
            End Set
        End Property
#End Region

        ''' <summary>
        ''' Holds the packed text last read from PSM_DATA, with trailing spaces trimmed; it stays
        ''' empty for an object that was never fetched, and DataPortal_Insert passes it to each
        ''' SetSubData call before writing it as the record's text.
        ''' </summary>
        Private _data As String = String.Empty

#End Region

#Region " Validation Rules "

        Private Sub AddSharedCommonRules()
            'Add common rules。
        End Sub

        ''' <summary>
        ''' AddSharedCommonRules runs first but adds nothing in its current body, so validity comes
        ''' only from rules registered by the base call.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()
            MyBase.AddBusinessRules()
        End Sub

#End Region

#Region " Authorization Rules "

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private so that callers go through the factory methods; the entity code is captured
        ''' here, before any create or fetch runs.
        ''' </summary>
        Private Sub New()  'Use Factory method to create object.
            _DTB = velvatixContext.CurrentBECode
        End Sub

        ''' <summary>
        ''' Builds an instance directly, without the data portal, so DataPortal_Create and its rule
        ''' check do not run and every field keeps its default.
        ''' </summary>
        Public Shared Function BlankBD() As EAMBD
            Return New EAMBD
        End Function

        ''' <summary>
        ''' The data portal runs DataPortal_Create and marks the result as new, so nothing is read
        ''' from the database and the first Save goes to DataPortal_Insert.
        ''' </summary>
        Public Shared Function NewBD() As EAMBD
            Return DataPortal.Create(Of EAMBD)(New Criteria())
        End Function

        Public Shared Function NewBO() As EAMBD
            Return NewBD()
        End Function

        ''' <summary>
        ''' Reads the record for the current entity code; when no row matches, the object still
        ''' comes back holding default values rather than failing.
        ''' </summary>
        Public Shared Function GetBD() As EAMBD
            Return DataPortal.Fetch(Of EAMBD)(New Criteria())
        End Function

        Public Shared Function GetBO() As EAMBD
            Return GetBD()
        End Function

        Public Shared Sub DeleteBD()
        End Sub

        Public Overrides Function Save() As EAMBD
            ' The dirty check comes first, so an unchanged object reports NOTDIRTY even if it is
            ' also invalid; both checks throw a ValidationException carrying resource text.
            If Not IsDirty Then Throw New ValidationException(ResStr("NOTDIRTY"))
            If Not IsSavable Then Throw New ValidationException(String.Format(ResStr("INVALID"), ResStr("EAMBD")))
            ' Cleared before the write starts, so the shared field in EAMBDInfo is emptied even if
            ' the base Save then fails.
            EAMBDInfo.InvalidateCache()
            ' Commits any open edit level so the values being saved are the current ones.
            ApplyEdit()
            Return MyBase.Save()
        End Function

        ''' <summary>
        ''' RunLocal keeps this create on the calling side instead of a remote data portal; it only
        ''' checks rules and reads nothing.
        ''' </summary>
        <RunLocal()> _
        Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
            ValidationRules.CheckRules()
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
            ' Only the first matching row is used because of the Exit For; with no match the loop
            ' body never runs and every field keeps its default.
            Dim selQR = From _row In ContextManager(Of REF_DATADataContext).GetDataContext.DataContext.velvatix_RFMSCs _
                        Where _row.VELVATIX_DB = _DTB And _row.KEY_FIELDS = _DTB And _row.VELVATIX_TB = SUNTB
            For Each _rfmsc In selQR
                _data = _rfmsc.PSM_DATA.TrimEnd

                ' Each piece is trimmed at the end, so trailing spaces in a label do not survive a
                ' save and reload; a stored "Area  " comes back as "Area".
                _analM0 = ClassSchema(Of EAMBD).GetSubData("_analM0", _data).TrimEnd
                _analM1 = ClassSchema(Of EAMBD).GetSubData("_analM1", _data).TrimEnd
                _analM2 = ClassSchema(Of EAMBD).GetSubData("_analM2", _data).TrimEnd
                _analM3 = ClassSchema(Of EAMBD).GetSubData("_analM3", _data).TrimEnd
                _analM4 = ClassSchema(Of EAMBD).GetSubData("_analM4", _data).TrimEnd
                _analM5 = ClassSchema(Of EAMBD).GetSubData("_analM5", _data).TrimEnd
                _analM6 = ClassSchema(Of EAMBD).GetSubData("_analM6", _data).TrimEnd
                _analM7 = ClassSchema(Of EAMBD).GetSubData("_analM7", _data).TrimEnd
                _analM8 = ClassSchema(Of EAMBD).GetSubData("_analM8", _data).TrimEnd
                _analM9 = ClassSchema(Of EAMBD).GetSubData("_analM9", _data).TrimEnd
                ' The switches take the stored piece as it is, so an empty piece turns the default
                ' Y into False.
                _calculateMeter1Average = ClassSchema(Of EAMBD).GetSubData("_calculateMeter1Average", _data).TrimEnd
                _calculateMeter2Average = ClassSchema(Of EAMBD).GetSubData("_calculateMeter2Average", _data).TrimEnd
                Exit For
            Next
        End Sub

        ''' <summary>
        ''' Insert and update share this body through velvatix_RFMSC_InsertUpdate, so the same call
        ''' serves both a new and an existing record.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()  'Called from Save().
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
                ' Fields are written into _data in the same order and under the same names as
                ' DataPortal_Fetch reads them.
                ClassSchema(Of EAMBD).SetSubData("_analM0", _analM0, _data)
                ClassSchema(Of EAMBD).SetSubData("_analM1", _analM1, _data)
                ClassSchema(Of EAMBD).SetSubData("_analM2", _analM2, _data)
                ClassSchema(Of EAMBD).SetSubData("_analM3", _analM3, _data)
                ClassSchema(Of EAMBD).SetSubData("_analM4", _analM4, _data)
                ClassSchema(Of EAMBD).SetSubData("_analM5", _analM5, _data)
                ClassSchema(Of EAMBD).SetSubData("_analM6", _analM6, _data)
                ClassSchema(Of EAMBD).SetSubData("_analM7", _analM7, _data)
                ClassSchema(Of EAMBD).SetSubData("_analM8", _analM8, _data)
                ClassSchema(Of EAMBD).SetSubData("_analM9", _analM9, _data)
                ClassSchema(Of EAMBD).SetSubData("_calculateMeter1Average", _calculateMeter1Average, _data)
                ClassSchema(Of EAMBD).SetSubData("_calculateMeter2Average", _calculateMeter2Average, _data)
                ' _DTB is passed twice and SUNTB once, the same three values the fetch filters on;
                ' the other arguments are an empty string, the current time converted by
                ' ToSunDate, and the packed text.
                ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, SUNTB, _DTB, String.Empty, Now.ToSunDate, _data)


            End Using
        End Sub

        Protected Overrides Sub DataPortal_Update() 'Called from Save().
            ' A fetched object and a new one therefore save the same way.
            DataPortal_Insert()
        End Sub

        Public Shared Function Exists() As Boolean
            ' A missing code becomes an empty one, and each single quote is doubled so the code
            ' can sit inside the quoted literals of the query; for example, O'K becomes O''K.
            Dim beCode As String = If(velvatixContext.CurrentBECode, String.Empty).Replace("'", "''")
            ' The XML literal produces SQL with the same three conditions as DataPortal_Fetch, and
            ' Trim removes whitespace around the literal's text.
            Dim sSQL As String = <Script>SELECT COUNT(*) FROM velvatix_RFMSC WHERE VELVATIX_DB='<%= beCode %>' AND KEY_FIELDS='<%= beCode %>' AND VELVATIX_TB='<%= SUNTB %>'</Script>.Value.Trim
            ' True when one or more rows match.
            Return SQLCommander.GetScalarInteger(sSQL, "") > 0
        End Function

#Region "Interface Implementation"

        Public Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
            Return Me
        End Function

        ''' <summary>
        ''' The id argument is not used; the result is always the record for the current entity
        ''' code.
        ''' </summary>
        Public Function GetBO(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
            Return GetBD()
        End Function

        Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
            ' A single command, Amend, is offered for this object.
            Return New String() {"Amend"}
        End Function

        Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
            Return Me.GetType.ToString
        End Function

        Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
            Return Me.GetType.ToString.Leaf
        End Function

        Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
            Return Nothing
        End Function

#End Region

#Region "Log methods"

#End Region

#End Region

#Region " Criteria "
        ''' <summary>
        ''' Carries no values, because the create and fetch methods select by the entity code held
        ''' in the object itself; the criteria only decide which DataPortal method runs.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Public Sub New()
            End Sub
        End Class
#End Region

    End Class
#End Region

#Region " Read Only Object "

    ''' <summary>
    ''' Holds the same fields as EAMBD behind read-only properties and fills them the same way from
    ''' the same row; its switches default to empty, so with no stored row both read False, whereas
    ''' in EAMBD they read True.
    ''' </summary>
    <Serializable()> _
    Public Class EAMBDInfo
        Inherits BusinessBase(Of EAMBDInfo)

#Region " Business Rules "

        ''' <summary>
        ''' The id is the bare entity code, such as ABC, without the EAM- prefix that EAMBD uses.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return String.Format("{0}", _sunDB)
        End Function

#End Region

#Region " Properties "
        ''' <summary>
        ''' Shared by all instances and set to Nothing by InvalidateCache, which EAMBD.Save calls
        ''' before each write.
        ''' </summary>
        Private Shared _eamBD As EAMBDInfo
        Private Const SUNTB As String = "EAM"


#Region "_analM0"
        Private _analM0 As String = String.Empty

        Public ReadOnly Property AnalM0() As String
            Get
                Return _analM0
            End Get
        End Property
#End Region

#Region "_analM1"
        Private _analM1 As String = String.Empty

        Public ReadOnly Property AnalM1() As String
            Get
                Return _analM1
            End Get
        End Property
#End Region

#Region "_analM2"
        Private _analM2 As String = String.Empty

        Public ReadOnly Property AnalM2() As String
            Get
                Return _analM2
            End Get
        End Property
#End Region

#Region "_analM3"
        Private _analM3 As String = String.Empty

        Public ReadOnly Property AnalM3() As String
            Get
                Return _analM3
            End Get
        End Property
#End Region

#Region "_analM4"
        Private _analM4 As String = String.Empty

        Public ReadOnly Property AnalM4() As String
            Get
                Return _analM4
            End Get
        End Property
#End Region

#Region "_analM5"
        Private _analM5 As String = String.Empty

        Public ReadOnly Property AnalM5() As String
            Get
                Return _analM5
            End Get
        End Property
#End Region

#Region "_analM6"
        Private _analM6 As String = String.Empty

        Public ReadOnly Property AnalM6() As String
            Get
                Return _analM6
            End Get
        End Property
#End Region

#Region "_analM7"
        Private _analM7 As String = String.Empty

        Public ReadOnly Property AnalM7() As String
            Get
                Return _analM7
            End Get
        End Property
#End Region

#Region "_analM8"
        Private _analM8 As String = String.Empty

        Public ReadOnly Property AnalM8() As String
            Get
                Return _analM8
            End Get
        End Property
#End Region

#Region "_analM9"
        Private _analM9 As String = String.Empty

        Public ReadOnly Property AnalM9() As String
            Get
                Return _analM9
            End Get
        End Property
#End Region

#Region "_calculateMeter1Average"
        ''' <summary>
        ''' Defaults to empty, so this reports False when no matching row exists.
        ''' </summary>
        Private _calculateMeter1Average As String = String.Empty

        Public ReadOnly Property CalculateMeter1Average() As Boolean
            Get
                Return _calculateMeter1Average.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
#End Region

#Region "_calculateMeter2Average"
        Private _calculateMeter2Average As String = String.Empty

        Public ReadOnly Property CalculateMeter2Average() As Boolean
            Get
                Return _calculateMeter2Average.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
#End Region


#End Region

#Region " Validation Rules "

#End Region

#Region " Authorization Rules "

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Set by the constructor from velvatixContext and used as the key in both filters of
        ''' DataPortal_Fetch.
        ''' </summary>
        Private _sunDB As String = String.Empty

        Private Sub New()  'Use Factory method to create object.
            _sunDB = velvatixContext.CurrentBECode
        End Sub

        Public Shared Function GetBDInfo() As EAMBDInfo
            ' Each call goes through the data portal and runs DataPortal_Fetch, returning defaults
            ' when no row matches.
            Return DataPortal.Fetch(Of EAMBDInfo)(New Criteria())
        End Function

        Public Shared Sub InvalidateCache()
            _eamBD = Nothing
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Dim selQR = From _row In ContextManager(Of REF_DATADataContext).GetDataContext.DataContext.velvatix_RFMSCs _
                        Where _row.VELVATIX_DB = _sunDB And _row.KEY_FIELDS = _sunDB And _row.VELVATIX_TB = SUNTB
            For Each _rfmsc In selQR
                ' Here the packed text is a local variable, so nothing of the row is kept beyond
                ' the parsed fields.
                Dim _data = _rfmsc.PSM_DATA.TrimEnd

                ' Parsed with ClassSchema(Of EAMBD), the editable class's layout, so both classes
                ' read the text the same way, and a name changed in EAMBD must be changed here as
                ' well.
                _analM0 = ClassSchema(Of EAMBD).GetSubData("_analM0", _data).TrimEnd
                _analM1 = ClassSchema(Of EAMBD).GetSubData("_analM1", _data).TrimEnd
                _analM2 = ClassSchema(Of EAMBD).GetSubData("_analM2", _data).TrimEnd
                _analM3 = ClassSchema(Of EAMBD).GetSubData("_analM3", _data).TrimEnd
                _analM4 = ClassSchema(Of EAMBD).GetSubData("_analM4", _data).TrimEnd
                _analM5 = ClassSchema(Of EAMBD).GetSubData("_analM5", _data).TrimEnd
                _analM6 = ClassSchema(Of EAMBD).GetSubData("_analM6", _data).TrimEnd
                _analM7 = ClassSchema(Of EAMBD).GetSubData("_analM7", _data).TrimEnd
                _analM8 = ClassSchema(Of EAMBD).GetSubData("_analM8", _data).TrimEnd
                _analM9 = ClassSchema(Of EAMBD).GetSubData("_analM9", _data).TrimEnd
                _calculateMeter1Average = ClassSchema(Of EAMBD).GetSubData("_calculateMeter1Average", _data).TrimEnd
                _calculateMeter2Average = ClassSchema(Of EAMBD).GetSubData("_calculateMeter2Average", _data).TrimEnd
                ' Only the first matching row is read.
                Exit For
            Next
        End Sub
#End Region

#Region " Criteria "
        ''' <summary>
        ''' Empty, as in EAMBD; it only selects DataPortal_Fetch.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Public Sub New()
            End Sub
        End Class
#End Region

    End Class
#End Region

End Namespace

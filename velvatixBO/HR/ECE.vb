' Represents one row of velvatix_HR_EMPL_CONTRACT_EXT as a CSLA editable business object: an
' employee code plus 39 numeric, 10 date, 5 period and 10 text extension values, attached to a
' contract number and a version. Callers get instances through the shared factories, which call
' the CSLA DataPortal; it runs the private DataPortal_Create, DataPortal_Fetch and
' DataPortal_Delete methods, and Save goes to DataPortal_Insert or DataPortal_Update, which both
' call one stored procedure. Each property setter checks write permission, stores the text in its
' field or typed holder and calls PropertyHasChanged, so an edit marks the object dirty and reruns
' the schema-driven rules built in AddBusinessRules. The contract number and version are packed
' into the single CTR_NO column and unpacked again with ELC's ClassSchema, so insert, fetch and
' delete must keep using that same layout. The ECEInfoList cache is cleared by each Save that
' passes its checks and after each portal call that runs on the server.
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules


Namespace HR

    <Serializable()> _
    Public Partial Class ECE
        Inherits BusinessBase(Of ECE)
        Implements velvatix.Helper.IGenPartObject, IComparable, IDocLink

#Region " Business Methods "

        Private _DTB, _SITE As String

        ' Cac thuoc tinh danh cho khoa
        Private _ctrNo, _version As String

        ' Cac thuoc tinh cua ECE
        Private _emplCode As String = String.Empty
        ''' <summary>
        ''' These SmartFloat holders back ElcValue01 to ElcValue39. The properties read and format
        ''' each holder's Float and write its Text, FetchObject loads them from the ELC_VALUE
        ''' decimal columns, and AddInsertParameters sends their DBValue.
        ''' </summary>
        Private _elcValue01, _elcValue02, _elcValue03, _elcValue04, _elcValue05 As SmartFloat
        Private _elcValue06, _elcValue07, _elcValue08, _elcValue09, _elcValue10 As SmartFloat
        Private _elcValue11, _elcValue12, _elcValue13, _elcValue14, _elcValue15 As SmartFloat
        Private _elcValue16, _elcValue17, _elcValue18, _elcValue19, _elcValue20 As SmartFloat
        Private _elcValue21, _elcValue22, _elcValue23, _elcValue24, _elcValue25 As SmartFloat
        Private _elcValue26, _elcValue27, _elcValue28, _elcValue29, _elcValue30 As SmartFloat
        Private _elcValue31, _elcValue32, _elcValue33, _elcValue34, _elcValue35 As SmartFloat
        Private _elcValue36, _elcValue37, _elcValue38, _elcValue39 As SmartFloat

        ''' <summary>
        ''' Date holders for ElcDate0 to ElcDate9. The database keeps them in the integer columns
        ''' ELC_DATE0 to ELC_DATE9, which FetchObject hands to Text and AddInsertParameters reads
        ''' back through DBValue.
        ''' </summary>
        Private _elcDate0, _elcDate1, _elcDate2, _elcDate3, _elcDate4 As SmartDate
        Private _elcDate5, _elcDate6, _elcDate7, _elcDate8, _elcDate9 As SmartDate
        ''' <summary>
        ''' Period holders for ElcPeriod1 to ElcPeriod5, stored in the integer columns ELC_PERIOD1
        ''' to ELC_PERIOD5 and loaded and saved the same way as the dates.
        ''' </summary>
        Private _elcPeriod1, _elcPeriod2, _elcPeriod3, _elcPeriod4, _elcPeriod5 As SmartPeriod

        ''' <summary>
        ''' Plain text values start as String.Empty, so the setters' Equals call and the Trim in
        ''' AddInsertParameters have a string to work on even when the object was never fetched.
        ''' </summary>
        Private _ncElc0 As String = String.Empty, _ncElc1 As String = String.Empty, _ncElc2 As String = String.Empty, _ncElc3 As String = String.Empty, _ncElc4 As String = String.Empty, _ncElc5 As String = String.Empty, _ncElc6 As String = String.Empty, _ncElc7 As String = String.Empty, _ncElc8 As String = String.Empty, _ncElc9 As String = String.Empty

#End Region

#Region "Properties and Methods"

        ''' <summary>
        ''' Marks CtrNo for data-bound designers as the primary key and not an identity column. The
        ''' property has no setter: only DataPortal_Create, FetchObject and CloneECE assign it.
        ''' Together with _version it forms the CTR_NO column, which AddInsertParameters and
        ''' DataPortal_Delete pack with SetSubData and FetchObject unpacks with GetSubData.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property CtrNo() As String
            Get
                Return _ctrNo
            End Get
        End Property

        ''' <summary>
        ''' Read-only version part of the stored key. Only FetchObject assigns it, so a newly
        ''' created object holds Nothing here, and the save and delete paths turn that into
        ''' String.Empty through Nz before they pack the key.
        ''' </summary>
        Public ReadOnly Property Version() As String
            Get
                Return _version
            End Get
        End Property

        ''' <summary>
        ''' Employee code stored in EMPL_CODE. FetchObject trims trailing spaces from the column and
        ''' AddInsertParameters trims both ends before saving, but the setter stores the text
        ''' exactly as given. Get_DOL_Reference also uses this value as its tail.
        ''' </summary>
        Public Property EmplCode() As String
            Get
                Return _emplCode
            End Get
            Set(ByVal value As String)
                ' With the second argument set to True, CSLA throws a security exception instead
                ' of returning False when the current user may not write EmplCode, so nothing
                ' changes in that case.
                CanWriteProperty("EmplCode", True)
                ' Nothing is stored as String.Empty, which keeps _emplCode non-null for the Equals
                ' call below and for the Trim in AddInsertParameters.
                If value Is Nothing Then value = String.Empty
                If Not _emplCode.Equals(value) Then
                    _emplCode = value
                    ' Only a real change reaches this call. In CSLA it marks the object dirty,
                    ' reruns the validation rules registered for EmplCode and raises
                    ' PropertyChanged. Assigning the same text again leaves IsDirty untouched.
                    PropertyHasChanged("EmplCode")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Exposes the first numeric extension value as text. ElcValue02 to ElcValue39 repeat this
        ''' exact pattern, each tied to its own field and ELC_VALUE column, so any change to the
        ''' formatting or to the setter logic has to be made in all 39.
        ''' </summary>
        Public Property ElcValue01() As String
            Get
                ' The custom format groups thousands with the current culture's separators and
                ' keeps up to five decimals, with no forced digits. A value of 1234567.891 reads
                ' as 1,234,567.891, and 0.123456 reads as .12346. Because of the grouping and
                ' rounding, the text read back can differ from the text that was written.
                Return String.Format("{0:#,###.#####}", _elcValue01.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue01", True)
                If value Is Nothing Then value = String.Empty
                ' The change check is left to the holder's Equals against the incoming text, so
                ' PropertyHasChanged fires only when that comparison reports a difference.
                If Not _elcValue01.Equals(value) Then
                    ' The raw text goes straight to the holder, and the conversion to a number
                    ' happens in the holder's Text setter, not here.
                    _elcValue01.Text = value
                    PropertyHasChanged("ElcValue01")
                End If
            End Set
        End Property

        Public Property ElcValue02() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue02.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue02", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue02.Equals(value) Then
                    _elcValue02.Text = value
                    PropertyHasChanged("ElcValue02")
                End If
            End Set
        End Property

        Public Property ElcValue03() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue03.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue03", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue03.Equals(value) Then
                    _elcValue03.Text = value
                    PropertyHasChanged("ElcValue03")
                End If
            End Set
        End Property

        Public Property ElcValue04() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue04.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue04", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue04.Equals(value) Then
                    _elcValue04.Text = value
                    PropertyHasChanged("ElcValue04")
                End If
            End Set
        End Property

        Public Property ElcValue05() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue05.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue05", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue05.Equals(value) Then
                    _elcValue05.Text = value
                    PropertyHasChanged("ElcValue05")
                End If
            End Set
        End Property

        Public Property ElcValue06() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue06.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue06", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue06.Equals(value) Then
                    _elcValue06.Text = value
                    PropertyHasChanged("ElcValue06")
                End If
            End Set
        End Property

        Public Property ElcValue07() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue07.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue07", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue07.Equals(value) Then
                    _elcValue07.Text = value
                    PropertyHasChanged("ElcValue07")
                End If
            End Set
        End Property

        Public Property ElcValue08() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue08.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue08", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue08.Equals(value) Then
                    _elcValue08.Text = value
                    PropertyHasChanged("ElcValue08")
                End If
            End Set
        End Property

        Public Property ElcValue09() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue09.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue09", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue09.Equals(value) Then
                    _elcValue09.Text = value
                    PropertyHasChanged("ElcValue09")
                End If
            End Set
        End Property

        Public Property ElcValue10() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue10.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue10", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue10.Equals(value) Then
                    _elcValue10.Text = value
                    PropertyHasChanged("ElcValue10")
                End If
            End Set
        End Property

        Public Property ElcValue11() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue11.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue11", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue11.Equals(value) Then
                    _elcValue11.Text = value
                    PropertyHasChanged("ElcValue11")
                End If
            End Set
        End Property

        Public Property ElcValue12() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue12.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue12", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue12.Equals(value) Then
                    _elcValue12.Text = value
                    PropertyHasChanged("ElcValue12")
                End If
            End Set
        End Property

        Public Property ElcValue13() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue13.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue13", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue13.Equals(value) Then
                    _elcValue13.Text = value
                    PropertyHasChanged("ElcValue13")
                End If
            End Set
        End Property

        Public Property ElcValue14() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue14.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue14", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue14.Equals(value) Then
                    _elcValue14.Text = value
                    PropertyHasChanged("ElcValue14")
                End If
            End Set
        End Property

        Public Property ElcValue15() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue15.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue15", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue15.Equals(value) Then
                    _elcValue15.Text = value
                    PropertyHasChanged("ElcValue15")
                End If
            End Set
        End Property

        Public Property ElcValue16() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue16.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue16", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue16.Equals(value) Then
                    _elcValue16.Text = value
                    PropertyHasChanged("ElcValue16")
                End If
            End Set
        End Property

        Public Property ElcValue17() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue17.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue17", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue17.Equals(value) Then
                    _elcValue17.Text = value
                    PropertyHasChanged("ElcValue17")
                End If
            End Set
        End Property

        Public Property ElcValue18() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue18.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue18", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue18.Equals(value) Then
                    _elcValue18.Text = value
                    PropertyHasChanged("ElcValue18")
                End If
            End Set
        End Property

        Public Property ElcValue19() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue19.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue19", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue19.Equals(value) Then
                    _elcValue19.Text = value
                    PropertyHasChanged("ElcValue19")
                End If
            End Set
        End Property

        Public Property ElcValue20() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue20.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue20", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue20.Equals(value) Then
                    _elcValue20.Text = value
                    PropertyHasChanged("ElcValue20")
                End If
            End Set
        End Property

        Public Property ElcValue21() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue21.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue21", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue21.Equals(value) Then
                    _elcValue21.Text = value
                    PropertyHasChanged("ElcValue21")
                End If
            End Set
        End Property

        Public Property ElcValue22() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue22.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue22", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue22.Equals(value) Then
                    _elcValue22.Text = value
                    PropertyHasChanged("ElcValue22")
                End If
            End Set
        End Property

        Public Property ElcValue23() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue23.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue23", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue23.Equals(value) Then
                    _elcValue23.Text = value
                    PropertyHasChanged("ElcValue23")
                End If
            End Set
        End Property

        Public Property ElcValue24() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue24.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue24", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue24.Equals(value) Then
                    _elcValue24.Text = value
                    PropertyHasChanged("ElcValue24")
                End If
            End Set
        End Property

        Public Property ElcValue25() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue25.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue25", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue25.Equals(value) Then
                    _elcValue25.Text = value
                    PropertyHasChanged("ElcValue25")
                End If
            End Set
        End Property

        Public Property ElcValue26() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue26.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue26", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue26.Equals(value) Then
                    _elcValue26.Text = value
                    PropertyHasChanged("ElcValue26")
                End If
            End Set
        End Property

        Public Property ElcValue27() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue27.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue27", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue27.Equals(value) Then
                    _elcValue27.Text = value
                    PropertyHasChanged("ElcValue27")
                End If
            End Set
        End Property

        Public Property ElcValue28() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue28.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue28", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue28.Equals(value) Then
                    _elcValue28.Text = value
                    PropertyHasChanged("ElcValue28")
                End If
            End Set
        End Property

        Public Property ElcValue29() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue29.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue29", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue29.Equals(value) Then
                    _elcValue29.Text = value
                    PropertyHasChanged("ElcValue29")
                End If
            End Set
        End Property

        Public Property ElcValue30() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue30.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue30", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue30.Equals(value) Then
                    _elcValue30.Text = value
                    PropertyHasChanged("ElcValue30")
                End If
            End Set
        End Property

        Public Property ElcValue31() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue31.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue31", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue31.Equals(value) Then
                    _elcValue31.Text = value
                    PropertyHasChanged("ElcValue31")
                End If
            End Set
        End Property

        Public Property ElcValue32() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue32.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue32", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue32.Equals(value) Then
                    _elcValue32.Text = value
                    PropertyHasChanged("ElcValue32")
                End If
            End Set
        End Property

        Public Property ElcValue33() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue33.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue33", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue33.Equals(value) Then
                    _elcValue33.Text = value
                    PropertyHasChanged("ElcValue33")
                End If
            End Set
        End Property

        Public Property ElcValue34() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue34.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue34", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue34.Equals(value) Then
                    _elcValue34.Text = value
                    PropertyHasChanged("ElcValue34")
                End If
            End Set
        End Property

        Public Property ElcValue35() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue35.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue35", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue35.Equals(value) Then
                    _elcValue35.Text = value
                    PropertyHasChanged("ElcValue35")
                End If
            End Set
        End Property

        Public Property ElcValue36() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue36.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue36", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue36.Equals(value) Then
                    _elcValue36.Text = value
                    PropertyHasChanged("ElcValue36")
                End If
            End Set
        End Property

        Public Property ElcValue37() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue37.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue37", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue37.Equals(value) Then
                    _elcValue37.Text = value
                    PropertyHasChanged("ElcValue37")
                End If
            End Set
        End Property

        Public Property ElcValue38() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue38.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue38", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue38.Equals(value) Then
                    _elcValue38.Text = value
                    PropertyHasChanged("ElcValue38")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Last of the numeric extension values. FetchObject and AddInsertParameters both stop at
        ''' ELC_VALUE39, so a fortieth value would need a field, a property, a read and a parameter.
        ''' </summary>
        Public Property ElcValue39() As String
            Get
                Return String.Format("{0:#,###.#####}", _elcValue39.Float)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcValue39", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcValue39.Equals(value) Then
                    _elcValue39.Text = value
                    PropertyHasChanged("ElcValue39")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Date text passes through the holder's Text in both directions, with no formatting here.
        ''' ElcDate1 to ElcDate9 follow the same pattern, each with its own field and ELC_DATE
        ''' column.
        ''' </summary>
        Public Property ElcDate0() As String
            Get
                Return _elcDate0.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcDate0", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcDate0.Equals(value) Then
                    _elcDate0.Text = value
                    PropertyHasChanged("ElcDate0")
                End If
            End Set
        End Property

        Public Property ElcDate1() As String
            Get
                Return _elcDate1.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcDate1", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcDate1.Equals(value) Then
                    _elcDate1.Text = value
                    PropertyHasChanged("ElcDate1")
                End If
            End Set
        End Property

        Public Property ElcDate2() As String
            Get
                Return _elcDate2.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcDate2", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcDate2.Equals(value) Then
                    _elcDate2.Text = value
                    PropertyHasChanged("ElcDate2")
                End If
            End Set
        End Property

        Public Property ElcDate3() As String
            Get
                Return _elcDate3.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcDate3", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcDate3.Equals(value) Then
                    _elcDate3.Text = value
                    PropertyHasChanged("ElcDate3")
                End If
            End Set
        End Property

        Public Property ElcDate4() As String
            Get
                Return _elcDate4.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcDate4", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcDate4.Equals(value) Then
                    _elcDate4.Text = value
                    PropertyHasChanged("ElcDate4")
                End If
            End Set
        End Property

        Public Property ElcDate5() As String
            Get
                Return _elcDate5.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcDate5", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcDate5.Equals(value) Then
                    _elcDate5.Text = value
                    PropertyHasChanged("ElcDate5")
                End If
            End Set
        End Property

        Public Property ElcDate6() As String
            Get
                Return _elcDate6.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcDate6", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcDate6.Equals(value) Then
                    _elcDate6.Text = value
                    PropertyHasChanged("ElcDate6")
                End If
            End Set
        End Property

        Public Property ElcDate7() As String
            Get
                Return _elcDate7.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcDate7", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcDate7.Equals(value) Then
                    _elcDate7.Text = value
                    PropertyHasChanged("ElcDate7")
                End If
            End Set
        End Property

        Public Property ElcDate8() As String
            Get
                Return _elcDate8.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcDate8", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcDate8.Equals(value) Then
                    _elcDate8.Text = value
                    PropertyHasChanged("ElcDate8")
                End If
            End Set
        End Property

        Public Property ElcDate9() As String
            Get
                Return _elcDate9.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcDate9", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcDate9.Equals(value) Then
                    _elcDate9.Text = value
                    PropertyHasChanged("ElcDate9")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Same text pass-through as the date properties, backed by a SmartPeriod holder.
        ''' ElcPeriod2 to ElcPeriod5 repeat it for their own ELC_PERIOD columns.
        ''' </summary>
        Public Property ElcPeriod1() As String
            Get
                Return _elcPeriod1.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcPeriod1", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcPeriod1.Equals(value) Then
                    _elcPeriod1.Text = value
                    PropertyHasChanged("ElcPeriod1")
                End If
            End Set
        End Property

        Public Property ElcPeriod2() As String
            Get
                Return _elcPeriod2.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcPeriod2", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcPeriod2.Equals(value) Then
                    _elcPeriod2.Text = value
                    PropertyHasChanged("ElcPeriod2")
                End If
            End Set
        End Property

        Public Property ElcPeriod3() As String
            Get
                Return _elcPeriod3.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcPeriod3", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcPeriod3.Equals(value) Then
                    _elcPeriod3.Text = value
                    PropertyHasChanged("ElcPeriod3")
                End If
            End Set
        End Property

        Public Property ElcPeriod4() As String
            Get
                Return _elcPeriod4.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcPeriod4", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcPeriod4.Equals(value) Then
                    _elcPeriod4.Text = value
                    PropertyHasChanged("ElcPeriod4")
                End If
            End Set
        End Property

        Public Property ElcPeriod5() As String
            Get
                Return _elcPeriod5.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ElcPeriod5", True)
                If value Is Nothing Then value = String.Empty
                If Not _elcPeriod5.Equals(value) Then
                    _elcPeriod5.Text = value
                    PropertyHasChanged("ElcPeriod5")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Plain string value with no holder type. The setter stores the text as given, FetchObject
        ''' trims trailing spaces and AddInsertParameters trims both ends. NcElc1 to NcElc9 repeat
        ''' this pattern.
        ''' </summary>
        Public Property NcElc0() As String
            Get
                Return _ncElc0
            End Get
            Set(ByVal value As String)
                CanWriteProperty("NcElc0", True)
                If value Is Nothing Then value = String.Empty
                If Not _ncElc0.Equals(value) Then
                    _ncElc0 = value
                    PropertyHasChanged("NcElc0")
                End If
            End Set
        End Property

        Public Property NcElc1() As String
            Get
                Return _ncElc1
            End Get
            Set(ByVal value As String)
                CanWriteProperty("NcElc1", True)
                If value Is Nothing Then value = String.Empty
                If Not _ncElc1.Equals(value) Then
                    _ncElc1 = value
                    PropertyHasChanged("NcElc1")
                End If
            End Set
        End Property

        Public Property NcElc2() As String
            Get
                Return _ncElc2
            End Get
            Set(ByVal value As String)
                CanWriteProperty("NcElc2", True)
                If value Is Nothing Then value = String.Empty
                If Not _ncElc2.Equals(value) Then
                    _ncElc2 = value
                    PropertyHasChanged("NcElc2")
                End If
            End Set
        End Property

        Public Property NcElc3() As String
            Get
                Return _ncElc3
            End Get
            Set(ByVal value As String)
                CanWriteProperty("NcElc3", True)
                If value Is Nothing Then value = String.Empty
                If Not _ncElc3.Equals(value) Then
                    _ncElc3 = value
                    PropertyHasChanged("NcElc3")
                End If
            End Set
        End Property

        Public Property NcElc4() As String
            Get
                Return _ncElc4
            End Get
            Set(ByVal value As String)
                CanWriteProperty("NcElc4", True)
                If value Is Nothing Then value = String.Empty
                If Not _ncElc4.Equals(value) Then
                    _ncElc4 = value
                    PropertyHasChanged("NcElc4")
                End If
            End Set
        End Property

        Public Property NcElc5() As String
            Get
                Return _ncElc5
            End Get
            Set(ByVal value As String)
                CanWriteProperty("NcElc5", True)
                If value Is Nothing Then value = String.Empty
                If Not _ncElc5.Equals(value) Then
                    _ncElc5 = value
                    PropertyHasChanged("NcElc5")
                End If
            End Set
        End Property

        Public Property NcElc6() As String
            Get
                Return _ncElc6
            End Get
            Set(ByVal value As String)
                CanWriteProperty("NcElc6", True)
                If value Is Nothing Then value = String.Empty
                If Not _ncElc6.Equals(value) Then
                    _ncElc6 = value
                    PropertyHasChanged("NcElc6")
                End If
            End Set
        End Property

        Public Property NcElc7() As String
            Get
                Return _ncElc7
            End Get
            Set(ByVal value As String)
                CanWriteProperty("NcElc7", True)
                If value Is Nothing Then value = String.Empty
                If Not _ncElc7.Equals(value) Then
                    _ncElc7 = value
                    PropertyHasChanged("NcElc7")
                End If
            End Set
        End Property

        Public Property NcElc8() As String
            Get
                Return _ncElc8
            End Get
            Set(ByVal value As String)
                CanWriteProperty("NcElc8", True)
                If value Is Nothing Then value = String.Empty
                If Not _ncElc8.Equals(value) Then
                    _ncElc8 = value
                    PropertyHasChanged("NcElc8")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Last text extension value. The NC_ELC columns run from 0 to 9 in both FetchObject and
        ''' AddInsertParameters.
        ''' </summary>
        Public Property NcElc9() As String
            Get
                Return _ncElc9
            End Get
            Set(ByVal value As String)
                CanWriteProperty("NcElc9", True)
                If value Is Nothing Then value = String.Empty
                If Not _ncElc9.Equals(value) Then
                    _ncElc9 = value
                    PropertyHasChanged("NcElc9")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Return the business object key
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides Function GetIdValue() As Object
            ' CSLA's BusinessBase builds Equals, GetHashCode and ToString from this value. Two
            ' instances with the same contract number therefore count as equal even when their
            ' versions differ.
            Return _ctrNo
        End Function

        ''' <summary>
        ''' Orders objects by contract number, ignoring spaces around both values. The argument is
        ''' turned into text with ToString, so it can be a plain string or another ECE, whose
        ''' ToString CSLA derives from GetIdValue. Comparing a _ctrNo of "A01 " with " A02" trims
        ''' both to A01 and A02 and returns -1.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            Dim _c As String = IDObject.ToString
            Dim _cTrim As String = _c.Trim

            ' The < and > operators compare strings by the project's Option Compare setting, which
            ' is binary unless changed, so under the default, letter case affects the order.
            If _ctrNo.Trim < _cTrim Then
                Return -1
            ElseIf _ctrNo.Trim > _cTrim Then
                Return 1
            Else
                Return 0
            End If
        End Function
#End Region

#Region " Validation Rules "

        Private Sub AddSharedCommonRules()
        End Sub

        ''' <summary>
        ''' Rules are generated from the ECE schema's field list, not written per property, so
        ''' changing a field's Required flag, regex pattern or lookup mapping in that schema changes
        ''' validation here. Each field gets up to three rules, with priorities 0, 1 and 2. CSLA
        ''' runs lower priorities first, so emptiness is checked before the pattern and the pattern
        ''' before the lookup.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()

            ' A field that is Required and has a regex pattern but no lookup mapping gets
            ' StringRequired at priority 0 and RegExMatch at priority 1; a field with none of the
            ' three gets no rule. The lookup rule is added only when CATMAPInfoList.ContainsCode
            ' reports the field, and it checks the value with LKUInfoList.ContainsLiveCode.
            For Each _field As ClassField In ClassSchema(Of ECE)._fieldList
                ' ko duoc rong
                If _field.Required Then _
                    ValidationRules.AddRule(AddressOf CommonRules.StringRequired, _field.FieldName, 0)

                ' check mask
                If Not String.IsNullOrEmpty(_field.RegexPattern) Then _
                    ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
                        New CommonRules.RegExRuleArgs(_field.FieldName, _field.RegexPattern), 1)

                ' check Lookup
                If CATMAPInfoList.ContainsCode(_field, Nothing) Then ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, _field.FieldName, 2)

            Next

            MyBase.AddBusinessRules()
        End Sub

#End Region

#Region " Factory Methods "

#Region "Creator"
        ''' <summary>
        ''' Builds an instance directly without the data portal. No key is set, DataPortal_Create
        ''' does not run, and no rules are checked up front.
        ''' </summary>
        Public Shared Function BlankECE() As ECE
            Return New ECE()
        End Function

        ''' <summary>
        ''' Refuses a contract number that KeyDuplicated finds in the table by its 23-character
        ''' prefix, throwing a SecurityException with the NOACCESS resource message formatted with
        ''' the ECE resource name. Otherwise the data portal creates the object through
        ''' DataPortal_Create, which runs locally because of RunLocal.
        ''' </summary>
        Public Shared Function NewECE(ByVal pCtrNo As String) As ECE
            If KeyDuplicated(pCtrNo) Then _
            Throw New Security.SecurityException( _
                String.Format(ResStr("NOACCESS"), _
                ResStr("ECE")))

            Return DataPortal.Create(Of ECE)(New Criteria(pCtrNo))
        End Function

        ''' <summary>
        ''' Trims the id before creating, so " C001 " is checked and stored as C001.
        ''' </summary>
        Public Shared Function NewBO(ByVal ID As String) As ECE
            Dim _i As String = ID.Trim
            Return NewECE(_i)
        End Function

#End Region

#Region "Getter"
        ''' <summary>
        ''' Fetches through the data portal with the contract number as given; unlike GetBO, it does
        ''' not trim it.
        ''' </summary>
        Public Shared Function GetECE(ByVal pCtrNo As String) As ECE
            Return DataPortal.Fetch(Of ECE)(New Criteria(pCtrNo))
        End Function

        Public Shared Function GetBO(ByVal ID As String) As ECE
            Dim _i As String = ID.Trim
            Return GetECE(_i)
        End Function

        ''' <summary>
        ''' Interface form of GetBO for callers that only see IGenPartObject. It is an instance
        ''' method, but it ignores this instance's state and returns a separately fetched object.
        ''' </summary>
        Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
            Return GetBO(id)
        End Function
#End Region

#Region "Deleter"
        ''' <summary>
        ''' Deletes by contract number without loading the object first. The data portal runs
        ''' DataPortal_Delete on an instance whose _version was never loaded, so the key built there
        ''' carries an empty version through Nz.
        ''' </summary>
        Public Shared Sub DeleteECE(ByVal pCtrNo As String)
            DataPortal.Delete(New Criteria(pCtrNo))
        End Sub
#End Region

#Region "Saver"

        ''' <summary>
        ''' Throws a ValidationException when nothing has changed or when the object is not savable,
        ''' checked in that order, so an unchanged invalid object reports NOTDIRTY rather than
        ''' INVALID. ApplyEdit commits any open edit level before saving. Callers should keep the
        ''' object returned by MyBase.Save, because the data portal may hand back a different
        ''' instance.
        ''' </summary>
        Public Overrides Function Save() As ECE
            ' Kiem tra ve trang thai cua BO
            If Not Me.IsDirty Then _
            Throw New Validation.ValidationException(ResStr("NOTDIRTY"))
            If Not Me.IsSavable Then _
            Throw New Validation.ValidationException( _
                String.Format(ResStr("INVALID"), _
                ResStr("ECE")))

            ' Thuc hien thao tac luu du lieu
            Me.ApplyEdit()

            ' Clearing the list cache before the portal call means the next ECEInfoList read on
            ' the client reloads. DataPortal_OnDataPortalInvokeComplete clears it again on the
            ' server side.
            ECEInfoList.InvalidateCache()
            Return MyBase.Save()
        End Function

#End Region

#Region "Cloner"

        ''' <summary>
        ''' Copies this object with CSLA's Clone, gives the copy the trimmed new contract number and
        ''' marks it new, so its next Save writes it as a new record. _version and every other value
        ''' come from the source, so the saved key is the new contract number packed with the
        ''' source's version. The source object itself is not changed.
        ''' </summary>
        Public Function CloneECE(ByVal ID As String) As ECE
            Dim _cloned As ECE = MyBase.Clone

            Dim _i As String = ID.Trim
            _cloned._ctrNo = _i

            ' MarkNew also marks the copy dirty, which lets Save pass its IsDirty check even
            ' though no property was edited.
            _cloned.MarkNew()
            _cloned.ApplyEdit()
            Return _cloned
        End Function

        ''' <summary>
        ''' Interface entry point for callers that only see IGenPartObject; it returns the clone as
        ''' Object.
        ''' </summary>
        Public Overloads Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
            Return CloneECE(newId)
        End Function

#End Region

#Region "Data Access"

        ' Tao 1 thuc the moi
        <RunLocalAttribute()> _
        Private Sub DataPortal_Create(ByVal criteria As Criteria)
            ' Only the contract number comes from the criteria; every other field keeps its
            ' declared default.
            _ctrNo = criteria._ctrNo

            ' Checking all rules at once flags a required field that starts empty, such as
            ' EmplCode if the schema requires it, before the user edits anything.
            ValidationRules.CheckRules()
        End Sub

        ' Lay du lieu tu co so du lieu
        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using _cnn As ConnectionManager = ConnectionManager.GetManager
                Using _cm As SqlCommand = _cnn.Connection.CreateSQLCommand
                    ' The XML literal holds the SQL text, and .Value.Trim turns it into a plain
                    ' string. Matching the first 23 characters of CTR_NO returns every row that
                    ' shares that prefix, and ORDER BY CTR_NO DESC puts the highest-sorting key
                    ' first. SQL Server ignores trailing spaces when comparing with =, so a
                    ' criteria value shorter than 23 characters still matches a prefix padded with
                    ' spaces.
                    _cm.CommandText = <script>SELECT * FROM velvatix_HR_EMPL_CONTRACT_EXT WHERE DTB=@DTB AND substring(CTR_NO,1,23)=@CTR_NO ORDER BY CTR_NO DESC</script>.Value.Trim
                    _cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                    ' The criteria value is sent as given; GetBO trims it first, GetECE does not.
                    _cm.Parameters.AddWithValue("@CTR_NO", If(criteria._ctrNo, String.Empty))

                    ' SafeDataReader turns database nulls into empty strings and zeros, which lets
                    ' FetchObject read every column without null checks.
                    Using _dr As New SafeDataReader(_cm.ExecuteReader)
                        ' Only the first row is read. When no row matches, FetchObject is skipped
                        ' and the fields keep their defaults, but MarkOld below still runs, so the
                        ' caller gets an object marked as existing with empty values rather than
                        ' an error.
                        If _dr.Read Then FetchObject(_dr)
                        ' MarkOld clears IsNew and the dirty flag, so a later Save goes to
                        ' DataPortal_Update.
                        MarkOld()
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Copies one reader row into the fields without going through the property setters, so a
        ''' load causes no write-permission checks, no dirty marking and no rule runs.
        ''' </summary>
        Private Sub FetchObject(ByVal dr As SafeDataReader)
            ' Lay du lieu vao cac thuoc tinh noi tai
            Dim _s As String = dr.GetString("CTR_NO")
            ' The stored CTR_NO holds both key parts. GetSubData pulls each part out using ELC's
            ' schema layout, the same layout AddInsertParameters uses to pack them, and each part
            ' is trimmed.
            _ctrNo = ClassSchema(Of ELC).GetSubData("_ctrNo", _s).Trim
            _version = ClassSchema(Of ELC).GetSubData("_version", _s).Trim
            ' Trailing padding from the column is dropped, so EmplCode compares equal to a value
            ' typed without it.
            _emplCode = dr.GetString("EMPL_CODE").TrimEnd
            ' Each decimal column is converted to text and handed to the holder's Text, so every
            ' number goes through the holder's text conversion. A null column arrives as 0 from
            ' SafeDataReader.
            _elcValue01.Text = dr.GetDecimal("ELC_VALUE01")
            _elcValue02.Text = dr.GetDecimal("ELC_VALUE02")
            _elcValue03.Text = dr.GetDecimal("ELC_VALUE03")
            _elcValue04.Text = dr.GetDecimal("ELC_VALUE04")
            _elcValue05.Text = dr.GetDecimal("ELC_VALUE05")
            _elcValue06.Text = dr.GetDecimal("ELC_VALUE06")
            _elcValue07.Text = dr.GetDecimal("ELC_VALUE07")
            _elcValue08.Text = dr.GetDecimal("ELC_VALUE08")
            _elcValue09.Text = dr.GetDecimal("ELC_VALUE09")
            _elcValue10.Text = dr.GetDecimal("ELC_VALUE10")
            _elcValue11.Text = dr.GetDecimal("ELC_VALUE11")
            _elcValue12.Text = dr.GetDecimal("ELC_VALUE12")
            _elcValue13.Text = dr.GetDecimal("ELC_VALUE13")
            _elcValue14.Text = dr.GetDecimal("ELC_VALUE14")
            _elcValue15.Text = dr.GetDecimal("ELC_VALUE15")
            _elcValue16.Text = dr.GetDecimal("ELC_VALUE16")
            _elcValue17.Text = dr.GetDecimal("ELC_VALUE17")
            _elcValue18.Text = dr.GetDecimal("ELC_VALUE18")
            _elcValue19.Text = dr.GetDecimal("ELC_VALUE19")
            _elcValue20.Text = dr.GetDecimal("ELC_VALUE20")
            _elcValue21.Text = dr.GetDecimal("ELC_VALUE21")
            _elcValue22.Text = dr.GetDecimal("ELC_VALUE22")
            _elcValue23.Text = dr.GetDecimal("ELC_VALUE23")
            _elcValue24.Text = dr.GetDecimal("ELC_VALUE24")
            _elcValue25.Text = dr.GetDecimal("ELC_VALUE25")
            _elcValue26.Text = dr.GetDecimal("ELC_VALUE26")
            _elcValue27.Text = dr.GetDecimal("ELC_VALUE27")
            _elcValue28.Text = dr.GetDecimal("ELC_VALUE28")
            _elcValue29.Text = dr.GetDecimal("ELC_VALUE29")
            _elcValue30.Text = dr.GetDecimal("ELC_VALUE30")
            _elcValue31.Text = dr.GetDecimal("ELC_VALUE31")
            _elcValue32.Text = dr.GetDecimal("ELC_VALUE32")
            _elcValue33.Text = dr.GetDecimal("ELC_VALUE33")
            _elcValue34.Text = dr.GetDecimal("ELC_VALUE34")
            _elcValue35.Text = dr.GetDecimal("ELC_VALUE35")
            _elcValue36.Text = dr.GetDecimal("ELC_VALUE36")
            _elcValue37.Text = dr.GetDecimal("ELC_VALUE37")
            _elcValue38.Text = dr.GetDecimal("ELC_VALUE38")
            _elcValue39.Text = dr.GetDecimal("ELC_VALUE39")

            ' Dates are stored as integers. The holder receives the integer's digit text, so the
            ' stored integer form must be one that its Text setter accepts.
            _elcDate0.Text = dr.GetInt32("ELC_DATE0")
            _elcDate1.Text = dr.GetInt32("ELC_DATE1")
            _elcDate2.Text = dr.GetInt32("ELC_DATE2")
            _elcDate3.Text = dr.GetInt32("ELC_DATE3")
            _elcDate4.Text = dr.GetInt32("ELC_DATE4")
            _elcDate5.Text = dr.GetInt32("ELC_DATE5")
            _elcDate6.Text = dr.GetInt32("ELC_DATE6")
            _elcDate7.Text = dr.GetInt32("ELC_DATE7")
            _elcDate8.Text = dr.GetInt32("ELC_DATE8")
            _elcDate9.Text = dr.GetInt32("ELC_DATE9")

            ' Periods are read the same way, from integer columns into the SmartPeriod holders.
            _elcPeriod1.Text = dr.GetInt32("ELC_PERIOD1")
            _elcPeriod2.Text = dr.GetInt32("ELC_PERIOD2")
            _elcPeriod3.Text = dr.GetInt32("ELC_PERIOD3")
            _elcPeriod4.Text = dr.GetInt32("ELC_PERIOD4")
            _elcPeriod5.Text = dr.GetInt32("ELC_PERIOD5")

            ' Text columns lose trailing padding only; leading spaces are kept.
            _ncElc0 = dr.GetString("NC_ELC0").TrimEnd()
            _ncElc1 = dr.GetString("NC_ELC1").TrimEnd()
            _ncElc2 = dr.GetString("NC_ELC2").TrimEnd()
            _ncElc3 = dr.GetString("NC_ELC3").TrimEnd()
            _ncElc4 = dr.GetString("NC_ELC4").TrimEnd()
            _ncElc5 = dr.GetString("NC_ELC5").TrimEnd()
            _ncElc6 = dr.GetString("NC_ELC6").TrimEnd()
            _ncElc7 = dr.GetString("NC_ELC7").TrimEnd()
            _ncElc8 = dr.GetString("NC_ELC8").TrimEnd()
            _ncElc9 = dr.GetString("NC_ELC9").TrimEnd()

        End Sub

        ' Ghi mot thuc the vao CSDL
        Protected Overrides Sub DataPortal_Insert()
            ' Calls velvatix_ECE_InsertUpdate as a stored procedure, and the same call serves
            ' updates, so the procedure receives the full row every time.
            Using _cnn As ConnectionManager = ConnectionManager.GetManager
                Using _cm As SqlCommand = _cnn.Connection.CreateSQLCommand
                    _cm.CommandType = CommandType.StoredProcedure
                    _cm.CommandText = "velvatix_ECE_InsertUpdate"

                    ' All parameters come from AddInsertParameters, so a column added to the
                    ' procedure needs to be added there once to cover both insert and update.
                    AddInsertParameters(_cm)
                    _cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Sends every persisted field as a named parameter. AddWithValue infers each SQL type from
        ''' the .NET value, so the types returned by the holders' DBValue decide the parameter
        ''' types.
        ''' </summary>
        Private Sub AddInsertParameters(ByVal cm As SqlCommand)
            cm.Parameters.AddWithValue("@DTB", _DTB)

            ' Xu ly de ghep du lieu cac thanh phan cua khoa lai thanh 1 chuoi gia tri duy nhat.
            Dim _id As String = String.Empty
            ' The contract number and then the version are packed in this order into one key
            ' string. DataPortal_Delete repeats the same two calls, so a delete matches exactly
            ' the key that was written.
            ClassSchema(Of ELC).SetSubData("_ctrNo", _ctrNo, _id)
            ' Nz replaces a Nothing version with String.Empty, as happens on a new object that
            ' never went through FetchObject.
            ClassSchema(Of ELC).SetSubData("_version", Nz(_version, String.Empty), _id)
            cm.Parameters.AddWithValue("@CTR_NO", _id)

            ' Both ends are trimmed on save, while FetchObject trims only the end on load.
            cm.Parameters.AddWithValue("@EMPL_CODE", _emplCode.Trim)

            ' Each holder supplies its own database form through DBValue, and the display
            ' formatting in the property getters plays no part in what is saved.
            cm.Parameters.AddWithValue("@ELC_VALUE01", _elcValue01.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE02", _elcValue02.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE03", _elcValue03.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE04", _elcValue04.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE05", _elcValue05.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE06", _elcValue06.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE07", _elcValue07.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE08", _elcValue08.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE09", _elcValue09.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE10", _elcValue10.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE11", _elcValue11.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE12", _elcValue12.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE13", _elcValue13.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE14", _elcValue14.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE15", _elcValue15.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE16", _elcValue16.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE17", _elcValue17.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE18", _elcValue18.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE19", _elcValue19.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE20", _elcValue20.DBValue)

            cm.Parameters.AddWithValue("@ELC_VALUE21", _elcValue21.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE22", _elcValue22.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE23", _elcValue23.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE24", _elcValue24.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE25", _elcValue25.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE26", _elcValue26.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE27", _elcValue27.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE28", _elcValue28.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE29", _elcValue29.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE30", _elcValue30.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE31", _elcValue31.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE32", _elcValue32.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE33", _elcValue33.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE34", _elcValue34.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE35", _elcValue35.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE36", _elcValue36.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE37", _elcValue37.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE38", _elcValue38.DBValue)
            cm.Parameters.AddWithValue("@ELC_VALUE39", _elcValue39.DBValue)

            ' Dates go back through DBValue to the integer ELC_DATE columns that FetchObject reads
            ' with GetInt32.
            cm.Parameters.AddWithValue("@ELC_DATE0", _elcDate0.DBValue)
            cm.Parameters.AddWithValue("@ELC_DATE1", _elcDate1.DBValue)
            cm.Parameters.AddWithValue("@ELC_DATE2", _elcDate2.DBValue)
            cm.Parameters.AddWithValue("@ELC_DATE3", _elcDate3.DBValue)
            cm.Parameters.AddWithValue("@ELC_DATE4", _elcDate4.DBValue)
            cm.Parameters.AddWithValue("@ELC_DATE5", _elcDate5.DBValue)
            cm.Parameters.AddWithValue("@ELC_DATE6", _elcDate6.DBValue)
            cm.Parameters.AddWithValue("@ELC_DATE7", _elcDate7.DBValue)
            cm.Parameters.AddWithValue("@ELC_DATE8", _elcDate8.DBValue)
            cm.Parameters.AddWithValue("@ELC_DATE9", _elcDate9.DBValue)

            cm.Parameters.AddWithValue("@ELC_PERIOD1", _elcPeriod1.DBValue)
            cm.Parameters.AddWithValue("@ELC_PERIOD2", _elcPeriod2.DBValue)
            cm.Parameters.AddWithValue("@ELC_PERIOD3", _elcPeriod3.DBValue)
            cm.Parameters.AddWithValue("@ELC_PERIOD4", _elcPeriod4.DBValue)
            cm.Parameters.AddWithValue("@ELC_PERIOD5", _elcPeriod5.DBValue)

            ' Text values are trimmed on both sides before saving.
            cm.Parameters.AddWithValue("@NC_ELC0", _ncElc0.Trim)
            cm.Parameters.AddWithValue("@NC_ELC1", _ncElc1.Trim)
            cm.Parameters.AddWithValue("@NC_ELC2", _ncElc2.Trim)
            cm.Parameters.AddWithValue("@NC_ELC3", _ncElc3.Trim)
            cm.Parameters.AddWithValue("@NC_ELC4", _ncElc4.Trim)
            cm.Parameters.AddWithValue("@NC_ELC5", _ncElc5.Trim)
            cm.Parameters.AddWithValue("@NC_ELC6", _ncElc6.Trim)
            cm.Parameters.AddWithValue("@NC_ELC7", _ncElc7.Trim)
            cm.Parameters.AddWithValue("@NC_ELC8", _ncElc8.Trim)
            cm.Parameters.AddWithValue("@NC_ELC9", _ncElc9.Trim)

        End Sub

        ' Cap nhat mot thuc the vao CSDL
        Protected Overrides Sub DataPortal_Update()
            ' As a result, a fetched object and a new one send identical parameters: IsNew only
            ' decides which portal method runs, not what is sent.
            DataPortal_Insert() ' Do su dung Stored Procedure
        End Sub

        ' Xoa thuc the
        Protected Overrides Sub DataPortal_DeleteSelf()
            ' Reached when an object marked for deletion is saved. The criteria carries only the
            ' contract number, and DataPortal_Delete packs it with this instance's own _version,
            ' so the row for the loaded version is the one removed.
            DataPortal_Delete(New Criteria(_ctrNo))
        End Sub

        Private Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using _cnn As ConnectionManager = ConnectionManager.GetManager
                Using _cm As SqlCommand = _cnn.Connection.CreateSQLCommand
                    Dim _id As String = String.Empty
                    ' The key is rebuilt from the criteria's contract number and this object's
                    ' _version with the same layout as on insert. It is matched exactly on
                    ' CTR_NO, so only the row for this one version is removed. Fetch and
                    ' KeyDuplicated match on the 23-character prefix instead.
                    ClassSchema(Of ELC).SetSubData("_ctrNo", criteria._ctrNo, _id)
                    ClassSchema(Of ELC).SetSubData("_version", Nz(_version, String.Empty), _id)
                    _cm.CommandText = <SqlText>DELETE velvatix_HR_EMPL_CONTRACT_EXT WHERE DTB=@DTB AND CTR_NO=@CTR_NO</SqlText>.Value.Trim
                    _cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                    _cm.Parameters.AddWithValue("@CTR_NO", If(_id, String.Empty))
                    _cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Runs after every data portal operation on this type, including fetches and deletes, but
        ''' clears the cache only when the code is executing on the server. With a local portal the
        ''' location is the client and nothing happens here.
        ''' </summary>
        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
            If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then _
            ECEInfoList.InvalidateCache()
        End Sub

#End Region

#Region "Check Exists"
        ''' <summary>
        ''' Answers from ECEInfoList.ContainsCode rather than from the database, so the result
        ''' reflects whatever that list holds; KeyDuplicated queries the table directly.
        ''' </summary>
        Public Overloads Shared Function Exists(ByVal pCtrNo As String) As Boolean
            Return ECEInfoList.ContainsCode(pCtrNo, Nothing)
        End Function
#End Region

#Region "Check Duplidated Key"
        Public Shared Function KeyDuplicated(ByVal pCtrNo As String) As Boolean
            Using _cnn As ConnectionManager = ConnectionManager.GetManager
                Using _cm As SqlCommand = _cnn.Connection.CreateSQLCommand
                    _cm.CommandText = <SqlText>SELECT COUNT(*) FROM velvatix_HR_EMPL_CONTRACT_EXT WHERE DTB=@DTB AND  substring(CTR_NO,1,23)=@CTR_NO</SqlText>.Value.Trim
                    _cm.Parameters.AddWithValue("@DTB", If(Context.velvatixContext.CurrentBECode, String.Empty))
                    _cm.Parameters.AddWithValue("@CTR_NO", If(pCtrNo, String.Empty))
                    Return CInt(_cm.ExecuteScalar()) > 0
                End Using
            End Using
        End Function
#End Region

#End Region

#Region "Extra Services"
        ''' <summary>
        ''' Shadows hides any same-named member of the base class. These members implement
        ''' IGenPartObject for callers that work with the object only through that interface.
        ''' </summary>
        Public Shadows Function myCommands() As String() Implements IGenPartObject.myCommands
            Return StandardReferenceCommands()
        End Function

        Public Shadows Function myFullName() As String Implements IGenPartObject.myFullName
            ' Full type name, namespace included, from GetType(ECE).ToString.
            Return GetType(ECE).ToString
        End Function

        Public Shadows Function myName() As String Implements IGenPartObject.myName
            Return GetType(ECE).ToString.Leaf
        End Function

        Public Shadows Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
            ' Returns the list from ECEInfoList.GetECEInfoList, the same list whose cache Save and
            ' the portal completion handler clear.
            Return ECEInfoList.GetECEInfoList
        End Function
#End Region

#Region "IDocLink"

        ''' <summary>
        ''' Builds a reference from ELC's type leaf, a # sign and _emplCode. It uses the employee
        ''' code, not the contract number, so every ECE row for employee E001 gives the same
        ''' reference ending in #E001.
        ''' </summary>
        Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
            Return String.Format("{0}#{1}", GetType(ELC).ToString.Leaf, _emplCode)
        End Function

        ''' <summary>
        ''' String.Format with no arguments returns the text unchanged as long as it has no braces,
        ''' so this is just ELC's type leaf.
        ''' </summary>
        Public Function Get_TransType() As String Implements IDocLink.Get_TransType
            Return String.Format(GetType(ELC).ToString.Leaf())
        End Function

#End Region

#Region "Criteria"
        ''' <summary>
        ''' Carries the contract number to DataPortal_Create, DataPortal_Fetch and
        ''' DataPortal_Delete. It is Serializable because the data portal may send it to a remote
        ''' server, and because it is nested in ECE, the CSLA data portal can find ECE from its
        ''' declaring type.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            ''' <summary>
            ''' Starts as String.Empty, but the constructor overwrites it, so a Nothing argument
            ''' stays Nothing. DataPortal_Fetch replaces Nothing with String.Empty when it binds the
            ''' parameter.
            ''' </summary>
            Public _ctrNo As String = String.Empty
            Sub New(ByVal pCtrNo As String)
                _ctrNo = pCtrNo
            End Sub
        End Class
#End Region


    End Class
End Namespace

' Maps one row of a health table to a LINQ to SQL entity, with one property per column, each
' backed by a private field named after it with a leading underscore. The column attributes name
' those fields as Storage, so when a DataContext materializes a row it writes the fields directly
' and no change events fire during loading. Only application code that assigns a property runs a
' setter. Each setter calls SendPropertyChanging before it stores the value and
' SendPropertyChanged after. A DataContext listening to these events relies on that order to
' snapshot the original values before modification. The two Send methods are the only places in
' the class where events are raised.
Imports System
Imports System.Data
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.ComponentModel
''' <summary>
''' Maps the class to the dbo.velvatix_HR_EMPL_HEALTH table. DTB and PAGE_NO together form the
''' primary key, so the mapping lets one EMPL_CODE appear on any number of rows. Every setter
''' follows the same pattern: it raises PropertyChanging, stores the value, then raises
''' PropertyChanged, and only when the value really differs.
''' </summary>
<System.Data.Linq.Mapping.TableAttribute(Name:="dbo.velvatix_HR_EMPL_HEALTH")>  _
Public Class velvatix_HR_EHR
    Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged
    
    ''' <summary>
    ''' A single shared instance is reused for every PropertyChanging notification from every object
    ''' of this class, so no allocation happens per change. Its property name is String.Empty rather
    ''' than the changing property's name, so a PropertyChanging handler cannot tell which property
    ''' is about to change.
    ''' </summary>
    Private Shared emptyChangingEventArgs As PropertyChangingEventArgs = New PropertyChangingEventArgs(String.Empty)
    
    Private _DTB As String
    
    Private _PAGE_NO As Integer
    
    Private _EMPL_CODE As String
    
    Private _DOCTOR_NAME As String
    
    Private _DOCTOR_CONTACT As String
    
    ''' <summary>
    ''' Decimal fields start at 0 rather than Nothing, so a new record that never sets HEIGHT or
    ''' WEIGHT is saved with 0 in these NOT NULL columns.
    ''' </summary>
    Private _HEIGHT As Decimal
    
    Private _WEIGHT As Decimal
    
    Private _THORAX_ASPIRATION As String
    
    Private _THORAX_EXHALE As String
    
    Private _THORAX_AVERAGE As String
    
    Private _BLOOD_GROUP As String
    
    Private _BLOOD_PRESSURE As String
    
    Private _TENSION_OF_PULSE As String
    
    Private _HEART As String
    
    Private _OPTIC_LEFT_EYE As String
    
    Private _OPTIC_RIGHT_EYE As String
    
    Private _LUNG As String
    
    Private _DIGEST As String
    
    Private _NERVOUS As String
    
    Private _REPORODUCTION As String
    
    Private _URETHRA As String
    
    Private _DERMAL As String
    
    Private _EAR As String
    
    Private _NOSE As String
    
    Private _THROAT As String
    
    Private _TOOTH As String
    
    Private _DISABILITY As String
    
    Private _ALLERGY As String
    
    Private _NOTES As String
    
    ''' <summary>
    ''' Like the Decimal fields, this Integer starts at 0, so an unassigned UPDATED is saved as 0.
    ''' </summary>
    Private _UPDATED As Integer
    
    Private _UPDATED_BY As String
    
    
    ''' <summary>
    ''' All String fields start as Nothing, although every String column is mapped NOT NULL with
    ''' CanBeNull false. A record created here therefore needs each String property assigned before
    ''' it is inserted. The Integer and Decimal fields already hold 0.
    ''' </summary>
    Public Sub New()
        MyBase.New
    End Sub
    
    ''' <summary>
    ''' Char(3) is fixed length, so the database pads shorter values with trailing spaces. For
    ''' example, "AB" saved comes back as "AB " on the next load, and assigning "AB" to that loaded
    ''' object compares unequal in the setter and raises both events. Changing a key property on an
    ''' object a DataContext already tracks makes SubmitChanges fail, so set DTB and PAGE_NO before
    ''' the object is attached or inserted.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_DTB", DbType:="Char(3) NOT NULL", CanBeNull:=false, IsPrimaryKey:=true)>  _
    Public Property DTB() As String
        Get
            Return Me._DTB
        End Get
        Set
            ' The Shared String.Equals accepts Nothing on either side: two Nothing values count as
            ' equal and raise nothing, while Nothing against "" counts as a change. The comparison
            ' is ordinal and case-sensitive, so replacing "abc" with "ABC" is a change.
            If (String.Equals(Me._DTB, value) = false) Then
                ' Raised while the field still holds the old value, so a listener that snapshots
                ' the object here records the value from before the assignment. Moving this call
                ' after the store would lose that value.
                Me.SendPropertyChanging
                Me._DTB = value
                ' The literal must match the property name. Renaming the property without changing
                ' this string leaves PropertyChanged reporting the old name.
                Me.SendPropertyChanged("DTB")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Second half of the key: together with DTB it identifies a row, so ("X01", 1) and ("X01", 2)
    ''' are separate records. No CanBeNull is given because an Integer cannot hold Nothing.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_PAGE_NO", DbType:="Int NOT NULL", IsPrimaryKey:=true)>  _
    Public Property PAGE_NO() As Integer
        Get
            Return Me._PAGE_NO
        End Get
        Set
            ' Plain value comparison. On a new object PAGE_NO is already 0, so assigning 0 raises
            ' no events and leaves the object looking unchanged.
            If ((Me._PAGE_NO = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._PAGE_NO = value
                Me.SendPropertyChanged("PAGE_NO")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Char(15) pads shorter codes with trailing spaces, so a code read back is 15 characters long,
    ''' and an equality test against an unpadded code is false.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_EMPL_CODE", DbType:="Char(15) NOT NULL", CanBeNull:=false)>  _
    Public Property EMPL_CODE() As String
        Get
            Return Me._EMPL_CODE
        End Get
        Set
            If (String.Equals(Me._EMPL_CODE, value) = false) Then
                Me.SendPropertyChanging
                Me._EMPL_CODE = value
                Me.SendPropertyChanged("EMPL_CODE")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_DOCTOR_NAME", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)>  _
    Public Property DOCTOR_NAME() As String
        Get
            Return Me._DOCTOR_NAME
        End Get
        Set
            If (String.Equals(Me._DOCTOR_NAME, value) = false) Then
                Me.SendPropertyChanging
                Me._DOCTOR_NAME = value
                Me.SendPropertyChanged("DOCTOR_NAME")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' NChar(10) is fixed length, so a value read back is padded to ten characters. Values longer
    ''' than ten characters do not fit the column, and nothing here checks length before a save.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_DOCTOR_CONTACT", DbType:="NChar(10) NOT NULL", CanBeNull:=false)>  _
    Public Property DOCTOR_CONTACT() As String
        Get
            Return Me._DOCTOR_CONTACT
        End Get
        Set
            If (String.Equals(Me._DOCTOR_CONTACT, value) = false) Then
                Me.SendPropertyChanging
                Me._DOCTOR_CONTACT = value
                Me.SendPropertyChanged("DOCTOR_CONTACT")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Decimal(18,2) keeps two decimal places, so digits beyond the second fractional place are not
    ''' stored as given.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_HEIGHT", DbType:="Decimal(18,2) NOT NULL")>  _
    Public Property HEIGHT() As Decimal
        Get
            Return Me._HEIGHT
        End Get
        Set
            ' Decimal equality is numeric, so replacing 1.5 with 1.50 raises no events even though
            ' the scale differs.
            If ((Me._HEIGHT = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._HEIGHT = value
                Me.SendPropertyChanged("HEIGHT")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_WEIGHT", DbType:="Decimal(18,2) NOT NULL")>  _
    Public Property WEIGHT() As Decimal
        Get
            Return Me._WEIGHT
        End Get
        Set
            If ((Me._WEIGHT = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._WEIGHT = value
                Me.SendPropertyChanged("WEIGHT")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_THORAX_ASPIRATION", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)>  _
    Public Property THORAX_ASPIRATION() As String
        Get
            Return Me._THORAX_ASPIRATION
        End Get
        Set
            If (String.Equals(Me._THORAX_ASPIRATION, value) = false) Then
                Me.SendPropertyChanging
                Me._THORAX_ASPIRATION = value
                Me.SendPropertyChanged("THORAX_ASPIRATION")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_THORAX_EXHALE", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)>  _
    Public Property THORAX_EXHALE() As String
        Get
            Return Me._THORAX_EXHALE
        End Get
        Set
            If (String.Equals(Me._THORAX_EXHALE, value) = false) Then
                Me.SendPropertyChanging
                Me._THORAX_EXHALE = value
                Me.SendPropertyChanged("THORAX_EXHALE")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_THORAX_AVERAGE", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)>  _
    Public Property THORAX_AVERAGE() As String
        Get
            Return Me._THORAX_AVERAGE
        End Get
        Set
            If (String.Equals(Me._THORAX_AVERAGE, value) = false) Then
                Me.SendPropertyChanging
                Me._THORAX_AVERAGE = value
                Me.SendPropertyChanged("THORAX_AVERAGE")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' VarChar(5) is non-Unicode and holds at most five characters, narrower than the NVarChar(50)
    ''' columns around it.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_BLOOD_GROUP", DbType:="VarChar(5) NOT NULL", CanBeNull:=false)>  _
    Public Property BLOOD_GROUP() As String
        Get
            Return Me._BLOOD_GROUP
        End Get
        Set
            If (String.Equals(Me._BLOOD_GROUP, value) = false) Then
                Me.SendPropertyChanging
                Me._BLOOD_GROUP = value
                Me.SendPropertyChanged("BLOOD_GROUP")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_BLOOD_PRESSURE", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)>  _
    Public Property BLOOD_PRESSURE() As String
        Get
            Return Me._BLOOD_PRESSURE
        End Get
        Set
            If (String.Equals(Me._BLOOD_PRESSURE, value) = false) Then
                Me.SendPropertyChanging
                Me._BLOOD_PRESSURE = value
                Me.SendPropertyChanged("BLOOD_PRESSURE")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_TENSION_OF_PULSE", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)>  _
    Public Property TENSION_OF_PULSE() As String
        Get
            Return Me._TENSION_OF_PULSE
        End Get
        Set
            If (String.Equals(Me._TENSION_OF_PULSE, value) = false) Then
                Me.SendPropertyChanging
                Me._TENSION_OF_PULSE = value
                Me.SendPropertyChanged("TENSION_OF_PULSE")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_HEART", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)>  _
    Public Property HEART() As String
        Get
            Return Me._HEART
        End Get
        Set
            If (String.Equals(Me._HEART, value) = false) Then
                Me.SendPropertyChanging
                Me._HEART = value
                Me.SendPropertyChanged("HEART")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' The two eye columns allow 15 characters, not the 50 used by most text columns here.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_OPTIC_LEFT_EYE", DbType:="NVarChar(15) NOT NULL", CanBeNull:=false)>  _
    Public Property OPTIC_LEFT_EYE() As String
        Get
            Return Me._OPTIC_LEFT_EYE
        End Get
        Set
            If (String.Equals(Me._OPTIC_LEFT_EYE, value) = false) Then
                Me.SendPropertyChanging
                Me._OPTIC_LEFT_EYE = value
                Me.SendPropertyChanged("OPTIC_LEFT_EYE")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_OPTIC_RIGHT_EYE", DbType:="NVarChar(15) NOT NULL", CanBeNull:=false)>  _
    Public Property OPTIC_RIGHT_EYE() As String
        Get
            Return Me._OPTIC_RIGHT_EYE
        End Get
        Set
            If (String.Equals(Me._OPTIC_RIGHT_EYE, value) = false) Then
                Me.SendPropertyChanging
                Me._OPTIC_RIGHT_EYE = value
                Me.SendPropertyChanged("OPTIC_RIGHT_EYE")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_LUNG", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)>  _
    Public Property LUNG() As String
        Get
            Return Me._LUNG
        End Get
        Set
            If (String.Equals(Me._LUNG, value) = false) Then
                Me.SendPropertyChanging
                Me._LUNG = value
                Me.SendPropertyChanged("LUNG")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_DIGEST", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)>  _
    Public Property DIGEST() As String
        Get
            Return Me._DIGEST
        End Get
        Set
            If (String.Equals(Me._DIGEST, value) = false) Then
                Me.SendPropertyChanging
                Me._DIGEST = value
                Me.SendPropertyChanged("DIGEST")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_NERVOUS", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)>  _
    Public Property NERVOUS() As String
        Get
            Return Me._NERVOUS
        End Get
        Set
            If (String.Equals(Me._NERVOUS, value) = false) Then
                Me.SendPropertyChanging
                Me._NERVOUS = value
                Me.SendPropertyChanged("NERVOUS")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' The property and its event string use the spelling REPORODUCTION, and anything binding to it
    ''' by name must use that same spelling.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_REPORODUCTION", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)>  _
    Public Property REPORODUCTION() As String
        Get
            Return Me._REPORODUCTION
        End Get
        Set
            If (String.Equals(Me._REPORODUCTION, value) = false) Then
                Me.SendPropertyChanging
                Me._REPORODUCTION = value
                Me.SendPropertyChanged("REPORODUCTION")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_URETHRA", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)>  _
    Public Property URETHRA() As String
        Get
            Return Me._URETHRA
        End Get
        Set
            If (String.Equals(Me._URETHRA, value) = false) Then
                Me.SendPropertyChanging
                Me._URETHRA = value
                Me.SendPropertyChanged("URETHRA")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_DERMAL", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)>  _
    Public Property DERMAL() As String
        Get
            Return Me._DERMAL
        End Get
        Set
            If (String.Equals(Me._DERMAL, value) = false) Then
                Me.SendPropertyChanging
                Me._DERMAL = value
                Me.SendPropertyChanged("DERMAL")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_EAR", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)>  _
    Public Property EAR() As String
        Get
            Return Me._EAR
        End Get
        Set
            If (String.Equals(Me._EAR, value) = false) Then
                Me.SendPropertyChanging
                Me._EAR = value
                Me.SendPropertyChanged("EAR")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_NOSE", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)>  _
    Public Property NOSE() As String
        Get
            Return Me._NOSE
        End Get
        Set
            If (String.Equals(Me._NOSE, value) = false) Then
                Me.SendPropertyChanging
                Me._NOSE = value
                Me.SendPropertyChanged("NOSE")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_THROAT", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)>  _
    Public Property THROAT() As String
        Get
            Return Me._THROAT
        End Get
        Set
            If (String.Equals(Me._THROAT, value) = false) Then
                Me.SendPropertyChanging
                Me._THROAT = value
                Me.SendPropertyChanged("THROAT")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_TOOTH", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)>  _
    Public Property TOOTH() As String
        Get
            Return Me._TOOTH
        End Get
        Set
            If (String.Equals(Me._TOOTH, value) = false) Then
                Me.SendPropertyChanging
                Me._TOOTH = value
                Me.SendPropertyChanged("TOOTH")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_DISABILITY", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)>  _
    Public Property DISABILITY() As String
        Get
            Return Me._DISABILITY
        End Get
        Set
            If (String.Equals(Me._DISABILITY, value) = false) Then
                Me.SendPropertyChanging
                Me._DISABILITY = value
                Me.SendPropertyChanged("DISABILITY")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' ALLERGY and NOTES are the widest text columns, at 200 characters.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ALLERGY", DbType:="NVarChar(200) NOT NULL", CanBeNull:=false)>  _
    Public Property ALLERGY() As String
        Get
            Return Me._ALLERGY
        End Get
        Set
            If (String.Equals(Me._ALLERGY, value) = false) Then
                Me.SendPropertyChanging
                Me._ALLERGY = value
                Me.SendPropertyChanged("ALLERGY")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_NOTES", DbType:="NVarChar(200) NOT NULL", CanBeNull:=false)>  _
    Public Property NOTES() As String
        Get
            Return Me._NOTES
        End Get
        Set
            If (String.Equals(Me._NOTES, value) = false) Then
                Me.SendPropertyChanging
                Me._NOTES = value
                Me.SendPropertyChanged("NOTES")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Nothing in this class sets UPDATED or UPDATED_BY on its own. Callers assign them like any
    ''' other column, and an object never assigned keeps 0 here.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_UPDATED", DbType:="Int NOT NULL")>  _
    Public Property UPDATED() As Integer
        Get
            Return Me._UPDATED
        End Get
        Set
            If ((Me._UPDATED = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._UPDATED = value
                Me.SendPropertyChanged("UPDATED")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Char(5) pads shorter values to five characters on read, as with DTB and EMPL_CODE.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_UPDATED_BY", DbType:="Char(5) NOT NULL", CanBeNull:=false)>  _
    Public Property UPDATED_BY() As String
        Get
            Return Me._UPDATED_BY
        End Get
        Set
            If (String.Equals(Me._UPDATED_BY, value) = false) Then
                Me.SendPropertyChanging
                Me._UPDATED_BY = value
                Me.SendPropertyChanged("UPDATED_BY")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' LINQ to SQL subscribes to PropertyChanging on tracked entities and uses it to copy an
    ''' entity's original values just before its first change. Without this interface it would keep
    ''' a copy of every object it loads.
    ''' </summary>
    Public Event PropertyChanging As PropertyChangingEventHandler Implements INotifyPropertyChanging.PropertyChanging
    
    ''' <summary>
    ''' Each raise carries the name of the property that changed, which data binding and other
    ''' observers use to refresh the right value.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    
    ''' <summary>
    ''' PropertyChangingEvent is the delegate field that VB creates behind the PropertyChanging
    ''' event, and it is Nothing until someone subscribes. The method is Overridable so a subclass
    ''' can add work around each notification. An override that skips the base call hides changes
    ''' from any DataContext tracking the object.
    ''' </summary>
    Protected Overridable Sub SendPropertyChanging()
        If ((Not (Me.PropertyChangingEvent) Is Nothing)  _
                    = true) Then
            ' Passes the shared argument object rather than a new one, so every changing
            ' notification looks identical to a handler.
            RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
        End If
    End Sub
    
    ''' <summary>
    ''' Overridable like SendPropertyChanging, and receives the literal name each setter passes
    ''' after storing its new value.
    ''' </summary>
    Protected Overridable Sub SendPropertyChanged(ByVal propertyName As String)
        If ((Not (Me.PropertyChangedEvent) Is Nothing)  _
                    = true) Then
            ' A new argument object is created per call, unlike the changing side, because each
            ' one carries a different property name.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub
End Class

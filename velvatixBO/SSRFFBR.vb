' Maps one row of the SQL Server table dbo.SSRFFBR to an object through LINQ to SQL attributes,
' with one property per column and one private field behind each property. When a row is read,
' LINQ to SQL fills the private fields named in each Storage setting directly. When the
' application later sets a property, the setter compares the old and new values. Only a real
' change raises PropertyChanging, stores the value, then raises PropertyChanged with the property
' name. A DataContext that tracks the object uses these notifications to find the modified columns
' for the next SubmitChanges.
Option Strict On
Imports System.Data.Linq.Mapping
Imports Csla.Data
Imports System.Data.Linq
Imports Csla
Imports System.ComponentModel
''' <summary>
''' Binds the class to dbo.SSRFFBR. Every public property below carries a ColumnAttribute, so each
''' maps to a column of the same name. SUN_DB, ASSET_CODE and BUDGET together form the composite
''' primary key, which is how LINQ to SQL identifies the row for updates and deletes.
''' </summary>
<Global.System.Data.Linq.Mapping.TableAttribute(Name:="dbo.SSRFFBR")> _
Public Class SSRFFBR
    Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged
    
    ''' <summary>
    ''' A single shared instance is reused for every PropertyChanging event, so those events always
    ''' report an empty property name and allocate nothing. Listeners learn only that some property
    ''' of this object is about to change, and must use the PropertyChanged name to learn which one.
    ''' </summary>
    Private Shared emptyChangingEventArgs As PropertyChangingEventArgs = New PropertyChangingEventArgs(String.Empty)
    
    ''' <summary>
    ''' Backing fields are the Storage targets of the column attributes, so LINQ to SQL writes them
    ''' directly when it loads a row, without going through the setters or raising any events. On a
    ''' newly constructed object the strings start as Nothing and the numbers as zero until they are
    ''' set.
    ''' </summary>
    Private _SUN_DB As String
    
    Private _ASSET_CODE As String
    
    Private _BUDGET As String
    
    Private _LOOKUP As String
    
    Private _UPDATED As String
    
    Private _STATUS As String
    
    Private _START_PERD As String
    
    Private _END_PERD As String
    
    Private _LAST_PERD As String
    
    Private _DISP_PERD As String
    
    Private _BS_AC As String
    
    Private _PL_AC As String
    
    Private _DISPOSED As String
    
    Private _TRANS_PRES As String
    
    Private _LAST_TRANS As String
    
    Private _BASE_GROSS As Decimal
    
    Private _BASE_DEP As Decimal
    
    Private _BASE_NET As Decimal
    
    Private _BASE_METH As String
    
    Private _BASE_PERC As Decimal
    
    Private _BASE_FINAL As Decimal
    
    Private _TABLE_CODE As String
    
    Private _TABLE_COL As String
    
    Private _CONV_CODE As String
    
    Private _OTHER_GROS As Decimal
    
    Private _OTHER_DEP As Decimal
    
    Private _OTHER_NET As Decimal
    
    Private _OTHER_METH As String
    
    Private _OTHER_PERC As Decimal
    
    Private _OTHER_FINL As Decimal
    
    Private _OTHER_CODE As String
    
    Private _OTHER_COL As String
    
    Private _FV_OVER As String
    
    Private _BASE_DAYS_1ST_PD As Integer
    
    Private _BASE_ACTIVE_DAYS As Integer
    
    Private _OTHER_DAYS_1ST_PD As Integer
    
    Private _OTHER_ACTIVE_DAYS As Integer
    
    Private _LAST_DEP_AM As Decimal
    
    Private _LAST_DEP_O_AM As Decimal
    
    Private _BASE_POST_FIN_VAL As Decimal
    
    Private _OTHER_POST_FIN_VAL As Decimal
    
    ''' <summary>
    ''' Raised before a field is overwritten. LINQ to SQL subscribes to it on tracked objects and
    ''' takes its snapshot of original values at that moment, which is why it must fire while the
    ''' old value is still in place.
    ''' </summary>
    Public Event PropertyChanging As PropertyChangingEventHandler Implements System.ComponentModel.INotifyPropertyChanging.PropertyChanging
    
    ''' <summary>
    ''' Raised after the new value is stored and carries the property name, so bindings and the
    ''' change tracker that read the property at that point see the updated value.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    
    ''' <summary>
    ''' First part of the composite key, a fixed-width three-character column. Because SQL Server
    ''' pads char columns with trailing spaces, a loaded value always has the full column width.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_SUN_DB", DbType:="Char(3) NOT NULL", CanBeNull:=false, IsPrimaryKey:=true)> _
    Public Property SUN_DB() As String
        Get
            Return Me._SUN_DB
        End Get
        Set
            ' The shared String.Equals accepts Nothing on either side and compares ordinally and
            ' case-sensitively. So "ab" against "AB" counts as a change. A value of "X" against a
            ' loaded, space-padded "X  " also counts as a change and raises both events.
            If (String.Equals(Me._SUN_DB, value) = false) Then
                ' Changing comes before the assignment and Changed after it. Reordering would let
                ' the change tracker snapshot the new value as the original, and the column would
                ' not be seen as modified.
                Me.SendPropertyChanging
                Me._SUN_DB = value
                Me.SendPropertyChanged("SUN_DB")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Second part of the composite key. LINQ to SQL does not allow identity members of an object
    ''' it already tracks to be changed, so set the key columns before the object is attached or
    ''' inserted.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ASSET_CODE", DbType:="Char(10) NOT NULL", CanBeNull:=false, IsPrimaryKey:=true)> _
    Public Property ASSET_CODE() As String
        Get
            Return Me._ASSET_CODE
        End Get
        Set
            If (String.Equals(Me._ASSET_CODE, value) = false) Then
                Me.SendPropertyChanging
                Me._ASSET_CODE = value
                Me.SendPropertyChanged("ASSET_CODE")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Third part of the composite key, a single character wide. Unlike the first two key
    ''' properties, its setter tests equality with the Visual Basic = operator instead of
    ''' String.Equals.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_BUDGET", DbType:="Char(1) NOT NULL", IsPrimaryKey:=true)> _
    Public Property BUDGET() As String
        Get
            Return Me._BUDGET
        End Get
        Set
            ' The Visual Basic = operator on strings treats Nothing and "" as equal. Changing the
            ' value from Nothing to "" therefore raises no events and leaves the field as Nothing,
            ' while String.Equals in the other setters would treat that as a change.
            If ((Me._BUDGET = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._BUDGET = value
                Me.SendPropertyChanged("BUDGET")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Ten-character fixed-width text column. The setter follows the same String.Equals pattern as
    ''' the key columns, so differences in trailing padding count as changes.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_LOOKUP", DbType:="Char(10) NOT NULL", CanBeNull:=false)> _
    Public Property LOOKUP() As String
        Get
            Return Me._LOOKUP
        End Get
        Set
            If (String.Equals(Me._LOOKUP, value) = false) Then
                Me.SendPropertyChanging
                Me._LOOKUP = value
                Me.SendPropertyChanged("LOOKUP")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Eight-character text column held as a String. The class never parses or validates its
    ''' content, so any ordering or range check on it is plain text comparison.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_UPDATED", DbType:="Char(8) NOT NULL", CanBeNull:=false)> _
    Public Property UPDATED() As String
        Get
            Return Me._UPDATED
        End Get
        Set
            ' Ordinal comparison means values that differ only in case or trailing spaces count as
            ' changed and mark the column modified.
            If (String.Equals(Me._UPDATED, value) = false) Then
                Me.SendPropertyChanging
                Me._UPDATED = value
                Me.SendPropertyChanged("UPDATED")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' One-character column compared with the = operator, so Nothing and "" are equal here, as in
    ''' BUDGET.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_STATUS", DbType:="Char(1) NOT NULL")> _
    Public Property STATUS() As String
        Get
            Return Me._STATUS
        End Get
        Set
            If ((Me._STATUS = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._STATUS = value
                Me.SendPropertyChanged("STATUS")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' START_PERD, END_PERD, LAST_PERD and DISP_PERD are all eight-character text columns. Nothing
    ''' in this class relates them to one another or enforces an order between them.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_START_PERD", DbType:="Char(8) NOT NULL", CanBeNull:=false)> _
    Public Property START_PERD() As String
        Get
            Return Me._START_PERD
        End Get
        Set
            If (String.Equals(Me._START_PERD, value) = false) Then
                Me.SendPropertyChanging
                Me._START_PERD = value
                Me.SendPropertyChanged("START_PERD")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_END_PERD", DbType:="Char(8) NOT NULL", CanBeNull:=false)> _
    Public Property END_PERD() As String
        Get
            Return Me._END_PERD
        End Get
        Set
            If (String.Equals(Me._END_PERD, value) = false) Then
                Me.SendPropertyChanging
                Me._END_PERD = value
                Me.SendPropertyChanged("END_PERD")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_LAST_PERD", DbType:="Char(8) NOT NULL", CanBeNull:=false)> _
    Public Property LAST_PERD() As String
        Get
            Return Me._LAST_PERD
        End Get
        Set
            If (String.Equals(Me._LAST_PERD, value) = false) Then
                Me.SendPropertyChanging
                Me._LAST_PERD = value
                Me.SendPropertyChanged("LAST_PERD")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_DISP_PERD", DbType:="Char(8) NOT NULL", CanBeNull:=false)> _
    Public Property DISP_PERD() As String
        Get
            Return Me._DISP_PERD
        End Get
        Set
            If (String.Equals(Me._DISP_PERD, value) = false) Then
                Me.SendPropertyChanging
                Me._DISP_PERD = value
                Me.SendPropertyChanged("DISP_PERD")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Fifteen-character fixed-width text. BS_AC and PL_AC are independent columns with no check
    ''' tying them to each other.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_BS_AC", DbType:="Char(15) NOT NULL", CanBeNull:=false)> _
    Public Property BS_AC() As String
        Get
            Return Me._BS_AC
        End Get
        Set
            If (String.Equals(Me._BS_AC, value) = false) Then
                Me.SendPropertyChanging
                Me._BS_AC = value
                Me.SendPropertyChanged("BS_AC")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_PL_AC", DbType:="Char(15) NOT NULL", CanBeNull:=false)> _
    Public Property PL_AC() As String
        Get
            Return Me._PL_AC
        End Get
        Set
            If (String.Equals(Me._PL_AC, value) = false) Then
                Me.SendPropertyChanging
                Me._PL_AC = value
                Me.SendPropertyChanged("PL_AC")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' One-character flag stored as text. The class accepts any string, with no restriction to
    ''' particular characters; the width limit is only in the column definition.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_DISPOSED", DbType:="Char(1) NOT NULL")> _
    Public Property DISPOSED() As String
        Get
            Return Me._DISPOSED
        End Get
        Set
            If ((Me._DISPOSED = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._DISPOSED = value
                Me.SendPropertyChanged("DISPOSED")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' One-character column compared with the = operator, so Nothing and "" count as the same
    ''' value.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_TRANS_PRES", DbType:="Char(1) NOT NULL")> _
    Public Property TRANS_PRES() As String
        Get
            Return Me._TRANS_PRES
        End Get
        Set
            If ((Me._TRANS_PRES = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._TRANS_PRES = value
                Me.SendPropertyChanged("TRANS_PRES")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Eight-character text column with the same String.Equals change test as the other character
    ''' columns wider than one character.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_LAST_TRANS", DbType:="Char(8) NOT NULL", CanBeNull:=false)> _
    Public Property LAST_TRANS() As String
        Get
            Return Me._LAST_TRANS
        End Get
        Set
            If (String.Equals(Me._LAST_TRANS, value) = false) Then
                Me.SendPropertyChanging
                Me._LAST_TRANS = value
                Me.SendPropertyChanged("LAST_TRANS")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Decimal(18,3) allows 15 digits before the decimal point and 3 after it. BASE_GROSS, BASE_DEP
    ''' and BASE_NET are stored separately, and this class computes none of them from the others.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_BASE_GROSS", DbType:="Decimal(18,3) NOT NULL")> _
    Public Property BASE_GROSS() As Decimal
        Get
            Return Me._BASE_GROSS
        End Get
        Set
            ' Decimal equality ignores scale. Setting 5.10 when the field holds 5.1 compares
            ' equal, so no events fire and the stored value keeps its old scale.
            If ((Me._BASE_GROSS = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._BASE_GROSS = value
                Me.SendPropertyChanged("BASE_GROSS")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_BASE_DEP", DbType:="Decimal(18,3) NOT NULL")> _
    Public Property BASE_DEP() As Decimal
        Get
            Return Me._BASE_DEP
        End Get
        Set
            If ((Me._BASE_DEP = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._BASE_DEP = value
                Me.SendPropertyChanged("BASE_DEP")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' The stored net value is independent of BASE_GROSS and BASE_DEP. Changing one of those does
    ''' not update this property, so callers that need the three to agree must set each one
    ''' themselves.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_BASE_NET", DbType:="Decimal(18,3) NOT NULL")> _
    Public Property BASE_NET() As Decimal
        Get
            Return Me._BASE_NET
        End Get
        Set
            If ((Me._BASE_NET = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._BASE_NET = value
                Me.SendPropertyChanged("BASE_NET")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' One-character text compared with the = operator. The class does not limit which characters
    ''' are accepted.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_BASE_METH", DbType:="Char(1) NOT NULL")> _
    Public Property BASE_METH() As String
        Get
            Return Me._BASE_METH
        End Get
        Set
            If ((Me._BASE_METH = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._BASE_METH = value
                Me.SendPropertyChanged("BASE_METH")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Decimal(5,3) holds two digits before the point and three after it, so the column range is
    ''' -99.999 to 99.999. The property itself accepts any Decimal without a range check.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_BASE_PERC", DbType:="Decimal(5,3) NOT NULL")> _
    Public Property BASE_PERC() As Decimal
        Get
            Return Me._BASE_PERC
        End Get
        Set
            If ((Me._BASE_PERC = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._BASE_PERC = value
                Me.SendPropertyChanged("BASE_PERC")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Same Decimal(18,3) column shape and scale-insensitive change test as BASE_GROSS.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_BASE_FINAL", DbType:="Decimal(18,3) NOT NULL")> _
    Public Property BASE_FINAL() As Decimal
        Get
            Return Me._BASE_FINAL
        End Get
        Set
            If ((Me._BASE_FINAL = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._BASE_FINAL = value
                Me.SendPropertyChanged("BASE_FINAL")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Five-character code column. TABLE_CODE and the two-character TABLE_COL below are separate
    ''' columns with no link enforced between them.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_TABLE_CODE", DbType:="Char(5) NOT NULL", CanBeNull:=false)> _
    Public Property TABLE_CODE() As String
        Get
            Return Me._TABLE_CODE
        End Get
        Set
            If (String.Equals(Me._TABLE_CODE, value) = false) Then
                Me.SendPropertyChanging
                Me._TABLE_CODE = value
                Me.SendPropertyChanged("TABLE_CODE")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_TABLE_COL", DbType:="Char(2) NOT NULL", CanBeNull:=false)> _
    Public Property TABLE_COL() As String
        Get
            Return Me._TABLE_COL
        End Get
        Set
            If (String.Equals(Me._TABLE_COL, value) = false) Then
                Me.SendPropertyChanging
                Me._TABLE_COL = value
                Me.SendPropertyChanged("TABLE_COL")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Five-character code column with the ordinal String.Equals change test.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_CONV_CODE", DbType:="Char(5) NOT NULL", CanBeNull:=false)> _
    Public Property CONV_CODE() As String
        Get
            Return Me._CONV_CODE
        End Get
        Set
            If (String.Equals(Me._CONV_CODE, value) = false) Then
                Me.SendPropertyChanging
                Me._CONV_CODE = value
                Me.SendPropertyChanged("CONV_CODE")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Starts the OTHER_ group of columns, which mirrors the BASE_ group: gross, dep, net, meth,
    ''' perc and final, then a code and a col, with the same column types and change tests.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_OTHER_GROS", DbType:="Decimal(18,3) NOT NULL")> _
    Public Property OTHER_GROS() As Decimal
        Get
            Return Me._OTHER_GROS
        End Get
        Set
            If ((Me._OTHER_GROS = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._OTHER_GROS = value
                Me.SendPropertyChanged("OTHER_GROS")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_OTHER_DEP", DbType:="Decimal(18,3) NOT NULL")> _
    Public Property OTHER_DEP() As Decimal
        Get
            Return Me._OTHER_DEP
        End Get
        Set
            If ((Me._OTHER_DEP = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._OTHER_DEP = value
                Me.SendPropertyChanged("OTHER_DEP")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_OTHER_NET", DbType:="Decimal(18,3) NOT NULL")> _
    Public Property OTHER_NET() As Decimal
        Get
            Return Me._OTHER_NET
        End Get
        Set
            ' Like BASE_NET, this value is stored as given and is not kept in step with OTHER_GROS
            ' or OTHER_DEP.
            If ((Me._OTHER_NET = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._OTHER_NET = value
                Me.SendPropertyChanged("OTHER_NET")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_OTHER_METH", DbType:="Char(1) NOT NULL")> _
    Public Property OTHER_METH() As String
        Get
            Return Me._OTHER_METH
        End Get
        Set
            If ((Me._OTHER_METH = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._OTHER_METH = value
                Me.SendPropertyChanged("OTHER_METH")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Same Decimal(5,3) column range as BASE_PERC, from -99.999 to 99.999, again with no range
    ''' check in the setter.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_OTHER_PERC", DbType:="Decimal(5,3) NOT NULL")> _
    Public Property OTHER_PERC() As Decimal
        Get
            Return Me._OTHER_PERC
        End Get
        Set
            If ((Me._OTHER_PERC = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._OTHER_PERC = value
                Me.SendPropertyChanged("OTHER_PERC")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_OTHER_FINL", DbType:="Decimal(18,3) NOT NULL")> _
    Public Property OTHER_FINL() As Decimal
        Get
            Return Me._OTHER_FINL
        End Get
        Set
            If ((Me._OTHER_FINL = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._OTHER_FINL = value
                Me.SendPropertyChanged("OTHER_FINL")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Five-character counterpart of TABLE_CODE for the OTHER_ group, paired with the two-character
    ''' OTHER_COL.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_OTHER_CODE", DbType:="Char(5) NOT NULL", CanBeNull:=false)> _
    Public Property OTHER_CODE() As String
        Get
            Return Me._OTHER_CODE
        End Get
        Set
            If (String.Equals(Me._OTHER_CODE, value) = false) Then
                Me.SendPropertyChanging
                Me._OTHER_CODE = value
                Me.SendPropertyChanged("OTHER_CODE")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_OTHER_COL", DbType:="Char(2) NOT NULL", CanBeNull:=false)> _
    Public Property OTHER_COL() As String
        Get
            Return Me._OTHER_COL
        End Get
        Set
            If (String.Equals(Me._OTHER_COL, value) = false) Then
                Me.SendPropertyChanging
                Me._OTHER_COL = value
                Me.SendPropertyChanged("OTHER_COL")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' One-character column compared with the = operator, so Nothing and "" are treated as equal.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_FV_OVER", DbType:="Char(1) NOT NULL")> _
    Public Property FV_OVER() As String
        Get
            Return Me._FV_OVER
        End Get
        Set
            If ((Me._FV_OVER = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._FV_OVER = value
                Me.SendPropertyChanged("FV_OVER")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Int NOT NULL maps to the 32-bit Integer, so the value always fits and the comparison is
    ''' exact. An unset object holds 0 here, not Nothing.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_BASE_DAYS_1ST_PD", DbType:="Int NOT NULL")> _
    Public Property BASE_DAYS_1ST_PD() As Integer
        Get
            Return Me._BASE_DAYS_1ST_PD
        End Get
        Set
            If ((Me._BASE_DAYS_1ST_PD = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._BASE_DAYS_1ST_PD = value
                Me.SendPropertyChanged("BASE_DAYS_1ST_PD")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Integer column set independently of BASE_DAYS_1ST_PD. The class enforces no relation between
    ''' the two day counts.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_BASE_ACTIVE_DAYS", DbType:="Int NOT NULL")> _
    Public Property BASE_ACTIVE_DAYS() As Integer
        Get
            Return Me._BASE_ACTIVE_DAYS
        End Get
        Set
            If ((Me._BASE_ACTIVE_DAYS = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._BASE_ACTIVE_DAYS = value
                Me.SendPropertyChanged("BASE_ACTIVE_DAYS")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' The OTHER_ counterpart of BASE_DAYS_1ST_PD, with the same Integer mapping and default of 0.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_OTHER_DAYS_1ST_PD", DbType:="Int NOT NULL")> _
    Public Property OTHER_DAYS_1ST_PD() As Integer
        Get
            Return Me._OTHER_DAYS_1ST_PD
        End Get
        Set
            If ((Me._OTHER_DAYS_1ST_PD = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._OTHER_DAYS_1ST_PD = value
                Me.SendPropertyChanged("OTHER_DAYS_1ST_PD")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_OTHER_ACTIVE_DAYS", DbType:="Int NOT NULL")> _
    Public Property OTHER_ACTIVE_DAYS() As Integer
        Get
            Return Me._OTHER_ACTIVE_DAYS
        End Get
        Set
            If ((Me._OTHER_ACTIVE_DAYS = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._OTHER_ACTIVE_DAYS = value
                Me.SendPropertyChanged("OTHER_ACTIVE_DAYS")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Decimal(18,3) amount. LAST_DEP_AM and LAST_DEP_O_AM are two separate stored values that this
    ''' class sets only when a caller assigns them.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_LAST_DEP_AM", DbType:="Decimal(18,3) NOT NULL")> _
    Public Property LAST_DEP_AM() As Decimal
        Get
            Return Me._LAST_DEP_AM
        End Get
        Set
            If ((Me._LAST_DEP_AM = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._LAST_DEP_AM = value
                Me.SendPropertyChanged("LAST_DEP_AM")
            End If
        End Set
    End Property
    
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_LAST_DEP_O_AM", DbType:="Decimal(18,3) NOT NULL")> _
    Public Property LAST_DEP_O_AM() As Decimal
        Get
            Return Me._LAST_DEP_O_AM
        End Get
        Set
            If ((Me._LAST_DEP_O_AM = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._LAST_DEP_O_AM = value
                Me.SendPropertyChanged("LAST_DEP_O_AM")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Decimal(18,3) column. Like every other column here, it is persisted only if its setter
    ''' raised the change events on a tracked object, or if the object is inserted whole.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_BASE_POST_FIN_VAL", DbType:="Decimal(18,3) NOT NULL")> _
    Public Property BASE_POST_FIN_VAL() As Decimal
        Get
            Return Me._BASE_POST_FIN_VAL
        End Get
        Set
            If ((Me._BASE_POST_FIN_VAL = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._BASE_POST_FIN_VAL = value
                Me.SendPropertyChanged("BASE_POST_FIN_VAL")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Last mapped column, with the same Decimal(18,3) shape and scale-insensitive change test as
    ''' the other amounts.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_OTHER_POST_FIN_VAL", DbType:="Decimal(18,3) NOT NULL")> _
    Public Property OTHER_POST_FIN_VAL() As Decimal
        Get
            Return Me._OTHER_POST_FIN_VAL
        End Get
        Set
            If ((Me._OTHER_POST_FIN_VAL = value)  _
                        = false) Then
                Me.SendPropertyChanging
                Me._OTHER_POST_FIN_VAL = value
                Me.SendPropertyChanged("OTHER_POST_FIN_VAL")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Overridable so a derived class can add work before a change, such as validation. An override
    ''' should still raise the event, or LINQ to SQL will miss the original-value snapshot.
    ''' </summary>
    Protected Overridable Sub SendPropertyChanging()
        ' PropertyChangingEvent is the hidden delegate field Visual Basic creates for the event,
        ' and it is Nothing while no handler is attached, so the event is raised only when someone
        ' is listening.
        If ((Not (Me.PropertyChangingEvent) Is Nothing)  _
                    = true) Then
            RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
        End If
    End Sub
    
    ''' <summary>
    ''' Called by every setter after the field is stored, with the property name as a literal.
    ''' Renaming a property without updating that string would make listeners and the change tracker
    ''' receive a name that matches no property.
    ''' </summary>
    Protected Overridable Sub SendPropertyChanged(ByVal propertyName As [String])
        If ((Not (Me.PropertyChangedEvent) Is Nothing)  _
                    = true) Then
            ' A new event-args object is created for each call, because it carries the property
            ' name, unlike the shared empty instance used for PropertyChanging.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub
End Class

' Turns a set of IA lines that share one movement type into a single M document with one MLine for
' each bill-of-materials component of each line's item. GetBOM must be called first: it checks the
' lines, takes the exploding movement type from the first line, and adopts a date and period only
' when all lines agree. Callers may then set header properties; any non-empty value overrides the
' matching value on every exploded line. Post builds the document, posts it and then marks each
' source line as exploded. Process (IProcess) only builds the document.
Imports velvatix.Helper

Namespace PI
 
    <Serializable()> _
    Public Class BOM
        Inherits Csla.BusinessBase(Of BOM)
        Implements IProcess

#Region "Business Properties"

        ''' <summary>
        ''' Filled in the constructor from the context's current BE code, so it reflects the context
        ''' active when GetBOM ran.
        ''' </summary>
        Private _DTB As String = String.Empty
        Private _mvmntType As String = String.Empty
        ''' <summary>
        ''' Held as a SmartPeriod and exposed as text through the Period property.
        ''' </summary>
        Private _period As New SmartPeriod()
        ''' <summary>
        ''' Friend so other types in the assembly can reach the date directly; the public ExplodeIA
        ''' reads its IsEmpty and DBValue rather than the Text property.
        ''' </summary>
        Friend _mvmntDate As New SmartDate
        Private _mvmntRef As String = String.Empty
        Private _recptRef As String = String.Empty
        Private _auditDate As New SmartDate
        Private _location As String = String.Empty
        Private _accntCode As String = String.Empty
        Private _assetCode As String = String.Empty
        Private _assetSub As String = String.Empty
        Private _analM0 As String = String.Empty
        Private _analM1 As String = String.Empty
        Private _analM2 As String = String.Empty
        Private _analM3 As String = String.Empty
        Private _analM4 As String = String.Empty
        Private _analM5 As String = String.Empty
        Private _analM6 As String = String.Empty
        Private _analM7 As String = String.Empty
        Private _analM8 As String = String.Empty
        Private _analM9 As String = String.Empty

        ''' <summary>
        ''' After GetBOM this is the caller's own list object, not a copy, so Post marks the
        ''' caller's IA instances.
        ''' </summary>
        Private _iaList As New List(Of IA)

        ''' <summary>
        ''' Every setter in this region follows the same steps: CanWriteProperty checks write
        ''' access, Nothing becomes an empty string, and PropertyHasChanged runs only when the value
        ''' really differs, so setting the same value twice raises one change.
        ''' </summary>
        Public Property MvmntType() As String
            Get
                Return _mvmntType
            End Get
            Set(ByVal value As String)
                CanWriteProperty("MvmntType", True)
                If value Is Nothing Then value = String.Empty
                If Not _mvmntType.Equals(value) Then
                    _mvmntType = value
                    PropertyHasChanged("MvmntType")
                End If
            End Set
        End Property

        ''' <summary>
        ''' In the private ExplodeIA this value and the IA line's own period are passed to
        ''' StrUtilities.Nz to choose each exploded line's period; the header M takes this value as
        ''' it stands.
        ''' </summary>
        Public Property Period() As String
            Get
                Return _period.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Period", True)
                If value Is Nothing Then value = String.Empty
                If Not _period.Equals(value) Then
                    _period.Text = value
                    PropertyHasChanged("Period")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Set by GetBOM only when every source line has the same date; when it stays empty, each
        ''' exploded line keeps its own IA line's date.
        ''' </summary>
        Public Property MvmntDate() As String
            Get
                Return _mvmntDate.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("MvmntDate", True)
                If value Is Nothing Then value = String.Empty
                If Not _mvmntDate.Equals(value) Then
                    _mvmntDate.Text = value
                    PropertyHasChanged("MvmntDate")
                End If
            End Set
        End Property

        ''' <summary>
        ''' A non-empty value replaces every exploded line's reference and is also copied to the
        ''' header M.
        ''' </summary>
        Public Property MvmntRef() As String
            Get
                Return _mvmntRef
            End Get
            Set(ByVal value As String)
                CanWriteProperty("MvmntRef", True)
                If value Is Nothing Then value = String.Empty
                If Not _mvmntRef.Equals(value) Then
                    _mvmntRef = value
                    PropertyHasChanged("MvmntRef")
                End If
            End Set
        End Property

        ''' <summary>
        ''' ExplodeIA copies the receipt reference from each IA line, so this value does not reach
        ''' the exploded lines.
        ''' </summary>
        Public Property RecptRef() As String
            Get
                Return _recptRef
            End Get
            Set(ByVal value As String)
                CanWriteProperty("RecptRef", True)
                If value Is Nothing Then value = String.Empty
                If Not _recptRef.Equals(value) Then
                    _recptRef = value
                    PropertyHasChanged("RecptRef")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Like RecptRef, the exploded lines take their audit date from their IA line, not from
        ''' this property.
        ''' </summary>
        Public Property AuditDate() As String
            Get
                Return _auditDate.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AuditDate", True)
                If value Is Nothing Then value = String.Empty
                If Not _auditDate.Equals(value) Then
                    _auditDate.Text = value
                    PropertyHasChanged("AuditDate")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Each exploded line takes its location from its component, so this header value is not
        ''' used during explosion.
        ''' </summary>
        Public Property Location() As String
            Get
                Return _location
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Location", True)
                If value Is Nothing Then value = String.Empty
                If Not _location.Equals(value) Then
                    _location = value
                    PropertyHasChanged("Location")
                End If
            End Set
        End Property

        ''' <summary>
        ''' A non-empty account code overrides the account code of every exploded line; when empty,
        ''' each line keeps its IA line's code.
        ''' </summary>
        Public Property AccntCode() As String
            Get
                Return _accntCode
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AccntCode", True)
                If value Is Nothing Then value = String.Empty
                If Not _accntCode.Equals(value) Then
                    _accntCode = value
                    PropertyHasChanged("AccntCode")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Asset code and asset sub each override the matching exploded-line value only when
        ''' non-empty.
        ''' </summary>
        Public Property AssetCode() As String
            Get
                Return _assetCode
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AssetCode", True)
                If value Is Nothing Then value = String.Empty
                If Not _assetCode.Equals(value) Then
                    _assetCode = value
                    PropertyHasChanged("AssetCode")
                End If
            End Set
        End Property

        Public Property AssetSub() As String
            Get
                Return _assetSub
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AssetSub", True)
                If value Is Nothing Then value = String.Empty
                If Not _assetSub.Equals(value) Then
                    _assetSub = value
                    PropertyHasChanged("AssetSub")
                End If
            End Set
        End Property

        ''' <summary>
        ''' AnalM0 through AnalM9 act as ten separate overrides: each non-empty value replaces the
        ''' matching analysis field on every exploded line.
        ''' </summary>
        Public Property AnalM0() As String
            Get
                Return _analM0
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalM0", True)
                If value Is Nothing Then value = String.Empty
                If Not _analM0.Equals(value) Then
                    _analM0 = value
                    PropertyHasChanged("AnalM0")
                End If
            End Set
        End Property

        Public Property AnalM1() As String
            Get
                Return _analM1
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalM1", True)
                If value Is Nothing Then value = String.Empty
                If Not _analM1.Equals(value) Then
                    _analM1 = value
                    PropertyHasChanged("AnalM1")
                End If
            End Set
        End Property

        Public Property AnalM2() As String
            Get
                Return _analM2
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalM2", True)
                If value Is Nothing Then value = String.Empty
                If Not _analM2.Equals(value) Then
                    _analM2 = value
                    PropertyHasChanged("AnalM2")
                End If
            End Set
        End Property

        Public Property AnalM3() As String
            Get
                Return _analM3
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalM3", True)
                If value Is Nothing Then value = String.Empty
                If Not _analM3.Equals(value) Then
                    _analM3 = value
                    PropertyHasChanged("AnalM3")
                End If
            End Set
        End Property

        Public Property AnalM4() As String
            Get
                Return _analM4
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalM4", True)
                If value Is Nothing Then value = String.Empty
                If Not _analM4.Equals(value) Then
                    _analM4 = value
                    PropertyHasChanged("AnalM4")
                End If
            End Set
        End Property

        Public Property AnalM5() As String
            Get
                Return _analM5
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalM5", True)
                If value Is Nothing Then value = String.Empty
                If Not _analM5.Equals(value) Then
                    _analM5 = value
                    PropertyHasChanged("AnalM5")
                End If
            End Set
        End Property

        Public Property AnalM6() As String
            Get
                Return _analM6
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalM6", True)
                If value Is Nothing Then value = String.Empty
                If Not _analM6.Equals(value) Then
                    _analM6 = value
                    PropertyHasChanged("AnalM6")
                End If
            End Set
        End Property

        Public Property AnalM7() As String
            Get
                Return _analM7
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalM7", True)
                If value Is Nothing Then value = String.Empty
                If Not _analM7.Equals(value) Then
                    _analM7 = value
                    PropertyHasChanged("AnalM7")
                End If
            End Set
        End Property

        Public Property AnalM8() As String
            Get
                Return _analM8
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalM8", True)
                If value Is Nothing Then value = String.Empty
                If Not _analM8.Equals(value) Then
                    _analM8 = value
                    PropertyHasChanged("AnalM8")
                End If
            End Set
        End Property

        Public Property AnalM9() As String
            Get
                Return _analM9
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalM9", True)
                If value Is Nothing Then value = String.Empty
                If Not _analM9.Equals(value) Then
                    _analM9 = value
                    PropertyHasChanged("AnalM9")
                End If
            End Set
        End Property

#End Region

#Region " SessionCode "

        ''' <summary>Returns a value to indicate which session the current business object belongs to.</summary>
        ''' <value>Hard coded value to "BOM"</value>
        Protected Overrides Function GetIdValue() As Object
            ' Because the value is a constant, every BOM instance reports the same id.
            Return "BOM"
        End Function

#End Region

#Region " IComparable "

        ''' <summary>Compare current with another object of the same type.</summary>
        ''' <param name="IDObject">An object which you want to compare with.</param>
        ''' <returns>Always "0".</returns>
        Public Function CompareTo(ByVal IDObject As Object) As String
            Return CStr(0)
        End Function

#End Region

#Region " Methods "

        ''' <summary>
        ''' Get Movemenet Type Info class of the main movement Type of the BOM
        ''' </summary>
        Public Function MTypeInfo() As MDInfo
            ' After GetBOM, _mvmntType holds the exploding movement type, so this returns that
            ' type's info, not the info of the source lines' type.
            Return MDInfoList.GetMDinfo(_mvmntType)
        End Function

#End Region

#Region " Business & Validation Rules "

        Private Sub AddSharedCommonRules()

        End Sub

        ''' <summary>
        ''' Shared rules are added before the base class adds its own.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            AddSharedCommonRules()

            MyBase.AddBusinessRules()

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private, so instances come only from GetBOM, which sets the list and the movement type.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
            _DTB = Helper.Context.velvatixContext.CurrentBECode()
        End Sub

        ''' <summary>
        ''' Returns the live list; adding or removing items changes what ExplodeIA expands and what
        ''' Post marks.
        ''' </summary>
        Function GetIAList() As List(Of IA)
            Return _iaList
        End Function

        ''' <summary>
        ''' Rejects the list unless its lines hold exactly one distinct movement type; for example
        ''' types A, A, B give a count of 2 and fail. An empty list gives a count of 0 and fails the
        ''' same check.
        ''' </summary>
        Public Shared Function GetBOM(ByVal theIAlist As List(Of IA)) As BOM
            Dim bo As New BOM
            ' The list is stored before validation, so it is already attached when a check fails.
            bo._iaList = theIAlist

            'Mandatory 1 movement type only
            Dim DistinctMT = (From IAline In theIAlist Select IAline.MvmntType).Distinct
            If DistinctMT.Count <> 1 Then ExceptionThower.BusinessRuleStop("Please select lines of 1 Movement Type only")

            'set BOM movemet type
            Dim firstLine As IA = theIAlist(0)
            ' All lines share one movement type, so the first line's info is enough; the BOM uses
            ' that type's ExplodeType, not the type itself.
            bo._mvmntType = firstLine.MvmntTypeInfo().ExplodeType
            If String.IsNullOrEmpty(bo._mvmntType) Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Movement Type '{0}' is not defined to have exploding movement type"), firstLine.MvmntType)
            End If

            'Optional Date
            Dim DitinctDate = (From IAline In theIAlist Select IAline.MvmntDate).Distinct
            ' With two different dates the count is 2, the date stays empty and each exploded line
            ' uses its own IA date. The assignment goes through the property setter, so write
            ' checks and change tracking apply.
            If DitinctDate.Count = 1 Then bo.MvmntDate = DitinctDate(0)

            'Optional Period
            Dim DistinctPeriod = (From IAline In theIAlist Select IAline.Period).Distinct
            ' Same rule as the date: the period is adopted only when all lines share one.
            If DistinctPeriod.Count = 1 Then bo.Period = DistinctPeriod(0)

            Return bo

        End Function

        ''' <summary>
        ''' Builds one MLine for each component that ASTInfoList returns for the line's item, in the
        ''' order returned; an item with no components gives an empty list and adds nothing to the
        ''' document.
        ''' </summary>
        Private Function ExplodeIA(ByVal line As IA) As List(Of MLine)

            ' The period is chosen once per IA line and shared by all of its components.
            Dim LinePeriod As String = StrUtilities.Nz(Period, line.Period)

            Dim BOMlineList As New List(Of MLine)

            'explo line
            Dim childs = ASTInfoList.GetASTChildOfMasterIR(line.ItemCode)

            For Each child As ASTComponent In childs

                ' Each line is created with the BOM's exploding movement type, not the IA line's
                ' type.
                Dim bomline As MLine = MLine.NewMLine(_mvmntType, LinePeriod)
                ' The list holds a reference, so values set below still appear on the added line.
                BOMlineList.Add(bomline)

                ' Override rule used for most fields: a non-empty header value wins, otherwise the
                ' IA line's value is copied. For example, header MvmntRef "" with line ref "R1"
                ' gives "R1", while header "H" gives "H" for every line.
                If String.IsNullOrEmpty(MvmntRef) Then bomline.MvmntRef = line.MvmntRef Else bomline.MvmntRef = MvmntRef
                ' The test is on the date's text, so a date set on the BOM replaces every line's
                ' date.
                If String.IsNullOrEmpty(MvmntDate) Then bomline.MvmntDate = line.MvmntDate Else bomline.MvmntDate = MvmntDate
                bomline.ItemCode = child.ComponentIRCode
                ' Quantity scales by the parent line's quantity: SQuantity 3 with component
                ' quantity 2 gives 6, stored as text through CStr, which formats with the current
                ' culture.
                bomline.Quantity = CStr(line.SQuantity * child.Quantity)
                bomline.Location = child.Location

                ' Receipt reference and audit date always come from the source line, whatever the
                ' header holds.
                bomline.RecptRef = line.RecptRef
                bomline.AuditDate = line.AuditDate
                If String.IsNullOrEmpty(AssetCode) Then bomline.AssetCode = line.AssetCode Else bomline.AssetCode = AssetCode
                If String.IsNullOrEmpty(AssetSub) Then bomline.AssetSub = line.AssetSub Else bomline.AssetSub = AssetSub
                If String.IsNullOrEmpty(AccntCode) Then bomline.AccntCode = line.AccntCode Else bomline.AccntCode = AccntCode
                If String.IsNullOrEmpty(AnalM0) Then bomline.AnalM0 = line.AnalM0 Else bomline.AnalM0 = AnalM0
                If String.IsNullOrEmpty(AnalM1) Then bomline.AnalM1 = line.AnalM1 Else bomline.AnalM1 = AnalM1
                If String.IsNullOrEmpty(AnalM2) Then bomline.AnalM2 = line.AnalM2 Else bomline.AnalM2 = AnalM2
                If String.IsNullOrEmpty(AnalM3) Then bomline.AnalM3 = line.AnalM3 Else bomline.AnalM3 = AnalM3
                If String.IsNullOrEmpty(AnalM4) Then bomline.AnalM4 = line.AnalM4 Else bomline.AnalM4 = AnalM4
                If String.IsNullOrEmpty(AnalM5) Then bomline.AnalM5 = line.AnalM5 Else bomline.AnalM5 = AnalM5
                If String.IsNullOrEmpty(AnalM6) Then bomline.AnalM6 = line.AnalM6 Else bomline.AnalM6 = AnalM6
                If String.IsNullOrEmpty(AnalM7) Then bomline.AnalM7 = line.AnalM7 Else bomline.AnalM7 = AnalM7
                If String.IsNullOrEmpty(AnalM8) Then bomline.AnalM8 = line.AnalM8 Else bomline.AnalM8 = AnalM8
                If String.IsNullOrEmpty(AnalM9) Then bomline.AnalM9 = line.AnalM9 Else bomline.AnalM9 = AnalM9
            Next

            Return BOMlineList

        End Function

        ''' <summary>
        ''' Builds the header from this object's type, period, reference and date, flags it as a
        ''' BOM, and adds lines in IA list order, each IA line's components kept together.
        ''' </summary>
        Function ExplodeIA() As M
            'explo header
            Dim Mo As M = M.NewM()
            Mo.MvmntType = _mvmntType
            Mo.Period = Period
            Mo.MvmntRef = MvmntRef
            ' An empty SmartDate gives an empty header date; otherwise the database value is
            ' converted to text, not the Text form the MvmntDate property returns.
            If _mvmntDate.IsEmpty Then Mo.MvmntDate = String.Empty Else Mo.MvmntDate = CStr(_mvmntDate.DBValue)
            ' Set before lines are added, so the header is already marked as a BOM when AddNewLine
            ' runs.
            Mo._IsBOM = True

            'explo line
            For Each line As IA In _iaList
                For Each bomline As MLine In ExplodeIA(line)
                    Mo.Mlines.AddNewLine(bomline)
                Next
            Next

            Return Mo

        End Function

        ''' <summary>
        ''' Lines are marked exploded only after Mo.Post returns; if building or posting throws, no
        ''' line is marked. The string returned is whatever Mo.Post returns.
        ''' </summary>
        Public Function Post() As String
            Dim Mo As M = ExplodeIA()
            Dim ret As String = Mo.Post()
            For Each line As IA In _iaList
                line.MarkedAsExploded()
            Next
            Return ret
        End Function

#End Region

#Region "IProcess"

        ''' <summary>
        ''' Counts source IA lines, not the exploded lines, which can be more or fewer.
        ''' </summary>
        Public Function GetDataSize() As Integer Implements Helper.IProcess.GetDataSize
            Return _iaList.Count
        End Function

        ''' <summary>
        ''' Returns Nothing; this process supplies no separate data.
        ''' </summary>
        Public Function GetProcessingData() As Object Implements Helper.IProcess.GetProcessingData
            Return Nothing
        End Function

        ''' <summary>
        ''' Builds the document without posting it and without marking the IA lines, unlike Post.
        ''' </summary>
        Public Function Process() As Csla.Core.BusinessBase Implements Helper.IProcess.Process
            Return ExplodeIA()
        End Function

#End Region


    End Class

End Namespace

' Holds one stored preset record and copies its values onto a movement header and its lines. The
' preset's key, lookup and update stamp come from their own columns. Every other value is cut out
' of the packed SUN_DATA column by field name and kept as trimmed text. Each value is either a
' literal or a formula that starts with "=". Literals are copied, with ".." turned into "." and
' "-" into an empty string, while formulas have the leading "=" removed and are evaluated against
' the target line. ApplyPresetHeader fills the header, ApplyPreset fills the line's reference,
' location, item and code fields, and ApplyPresetAfterEntryItemCode runs the quantity, cost,
' account and analysis presets in a fixed order, with ShowTips last.
Imports velvatix.Helper
Imports Csla.Core
Imports Csla.Serialization
Imports Csla.Data
Imports System.Data.SqlClient
Imports Csla
Imports System.ComponentModel
Imports System.Text
Imports System.Text.RegularExpressions
Imports velvatix.BO.BusinessRules


Namespace PI
''' <summary>
''' Serializable because CSLA moves and clones business objects by serialization; every field is a
''' String, so the whole object state goes through that path.
''' </summary>
<Serializable()> _
Public Class MPInfo
    Inherits ReadOnlyBase(Of MPInfo)
    Implements IInfo, IComparable

    ''' <summary>
    ''' Anchored at the start of the text, so it matches only a leading "=": "=Qty*2" counts as a
    ''' formula but "A=B" is a literal. Replacing with this pattern removes just that first
    ''' character, so "==x" becomes "=x" before evaluation.
    ''' </summary>
    Private Const regexFormular As String = "^\="

    ''' <summary>
    ''' Identity of the preset, loaded trimmed from KEY_FIELDS; Code, MvmntType, GetIdValue,
    ''' CompareTo and Description all read this one value.
    ''' </summary>
    Private _mvmntType As String = String.Empty
    ''' <summary>
    ''' Loaded from the LOOKUP column but only stored here; the LookUp property returns String.Empty
    ''' regardless.
    ''' </summary>
    Private _lookup As String = String.Empty
    Private _updated As String = String.Empty
    Private _mvmntRef As String = String.Empty
    Private _period As String = String.Empty
    Private _location As String = String.Empty
    Private _toLocation As String = String.Empty
    Private _itemCode As String = String.Empty
    Private _mvmntDate As String = String.Empty
    Private _recptRef As String = String.Empty
    ''' <summary>
    ''' Quantity preset, applied by ApplyPresetQty only while the line has no quantity yet; may be a
    ''' literal or an "=" formula.
    ''' </summary>
    Private _quantity As String = String.Empty
    ''' <summary>
    ''' Only Cost1 takes part in preset application (ApplyCostPresetForReceipt); the other cost and
    ''' value fields are exposed through their properties and nothing more in this class.
    ''' </summary>
    Private _cost1 As String = String.Empty
    Private _cost2 As String = String.Empty
    Private _cost3 As String = String.Empty
    Private _stdValue As String = String.Empty
    Private _latValue As String = String.Empty
    Private _aveValue As String = String.Empty
    Private _auditDate As String = String.Empty
    ''' <summary>
    ''' Account, asset code and asset sub presets: ApplyPreset copies their literal forms, and only
    ''' the account code has a formula path, through ApplyAcc.
    ''' </summary>
    Private _accntCode As String = String.Empty
    Private _assetCode As String = String.Empty
    Private _assetSub As String = String.Empty
    ''' <summary>
    ''' Analysis presets for the line's AnalM0 to AnalM9, one ApplyMnPreset method per field.
    ''' </summary>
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
    ''' Destination analysis presets, applied only to lines whose RiInd is "T".
    ''' </summary>
    Private _toAnalM0 As String = String.Empty
    Private _toAnalM1 As String = String.Empty
    Private _toAnalM2 As String = String.Empty
    Private _toAnalM3 As String = String.Empty
    Private _toAnalM4 As String = String.Empty
    Private _toAnalM5 As String = String.Empty
    Private _toAnalM6 As String = String.Empty
    Private _toAnalM7 As String = String.Empty
    Private _toAnalM8 As String = String.Empty
    Private _toAnalM9 As String = String.Empty
    ''' <summary>
    ''' Tip text for the line, or an "=" formula that ShowTips evaluates against this preset object
    ''' itself.
    ''' </summary>
    Private _tips As String = String.Empty
    ''' <summary>
    ''' Conversion code and the five date/description pairs are copied to the header by
    ''' ApplyPresetHeader even when empty.
    ''' </summary>
    Private _convCode As String = String.Empty
    Private _movDesc1 As String = String.Empty
    Private _movDesc2 As String = String.Empty
    Private _movDesc3 As String = String.Empty
    Private _movDesc4 As String = String.Empty
    Private _movDesc5 As String = String.Empty
    Private _movDate1 As String = String.Empty
    Private _movDate2 As String = String.Empty
    Private _movDate3 As String = String.Empty
    Private _movDate4 As String = String.Empty
    Private _movDate5 As String = String.Empty


    ''' <summary>
    ''' Marks Code as the key field for data-binding designers; it returns the same value as
    ''' MvmntType.
    ''' </summary>
    <DataObjectField(True)> _
    ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _mvmntType
        End Get
    End Property

    ''' <summary>
    ''' Gives an empty string whatever the LOOKUP column held.
    ''' </summary>
    ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Looked up through MDInfoList on every read using the movement type; nothing is cached in
    ''' this object.
    ''' </summary>
    ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return MDInfoList.GetMDinfo(Me._mvmntType).Description
        End Get
    End Property

    ''' <summary>
    ''' Key field for data binding (primary key, not an identity column); same value as Code.
    ''' </summary>
    <DataObjectField(True, False)> _
    ReadOnly Property MvmntType() As String
        Get
            Return _mvmntType
        End Get
    End Property

    ReadOnly Property Updated() As String
        Get
            Return _updated
        End Get
    End Property

    ReadOnly Property MvmntRef() As String
        Get
            Return _mvmntRef
        End Get
    End Property

    ReadOnly Property Period() As String
        Get
            Return _period
        End Get
    End Property

    ReadOnly Property Location() As String
        Get
            Return _location
        End Get
    End Property

    ReadOnly Property ToLocation() As String
        Get
            Return _toLocation
        End Get
    End Property

    ReadOnly Property ItemCode() As String
        Get
            Return _itemCode
        End Get
    End Property

    ReadOnly Property MvmntDate() As String
        Get
            Return _mvmntDate
        End Get
    End Property

    ReadOnly Property RecptRef() As String
        Get
            Return _recptRef
        End Get
    End Property

    ''' <summary>
    ''' Raw preset text, possibly a formula; the evaluated quantity is written to the line, not
    ''' stored here.
    ''' </summary>
    ReadOnly Property Quantity() As String
        Get
            Return _quantity
        End Get
    End Property

    ''' <summary>
    ''' Raw cost preset; ApplyCostPresetForReceipt uses it only when it is a formula.
    ''' </summary>
    ReadOnly Property Cost1() As String
        Get
            Return _cost1
        End Get
    End Property

    ReadOnly Property Cost2() As String
        Get
            Return _cost2
        End Get
    End Property

    ReadOnly Property Cost3() As String
        Get
            Return _cost3
        End Get
    End Property

    ReadOnly Property StdValue() As String
        Get
            Return _stdValue
        End Get
    End Property

    ReadOnly Property LatValue() As String
        Get
            Return _latValue
        End Get
    End Property

    ReadOnly Property AveValue() As String
        Get
            Return _aveValue
        End Get
    End Property

    ReadOnly Property AuditDate() As String
        Get
            Return _auditDate
        End Get
    End Property

    ReadOnly Property AccntCode() As String
        Get
            Return _accntCode
        End Get
    End Property

    ReadOnly Property AssetCode() As String
        Get
            Return _assetCode
        End Get
    End Property

    ReadOnly Property AssetSub() As String
        Get
            Return _assetSub
        End Get
    End Property

    ReadOnly Property AnalM0() As String
        Get
            Return _analM0
        End Get
    End Property

    ReadOnly Property AnalM1() As String
        Get
            Return _analM1
        End Get
    End Property

    ReadOnly Property AnalM2() As String
        Get
            Return _analM2
        End Get
    End Property

    ReadOnly Property AnalM3() As String
        Get
            Return _analM3
        End Get
    End Property

    ReadOnly Property AnalM4() As String
        Get
            Return _analM4
        End Get
    End Property

    ReadOnly Property AnalM5() As String
        Get
            Return _analM5
        End Get
    End Property

    ReadOnly Property AnalM6() As String
        Get
            Return _analM6
        End Get
    End Property

    ReadOnly Property AnalM7() As String
        Get
            Return _analM7
        End Get
    End Property

    ReadOnly Property AnalM8() As String
        Get
            Return _analM8
        End Get
    End Property

    ReadOnly Property AnalM9() As String
        Get
            Return _analM9
        End Get
    End Property

    ReadOnly Property ToAnalM0() As String
        Get
            Return _toAnalM0
        End Get
    End Property

    ReadOnly Property ToAnalM1() As String
        Get
            Return _toAnalM1
        End Get
    End Property

    ReadOnly Property ToAnalM2() As String
        Get
            Return _toAnalM2
        End Get
    End Property

    ReadOnly Property ToAnalM3() As String
        Get
            Return _toAnalM3
        End Get
    End Property

    ReadOnly Property ToAnalM4() As String
        Get
            Return _toAnalM4
        End Get
    End Property

    ReadOnly Property ToAnalM5() As String
        Get
            Return _toAnalM5
        End Get
    End Property

    ReadOnly Property ToAnalM6() As String
        Get
            Return _toAnalM6
        End Get
    End Property

    ReadOnly Property ToAnalM7() As String
        Get
            Return _toAnalM7
        End Get
    End Property

    ReadOnly Property ToAnalM8() As String
        Get
            Return _toAnalM8
        End Get
    End Property

    ReadOnly Property ToAnalM9() As String
        Get
            Return _toAnalM9
        End Get
    End Property

    ''' <summary>
    ''' Raw tip text; ShowTips decides whether it is evaluated or copied.
    ''' </summary>
    ReadOnly Property Tips() As String
        Get
            Return _tips
        End Get
    End Property

    ReadOnly Property ConvCode() As String
        Get
            Return _convCode
        End Get
    End Property

    ReadOnly Property MovDesc1() As String
        Get
            Return _movDesc1
        End Get
    End Property

    ReadOnly Property MovDesc2() As String
        Get
            Return _movDesc2
        End Get
    End Property

    ReadOnly Property MovDesc3() As String
        Get
            Return _movDesc3
        End Get
    End Property

    ReadOnly Property MovDesc4() As String
        Get
            Return _movDesc4
        End Get
    End Property

    ReadOnly Property MovDesc5() As String
        Get
            Return _movDesc5
        End Get
    End Property

    ReadOnly Property MovDate1() As String
        Get
            Return _movDate1
        End Get
    End Property

    ReadOnly Property MovDate2() As String
        Get
            Return _movDate2
        End Get
    End Property

    ReadOnly Property MovDate3() As String
        Get
            Return _movDate3
        End Get
    End Property

    ReadOnly Property MovDate4() As String
        Get
            Return _movDate4
        End Get
    End Property

    ReadOnly Property MovDate5() As String
        Get
            Return _movDate5
        End Get
    End Property

    ''' <summary>
    ''' CSLA's base class uses this value as the object's identity, so two instances with the same
    ''' movement type are treated as the same object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _mvmntType
    End Function

    ''' <summary>
    ''' Compares the movement type with the text form of ID, so callers may pass a plain code
    ''' string. A Nothing ID throws at ToString. Uses Visual Basic string operators, so the order
    ''' follows the project's Option Compare setting. Example: "GR" against "IS" returns -1, and
    ''' "IS" against "IS" returns 0.
    ''' </summary>
    Public Function CompareTo(ByVal ID As Object) As Integer Implements IComparable.CompareTo
        If Me._mvmntType < ID.ToString() Then Return -1
        If Me._mvmntType > ID.ToString() Then Return 1
        Return 0
    End Function

    ''' <summary>
    ''' Delegates to the shared MPInfoList cache, so calling it on any instance drops the cached
    ''' list for all callers.
    ''' </summary>
    Public Sub InvalidateCache()
        MPInfoList.InvalidateCache()
    End Sub

    ''' <summary>
    ''' Always rewrites line.Tips when a line is given. Unlike the other formula presets, a formula
    ''' here is evaluated with this MPInfo's own members registered as environment functions, so it
    ''' can refer to preset values such as Quantity or Cost1 rather than line values. Example: Tips
    ''' "=..." is evaluated, "-" becomes an empty tip, and ".." becomes ".".
    ''' </summary>
    Private Sub ShowTips(ByRef line As MLine)
        If line Is Nothing Then Exit Sub
        If Regex.IsMatch(Tips, regexFormular) Then
            Dim str As String = Regex.Replace(Tips, regexFormular, String.Empty)
            Try
                Dim eval As Helper.Evaluator = New Helper.Evaluator(Helper.eParserSyntax.VB_Syntax, False)
                ' Registers this object with the evaluator for the duration of the parse; on the
                ' success path it is removed again straight after the value is read.
                eval.AddEnvironmentFunctions(Me)
                line.Tips = eval.Parse(str).value.ToString
                eval.RemoveEnvironmentFunctions(Me)
            Catch ex As Exception
                ' A broken formula shows its error message as the tip instead of raising, so entry
                ' on the line can go on.
                line.Tips = ex.Message
            End Try
        Else
            ' Reads the field directly; it holds the same text as the Tips property tested above.
            line.Tips = TwoDot2OneDot(Me._tips)
        End If
    End Sub

    ''' <summary>
    ''' Maps the two placeholder markers: text whose trimmed form is ".." becomes ".", and text
    ''' whose trimmed form is "-" becomes empty. Any other text comes back unchanged and untrimmed,
    ''' for example " .. " gives "." but " A " stays " A ". Values passed from this class are never
    ''' Nothing, since every field starts as String.Empty or is set from a trimmed value.
    ''' </summary>
    Private Function TwoDot2OneDot(ByVal TwoDot As String) As String
        If TwoDot.Trim = ".." Then
            Return "."
        End If
        If TwoDot.Trim = "-" Then
            Return String.Empty
        End If
        Return TwoDot
    End Function

    ''' <summary>
    ''' Has no Nothing check of its own; ApplyPresetAfterEntryItemCode performs that check before
    ''' calling it.
    ''' </summary>
    Private Sub ApplyPresetQty(ByRef line As MLine)

        ' A line that already has a quantity keeps it, so the preset only fills an empty quantity.
        ' Example: SQuantity 5 leaves the line alone, SQuantity 0 takes the preset.
        If line.SQuantity <> 0 Then Exit Sub

        If Regex.IsMatch(Quantity, regexFormular) Then
            Dim str As String = Regex.Replace(Quantity, regexFormular, String.Empty)
            Try
                ' ICContext.getValue evaluates the formula text with the line as context, so the
                ' formula can depend on values already entered on the line.
                line.Quantity = ICContext.getValue(str, line)
            Catch ex As Exception
                ' When this runs through ApplyPresetAfterEntryItemCode, ShowTips runs later in the
                ' same sequence and replaces this message with the preset tip.
                line.Tips = ex.Message
            End Try
        Else
            ' A literal preset is copied as stored.
            line.Quantity = Quantity
        End If

    End Sub

    ''' <summary>
    ''' Sets the line cost from Cost1 only when the line's movement type allows cost entry under
    ''' Cost1Ctrl and Cost1 is a formula; a literal Cost1 leaves line.Cost unchanged.
    ''' </summary>
    Private Sub ApplyCostPresetForReceipt(ByRef line As MLine)
        If line Is Nothing Then Exit Sub

        ' The pattern is not anchored, so any Cost1Ctrl containing Y, Z or V passes. Example: "Y"
        ' or "ZV" continue, "N" exits.
        If Not Regex.IsMatch(line.MvmntTypeInfo.Cost1Ctrl, "Y|Z|V") Then Exit Sub

        If Regex.IsMatch(Cost1, regexFormular) Then
            Dim str As String = Regex.Replace(Cost1, regexFormular, String.Empty)
            ' No Try here: an error from getValue reaches the caller, and inside
            ' ApplyPresetAfterEntryItemCode the account, analysis and tip presets that follow are
            ' then not run.
            line.Cost = ICContext.getValue(str, line)
        Else
        End If

    End Sub

    ''' <summary>
    ''' Handles only the formula form of the account code; the literal form is copied by
    ''' ApplyPreset, which skips formulas so the two never both set the value.
    ''' </summary>
    Private Sub ApplyAcc(ByRef line As MLine)
        If line Is Nothing Then Exit Sub
        If Regex.IsMatch(AccntCode, regexFormular) Then
            Dim str As String = Regex.Replace(AccntCode, regexFormular, String.Empty)
            Try
                Dim eval As Helper.Evaluator = New Helper.Evaluator(Helper.eParserSyntax.VB_Syntax, False)
                ' The line's members are registered with the evaluator, so the formula is worked
                ' out from the line's current values.
                eval.AddEnvironmentFunctions(line)
                ' Any failure in parse or conversion is swallowed, and line.AccntCode keeps
                ' whatever it held before.
                line.AccntCode = eval.Parse(str).value.ToString
                eval.RemoveEnvironmentFunctions(line)
            Catch ex As Exception
            End Try
        End If
    End Sub

#Region "Apply Analyist Preset"

    ''' <summary>
    ''' Pattern shared by ApplyM0Preset to ApplyM9Preset. A formula is evaluated against the line
    ''' and always overwrites the field. A failing formula is ignored and leaves the field as it
    ''' was. A literal is used only to fill an empty field.
    ''' </summary>
    Private Sub ApplyM0Preset(ByRef line As MLine)
        If line Is Nothing Then Exit Sub
        If Regex.IsMatch(AnalM0, regexFormular) Then
            Dim str As String = Regex.Replace(AnalM0, regexFormular, String.Empty)
            Try
                Dim eval As Helper.Evaluator = New Helper.Evaluator(Helper.eParserSyntax.VB_Syntax, False)
                eval.AddEnvironmentFunctions(line)
                line.AnalM0 = eval.Parse(str).value.ToString
                eval.RemoveEnvironmentFunctions(line)
            Catch ex As Exception
            End Try
        Else
            ' Literal presets never overwrite a value already on the line. Example: line.AnalM0
            ' empty with preset ".." gives "."; preset "-" gives an empty string; line.AnalM0 "X1"
            ' stays "X1".
            If String.IsNullOrEmpty(line.AnalM0) Then line.AnalM0 = TwoDot2OneDot(AnalM0)
        End If
    End Sub

    Private Sub ApplyM1Preset(ByRef line As MLine)
        If line Is Nothing Then Exit Sub
        If Regex.IsMatch(AnalM1, regexFormular) Then
            Dim str As String = Regex.Replace(AnalM1, regexFormular, String.Empty)
            Try
                Dim eval As Helper.Evaluator = New Helper.Evaluator(Helper.eParserSyntax.VB_Syntax, False)
                eval.AddEnvironmentFunctions(line)
                line.AnalM1 = eval.Parse(str).value.ToString
                eval.RemoveEnvironmentFunctions(line)
            Catch ex As Exception
            End Try
        Else
            If String.IsNullOrEmpty(line.AnalM1) Then line.AnalM1 = TwoDot2OneDot(AnalM1)
        End If
    End Sub

    Private Sub ApplyM2Preset(ByRef line As MLine)
        If line Is Nothing Then Exit Sub
        If Regex.IsMatch(AnalM2, regexFormular) Then
            Dim str As String = Regex.Replace(AnalM2, regexFormular, String.Empty)
            Try
                Dim eval As Helper.Evaluator = New Helper.Evaluator(Helper.eParserSyntax.VB_Syntax, False)
                eval.AddEnvironmentFunctions(line)
                line.AnalM2 = eval.Parse(str).value.ToString
                eval.RemoveEnvironmentFunctions(line)
            Catch ex As Exception
            End Try
        Else
            If String.IsNullOrEmpty(line.AnalM2) Then line.AnalM2 = TwoDot2OneDot(AnalM2)
        End If
    End Sub

    Private Sub ApplyM3Preset(ByRef line As MLine)
        If line Is Nothing Then Exit Sub
        If Regex.IsMatch(AnalM3, regexFormular) Then
            Dim str As String = Regex.Replace(AnalM3, regexFormular, String.Empty)
            Try
                Dim eval As Helper.Evaluator = New Helper.Evaluator(Helper.eParserSyntax.VB_Syntax, False)
                eval.AddEnvironmentFunctions(line)
                line.AnalM3 = eval.Parse(str).value.ToString
                eval.RemoveEnvironmentFunctions(line)
            Catch ex As Exception
            End Try
        Else
            If String.IsNullOrEmpty(line.AnalM3) Then line.AnalM3 = TwoDot2OneDot(AnalM3)
        End If
    End Sub

    Private Sub ApplyM4Preset(ByRef line As MLine)
        If line Is Nothing Then Exit Sub
        If Regex.IsMatch(AnalM4, regexFormular) Then
            Dim str As String = Regex.Replace(AnalM4, regexFormular, String.Empty)
            Try
                Dim eval As Helper.Evaluator = New Helper.Evaluator(Helper.eParserSyntax.VB_Syntax, False)
                eval.AddEnvironmentFunctions(line)
                line.AnalM4 = eval.Parse(str).value.ToString
                eval.RemoveEnvironmentFunctions(line)
            Catch ex As Exception
            End Try
        Else
            If String.IsNullOrEmpty(line.AnalM4) Then line.AnalM4 = TwoDot2OneDot(AnalM4)
        End If
    End Sub

    Private Sub ApplyM5Preset(ByRef line As MLine)
        If line Is Nothing Then Exit Sub
        If Regex.IsMatch(AnalM5, regexFormular) Then
            Dim str As String = Regex.Replace(AnalM5, regexFormular, String.Empty)
            Try
                Dim eval As Helper.Evaluator = New Helper.Evaluator(Helper.eParserSyntax.VB_Syntax, False)
                eval.AddEnvironmentFunctions(line)
                line.AnalM5 = eval.Parse(str).value.ToString
                eval.RemoveEnvironmentFunctions(line)
            Catch ex As Exception
            End Try
        Else
            If String.IsNullOrEmpty(line.AnalM5) Then line.AnalM5 = TwoDot2OneDot(AnalM5)
        End If
    End Sub

    Private Sub ApplyM6Preset(ByRef line As MLine)
        If line Is Nothing Then Exit Sub
        If Regex.IsMatch(AnalM6, regexFormular) Then
            Dim str As String = Regex.Replace(AnalM6, regexFormular, String.Empty)
            Try
                Dim eval As Helper.Evaluator = New Helper.Evaluator(Helper.eParserSyntax.VB_Syntax, False)
                eval.AddEnvironmentFunctions(line)
                line.AnalM6 = eval.Parse(str).value.ToString
                eval.RemoveEnvironmentFunctions(line)
            Catch ex As Exception
            End Try
        Else
            If String.IsNullOrEmpty(line.AnalM6) Then line.AnalM6 = TwoDot2OneDot(AnalM6)
        End If
    End Sub

    Private Sub ApplyM7Preset(ByRef line As MLine)
        If line Is Nothing Then Exit Sub
        If Regex.IsMatch(AnalM7, regexFormular) Then
            Dim str As String = Regex.Replace(AnalM7, regexFormular, String.Empty)
            Try
                Dim eval As Helper.Evaluator = New Helper.Evaluator(Helper.eParserSyntax.VB_Syntax, False)
                eval.AddEnvironmentFunctions(line)
                line.AnalM7 = eval.Parse(str).value.ToString
                eval.RemoveEnvironmentFunctions(line)
            Catch ex As Exception
            End Try
        Else
            If String.IsNullOrEmpty(line.AnalM7) Then line.AnalM7 = TwoDot2OneDot(AnalM7)
        End If
    End Sub

    Private Sub ApplyM8Preset(ByRef line As MLine)
        If line Is Nothing Then Exit Sub
        If Regex.IsMatch(AnalM8, regexFormular) Then
            Dim str As String = Regex.Replace(AnalM8, regexFormular, String.Empty)
            Try
                Dim eval As Helper.Evaluator = New Helper.Evaluator(Helper.eParserSyntax.VB_Syntax, False)
                eval.AddEnvironmentFunctions(line)
                line.AnalM8 = eval.Parse(str).value.ToString
                eval.RemoveEnvironmentFunctions(line)
            Catch ex As Exception
            End Try
        Else
            If String.IsNullOrEmpty(line.AnalM8) Then line.AnalM8 = TwoDot2OneDot(AnalM8)
        End If
    End Sub

    ''' <summary>
    ''' Last of the ten analysis presets; each is independent, so one failing formula does not stop
    ''' the others.
    ''' </summary>
    Private Sub ApplyM9Preset(ByRef line As MLine)
        If line Is Nothing Then Exit Sub
        If Regex.IsMatch(AnalM9, regexFormular) Then
            Dim str As String = Regex.Replace(AnalM9, regexFormular, String.Empty)
            Try
                Dim eval As Helper.Evaluator = New Helper.Evaluator(Helper.eParserSyntax.VB_Syntax, False)
                eval.AddEnvironmentFunctions(line)
                line.AnalM9 = eval.Parse(str).value.ToString
                eval.RemoveEnvironmentFunctions(line)
            Catch ex As Exception
            End Try
        Else
            If String.IsNullOrEmpty(line.AnalM9) Then line.AnalM9 = TwoDot2OneDot(AnalM9)
        End If
    End Sub

    ''' <summary>
    ''' Same evaluate or fill-if-empty rule as the AnalM presets, but for the destination analysis
    ''' fields, and only on lines flagged as RiInd "T".
    ''' </summary>
    Private Sub ApplyToM0Preset(ByRef line As MLine)
        If line Is Nothing Then Exit Sub
        ' Other lines skip the destination presets entirely, even when the preset holds values for
        ' them.
        If line.RiInd <> "T" Then Exit Sub

        If Regex.IsMatch(ToAnalM0, regexFormular) Then
            Dim str As String = Regex.Replace(ToAnalM0, regexFormular, String.Empty)
            Try
                Dim eval As Helper.Evaluator = New Helper.Evaluator(Helper.eParserSyntax.VB_Syntax, False)
                eval.AddEnvironmentFunctions(line)
                line.ToAnalM0 = eval.Parse(str).value.ToString
                eval.RemoveEnvironmentFunctions(line)
            Catch ex As Exception
            End Try
        Else
            ' Same literal rule as the source fields: only an empty ToAnalM0 is filled, after ".."
            ' and "-" mapping.
            If String.IsNullOrEmpty(line.ToAnalM0) Then line.ToAnalM0 = TwoDot2OneDot(ToAnalM0)
        End If
    End Sub

    Private Sub ApplyToM1Preset(ByRef line As MLine)
        If line Is Nothing Then Exit Sub
        If line.RiInd <> "T" Then Exit Sub

        If Regex.IsMatch(ToAnalM1, regexFormular) Then
            Dim str As String = Regex.Replace(ToAnalM1, regexFormular, String.Empty)
            Try
                Dim eval As Helper.Evaluator = New Helper.Evaluator(Helper.eParserSyntax.VB_Syntax, False)
                eval.AddEnvironmentFunctions(line)
                line.ToAnalM1 = eval.Parse(str).value.ToString
                eval.RemoveEnvironmentFunctions(line)
            Catch ex As Exception
            End Try
        Else
            If String.IsNullOrEmpty(line.ToAnalM1) Then line.ToAnalM1 = TwoDot2OneDot(ToAnalM1)
        End If
    End Sub

    Private Sub ApplyToM2Preset(ByRef line As MLine)
        If line Is Nothing Then Exit Sub
        If line.RiInd <> "T" Then Exit Sub

        If Regex.IsMatch(ToAnalM2, regexFormular) Then
            Dim str As String = Regex.Replace(ToAnalM2, regexFormular, String.Empty)
            Try
                Dim eval As Helper.Evaluator = New Helper.Evaluator(Helper.eParserSyntax.VB_Syntax, False)
                eval.AddEnvironmentFunctions(line)
                line.ToAnalM2 = eval.Parse(str).value.ToString
                eval.RemoveEnvironmentFunctions(line)
            Catch ex As Exception
            End Try
        Else
            If String.IsNullOrEmpty(line.ToAnalM2) Then line.ToAnalM2 = TwoDot2OneDot(ToAnalM2)
        End If
    End Sub

    Private Sub ApplyToM3Preset(ByRef line As MLine)
        If line Is Nothing Then Exit Sub
        If line.RiInd <> "T" Then Exit Sub

        If Regex.IsMatch(ToAnalM3, regexFormular) Then
            Dim str As String = Regex.Replace(ToAnalM3, regexFormular, String.Empty)
            Try
                Dim eval As Helper.Evaluator = New Helper.Evaluator(Helper.eParserSyntax.VB_Syntax, False)
                eval.AddEnvironmentFunctions(line)
                line.ToAnalM3 = eval.Parse(str).value.ToString
                eval.RemoveEnvironmentFunctions(line)
            Catch ex As Exception
            End Try
        Else
            If String.IsNullOrEmpty(line.ToAnalM3) Then line.ToAnalM3 = TwoDot2OneDot(ToAnalM3)
        End If
    End Sub

    Private Sub ApplyToM4Preset(ByRef line As MLine)
        If line Is Nothing Then Exit Sub
        If line.RiInd <> "T" Then Exit Sub

        If Regex.IsMatch(ToAnalM4, regexFormular) Then
            Dim str As String = Regex.Replace(ToAnalM4, regexFormular, String.Empty)
            Try
                Dim eval As Helper.Evaluator = New Helper.Evaluator(Helper.eParserSyntax.VB_Syntax, False)
                eval.AddEnvironmentFunctions(line)
                line.ToAnalM4 = eval.Parse(str).value.ToString
                eval.RemoveEnvironmentFunctions(line)
            Catch ex As Exception
            End Try
        Else
            If String.IsNullOrEmpty(line.ToAnalM4) Then line.ToAnalM4 = TwoDot2OneDot(ToAnalM4)
        End If
    End Sub

    Private Sub ApplyToM5Preset(ByRef line As MLine)
        If line Is Nothing Then Exit Sub
        If line.RiInd <> "T" Then Exit Sub

        If Regex.IsMatch(ToAnalM5, regexFormular) Then
            Dim str As String = Regex.Replace(ToAnalM5, regexFormular, String.Empty)
            Try
                Dim eval As Helper.Evaluator = New Helper.Evaluator(Helper.eParserSyntax.VB_Syntax, False)
                eval.AddEnvironmentFunctions(line)
                line.ToAnalM5 = eval.Parse(str).value.ToString
                eval.RemoveEnvironmentFunctions(line)
            Catch ex As Exception
            End Try
        Else
            If String.IsNullOrEmpty(line.ToAnalM5) Then line.ToAnalM5 = TwoDot2OneDot(ToAnalM5)
        End If
    End Sub

    Private Sub ApplyToM6Preset(ByRef line As MLine)
        If line Is Nothing Then Exit Sub
        If line.RiInd <> "T" Then Exit Sub

        If Regex.IsMatch(ToAnalM6, regexFormular) Then
            Dim str As String = Regex.Replace(ToAnalM6, regexFormular, String.Empty)
            Try
                Dim eval As Helper.Evaluator = New Helper.Evaluator(Helper.eParserSyntax.VB_Syntax, False)
                eval.AddEnvironmentFunctions(line)
                line.ToAnalM6 = eval.Parse(str).value.ToString
                eval.RemoveEnvironmentFunctions(line)
            Catch ex As Exception
            End Try
        Else
            If String.IsNullOrEmpty(line.ToAnalM6) Then line.ToAnalM6 = TwoDot2OneDot(ToAnalM6)
        End If
    End Sub

    Private Sub ApplyToM7Preset(ByRef line As MLine)
        If line Is Nothing Then Exit Sub
        If line.RiInd <> "T" Then Exit Sub

        If Regex.IsMatch(ToAnalM7, regexFormular) Then
            Dim str As String = Regex.Replace(ToAnalM7, regexFormular, String.Empty)
            Try
                Dim eval As Helper.Evaluator = New Helper.Evaluator(Helper.eParserSyntax.VB_Syntax, False)
                eval.AddEnvironmentFunctions(line)
                line.ToAnalM7 = eval.Parse(str).value.ToString
                eval.RemoveEnvironmentFunctions(line)
            Catch ex As Exception
            End Try
        Else
            If String.IsNullOrEmpty(line.ToAnalM7) Then line.ToAnalM7 = TwoDot2OneDot(ToAnalM7)
        End If
    End Sub

    Private Sub ApplyToM8Preset(ByRef line As MLine)
        If line Is Nothing Then Exit Sub
        If line.RiInd <> "T" Then Exit Sub

        If Regex.IsMatch(ToAnalM8, regexFormular) Then
            Dim str As String = Regex.Replace(ToAnalM8, regexFormular, String.Empty)
            Try
                Dim eval As Helper.Evaluator = New Helper.Evaluator(Helper.eParserSyntax.VB_Syntax, False)
                eval.AddEnvironmentFunctions(line)
                line.ToAnalM8 = eval.Parse(str).value.ToString
                eval.RemoveEnvironmentFunctions(line)
            Catch ex As Exception
            End Try
        Else
            If String.IsNullOrEmpty(line.ToAnalM8) Then line.ToAnalM8 = TwoDot2OneDot(ToAnalM8)
        End If
    End Sub

    Private Sub ApplyToM9Preset(ByRef line As MLine)
        If line Is Nothing Then Exit Sub
        If line.RiInd <> "T" Then Exit Sub

        If Regex.IsMatch(ToAnalM9, regexFormular) Then
            Dim str As String = Regex.Replace(ToAnalM9, regexFormular, String.Empty)
            Try
                Dim eval As Helper.Evaluator = New Helper.Evaluator(Helper.eParserSyntax.VB_Syntax, False)
                eval.AddEnvironmentFunctions(line)
                line.ToAnalM9 = eval.Parse(str).value.ToString
                eval.RemoveEnvironmentFunctions(line)
            Catch ex As Exception
            End Try
        Else
            If String.IsNullOrEmpty(line.ToAnalM9) Then line.ToAnalM9 = TwoDot2OneDot(ToAnalM9)
        End If
    End Sub

    ''' <summary>
    ''' Copies the identifying line values from the preset and then sets the tip. Empty presets
    ''' leave the line's current values in place. Unlike the analysis presets, a non-empty literal
    ''' here overwrites whatever the line already holds.
    ''' </summary>
    Sub ApplyPreset(ByRef line As MLine)
        If line Is Nothing Then Exit Sub

        ' Reference and audit date are copied as literals; a leading "=" is not treated as a
        ' formula for these fields.
        If Not String.IsNullOrEmpty(Me.RecptRef) Then line.RecptRef = TwoDot2OneDot(Me.RecptRef)
        If Not String.IsNullOrEmpty(Me.AuditDate) Then line.AuditDate = TwoDot2OneDot(Me.AuditDate)

        ' Item code and locations follow the same rule: copy when non-empty, with ".." and "-"
        ' mapped.
        If Not String.IsNullOrEmpty(Me.ItemCode) Then line.ItemCode = TwoDot2OneDot(Me.ItemCode)
        If Not String.IsNullOrEmpty(Me.Location) Then line.Location = TwoDot2OneDot(Me.Location)
        If Not String.IsNullOrEmpty(Me.ToLocation) Then line.ToLocation = TwoDot2OneDot(Me.ToLocation)

        Dim tmpAcc As Integer
        ' tmpAcc is just a flag: 0 when the preset is empty or a formula, 1 otherwise. Example:
        ' "=..." is left for ApplyAcc, while "4000" is copied straight to the line.
        If String.IsNullOrEmpty(Me.AccntCode) OrElse Me.AccntCode.MatchesRegExp(regexFormular, True) Then tmpAcc = 0 Else tmpAcc = 1
        If tmpAcc <> 0 Then line.AccntCode = TwoDot2OneDot(Me.AccntCode)

        Dim tmpAsset As Integer
        ' Formula asset codes are skipped here, and no method in this class evaluates them, so
        ' they leave the line's asset code untouched.
        If String.IsNullOrEmpty(Me.AssetCode) OrElse Me.AssetCode.MatchesRegExp(regexFormular, True) Then tmpAsset = 0 Else tmpAsset = 1
        If tmpAsset <> 0 Then line.AssetCode = TwoDot2OneDot(Me.AssetCode)

        Dim tmpSub As Integer
        ' Same rule for the asset sub code: only a non-empty literal reaches the line.
        If String.IsNullOrEmpty(Me.AssetSub) OrElse Me.AssetSub.MatchesRegExp(regexFormular, True) Then tmpSub = 0 Else tmpSub = 1
        If tmpSub <> 0 Then line.AssetSub = TwoDot2OneDot(Me.AssetSub)

        ' The tip is set last, so the tip formula sees the preset values, not the line values just
        ' copied.
        ShowTips(line)
    End Sub

    ''' <summary>
    ''' Fills header-level values from the preset. Period, movement date and reference are copied
    ''' only when the preset holds a value. The conversion code and the five date/description pairs
    ''' are always assigned.
    ''' </summary>
    Sub ApplyPresetHeader(ByRef _m As M)
        If _m Is Nothing Then Exit Sub
        ' Copied only when the preset holds a value, so the header keeps its own period otherwise;
        ' ".." and "-" are mapped first.
        If Not String.IsNullOrEmpty(Me.Period) Then _m.Period = TwoDot2OneDot(Me.Period)
        If Not String.IsNullOrEmpty(Me.MvmntDate) Then _m.MvmntDate = TwoDot2OneDot(Me.MvmntDate)
        If Not String.IsNullOrEmpty(Me.MvmntRef) Then _m.MvmntRef = TwoDot2OneDot(Me.MvmntRef)

        ' Assigned even when empty, so a preset without a conversion code clears any code already
        ' on the header.
        _m.ConvCode = Me.ConvCode

        ' The five date/description pairs are copied raw, without placeholder mapping, and an
        ' empty preset clears the header's values.
        _m.MovDate1 = Me.MovDate1
        _m.MovDesc1 = Me.MovDesc1

        _m.MovDate2 = Me.MovDate2
        _m.MovDesc2 = Me.MovDesc2

        _m.MovDate3 = Me.MovDate3
        _m.MovDesc3 = Me.MovDesc3

        _m.MovDate4 = Me.MovDate4
        _m.MovDesc4 = Me.MovDesc4

        _m.MovDate5 = Me.MovDate5
        _m.MovDesc5 = Me.MovDesc5
    End Sub
#End Region

    ''' <summary>
    ''' Runs after the item code is entered, in a fixed order: quantity, cost, account, the ten
    ''' analysis presets, the ten destination presets, then the tip. Formulas evaluated later can
    ''' therefore read values set by earlier steps, such as the quantity set just before the cost.
    ''' </summary>
    Sub ApplyPresetAfterEntryItemCode(ByRef line As MLine)
        If line Is Nothing Then Exit Sub
        ' Quantity comes first because the cost formula that follows may read it from the line.
        ApplyPresetQty(line)
        ApplyCostPresetForReceipt(line)
        ApplyAcc(line)

        ' Source analysis fields run before the destination fields, so destination formulas can
        ' refer to the source values just set.
        ApplyM0Preset(line)
        ApplyM1Preset(line)
        ApplyM2Preset(line)
        ApplyM3Preset(line)
        ApplyM4Preset(line)
        ApplyM5Preset(line)
        ApplyM6Preset(line)
        ApplyM7Preset(line)
        ApplyM8Preset(line)
        ApplyM9Preset(line)

        ' Each destination preset checks RiInd itself and returns at once for lines not flagged
        ' "T".
        ApplyToM0Preset(line)
        ApplyToM1Preset(line)
        ApplyToM2Preset(line)
        ApplyToM3Preset(line)
        ApplyToM4Preset(line)
        ApplyToM5Preset(line)
        ApplyToM6Preset(line)
        ApplyToM7Preset(line)
        ApplyToM8Preset(line)
        ApplyToM9Preset(line)

        ' Run last, so it replaces any error text ApplyPresetQty wrote into line.Tips.
        ShowTips(line)

    End Sub

    ''' <summary>
    ''' Has no As clause, so callers receive an Object holding an MPInfo whose fields are all
    ''' String.Empty.
    ''' </summary>
    Shared Function BlankMPInfo()
        Return New MPInfo
    End Function

    ''' <summary>
    ''' Builds an instance from the reader's current row; the reader must already be positioned on a
    ''' row.
    ''' </summary>
    Friend Shared Function GetMPInfo(ByVal dr As SafeDataReader) As MPInfo
        Return New MPInfo(dr)
    End Function

    ''' <summary>
    ''' Private, so instances come only from GetMPInfo or BlankMPInfo.
    ''' </summary>
    Private Sub New(ByVal dr As SafeDataReader)
        Fetch(dr)
    End Sub

    ''' <summary>
    ''' Leaves every field at String.Empty; used only by BlankMPInfo.
    ''' </summary>
    Private Sub New()
        ' make sure object is immutable
    End Sub

    ''' <summary>
    ''' Single entry point for loading; all field assignments are in FetchObject.
    ''' </summary>
    Private Sub Fetch(ByVal dr As SafeDataReader)
        '' value of properties
        FetchObject(dr)
    End Sub

    Private Sub FetchObject(ByVal dr As SafeDataReader)
        ' Key, lookup and update stamp come from their own columns and are trimmed on both sides.
        _mvmntType = dr.GetString("KEY_FIELDS").Trim
        _lookup = dr.GetString("LOOKUP").Trim
        _updated = dr.GetString("UPDATED").Trim

        ' Only trailing blanks are removed from the packed data, so the leading characters reach
        ' GetSubData unchanged; each extracted value is then trimmed on both sides.
        Dim _suData As String = dr.GetString("SUN_DATA").TrimEnd
        ' Each value is located by passing the field name as a string, so the name here must match
        ' the name GetSubData expects; renaming a field without changing this text stops it
        ' loading.
        _mvmntRef = ClassSchema(Of MP).GetSubData("_mvmntRef", _suData).Trim
        _period = ClassSchema(Of MP).GetSubData("_period", _suData).Trim
        _location = ClassSchema(Of MP).GetSubData("_location", _suData).Trim
        _toLocation = ClassSchema(Of MP).GetSubData("_toLocation", _suData).Trim
        _itemCode = ClassSchema(Of MP).GetSubData("_itemCode", _suData).Trim
        _mvmntDate = ClassSchema(Of MP).GetSubData("_mvmntDate", _suData).Trim
        _recptRef = ClassSchema(Of MP).GetSubData("_recptRef", _suData).Trim

        ' Quantity and the cost and value presets are kept as text, formulas included; nothing is
        ' parsed as a number here.
        _quantity = ClassSchema(Of MP).GetSubData("_quantity", _suData).Trim
        _cost1 = ClassSchema(Of MP).GetSubData("_cost1", _suData).Trim
        _cost2 = ClassSchema(Of MP).GetSubData("_cost2", _suData).Trim
        _cost3 = ClassSchema(Of MP).GetSubData("_cost3", _suData).Trim
        _stdValue = ClassSchema(Of MP).GetSubData("_stdValue", _suData).Trim
        _latValue = ClassSchema(Of MP).GetSubData("_latValue", _suData).Trim
        _aveValue = ClassSchema(Of MP).GetSubData("_aveValue", _suData).Trim
        _auditDate = ClassSchema(Of MP).GetSubData("_auditDate", _suData).Trim

        ' Account and asset presets may hold "=" formulas; they are stored unevaluated.
        _accntCode = ClassSchema(Of MP).GetSubData("_accntCode", _suData).Trim
        _assetCode = ClassSchema(Of MP).GetSubData("_assetCode", _suData).Trim
        _assetSub = ClassSchema(Of MP).GetSubData("_assetSub", _suData).Trim

        ' Analysis presets M0 to M9, stored as raw text for the ApplyMnPreset methods.
        _analM0 = ClassSchema(Of MP).GetSubData("_analM0", _suData).Trim
        _analM1 = ClassSchema(Of MP).GetSubData("_analM1", _suData).Trim
        _analM2 = ClassSchema(Of MP).GetSubData("_analM2", _suData).Trim
        _analM3 = ClassSchema(Of MP).GetSubData("_analM3", _suData).Trim
        _analM4 = ClassSchema(Of MP).GetSubData("_analM4", _suData).Trim
        _analM5 = ClassSchema(Of MP).GetSubData("_analM5", _suData).Trim
        _analM6 = ClassSchema(Of MP).GetSubData("_analM6", _suData).Trim
        _analM7 = ClassSchema(Of MP).GetSubData("_analM7", _suData).Trim
        _analM8 = ClassSchema(Of MP).GetSubData("_analM8", _suData).Trim
        _analM9 = ClassSchema(Of MP).GetSubData("_analM9", _suData).Trim

        ' Destination analysis presets, used only for lines flagged RiInd "T".
        _toAnalM0 = ClassSchema(Of MP).GetSubData("_toAnalM0", _suData).Trim
        _toAnalM1 = ClassSchema(Of MP).GetSubData("_toAnalM1", _suData).Trim
        _toAnalM2 = ClassSchema(Of MP).GetSubData("_toAnalM2", _suData).Trim
        _toAnalM3 = ClassSchema(Of MP).GetSubData("_toAnalM3", _suData).Trim
        _toAnalM4 = ClassSchema(Of MP).GetSubData("_toAnalM4", _suData).Trim
        _toAnalM5 = ClassSchema(Of MP).GetSubData("_toAnalM5", _suData).Trim
        _toAnalM6 = ClassSchema(Of MP).GetSubData("_toAnalM6", _suData).Trim
        _toAnalM7 = ClassSchema(Of MP).GetSubData("_toAnalM7", _suData).Trim
        _toAnalM8 = ClassSchema(Of MP).GetSubData("_toAnalM8", _suData).Trim
        _toAnalM9 = ClassSchema(Of MP).GetSubData("_toAnalM9", _suData).Trim

        ' Conversion code and the date/description pairs are later copied to the header without
        ' mapping.
        _convCode = ClassSchema(Of MP).GetSubData("_convCode", _suData).Trim

        _movDate1 = ClassSchema(Of MP).GetSubData("_movDate1", _suData).Trim
        _movDesc1 = ClassSchema(Of MP).GetSubData("_movDesc1", _suData).Trim

        _movDate2 = ClassSchema(Of MP).GetSubData("_movDate2", _suData).Trim
        _movDesc2 = ClassSchema(Of MP).GetSubData("_movDesc2", _suData).Trim

        _movDate3 = ClassSchema(Of MP).GetSubData("_movDate3", _suData).Trim
        _movDesc3 = ClassSchema(Of MP).GetSubData("_movDesc3", _suData).Trim

        _movDate4 = ClassSchema(Of MP).GetSubData("_movDate4", _suData).Trim
        _movDesc4 = ClassSchema(Of MP).GetSubData("_movDesc4", _suData).Trim

        _movDate5 = ClassSchema(Of MP).GetSubData("_movDate5", _suData).Trim
        _movDesc5 = ClassSchema(Of MP).GetSubData("_movDesc5", _suData).Trim

        ' Tip text or formula, read by ShowTips.
        _tips = ClassSchema(Of MP).GetSubData("_tips", _suData).Trim
    End Sub

End Class
End Namespace

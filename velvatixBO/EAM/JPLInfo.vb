' Read-only, sortable view of one job-labor row, used as an item in JPLInfoList. It carries the
' same key and values as the editable JPL, but returns numbers as Integer or Decimal instead of
' text. Its ID and CompareTo use the same "JpNum:JpTask:LaborCode" form as JPL, so both types sort
' and match alike. Through IInfo it presents the labor code as Code, the job plan and task as
' LookUp, and a description looked up from CRFInfoList. Instances come only from the Friend
' factories: one reads a data row, the other builds an item holding just a key.
Imports Csla
Imports Csla.Data

Imports System.Text.RegularExpressions
Imports velvatix.Helper
Namespace EAM
''' <summary>
''' Summary description for JPLInfo.
''' </summary>
<Serializable()> _
Partial Public Class JPLInfo
    Inherits ReadOnlyBase(Of JPLInfo)
    Implements IComparable, IInfo

#Region " Business Properties and Methods "

    Private _jpNum As String
    Public ReadOnly Property JpNum() As String
        Get
            Return _jpNum
        End Get
    End Property

    Private _jpTask As String
    Public ReadOnly Property JpTask() As String
        Get
            Return _jpTask
        End Get
    End Property

    Private _laborCode As String
    Public ReadOnly Property LaborCode() As String
        Get
            Return _laborCode
        End Get
    End Property
    ''' <summary>
    ''' Numeric values are kept in Smart types and read through Int and Float when exposed.
    ''' </summary>
    Private _craftQty As SmartInt32
    Public ReadOnly Property CraftQty() As Integer
        Get
            Return _craftQty.Int
        End Get

    End Property
    Private _laborHrs As SmartFloat
    Public ReadOnly Property LaborHrs() As Decimal
        Get
            Return _laborHrs.Float
        End Get

    End Property
    Private _vendor As String
    Public ReadOnly Property Vendor() As String
        Get
            Return _vendor
        End Get

    End Property
    Private _jlDesc1 As String
    Public ReadOnly Property JlDesc1() As String
        Get
            Return _jlDesc1
        End Get

    End Property
    Private _jlDesc2 As String
    Public ReadOnly Property JlDesc2() As String
        Get
            Return _jlDesc2
        End Get

    End Property
    Private _jlDesc3 As String
    Public ReadOnly Property JlDesc3() As String
        Get
            Return _jlDesc3
        End Get

    End Property
    Private _jlValue1 As SmartFloat
    Public ReadOnly Property JlValue1() As Decimal
        Get
            Return _jlValue1.Float
        End Get

    End Property
    Private _jlValue2 As SmartFloat
    Public ReadOnly Property JlValue2() As Decimal
        Get
            Return _jlValue2.Float
        End Get

    End Property
    Private _jlValue3 As SmartFloat
    Public ReadOnly Property JlValue3() As Decimal
        Get
            Return _jlValue3.Float
        End Get

    End Property

    ''' <summary>
    ''' Gets the ID value.
    ''' </summary>
    Protected Overloads Overrides Function GetIdValue() As Object

        ' Matches the editable JPL ID format, for example "100:10:MECH".
        Return String.Format("{0}:{1}:{2}", _jpNum.Trim, _jpTask.Trim, _laborCode.Trim)

    End Function

    ''' <summary>
    ''' logical PrimaryInfo comparison used for sorting
    ''' </summary>
    ''' <param name="IDObject">As "JpNum:JpTask:LaborCode" string.</param>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim IDString As String = IDObject.ToString
        ' Splits the ID with the same colon pattern JPL uses; fewer than three parts makes Item(2)
        ' throw.
        Dim MatchItems As MatchCollection = Regex.Matches(IDString, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim Num As String = MatchItems.Item(0).Value.Trim
        Dim Task As String = MatchItems.Item(1).Value.Trim
        Dim Code As String = MatchItems.Item(2).Value.Trim
        Return CompareTo(Num, Task, Code)
    End Function

    Public Function CompareTo(ByVal pJpNum As String, _
                          ByVal pJpTask As String, _
                          ByVal pLaborCode As String) As Integer

        ' Both sides are trimmed, so "100 " and " 100" compare equal; order is JpNum, then JpTask,
        ' then LaborCode.
        If _jpNum.Trim < pJpNum.Trim Then Return -1
        If _jpNum.Trim > pJpNum.Trim Then Return 1

        If _jpTask.Trim < pJpTask.Trim Then Return -1
        If _jpTask.Trim > pJpTask.Trim Then Return 1


        If _laborCode.Trim < pLaborCode.Trim Then Return -1
        If _laborCode.Trim > pLaborCode.Trim Then Return 1


        Return 0 ' identical = same object  
    End Function
    ''' <summary>
    ''' IInfo exposes the labor code, untrimmed, as Code.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _laborCode
        End Get

    End Property

    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            ' Joins plan and task with an underscore, for example "100_10", unlike the colon used
            ' by the ID.
            Return String.Format("{0}_{1}", _jpNum, _jpTask)
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            ' The description is taken from CRFInfoList by labor code rather than from the JL_DESC
            ' fields.
            Return CRFInfoList.GetDescription(_laborCode)
        End Get

    End Property
#End Region

#Region " Factory Methods "
    ''' <summary>
    ''' Call this method to refresh the cached Info list.
    ''' </summary>
    Public Sub InvalidateCache()
        ' Clears the shared JPLInfoList cache, affecting all instances and not just this one.
        JPLInfoList.InvalidateCache()

    End Sub

    Friend Shared Function GetJPLInfo(ByVal dr As SafeDataReader) As JPLInfo
        ' Builds one info item from the reader's current row.
        Return New JPLInfo(dr)
    End Function
    Friend Shared Function EmptyJPLInfo(Optional ByVal pJpNum As String = "", _
                          Optional ByVal pJpTask As String = "", _
                          Optional ByVal pLaborCode As String = "") As JPLInfo

        ' Only the key fields are set; the other fields keep their defaults, so this suits
        ' placeholder or search entries.
        Dim newInfo As New JPLInfo
        With newInfo
            ._jpNum = pJpNum
            ._jpTask = pJpTask
            ._laborCode = pLaborCode
        End With
        Return newInfo

    End Function


#End Region


End Class
End Namespace

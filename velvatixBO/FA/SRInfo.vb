' Read-only ratio record identified by a code, holding a name and a packed string of per-period
' integer weights. It is loaded either by code through the CSLA data portal or row by row from a
' reader that SRInfoList supplies. RatioData unpacks the string into a weight list and
' TotalFactorPerYear sums it. NextDepnPeriod uses the ratio obtained from LDInfo to step a period
' forward to one with a positive weight. The business entity code captured at construction is sent
' with the single-item query, so objects built from a list reader leave it empty.
Imports System.ComponentModel
Imports Csla
Imports Csla.Data
Imports velvatix.BO.DataAccess
Imports velvatix.Helper

Namespace FA
<Serializable()> _
Public Class SRInfo
    Inherits ReadOnlyBase(Of SRInfo)
    Implements IInfo
    Implements IComparable

    Private Const STR_NODATAFOUND As String = "NODATAFOUND"

#Region " Business Methods "

    Dim _DTB As String = String.Empty
    Private _ratioCode As String = String.Empty
    <DataObjectField(True, False)> _
    Public ReadOnly Property RatioCode() As String
        Get
            Return _ratioCode
        End Get
    End Property
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _ratioCode
        End Get
    End Property
    Private _ratioName As String = String.Empty
    Public ReadOnly Property RatioName() As String
        Get
            Return _ratioName
        End Get
    End Property
    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _ratioName
        End Get
    End Property
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return String.Empty
        End Get
    End Property
    Private _ratioData As String = String.Empty

    ''' <summary>
    ''' Unpacks _ratioData as consecutive five-character integer fields, reading at most
    ''' Math.Min(60, MaxNumOfPeriod) of them; for "0000300007" it returns {3, 7}. A trailing field
    ''' shorter than five characters is dropped, and a non-numeric field raises a conversion error.
    ''' </summary>
    Public Function RatioData() As List(Of Integer)
        Dim ary As List(Of Integer)
        Dim len As Integer = _ratioData.Length
        ary = New List(Of Integer)
        If len > 0 Then
            For i As Integer = 1 To Math.Min(60, velvatix.BO.LA.LDInfo.MaxNumOfPeriod)
                If Not (i * 5 > len) Then
                    ary.Add(CType(_ratioData.Substring((i - 1) * 5, 5), Integer))
                End If
            Next
        Else
            ' With no stored data every period gets weight 1, so this list has MaxNumOfPeriod
            ' entries even when that exceeds 60.
            For i As Integer = 1 To velvatix.BO.LA.LDInfo.MaxNumOfPeriod
                ary.Add(1)
            Next
        End If
        Return ary
    End Function
    Protected Overrides Function GetIdValue() As Object
        Return _ratioCode
    End Function
    ''' <summary>
    ''' Orders by trimmed code against the argument's ToString, using Visual Basic string
    ''' comparison; a Nothing argument raises an error when ToString is called.
    ''' </summary>
    Public Overloads Function CompareTo(ByVal ID As Object) As Integer Implements IComparable.CompareTo
        If _ratioCode.Trim < ID.ToString.Trim Then
            Return -1
        End If
        If _ratioCode.Trim > ID.ToString.Trim Then
            Return 1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Clears the shared SRInfoList cache so the next list request reloads from the database.
    ''' </summary>
    Public Overloads Sub InvalidateCache()
        SRInfoList.InvalidateCache()
    End Sub
#End Region

    ''' <summary>
    ''' Captures the current business entity code for the stored-procedure parameter used when
    ''' fetching by code.
    ''' </summary>
    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' Returns an unfilled instance with empty code, name and data; SRInfoList uses it as the
    ''' default result when a lookup finds nothing.
    ''' </summary>
    Public Shared Function BlankSRInfo()
        Return New SRInfo
    End Function

    ''' <summary>
    ''' Any failure from the data portal is rethrown as a new exception whose text is the localized
    ''' no-data message followed by the original message, so the original exception type is not
    ''' kept.
    ''' </summary>
    Public Shared Function GetSRInfo(ByVal ratioCode As String) As SRInfo
        Try
            Return DataPortal.Fetch(Of SRInfo)(New Criteria(ratioCode))
        Catch ex As Exception

            Throw New Exception(SatResourceProxy.ResStr(STR_NODATAFOUND) & _
              System.Environment.NewLine & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds an item from the reader's current row; the caller must already have called Read.
    ''' </summary>
    Public Shared Function GetSRInfo(ByVal dr As SafeDataReader) As SRInfo
        Return New SRInfo(dr)
    End Function

    Private Sub New(ByVal dr As Object)
        Fetch(CType(dr, SafeDataReader))
    End Sub

    ''' <summary>
    ''' Sums the unpacked weights; with empty data this equals MaxNumOfPeriod because each default
    ''' weight is 1.
    ''' </summary>
    Friend Function TotalFactorPerYear() As Decimal
        Dim total As Decimal = 0
        For Each i As Integer In RatioData()
            total += CType(i, Decimal)
        Next
        Return total
    End Function

    ''' <summary>
    ''' Returns prd + 1 when LDInfo has no ratio or its weights total zero.
    ''' </summary>
    Public Shared Function NextDepnPeriod(ByVal prd As SmartPeriod) As SmartPeriod
        Dim ratioInfo As SRInfo = velvatix.BO.LA.LDInfo.GetLDInfo.RatioInfo
        If ratioInfo Is Nothing Then Return prd + 1
        If ratioInfo.TotalFactorPerYear = 0 Then
            Return prd + 1
        Else
            Dim foundNonZeroFraction As Boolean = False
            ' Example with MaxNumOfPeriod 12 and prd.Period 3: index 2 is checked first, so a
            ' positive weight there returns prd unchanged; if only index 4 is positive, seq stops
            ' at 5 and the result is prd + 2. The loop stops once seq reaches twice
            ' MaxNumOfPeriod.
            Dim seq As Integer = prd.Period
            ' Searches for the first positive weight, starting at the index equal to the current
            ' period and wrapping the weight index back into 1..MaxNumOfPeriod on each pass.
            While Not foundNonZeroFraction AndAlso seq < (velvatix.BO.LA.LDInfo.MaxNumOfPeriod * 2)
                Dim idx As Integer = (seq - 1) Mod velvatix.BO.LA.LDInfo.MaxNumOfPeriod
                If ratioInfo.RatioData()(idx) > 0 Then
                    foundNonZeroFraction = True
                Else
                    seq += 1
                End If

            End While
            ' Adds the number of zero-weight steps skipped to prd, leaving the actual stepping to
            ' SmartPeriod addition.
            Return prd + (seq - prd.Period)
        End If
    End Function

#Region " Data Access "


    ''' <summary>
    ''' Reads the current row without advancing the reader; all three columns are trimmed.
    ''' </summary>
    Private Sub Fetch(ByVal dr As SafeDataReader)

        _ratioCode = dr.GetString("RATIO_CODE").Trim
        _ratioName = dr.GetString("RATIO_NAME").Trim
        _ratioData = dr.GetString("RATIO_DATA").Trim

    End Sub


    ''' <summary>
    ''' The outer Using releases the connection manager and the inner one disposes the connection it
    ''' hands out.
    ''' </summary>
    Private Shadows Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using cn As ConnectionManager = ConnectionManager.GetManager()
            Using connection As SqlClient.SqlConnection = cn.Connection
                ExecuteFetch(connection, criteria)
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Calls the velvatix_SR_Select stored procedure with the business entity code and the
    ''' requested ratio code.
    ''' </summary>
    Private Overloads Sub ExecuteFetch(ByVal cn As SqlClient.SqlConnection, ByVal criteria As Criteria)
        Using cmd As SqlClient.SqlCommand = cn.CreateSQLCommand()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "velvatix_SR_Select"
            cmd.Parameters.AddWithValue("@SUN_DB", _DTB)
            cmd.Parameters.AddWithValue("@RATIO_CODE", criteria.RatioCode)
            Using dr As New SafeDataReader(cmd.ExecuteReader)
                FetchObject(dr)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reads only the first row; if none comes back the fields stay empty, so the fetch yields an
    ''' object with an empty code rather than Nothing.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)
        If dr.Read() Then
            ' Value properties
            _ratioCode = dr.GetString("RATIO_CODE").Trim
            _ratioName = dr.GetString("RATIO_NAME").Trim
            _ratioData = dr.GetString("RATIO_DATA").Trim
        End If
    End Sub

#Region " Support Classes "

    ''' <summary>
    ''' Carries the requested ratio code through the data portal, which is why it is marked
    ''' serializable.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public RatioCode As String

        Public Sub New(ByVal ratioCode As String)

            Me.RatioCode = ratioCode
        End Sub
    End Class

#End Region

#End Region

End Class
End Namespace

' Holds plain data for a scheduler: appointments, resources, and label and status entries that
' pair a color with display and menu text. An appointment can keep its source DataRow or its row
' values as strings, and a shared helper turns a column name into a column index through an
' optional name mapping.
Imports System.Drawing
Imports velvatix.BO.Clinical
Imports System.Collections.Generic

Namespace Scheduler
    Public Class Appointment
        ''' <summary>
        ''' Defaults to True, so an appointment is all-day unless a caller sets it False.
        ''' </summary>
        Public Property AllDay As Boolean = True
        Public Property Subject As String
        Public Property Description As String
        Public Property Duration As TimeSpan
        Public Property Start As Date
        Public Property [End] As Date
        Public Property HasReminder As Boolean

        Public Property Label As Integer
        Public Property Status As Integer
        Public Property Location As String
        Public Property Type As String
        Public Property ResourceId() As Object
        ''' <summary>
        ''' Starts as an empty string rather than Nothing.
        ''' </summary>
        Public Property ImageId As String = String.Empty

        Public Property PercentComplete() As Decimal

        Public Property Row As DataRow = Nothing
        Public Property RowDictionary As Dictionary(Of String, String)

        ''' <summary>
        ''' A mapped name replaces colName before lookup; an unknown name gives -1. Example: mapping
        ''' {"Start" → "BeginTime"} and cols {"BeginTime" → 3} return 3.
        ''' </summary>
        Friend Shared Function GetMappingColumnIndex(ByVal colName As String, ByVal mapping As Dictionary(Of String, String), ByVal cols As Dictionary(Of String, Integer)) As Integer
            If mapping.ContainsKey(colName) Then colName = mapping(colName)
            If cols.ContainsKey(colName) Then Return cols(colName)

            Return -1
        End Function

    End Class

    Public Class Resource
        Public Property Id() As Object
        Public Property ResourceName() As String
        Public Property ParentId() As Object
        Public Property Image() As Image
        Public Property RowDictionary As Dictionary(Of String, String)
    End Class

    Public Class AppointmentLabel
        Public Property Color() As Color
        Public Property DisplayName() As String
        Public Property MenuCaption() As String
    End Class
    Public Class AppointmentStatus
        Public Property Color() As Color
        Public Property DisplayName() As String
        Public Property MenuCaption() As String
    End Class
End Namespace

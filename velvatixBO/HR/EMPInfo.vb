Imports Csla.Data
Imports velvatix.Helper

Namespace HR

    ''' <summary>Live (0), Closed (1) or Suspended (2), as the suspend flag of a row reads.</summary>
    Public Enum HRStatus As Byte
        ''' <summary>
        ''' Live is the default value of the type, so an unset HRStatus reads as Live.
        ''' </summary>
        Live
        Closed
        Suspended
    End Enum

    ''' <summary>
    ''' Read-only employee row of EMPInfoList (velvatix_HR_EMPL joined with its extension row).
    ''' Identity and Code are the employee code.
    ''' </summary>
    <Serializable()> _
    Public Class EMPInfo
        Inherits Csla.ReadOnlyBase(Of EMPInfo)
        Implements IComparable, IInfo

        Private _emplCode As String = String.Empty
        Private _firstName As String = String.Empty
        Private _midName As String = String.Empty
        Private _lastName As String = String.Empty
        Private _cellPhone As String = String.Empty
        Private _email As String = String.Empty
        ''' <summary>
        ''' Ten analysis codes, indexes 0 to 9, behind AnalE0 to AnalE9; both constructors fill
        ''' every slot, so none stays Nothing.
        ''' </summary>
        Private _analE(9) As String
        ''' <summary>
        ''' Friend so that EMPInfoList can write descriptions after loading; they have no initial
        ''' value and stay Nothing until filled.
        ''' </summary>
        Friend _analDescE0, _analDescE1, _analDescE2, _analDescE3, _analDescE4 As String
        Friend _analDescE5, _analDescE6, _analDescE7, _analDescE8, _analDescE9 As String
        ''' <summary>
        ''' Raw suspend flag as read from the row; Status turns it into an HRStatus.
        ''' </summary>
        Private _suspend As String = String.Empty
        ''' <summary>
        ''' Data access group that EMPInfoList checks with DAG.CanAccess before it shows or returns
        ''' the employee.
        ''' </summary>
        Private _dag As String = String.Empty

        Public ReadOnly Property EmplCode() As String
            Get
                Return _emplCode
            End Get
        End Property
        Public ReadOnly Property FirstName() As String
            Get
                Return _firstName
            End Get
        End Property
        Public ReadOnly Property MidName() As String
            Get
                Return _midName
            End Get
        End Property
        Public ReadOnly Property LastName() As String
            Get
                Return _lastName
            End Get
        End Property
        Public ReadOnly Property CellPhone() As String
            Get
                Return _cellPhone
            End Get
        End Property
        Public ReadOnly Property Email() As String
            Get
                Return _email
            End Get
        End Property
        Public ReadOnly Property AnalE0() As String
            Get
                Return _analE(0)
            End Get
        End Property
        Public ReadOnly Property AnalE1() As String
            Get
                Return _analE(1)
            End Get
        End Property
        Public ReadOnly Property AnalE2() As String
            Get
                Return _analE(2)
            End Get
        End Property
        Public ReadOnly Property AnalE3() As String
            Get
                Return _analE(3)
            End Get
        End Property
        Public ReadOnly Property AnalE4() As String
            Get
                Return _analE(4)
            End Get
        End Property
        Public ReadOnly Property AnalE5() As String
            Get
                Return _analE(5)
            End Get
        End Property
        Public ReadOnly Property AnalE6() As String
            Get
                Return _analE(6)
            End Get
        End Property
        Public ReadOnly Property AnalE7() As String
            Get
                Return _analE(7)
            End Get
        End Property
        Public ReadOnly Property AnalE8() As String
            Get
                Return _analE(8)
            End Get
        End Property
        Public ReadOnly Property AnalE9() As String
            Get
                Return _analE(9)
            End Get
        End Property
        ' Descriptions of the analysis codes, filled by EMPInfoList.Add_E_Code_Descriptions.
        Public ReadOnly Property AnalDescE0() As String
            Get
                ' Returns Nothing, not an empty string, when no description has been filled in.
                Return _analDescE0
            End Get
        End Property
        Public ReadOnly Property AnalDescE1() As String
            Get
                Return _analDescE1
            End Get
        End Property
        Public ReadOnly Property AnalDescE2() As String
            Get
                Return _analDescE2
            End Get
        End Property
        Public ReadOnly Property AnalDescE3() As String
            Get
                Return _analDescE3
            End Get
        End Property
        Public ReadOnly Property AnalDescE4() As String
            Get
                Return _analDescE4
            End Get
        End Property
        Public ReadOnly Property AnalDescE5() As String
            Get
                Return _analDescE5
            End Get
        End Property
        Public ReadOnly Property AnalDescE6() As String
            Get
                Return _analDescE6
            End Get
        End Property
        Public ReadOnly Property AnalDescE7() As String
            Get
                Return _analDescE7
            End Get
        End Property
        Public ReadOnly Property AnalDescE8() As String
            Get
                Return _analDescE8
            End Get
        End Property
        Public ReadOnly Property AnalDescE9() As String
            Get
                Return _analDescE9
            End Get
        End Property
        Public ReadOnly Property Suspend() As String
            Get
                Return _suspend
            End Get
        End Property
        Public ReadOnly Property DataAccessGroup() As String
            Get
                Return _dag
            End Get
        End Property

        ''' <summary>"S" is Suspended, "C" or "Y" Closed, anything else Live (case and spaces ignored).</summary>
        Public ReadOnly Property Status() As HRStatus
            Get
                ' Trimming and upper-casing make " s" read as Suspended and "y " as Closed, while
                ' "" or "N" fall through to Live.
                Select Case _suspend.Trim.ToUpper
                    Case "S" : Return HRStatus.Suspended
                    Case "C", "Y" : Return HRStatus.Closed
                    Case Else : Return HRStatus.Live
                End Select
            End Get
        End Property

        Protected Overrides Function GetIdValue() As Object
            ' Identity is the employee code, the same value as Code and the key of the employee
            ' dictionary.
            Return _emplCode
        End Function

        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
            ' Ordinal compare of trimmed codes, so "E10" sorts before "E9" because '1' is less
            ' than '9'.
            Return String.CompareOrdinal(_emplCode.Trim, IDObject.ToString.Trim)
        End Function

        Public ReadOnly Property Code() As String Implements IInfo.Code
            Get
                Return _emplCode
            End Get
        End Property
        Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
            Get
                ' LookUp is the last name, used as the secondary search text.
                Return _lastName
            End Get
        End Property
        ''' <summary>The name: first, middle and last name joined by single spaces.</summary>
        Public ReadOnly Property Description() As String Implements IInfo.Description
            Get
                ' Parts that are Nothing or empty are dropped, so names "X", "" and "Z" give "X Z"
                ' with no double space.
                Return String.Join(" ", (From s In {_firstName, _midName, _lastName} Where Not String.IsNullOrEmpty(s)).ToArray)
            End Get
        End Property

        Friend Shared Function GetEMPInfo(ByVal dr As SafeDataReader) As EMPInfo
            Return New EMPInfo(dr)
        End Function

        ''' <summary>Placeholder carrying only the code, for lookups that miss.</summary>
        Public Shared Function EmptyEMPInfo(ByVal pEmplCode As String) As EMPInfo
            ' A Nothing code becomes an empty string, so Code is never Nothing; the Private New
            ' fills the analysis codes with empty strings, and the descriptions stay Nothing.
            Return New EMPInfo With {._emplCode = If(pEmplCode, String.Empty)}
        End Function

        Private Sub New()
            ' Without this the analysis slots of a placeholder would be Nothing and the AnalE
            ' properties would return Nothing.
            For i As Integer = 0 To 9
                _analE(i) = String.Empty
            Next
        End Sub

        ''' <summary>Same columns and trimming as EMP.Fetch; the suspend flag is packed in UPDATED_BY.</summary>
        Private Sub New(ByVal dr As SafeDataReader)
            ' TrimEnd removes only trailing padding; any leading spaces in the column are kept.
            _emplCode = dr.GetString("EMPL_CODE").TrimEnd
            _firstName = dr.GetString("FIRST_NAME").TrimEnd
            _midName = dr.GetString("MID_NAME").TrimEnd
            _lastName = dr.GetString("LAST_NAME").TrimEnd
            _cellPhone = dr.GetString("CELL_PHONE").TrimEnd
            _email = dr.GetString("EMAIL").TrimEnd
            For i As Integer = 0 To 9
                ' Column names are built from the index: "ANAL_E0" to "ANAL_E9".
                _analE(i) = dr.GetString("ANAL_E" & i).TrimEnd
            Next
            ' UPDATED_BY packs the suspend flag; ClassSchema(Of EMP).GetSubData takes that part,
            ' which is then trimmed at both ends.
            _suspend = BusinessRules.ClassSchema(Of EMP).GetSubData("_suspend", dr.GetString("UPDATED_BY")).Trim
            ' DAG is the access group column that later access checks read.
            _dag = dr.GetString("DAG").TrimEnd
        End Sub

    End Class

End Namespace

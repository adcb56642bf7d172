Option Strict Off

Imports Csla
Imports velvatix.Helper.StrUtilities
Imports velvatix.Helper

Namespace Mail
    ''' <summary>
    ''' Holds one mail recipient as fixed string fields plus an optional dictionary of extra named
    ''' values. The fixed fields are key columns, name, email, and P1 through P20. NewReceipient
    ''' fills it from a key/value dictionary and Variables flattens it back into one. The class is
    ''' Serializable, so its fields, the extra values included, take part in serialization.
    ''' </summary>
    <Serializable()> Public Class Receipient

        Public Sub New()

        End Sub

        ''' <summary>
        ''' KeyCols is the only field GetHashCode uses; NewReceipient sets it from a "Key" or
        ''' "KeyCols" entry.
        ''' </summary>
        Private _keyCols As String = String.Empty
        Public Property KeyCols() As String
            Get
                Return _keyCols
            End Get
            Set(ByVal Value As String)
                ' The same setter pattern, passing the value and String.Empty to Nz, repeats for
                ' every one of the twenty-three properties in this class.
                _keyCols = Nz(Value, String.Empty)
            End Set
        End Property

        Private _name As String = String.Empty
        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal Value As String)
                _name = Nz(Value, String.Empty)
            End Set
        End Property


        Private _email As String = String.Empty
        Public Property Email() As String
            Get
                Return _email
            End Get
            Set(ByVal Value As String)
                _email = Nz(Value, String.Empty)
            End Set
        End Property

        ''' <summary>
        ''' P1 through P20 are generic slots with no fixed meaning here; NewReceipient fills them by
        ''' name ignoring case, and Variables exports them under the same names.
        ''' </summary>
        Private _p1 As String = String.Empty
        Public Property P1() As String
            Get
                Return _p1
            End Get
            Set(ByVal Value As String)
                _p1 = Nz(Value, String.Empty)
            End Set
        End Property

        Private _P2 As String = String.Empty
        Public Property P2() As String
            Get
                Return _P2
            End Get
            Set(ByVal Value As String)
                _P2 = Nz(Value, String.Empty)
            End Set
        End Property

        Private _P3 As String = String.Empty
        Public Property P3() As String
            Get
                Return _P3
            End Get
            Set(ByVal Value As String)
                _P3 = Nz(Value, String.Empty)
            End Set
        End Property

        Private _P4 As String = String.Empty
        Public Property P4() As String
            Get
                Return _P4
            End Get
            Set(ByVal Value As String)
                _P4 = Nz(Value, String.Empty)
            End Set
        End Property

        Private _P5 As String = String.Empty
        Public Property P5() As String
            Get
                Return _P5
            End Get
            Set(ByVal Value As String)
                _P5 = Nz(Value, String.Empty)
            End Set
        End Property

        Private _P6 As String = String.Empty
        Public Property P6() As String
            Get
                Return _P6
            End Get
            Set(ByVal Value As String)
                _P6 = Nz(Value, String.Empty)
            End Set
        End Property

        Private _P7 As String = String.Empty
        Public Property P7() As String
            Get
                Return _P7
            End Get
            Set(ByVal Value As String)
                _P7 = Nz(Value, String.Empty)
            End Set
        End Property

        Private _P8 As String = String.Empty
        Public Property P8() As String
            Get
                Return _P8
            End Get
            Set(ByVal Value As String)
                _P8 = Nz(Value, String.Empty)
            End Set
        End Property

        Private _P9 As String = String.Empty
        Public Property P9() As String
            Get
                Return _P9
            End Get
            Set(ByVal Value As String)
                _P9 = Nz(Value, String.Empty)
            End Set
        End Property

        Private _P10 As String = String.Empty
        Public Property P10() As String
            Get
                Return _P10
            End Get
            Set(ByVal Value As String)
                _P10 = Nz(Value, String.Empty)
            End Set
        End Property

        Private _P11 As String = String.Empty
        Public Property P11() As String
            Get
                Return _P11
            End Get
            Set(ByVal Value As String)
                _P11 = Nz(Value, String.Empty)
            End Set
        End Property

        Private _P12 As String = String.Empty
        Public Property P12() As String
            Get
                Return _P12
            End Get
            Set(ByVal Value As String)
                _P12 = Nz(Value, String.Empty)
            End Set
        End Property

        Private _P13 As String = String.Empty
        Public Property P13() As String
            Get
                Return _P13
            End Get
            Set(ByVal Value As String)
                _P13 = Nz(Value, String.Empty)
            End Set
        End Property

        Private _P14 As String = String.Empty
        Public Property P14() As String
            Get
                Return _P14
            End Get
            Set(ByVal Value As String)
                _P14 = Nz(Value, String.Empty)
            End Set
        End Property

        Private _P15 As String = String.Empty
        Public Property P15() As String
            Get
                Return _P15
            End Get
            Set(ByVal Value As String)
                _P15 = Nz(Value, String.Empty)
            End Set
        End Property

        Private _P16 As String = String.Empty
        Public Property P16() As String
            Get
                Return _P16
            End Get
            Set(ByVal Value As String)
                _P16 = Nz(Value, String.Empty)
            End Set
        End Property

        Private _P17 As String = String.Empty
        Public Property P17() As String
            Get
                Return _P17
            End Get
            Set(ByVal Value As String)
                _P17 = Nz(Value, String.Empty)
            End Set
        End Property

        Private _P18 As String = String.Empty
        Public Property P18() As String
            Get
                Return _P18
            End Get
            Set(ByVal Value As String)
                _P18 = Nz(Value, String.Empty)
            End Set
        End Property

        Private _P19 As String = String.Empty
        Public Property P19() As String
            Get
                Return _P19
            End Get
            Set(ByVal Value As String)
                _P19 = Nz(Value, String.Empty)
            End Set
        End Property

        Private _P20 As String = String.Empty
        Public Property P20() As String
            Get
                Return _P20
            End Get
            Set(ByVal Value As String)
                _P20 = Nz(Value, String.Empty)
            End Set
        End Property

        ''' <summary>
        ''' Builds a fresh dictionary on each call. Email and Name are exported under "REmail" and
        ''' "RName", not their property names. Extra values are appended afterwards and never
        ''' replace a fixed key. Because the dictionary uses the default case-sensitive comparer, an
        ''' extra value named "p1" is added next to "P1", while one named "P1" is dropped.
        ''' </summary>
        Public Function Variables() As Dictionary(Of String, String)
            Dim d As New Dictionary(Of String, String)
            d.Add("KeyCols", KeyCols)
            d.Add("REmail", Email)
            d.Add("RName", Name)
            d.Add("P1", P1)
            d.Add("P2", P2)
            d.Add("P3", P3)
            d.Add("P4", P4)
            d.Add("P5", P5)
            d.Add("P6", P6)
            d.Add("P7", P7)
            d.Add("P8", P8)
            d.Add("P9", P9)
            d.Add("P10", P10)
            d.Add("P11", P11)
            d.Add("P12", P12)
            d.Add("P13", P13)
            d.Add("P14", P14)
            d.Add("P15", P15)
            d.Add("P16", P16)
            d.Add("P17", P17)
            d.Add("P18", P18)
            d.Add("P19", P19)
            d.Add("P20", P20)
            ' Nothing here means neither IncludeExtendedParams nor NewReceipient has created the
            ' extra dictionary, as after a plain New.
            If Me._extendedParams IsNot Nothing Then

                For Each kvp As KeyValuePair(Of String, String) In Me._extendedParams
                    If Not d.ContainsKey(kvp.Key) Then
                        d.Add(kvp.Key, kvp.Value)
                    End If
                Next
            End If
            Return d
        End Function

        ''' <summary>
        ''' Hashing uses only the key columns, so two recipients with equal KeyCols hash alike
        ''' whatever their other fields hold.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return Me._keyCols.GetHashCode
        End Function

        ''' <summary>
        ''' Holds values whose keys match no fixed property. It stays Nothing after New and is
        ''' created by IncludeExtendedParams or NewReceipient.
        ''' </summary>
        Private _extendedParams As Dictionary(Of String, String)

        ''' <summary>
        ''' Merges ep into the extra values without overwriting: a key already present keeps its
        ''' first value, so merging "X"="1" and then "X"="2" leaves "1". A Nothing argument is
        ''' ignored and does not create the dictionary.
        ''' </summary>
        Public Sub IncludeExtendedParams(ep As Dictionary(Of String, String))
            If ep Is Nothing Then Exit Sub
            If _extendedParams Is Nothing Then
                _extendedParams = New Dictionary(Of String, String)
            End If
            For Each kvp As KeyValuePair(Of String, String) In ep
                If Not _extendedParams.ContainsKey(kvp.Key) Then
                    _extendedParams.Add(kvp.Key, kvp.Value)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Keys P1 to P20, Email and Name are matched ignoring case. "Key" or "KeyCols" go through
        ''' an anchored pattern. A "receipient" entry is resolved through Convert2EmailAddress.
        ''' Every other entry goes to the extra values. Both Email and receipient write Email, so
        ''' whichever the loop reaches last wins. A Nothing argument gives an empty recipient whose
        ''' extra dictionary already exists.
        ''' </summary>
        Public Shared Function NewReceipient(dic As Dictionary(Of String, String)) As Receipient
            Dim r As New Receipient
            r._extendedParams = New Dictionary(Of String, String)
            If dic IsNot Nothing Then
                Dim newEmail As String
                For Each kvp As KeyValuePair(Of String, String) In dic
                    If kvp.Key.Equals("P1", StringComparison.OrdinalIgnoreCase) Then
                        r.P1 = kvp.Value
                    ElseIf kvp.Key.Equals("P2", StringComparison.OrdinalIgnoreCase) Then
                        r.P2 = kvp.Value
                    ElseIf kvp.Key.Equals("P3", StringComparison.OrdinalIgnoreCase) Then
                        r.P3 = kvp.Value
                    ElseIf kvp.Key.Equals("P4", StringComparison.OrdinalIgnoreCase) Then
                        r.P4 = kvp.Value
                    ElseIf kvp.Key.Equals("P5", StringComparison.OrdinalIgnoreCase) Then
                        r.P5 = kvp.Value
                    ElseIf kvp.Key.Equals("P6", StringComparison.OrdinalIgnoreCase) Then
                        r.P6 = kvp.Value
                    ElseIf kvp.Key.Equals("P7", StringComparison.OrdinalIgnoreCase) Then
                        r.P7 = kvp.Value
                    ElseIf kvp.Key.Equals("P8", StringComparison.OrdinalIgnoreCase) Then
                        r.P8 = kvp.Value
                    ElseIf kvp.Key.Equals("P9", StringComparison.OrdinalIgnoreCase) Then
                        r.P9 = kvp.Value
                    ElseIf kvp.Key.Equals("P10", StringComparison.OrdinalIgnoreCase) Then
                        r.P10 = kvp.Value
                    ElseIf kvp.Key.Equals("P11", StringComparison.OrdinalIgnoreCase) Then
                        r.P11 = kvp.Value
                    ElseIf kvp.Key.Equals("P12", StringComparison.OrdinalIgnoreCase) Then
                        r.P12 = kvp.Value
                    ElseIf kvp.Key.Equals("P13", StringComparison.OrdinalIgnoreCase) Then
                        r.P13 = kvp.Value
                    ElseIf kvp.Key.Equals("P14", StringComparison.OrdinalIgnoreCase) Then
                        r.P14 = kvp.Value
                    ElseIf kvp.Key.Equals("P15", StringComparison.OrdinalIgnoreCase) Then
                        r.P15 = kvp.Value
                    ElseIf kvp.Key.Equals("P16", StringComparison.OrdinalIgnoreCase) Then
                        r.P16 = kvp.Value
                    ElseIf kvp.Key.Equals("P17", StringComparison.OrdinalIgnoreCase) Then
                        r.P17 = kvp.Value
                    ElseIf kvp.Key.Equals("P18", StringComparison.OrdinalIgnoreCase) Then
                        r.P18 = kvp.Value
                    ElseIf kvp.Key.Equals("P19", StringComparison.OrdinalIgnoreCase) Then
                        r.P19 = kvp.Value
                    ElseIf kvp.Key.Equals("P20", StringComparison.OrdinalIgnoreCase) Then
                        r.P20 = kvp.Value
                    ElseIf kvp.Key.Equals("Email", StringComparison.OrdinalIgnoreCase) Then
                        r.Email = kvp.Value
                    ElseIf kvp.Key.Equals("receipient", StringComparison.OrdinalIgnoreCase) Then
                        ' When no part of the list resolves this is String.Empty, and it still
                        ' replaces any Email set earlier in the loop.
                        newEmail = Convert2EmailAddress(kvp.Value)
                        r.Email = newEmail
                    ElseIf kvp.Key.MatchesRegExp("^Key$|^KeyCols$", True) Then
                        r.KeyCols = kvp.Value
                    ElseIf kvp.Key.Equals("Name", StringComparison.OrdinalIgnoreCase) Then
                        r.Name = kvp.Value
                    Else
                        If Not r._extendedParams.ContainsKey(kvp.Key) Then
                            r._extendedParams.Add(kvp.Key, kvp.Value)
                        End If
                        Continue For
                    End If
                Next
            End If
            Return r
        End Function

        ''' <summary>
        ''' The input is split on ',', '|' and ';' and each part trimmed. A part containing '@' is
        ''' kept as it is, and "MyBoss" and "MyStaff" in any case are replaced by addresses from
        ''' MyCompany. Anything else is looked up as an employee code, and unknown codes are dropped
        ''' silently. For "E01;E01, zz" with only E01 known, E01's email is added twice, Distinct
        ''' removes the repeat, and zz adds nothing.
        ''' </summary>
        Private Shared Function Convert2EmailAddress(originalList As String) As String
            Dim s = originalList
            Dim receipients() As String = s.Split(","c, "|"c, ";"c).Select(Function(x) x.Trim()).ToArray()
            Dim receipientList As New List(Of String)
            Dim namedList As New List(Of String)
            For Each r As String In receipients
                If namedList.Contains(r) Then Continue For
                If r.Contains("@") Then
                    receipientList.Add(r)
                ElseIf r.Equals("MyBoss", StringComparison.OrdinalIgnoreCase) Then
                    receipientList.Add(MyCompany.MyBossEmail())
                ElseIf r.Equals("MyStaff", StringComparison.OrdinalIgnoreCase) Then
                    receipientList.Add(MyCompany.MyStaffEmail(False))
                Else
                    Dim empInfo As velvatix.BO.HR.EMPInfo = Nothing
                    ' empInfo is read only when ContainsCode returns True for the code.
                    If velvatix.BO.HR.EMPInfoList.ContainsCode(r, empInfo) Then
                        receipientList.Add(empInfo.Email)
                    End If
                End If
            Next
            ' An input that resolves to nothing, such as a list of only unknown codes, returns
            ' String.Empty before ConvertToParameter is reached.
            If receipientList.Count = 0 Then Return String.Empty
            ' Distinct compares the strings exactly, so one person reached both by code and by a
            ' typed address appears once only if the two strings are identical, case included.
            Return receipientList.Distinct.ToList.ConvertToParameter("", ",", "")
        End Function

    End Class

End Namespace

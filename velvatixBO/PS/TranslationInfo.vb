' Gathers translatable text from four sources and merges them into one list of read-only entries
' keyed by the vocabulary item, which can then be written out as an XML snapshot. The sources are
' user vocabulary records, per-culture satellite resource dictionaries, authorized data fields and
' a TransInCode.xml list of strings used in code. SaveTranlationToXML calls GetAllTranslations,
' which runs each loader in a fixed order and merges the results. It then serializes every merged
' entry through ToXML. Each loader logs and swallows its own exceptions and returns what it has
' collected, so a failing source yields fewer entries rather than an error. Instances are filled
' only by these shared methods writing private fields directly, and the public properties only
' expose those fields.
Imports velvatix.Helper

Namespace PS
''' <summary>
''' One vocabulary item with up to five translation slots plus the type and source it came from.
''' Only the shared loaders in this class populate instances.
''' </summary>
<Serializable()> _
Public Class TranslationInfo
    Inherits Csla.ReadOnlyBase(Of TranslationInfo)
    Implements IComparable
    ''' <summary>
    ''' The untranslated key text. It is used as the dictionary key in every loader, as the CSLA
    ''' identity value and as the basis of CompareTo.
    ''' </summary>
    Private _vocaItem As String = String.Empty
    ''' <summary>
    ''' Slots 1 to 4 map to English, Vietnamese, Russian and French, both in the properties below
    ''' and in GetResourceTranslationForLanguage. Slot 5 is filled only from user vocabulary.
    ''' </summary>
    Private _translation1 As String = String.Empty
    Private _translation2 As String = String.Empty
    Private _translation3 As String = String.Empty
    Private _translation4 As String = String.Empty
    Private _translation5 As String = String.Empty
    Private _updated As SmartDate = New SmartDate()
    Private _updatedBy As String = String.Empty
    ''' <summary>
    ''' Kept as text. Suspend reads True only for "Y" or "y", so an empty value means not suspended.
    ''' </summary>
    Private _suspend As String = String.Empty
    Private _translationType As TranslationType
    ''' <summary>
    ''' What this holds depends on the entry type: the culture code for resources, the field
    ''' TypeCode for data fields, and the src attribute for code entries. It stays empty for user
    ''' translations.
    ''' </summary>
    Private _source As String = String.Empty
    ''' <summary>
    ''' Shared by all instances and overwritten on every GetTranslationsInCode call.
    ''' </summary>
    Private Shared _xmlTranslationFile As String = String.Empty


    ''' <summary>
    ''' Marks VocaItem as the primary key, not an identity column, for data-binding designers.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property VocaItem() As String
        Get
            Return _vocaItem
        End Get
    End Property

    Public ReadOnly Property English() As String
        Get
            Return _translation1
        End Get
    End Property

    Public ReadOnly Property Vietnamese() As String
        Get
            Return _translation2
        End Get
    End Property

    Public ReadOnly Property Russian() As String
        Get
            Return _translation3
        End Get
    End Property

    Public ReadOnly Property French() As String
        Get
            Return _translation4
        End Get
    End Property

    Public ReadOnly Property Translation5() As String
        Get
            Return _translation5
        End Get
    End Property

    Public ReadOnly Property Updated() As String
        Get
            Return _updated.Text
        End Get
    End Property

    Public ReadOnly Property UpdatedBy() As String
        Get
            Return _updatedBy
        End Get
    End Property

    Public ReadOnly Property Suspend() As Boolean
        Get
            Return _suspend.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property TranslationType() As String
        Get
            ' Returns the enum member name, for example "Resource", which is also what ToXML
            ' writes.
            Return _translationType.ToString
        End Get
    End Property

    Public ReadOnly Property Source() As String
        Get
            Return _source
        End Get
    End Property

    ''' <summary>
    ''' Supplies _vocaItem as the identity value the CSLA base class works with.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _vocaItem
    End Function


    ''' <summary>
    ''' The argument is reduced to its ToString text, and both sides are trimmed before comparing.
    ''' For example, " Save" and "Save " compare as 0. String ordering follows the project's Option
    ''' Compare setting, and a Nothing argument throws.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim str As String = IDObject.ToString()
        Dim sf As String = str.Trim()
        If Me._vocaItem.Trim() < sf Then
            Return -1
        ElseIf Me._vocaItem.Trim() > sf Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Copies every user VOCA record into an entry of type UserTranslation. When VocaItem values
    ''' repeat, the first record is kept and later ones are ignored.
    ''' </summary>
    Private Shared Function GetUserTranslations() As Dictionary(Of String, TranslationInfo)
        Dim _temp As New Dictionary(Of String, TranslationInfo)
        Try
            Dim vocaList As VOCAs = VOCAs.GetVOCAs()
            For Each oneVoca As VOCA In vocaList
                If Not _temp.ContainsKey(oneVoca.VocaItem) Then
                    _temp.Add(oneVoca.VocaItem, New TranslationInfo With { _
                                                      ._translationType = PS.TranslationType.UserTranslation, _
                                                      ._vocaItem = oneVoca.VocaItem, _
                                                      ._translation1 = oneVoca.Translation1, _
                                                      ._translation2 = oneVoca.Translation2, _
                                                      ._translation3 = oneVoca.Translation3, _
                                                      ._translation4 = oneVoca.Translation4, _
                                                      ._translation5 = oneVoca.Translation5 _
                        })
                End If
            Next
        Catch ex As Exception
            ' Logged and swallowed, so callers receive whatever was added before the failure.
            TextLogger.Log(ex)
        End Try
        Return _temp
    End Function


    ''' <summary>
    ''' The culture decides which slot receives each value, compared upper-case. For example, "vi"
    ''' becomes "VI" and fills _translation2, while an unlisted culture such as "DE" falls through
    ''' to _translation1. Each entry remembers its culture in _source.
    ''' </summary>
    Private Shared Function GetResourceTranslationForLanguage(ByVal pCulture As String) As Dictionary(Of String, TranslationInfo)
        Dim _temp As New Dictionary(Of String, TranslationInfo)
        Try
            Dim _en As Dictionary(Of String, String) = SatResourceProxy.GetLocalizationDictionary(pCulture)
            For Each enTran As KeyValuePair(Of String, String) In _en
                If Not _temp.ContainsKey(enTran.Key) Then
                    Dim trans As New TranslationInfo
                    trans._translationType = PS.TranslationType.Resource
                    trans._source = pCulture
                    trans._vocaItem = enTran.Key


                    With trans
                        Select Case pCulture.ToUpper()
                            Case "FR"
                                ._translation4 = enTran.Value
                            Case "RU"
                                ._translation3 = enTran.Value
                            Case "VN", "VI"
                                ._translation2 = enTran.Value
                            Case "EN", "US", "IV"
                                ._translation1 = enTran.Value
                            Case Else
                                ._translation1 = enTran.Value
                        End Select
                    End With
                    _temp.Add(enTran.Key, trans)
                End If
            Next
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
        Return _temp
    End Function


    ''' <summary>
    ''' Produces one DataField entry per authorized field, with the field's TypeCode as source and
    ''' all translation slots empty. GetAllTranslations later fills those slots from the resource
    ''' dictionaries.
    ''' </summary>
    Private Shared Function GetTranslationForDataFields() As Dictionary(Of String, TranslationInfo)
        Dim _temp As New Dictionary(Of String, TranslationInfo)
        Try

            Dim allfields As Dictionary(Of String, FieldAuthorizator) = FieldAuthorizators.GetAllFields()

            For Each onefield As KeyValuePair(Of String, FieldAuthorizator) In allfields
                If Not _temp.ContainsKey(onefield.Key) Then
                    _temp.Add(onefield.Key, _
                        New TranslationInfo With {._translationType = PS.TranslationType.DataField, _
                                                  ._source = onefield.Value.TypeCode, _
                                                  ._vocaItem = onefield.Key _
                        })
                End If
            Next
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try

        Return _temp
    End Function


    ''' <summary>
    ''' Resolves TransInCode.xml in the translation folder and creates a Code entry for every itm
    ''' element anywhere in it. The english attribute becomes the key and src becomes the source. A
    ''' missing file gives an empty dictionary, and malformed XML is logged.
    ''' </summary>
    Private Shared Function GetTranslationsInCode() As Dictionary(Of String, TranslationInfo)
        Dim _temp As New Dictionary(Of String, TranslationInfo)
        Try

            _xmlTranslationFile = Helper.FileRepository.GetFullFileName("TransInCode.xml", Helper.FileRepositorySubFolder.Translation)
            If Not String.IsNullOrEmpty(_xmlTranslationFile) AndAlso My.Computer.FileSystem.FileExists(_xmlTranslationFile) Then
                Dim contentXML As String = My.Computer.FileSystem.ReadAllText(_xmlTranslationFile)

                Dim xmlFile As XElement = XElement.Parse(contentXML)

                Dim source, vocaitem As String

                For Each itmElement In xmlFile.Descendants("itm")
                    ' Absent attributes fall back to String.Empty through DNz, so several itm
                    ' elements without english all map to the empty key.
                    source = DNz(itmElement.@src, String.Empty)
                    vocaitem = DNz(itmElement.@english, String.Empty)
                    ' The first itm with a given english text wins.
                    If Not _temp.ContainsKey(vocaitem) Then
                        _temp.Add(vocaitem, _
                                  New TranslationInfo With { _
                                       ._source = source, _
                                       ._translationType = PS.TranslationType.Code, _
                                       ._vocaItem = vocaitem _
                                  })
                    End If
                Next


            End If
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
        Return _temp
    End Function


    ''' <summary>
    ''' Names the file after the current timestamp and writes a translations root holding one itm
    ''' child per merged entry. It overwrites rather than appends, and returns the full path. Write
    ''' failures are not caught here.
    ''' </summary>
    Public Shared Function SaveTranlationToXML() As String
        Dim _fname As String = FileRepository.GetFullFileName("Translation_" & Now.ToDateTimeString & ".xml", Helper.FileRepositorySubFolder.Translation)

        Dim trans As List(Of TranslationInfo) = GetAllTranslations()

        Dim translation, transitm As XElement

        translation = <translations></translations>

        For Each tranitm As TranslationInfo In trans
            transitm = tranitm.ToXML
            translation.Add(transitm)
        Next

        My.Computer.FileSystem.WriteAllText(_fname, translation.ToString, False)
        Return _fname
    End Function


    Private Function ToXML() As XElement

        ' Every field starts as String.Empty, so each attribute is written even when it is blank.
        Dim _res As XElement = <itm src=<%= Me._source %>
                                   key=<%= Me._vocaItem %>
                                   english=<%= Me._translation1 %>
                                   vietnamese=<%= Me._translation2 %>
                                   russian=<%= Me._translation3 %>
                                   french=<%= Me._translation4 %>
                                   translation5=<%= Me._translation5 %>
                                   TranslationType=<%= Me.TranslationType %>></itm>

        Return _res
    End Function


    ''' <summary>
    ''' Merges the sources in precedence order: user translations first, then EN, VI, RU and FR
    ''' resources, then data fields, then code strings. Each resource pass looks for the key
    ''' exactly, then upper-cased, and overwrites only its own slot on an existing entry. Otherwise
    ''' it adds the resource entry whole.
    ''' </summary>
    Private Shared Function GetAllTranslations() As List(Of TranslationInfo)
        Dim _temp As New Dictionary(Of String, TranslationInfo)
        Dim userTrans As Dictionary(Of String, TranslationInfo)
        Try
            userTrans = GetUserTranslations()
            For Each trans As KeyValuePair(Of String, TranslationInfo) In userTrans
                If Not _temp.ContainsKey(trans.Key) Then
                    _temp.Add(trans.Key, trans.Value)
                End If
            Next


            Dim _en As Dictionary(Of String, TranslationInfo) = GetResourceTranslationForLanguage("EN")
            For Each enTran As KeyValuePair(Of String, TranslationInfo) In _en
                ' For example, with a user key "SAVE" and a resource key "Save", the exact match
                ' fails but "SAVE" exists. The resource English then replaces the user English,
                ' and no separate "Save" entry is added.
                If Not _temp.ContainsKey(enTran.Key) AndAlso Not _temp.ContainsKey(enTran.Key.ToUpper()) Then
                    _temp.Add(enTran.Key, enTran.Value)
                ElseIf _temp.ContainsKey(enTran.Key) Then
                    _temp(enTran.Key)._translation1 = enTran.Value._translation1
                Else
                    _temp(enTran.Key.ToUpper())._translation1 = enTran.Value._translation1
                End If
            Next

            Dim _vi As Dictionary(Of String, TranslationInfo) = GetResourceTranslationForLanguage("VI")
            For Each viTrans As KeyValuePair(Of String, TranslationInfo) In _vi
                ' A Vietnamese key with no English or user counterpart is added with only slot 2
                ' filled.
                If _temp.ContainsKey(viTrans.Key) Then
                    _temp(viTrans.Key)._translation2 = viTrans.Value._translation2
                ElseIf _temp.ContainsKey(viTrans.Key.ToUpper()) Then
                    _temp(viTrans.Key.ToUpper())._translation2 = viTrans.Value._translation2
                Else
                    _temp.Add(viTrans.Key, viTrans.Value)
                End If
            Next

            Dim _rus As Dictionary(Of String, TranslationInfo) = GetResourceTranslationForLanguage("RU")
            For Each ruTran As KeyValuePair(Of String, TranslationInfo) In _rus
                If _temp.ContainsKey(ruTran.Key) Then
                    _temp(ruTran.Key)._translation3 = ruTran.Value._translation3
                ElseIf _temp.ContainsKey(ruTran.Key.ToUpper()) Then
                    _temp(ruTran.Key.ToUpper())._translation3 = ruTran.Value._translation3
                Else
                    _temp.Add(ruTran.Key, ruTran.Value)
                End If
            Next

            Dim _fr As Dictionary(Of String, TranslationInfo) = GetResourceTranslationForLanguage("FR")
            For Each frTran As KeyValuePair(Of String, TranslationInfo) In _fr

                ' French additionally tries the key with spaces removed, then that form
                ' upper-cased. For example, "Save As" is tried as "Save As", "SAVE AS", "SaveAs"
                ' and finally "SAVEAS".
                If _temp.ContainsKey(frTran.Key) Then
                    _temp(frTran.Key)._translation4 = frTran.Value._translation4
                ElseIf _temp.ContainsKey(frTran.Key.ToUpper()) Then
                    _temp(frTran.Key.ToUpper())._translation4 = frTran.Value._translation4
                ElseIf _temp.ContainsKey(frTran.Key.Replace(" ", String.Empty)) Then
                    _temp(frTran.Key.Replace(" ", String.Empty))._translation4 = frTran.Value._translation4
                ElseIf _temp.ContainsKey(frTran.Key.Replace(" ", String.Empty).ToUpper()) Then
                    _temp(frTran.Key.Replace(" ", String.Empty).ToUpper())._translation4 = frTran.Value._translation4
                Else
                    _temp.Add(frTran.Key, frTran.Value)
                End If
            Next

            Dim dataFieldTrans As Dictionary(Of String, TranslationInfo) = GetTranslationForDataFields()
            'detail in data fields
            For Each dfTran As KeyValuePair(Of String, TranslationInfo) In dataFieldTrans
                ' A field key that is not yet present is added with empty slots. Only an exact key
                ' match counts as present here, so "SAVE" is added separately even if "Save"
                ' exists.
                If Not _temp.ContainsKey(dfTran.Key) Then
                    _temp.Add(dfTran.Key, dfTran.Value)
                Else
                    ' For a field already present, each language slot is re-copied from the
                    ' resource dictionary. The lookup tries the exact key, then the upper-cased
                    ' key, and leaves the slot untouched when neither resource key exists.
                    If _en.ContainsKey(dfTran.Key) Then
                        _temp(dfTran.Key)._translation1 = _en(dfTran.Key)._translation1
                    ElseIf _en.ContainsKey(dfTran.Key.ToUpper()) Then
                        _temp(dfTran.Key)._translation1 = _en(dfTran.Key.ToUpper)._translation1
                    End If

                    If _vi.ContainsKey(dfTran.Key) Then
                        _temp(dfTran.Key)._translation2 = _vi(dfTran.Key)._translation2
                    ElseIf _vi.ContainsKey(dfTran.Key.ToUpper()) Then
                        _temp(dfTran.Key)._translation2 = _vi(dfTran.Key.ToUpper)._translation2
                    End If

                    If _rus.ContainsKey(dfTran.Key) Then
                        _temp(dfTran.Key)._translation3 = _rus(dfTran.Key)._translation3
                    ElseIf _rus.ContainsKey(dfTran.Key.ToUpper()) Then
                        _temp(dfTran.Key)._translation3 = _rus(dfTran.Key.ToUpper)._translation3
                    End If

                    If _fr.ContainsKey(dfTran.Key) Then
                        _temp(dfTran.Key)._translation4 = _fr(dfTran.Key)._translation4
                    ElseIf _fr.ContainsKey(dfTran.Key.ToUpper()) Then
                        _temp(dfTran.Key)._translation4 = _fr(dfTran.Key.ToUpper)._translation4
                    End If

                End If
            Next

            'detail in code behind
            Dim _codeTrans As Dictionary(Of String, TranslationInfo) = GetTranslationsInCode()
            For Each code As KeyValuePair(Of String, TranslationInfo) In _codeTrans
                ' Code strings are added only when their exact key is not already present.
                If Not _temp.ContainsKey(code.Key) Then
                    _temp.Add(code.Key, code.Value)
                Else
                    If _en.ContainsKey(code.Key) Then
                        code.Value._translation1 = _en(code.Key)._translation1
                    End If

                    If _vi.ContainsKey(code.Key) Then
                        code.Value._translation2 = _vi(code.Key)._translation2
                    End If

                    If _rus.ContainsKey(code.Key) Then
                        code.Value._translation3 = _rus(code.Key)._translation3
                    End If

                    If _fr.ContainsKey(code.Key) Then
                        code.Value._translation4 = _fr(code.Key)._translation4
                    End If

                End If
            Next

        Catch ex As Exception
            ' Any exception stops the remaining passes, and the entries merged so far are still
            ' returned.
            TextLogger.Log(ex)
        End Try

        ' The list follows dictionary enumeration order, and no sorting happens here.
        Return _temp.Values.ToList

    End Function

End Class
End Namespace

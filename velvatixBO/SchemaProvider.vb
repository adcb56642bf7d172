Imports velvatix
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.DataLib

''' <summary>
''' Builds field layouts as XML. The root element is named after the layout code, and each child is
''' a "field" element with id, type, start, len and required attributes, plus regex, isPK or
''' infoPosition where a field needs them. Some roots also carry table-level attributes such as
''' DBTable and ClassName.
''' </summary>
Friend Class SchemaProvider
    ''' <summary>
    ''' These strings are the XML attribute and element names written into every layout. XML names
    ''' are case-sensitive, so changing one changes the produced XML, and any reader that looks for
    ''' the old name stops finding it.
    ''' </summary>
    Const DBTABLE As String = "DBTable"
    ''' <summary>
    ''' Written only on the LI, DOC and DMD roots, and in each of them with the value "N". No field
    ''' element carries this attribute, so it describes a whole layout rather than a single field.
    ''' </summary>
    Const MERGE2_TABLE As String = "merge2Table"
    ''' <summary>
    ''' Every child element that a built-in layout adds has this name. A reader that selects
    ''' children by it therefore sees all fields of that layout, in the order they were added. That
    ''' order matters most where several fields share the same START.
    ''' </summary>
    Const SCHEMA_ENTRY As String = "field"
    ''' <summary>
    ''' Ids in the ABBR, DOC and DMD layouts are plain names such as Qty or Url. Most other layouts
    ''' use ids with a leading underscore, such as _descriptn. An id equals another name only when
    ''' the spelling, the underscore and the case all match.
    ''' </summary>
    Const ID As String = "id"
    ''' <summary>
    ''' TYPE values are plain strings and nothing here checks them. The layouts use String, text,
    ''' int, Int32, Integer, Boolean, Decimal, Byte(), SmartDate, SmartFloat and SmartPeriod, so one
    ''' kind of value can appear under more than one spelling, for example int, Int32 and Integer.
    ''' </summary>
    Const TYPE As String = "type"
    ''' <summary>
    ''' START is stored as a string and counts from 1. A field therefore covers START to START + LEN
    ''' - 1, so Qty at 1 with LEN 15 ends at 15. In LI, the entries _liCode, _lookUp and _updated
    ''' carry no START at all.
    ''' </summary>
    Const START As String = "start"
    ''' <summary>
    ''' LEN is also stored as a string. A value of 0 appears in the BIV, PRR and RTP layouts, and
    ''' LI's _updated has no LEN. Turning LEN into a number has to cope with both the zero and the
    ''' missing case.
    ''' </summary>
    Const LEN As String = "len"
    ''' <summary>
    ''' REQUIRED holds either "Y" or an empty string, and some entries leave it out entirely. An
    ''' empty value and a missing attribute differ only in whether the attribute exists: code
    ''' reading it gets an empty value in one case and no attribute in the other.
    ''' </summary>
    Const REQUIRED As String = "required"
    ''' <summary>
    ''' Patterns are stored exactly as written, backslashes included. They appear only in the
    ''' LOOKUP, SN, BD, CD, LI, LO, UC, ND, UTR and DOC layouts, and on a few fields in each. Some
    ''' are anchored with ^ and $ and some are not, so the same pattern text can accept different
    ''' values depending on how it is applied.
    ''' </summary>
    Const REGEX As String = "regex"
    ''' <summary>
    ''' Set only on the LI root, with the value "LA".
    ''' </summary>
    Const NAME_SPACE As String = "NameSpace"
    ''' <summary>
    ''' Set on the LI, DOC and DMD roots. In each of them the value equals the root's own element
    ''' name: LI, DOC and DMD.
    ''' </summary>
    Const CLASS_NAME As String = "ClassName"
    ''' <summary>
    ''' Only the LI root has this attribute, with the value "PLI".
    ''' </summary>
    Const SUB_TABLE_CODE As String = "SubTableCode"
    ''' <summary>
    ''' Holds "Y" only on LI's _liCode and DOC's Id. DOC's other fields and every DMD field carry
    ''' "N", and the remaining layouts have no IS_PK attribute anywhere.
    ''' </summary>
    Const IS_PK As String = "isPK"
    ''' <summary>
    ''' Only three LI fields carry this attribute: _liCode with Code, _lookUp with LookUp and
    ''' _descriptn with Description. No other layout uses it.
    ''' </summary>
    Const INFO_POS As String = "infoPosition"

    ''' <summary>
    ''' Returns the field layout for a record type code or class schema name: a built-in layout if
    ''' one exists, otherwise one parsed from an embedded resource, otherwise an empty element.
    ''' </summary>
    Friend Shared Function GetSchemaByCode(ByVal schemaCode As String) As XElement
        ' Holds a built-in layout or a parsed resource. The final Empty element is built
        ' separately and never stored here.
        Dim result As XElement
        ' A Nothing code becomes an empty string instead of throwing. It matches no built-in case
        ' and finds no resource, so the call ends with the Empty element below. Trimming and
        ' upper-casing make " abbr " and "ABBR" the same lookup.
        schemaCode = Nz(schemaCode, String.Empty).Trim.ToUpper
        ' Built-in layouts are tried first, so a resource whose name equals a built-in code is
        ' never read.
        result = GetSchemaByCode_1(schemaCode)
        ' A built-in result goes straight back to the caller. The resource manager's IgnoreCase
        ' flag is not touched on this path, so it changes only when some lookup falls through to
        ' the resources.
        If (result IsNot Nothing) Then Return result
        ' The Try guards only the resource steps. Exceptions raised while building a built-in
        ' layout happen before it and reach the caller unlogged, including any thrown by the
        ' ToClassSchemaName calls in the Case labels.
        Try
            ' Receives the raw XML text of the resource, or Nothing when no resource has the
            ' transformed name.
            Dim schemaDef As String
            ' IgnoreCase is set on the resource manager instance, not per call, so it stays on for
            ' every later lookup through the same instance. It is needed because the code was
            ' upper-cased above, while resource names keep whatever case they were given.
            My.Resources.Resources.ResourceManager.IgnoreCase = True
            ' Dots in the code are replaced with underscores before the lookup, so a code such as
            ' "AB.CD" is looked up as the resource "AB_CD". When no such resource exists,
            ' GetString returns Nothing and XElement.Parse throws, which sends control to the
            ' Catch below.
            schemaDef = My.Resources.Resources.ResourceManager.GetString(schemaCode.Replace(".", "_"))
            ' Resource definitions are parsed on every call and nothing is cached. Each caller
            ' therefore gets its own tree, and a resource that does not parse fails and is logged
            ' again on every request for it.
            result = XElement.Parse(schemaDef)
            ' A parsed root keeps whatever element name the resource text gives it, and that name
            ' need not equal the requested code. Built-in roots, by contrast, are always named
            ' after one of the codes in their own Case.
            Return result
        Catch ex As Exception
            ' The code is logged before the exception so that the exception entry which follows
            ' can be matched to the layout that failed.
            TextLogger.Log("Reading Schema Definition {0} failed", schemaCode)
            ' A missing resource and a resource whose text is not well-formed XML both end up
            ' here, and neither is rethrown. The return value is the same Empty element in both
            ' cases, so only the log shows which of the two happened.
            TextLogger.Log(ex)
        End Try
        ' This method never returns Nothing. On failure the caller gets an element named Empty
        ' with no field children, so a loop over its field entries runs zero times and the missing
        ' definition shows up only in the log.
        Return New XElement("Empty", "")
    End Function

    ''' <summary>
    ''' Matches the code against the Case labels in order and returns a freshly built layout for a
    ''' known record code or class schema name, or Nothing for any other input. Each Case ends with
    ''' its own Return, so the final Return Nothing is reached only when no label matches.
    ''' </summary>
    Private Shared Function GetSchemaByCode_1(ByVal schemaCode As String) As XElement
        ' Assigned and returned inside a single Case. It is never read after End Select.
        Dim result As XElement
        ' Upper-casing here keeps the Case labels below matching even when this method is reached
        ' without the trimming done by GetSchemaByCode. A Nothing code would throw here, so
        ' callers must pass a string.
        schemaCode = schemaCode.ToUpper
        ' Each branch builds a fresh element tree, so a caller may add to or edit the result
        ' without affecting later lookups. Case expressions are evaluated in order until one
        ' matches, so the ToClassSchemaName alternatives are recomputed each time a lookup reaches
        ' their Case.
        Select Case schemaCode
            ' Positions in this layout run back to back: each START is the previous START plus the
            ' previous LEN. Qty covers 1 to 15, so Unit starts at 16, and Unit's 9 characters put
            ' Ts0 at 25. Widening or inserting a field means shifting every START after it.
            Case "ABBR", ToClassSchemaName(GetType(HR.TSAbbreviation))
                ' The root name comes from the Case, not from the input. A request by class schema
                ' name therefore still yields a root named ABBR, and the caller cannot tell from
                ' the result which form of the code was used.
                result = New XElement("ABBR")
                With result
                    ' The ABBR layout has eighteen entries, all of type String, and each carries
                    ' an empty REQUIRED value. None of its fields is therefore marked "Y".
                    .Add(
                        New XElement(SCHEMA_ENTRY,
                            New XAttribute(ID, "Qty"),
                            New XAttribute(TYPE, "String"),
                            New XAttribute(START, "1"),
                            New XAttribute(LEN, "15"),
                            New XAttribute(REQUIRED, "")))
                    ' Unit covers positions 16 to 24, directly after Qty's 1 to 15, with no gap
                    ' between them.
                    .Add(
                        New XElement(SCHEMA_ENTRY,
                            New XAttribute(ID, "Unit"),
                            New XAttribute(TYPE, "String"),
                            New XAttribute(START, "16"),
                            New XAttribute(LEN, "9"),
                            New XAttribute(REQUIRED, "")))
                    ' Ts0 to Ts9 are each 15 wide, so field Ts(n) begins at 25 + 15 × n. For
                    ' example, Ts3 starts at 70 and Ts9 at 160, and the ten fields together cover
                    ' positions 25 to 174.
                    .Add(
                        New XElement(SCHEMA_ENTRY,
                            New XAttribute(ID, "Ts0"),
                            New XAttribute(TYPE, "String"),
                            New XAttribute(START, "25"),
                            New XAttribute(LEN, "15"),
                            New XAttribute(REQUIRED, "")))
                    .Add(
                        New XElement(SCHEMA_ENTRY,
                            New XAttribute(ID, "Ts1"),
                            New XAttribute(TYPE, "String"),
                            New XAttribute(START, "40"),
                            New XAttribute(LEN, "15"),
                            New XAttribute(REQUIRED, "")))
                    .Add(
                        New XElement(SCHEMA_ENTRY,
                            New XAttribute(ID, "Ts2"),
                            New XAttribute(TYPE, "String"),
                            New XAttribute(START, "55"),
                            New XAttribute(LEN, "15"),
                            New XAttribute(REQUIRED, "")))
                    .Add(
                        New XElement(SCHEMA_ENTRY,
                            New XAttribute(ID, "Ts3"),
                            New XAttribute(TYPE, "String"),
                            New XAttribute(START, "70"),
                            New XAttribute(LEN, "15"),
                            New XAttribute(REQUIRED, "")))
                    .Add(
                        New XElement(SCHEMA_ENTRY,
                            New XAttribute(ID, "Ts4"),
                            New XAttribute(TYPE, "String"),
                            New XAttribute(START, "85"),
                            New XAttribute(LEN, "15"),
                            New XAttribute(REQUIRED, "")))
                    .Add(
                        New XElement(SCHEMA_ENTRY,
                            New XAttribute(ID, "Ts5"),
                            New XAttribute(TYPE, "String"),
                            New XAttribute(START, "100"),
                            New XAttribute(LEN, "15"),
                            New XAttribute(REQUIRED, "")))
                    .Add(
                        New XElement(SCHEMA_ENTRY,
                            New XAttribute(ID, "Ts6"),
                            New XAttribute(TYPE, "String"),
                            New XAttribute(START, "115"),
                            New XAttribute(LEN, "15"),
                            New XAttribute(REQUIRED, "")))
                    .Add(
                        New XElement(SCHEMA_ENTRY,
                            New XAttribute(ID, "Ts7"),
                            New XAttribute(TYPE, "String"),
                            New XAttribute(START, "130"),
                            New XAttribute(LEN, "15"),
                            New XAttribute(REQUIRED, "")))
                    .Add(
                        New XElement(SCHEMA_ENTRY,
                            New XAttribute(ID, "Ts8"),
                            New XAttribute(TYPE, "String"),
                            New XAttribute(START, "145"),
                            New XAttribute(LEN, "15"),
                            New XAttribute(REQUIRED, "")))
                    .Add(
                        New XElement(SCHEMA_ENTRY,
                            New XAttribute(ID, "Ts9"),
                            New XAttribute(TYPE, "String"),
                            New XAttribute(START, "160"),
                            New XAttribute(LEN, "15"),
                            New XAttribute(REQUIRED, "")))
                    ' Ts9 starts at 160 and is 15 long, so Display begins at 175. Display,
                    ' ForeColor, BackColor and Descriptn then end at 199, 229, 259 and 309.
                    .Add(
                        New XElement(SCHEMA_ENTRY,
                            New XAttribute(ID, "Display"),
                            New XAttribute(TYPE, "String"),
                            New XAttribute(START, "175"),
                            New XAttribute(LEN, "25"),
                            New XAttribute(REQUIRED, "")))
                    ' ForeColor and BackColor are each 30 wide and cover 200 to 229 and 230 to
                    ' 259. Changing either width shifts Descriptn, DisplayTSA and IsInformation.
                    .Add(
                        New XElement(SCHEMA_ENTRY,
                            New XAttribute(ID, "ForeColor"),
                            New XAttribute(TYPE, "String"),
                            New XAttribute(START, "200"),
                            New XAttribute(LEN, "30"),
                            New XAttribute(REQUIRED, "")))
                    .Add(
                        New XElement(SCHEMA_ENTRY,
                            New XAttribute(ID, "BackColor"),
                            New XAttribute(TYPE, "String"),
                            New XAttribute(START, "230"),
                            New XAttribute(LEN, "30"),
                            New XAttribute(REQUIRED, "")))
                    .Add(
                        New XElement(SCHEMA_ENTRY,
                            New XAttribute(ID, "Descriptn"),
                            New XAttribute(TYPE, "String"),
                            New XAttribute(START, "260"),
                            New XAttribute(LEN, "50"),
                            New XAttribute(REQUIRED, "")))
                    ' Descriptn begins at 260 and its 50 characters end at 309, so DisplayTSA
                    ' covers 310 to 314.
                    .Add(
                        New XElement(SCHEMA_ENTRY,
                            New XAttribute(ID, "DisplayTSA"),
                            New XAttribute(TYPE, "String"),
                            New XAttribute(START, "310"),
                            New XAttribute(LEN, "5"),
                            New XAttribute(REQUIRED, "")))
                    ' IsInformation takes position 315, the last one used, so the record laid out
                    ' here is 315 characters long.
                    .Add(
                        New XElement(SCHEMA_ENTRY,
                            New XAttribute(ID, "IsInformation"),
                            New XAttribute(TYPE, "String"),
                            New XAttribute(START, "315"),
                            New XAttribute(LEN, "1"),
                            New XAttribute(REQUIRED, "")))
                End With
                ' Returning here leaves the Select Case immediately. Later labels, and the
                ' ToClassSchemaName calls inside them, are not evaluated once a Case has matched.
                Return result

            ' Three codes and their three classes share one layout, and the root is always named
            ' BIV. The root name therefore does not tell which of the three codes was requested.
            Case "BIV", "FCV", "FCA", ToClassSchemaName(GetType(PCM.BIV)), ToClassSchemaName(GetType(PCM.FCV)), ToClassSchemaName(GetType(PCM.FCA))
                ' A new tree is built for every request. A caller that edits a BIV result
                ' therefore does not change what later FCV or FCA requests receive.
                result = New XElement("BIV")

                With result
                    ' Every field in this layout starts at 1, and the plain strings have LEN 0.
                    ' Only the dates (10), the period (8) and the float amounts and values (25)
                    ' carry a length.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_id"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "0"), New XAttribute(REQUIRED, "Y")))

                    ' Four BIV fields are required: _id, _referenceNo, _descriptn and _period.
                    ' Every other entry carries an empty REQUIRED value.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_wbsId"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "0"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_referenceNo"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "0"), New XAttribute(REQUIRED, "Y")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_descriptn"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "0"), New XAttribute(REQUIRED, "Y")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_apprStatus"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "0"), New XAttribute(REQUIRED, "")))
                    ' The three SmartDate fields, _apprDate, _effectiveDate and _entryDate, all
                    ' use LEN 10. _period is the only SmartPeriod field and uses LEN 8.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_apprDate"), New XAttribute(TYPE, "SmartDate"), New XAttribute(START, "1"), New XAttribute(LEN, "10"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_apprNotes"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "0"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_apprBy"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "0"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_effectiveDate"), New XAttribute(TYPE, "SmartDate"), New XAttribute(START, "1"), New XAttribute(LEN, "10"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_period"), New XAttribute(TYPE, "SmartPeriod"), New XAttribute(START, "1"), New XAttribute(LEN, "8"), New XAttribute(REQUIRED, "Y")))
                    ' The seven SmartFloat fields, _amount, _transAmount and _value1 to _value5,
                    ' share LEN 25. _convRate, the only Decimal, keeps LEN 0 like the plain
                    ' strings.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_amount"), New XAttribute(TYPE, "SmartFloat"), New XAttribute(START, "1"), New XAttribute(LEN, "25"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_transAmount"), New XAttribute(TYPE, "SmartFloat"), New XAttribute(START, "1"), New XAttribute(LEN, "25"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_convCode"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "0"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_convRate"), New XAttribute(TYPE, "Decimal"), New XAttribute(START, "1"), New XAttribute(LEN, "0"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_value1"), New XAttribute(TYPE, "SmartFloat"), New XAttribute(START, "1"), New XAttribute(LEN, "25"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_value2"), New XAttribute(TYPE, "SmartFloat"), New XAttribute(START, "1"), New XAttribute(LEN, "25"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_value3"), New XAttribute(TYPE, "SmartFloat"), New XAttribute(START, "1"), New XAttribute(LEN, "25"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_value4"), New XAttribute(TYPE, "SmartFloat"), New XAttribute(START, "1"), New XAttribute(LEN, "25"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_value5"), New XAttribute(TYPE, "SmartFloat"), New XAttribute(START, "1"), New XAttribute(LEN, "25"), New XAttribute(REQUIRED, "")))
                    ' _analB0 to _analB9 are ten optional string fields, each with LEN 0, told
                    ' apart only by their trailing digit. An eleventh would need its own entry
                    ' with its own id.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_analB0"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "0"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_analB1"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "0"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_analB2"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "0"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_analB3"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "0"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_analB4"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "0"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_analB5"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "0"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_analB6"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "0"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_analB7"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "0"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_analB8"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "0"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_analB9"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "0"), New XAttribute(REQUIRED, "")))
                    ' _entryBy and _entryDate close the layout. Since every START here is 1, the
                    ' order of the children is the only sequence this layout expresses.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_entryBy"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "0"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_entryDate"), New XAttribute(TYPE, "SmartDate"), New XAttribute(START, "1"), New XAttribute(LEN, "10"), New XAttribute(REQUIRED, "")))
                End With
                Return result

            ' _pcCode and _lookUp both start at 1, and the back-to-back run begins with
            ' _descriptn. Its 45 characters put _pcTemplate at 46, followed by _adjR at 51, _adjI
            ' at 56 and _ignoreZeroQty at 61.
            Case "PCD", ToClassSchemaName(GetType(velvatix.BO.PI.PCD))
                ' Five PCD fields are required: _pcCode, _descriptn, _pcTemplate, _adjR and _adjI.
                ' _lookUp and _pcCriteria carry an empty REQUIRED value, and _ignoreZeroQty has
                ' none.
                result = New XElement("PCD")

                With result
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_pcCode"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "5"), New XAttribute(REQUIRED, "Y")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_lookUp"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "10"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_descriptn"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "45"), New XAttribute(REQUIRED, "Y")))
                    ' _pcTemplate, _adjR and _adjI are each 5 characters, the same width as
                    ' _pcCode, and they fill positions 46 to 60 back to back.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_pcTemplate"), New XAttribute(TYPE, "String"), New XAttribute(START, "46"), New XAttribute(LEN, "5"), New XAttribute(REQUIRED, "Y")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_adjR"), New XAttribute(TYPE, "String"), New XAttribute(START, "51"), New XAttribute(LEN, "5"), New XAttribute(REQUIRED, "Y")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_adjI"), New XAttribute(TYPE, "String"), New XAttribute(START, "56"), New XAttribute(LEN, "5"), New XAttribute(REQUIRED, "Y")))
                    ' This entry has no REQUIRED attribute at all, whereas its neighbours carry an
                    ' empty one.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_ignoreZeroQty"), New XAttribute(TYPE, "String"), New XAttribute(START, "61"), New XAttribute(LEN, "1")))
                    ' _pcCriteria starts at 100 with a length of 2000, which leaves positions 62
                    ' to 99 unassigned.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_pcCriteria"), New XAttribute(TYPE, "String"), New XAttribute(START, "100"), New XAttribute(LEN, "2000"), New XAttribute(REQUIRED, "")))
                End With
                Return result
            ' The Int32 fields carry LEN 0; only the string fields have a length.
            Case "PRR", ToClassSchemaName(GetType(velvatix.BO.RE.PRR))
                ' Three PRR fields are required: _autoId, _propertyId and _roomType. _autoId is
                ' the only required Int32.
                result = New XElement("PRR")

                With result
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_autoId"), New XAttribute(TYPE, "Int32"), New XAttribute(START, "1"), New XAttribute(LEN, "0"), New XAttribute(REQUIRED, "Y")))
                    ' _propertyId and _roomType are each 15 characters. RTP gives its _roomType
                    ' the same width, so a room type value that fits one layout also fits the
                    ' other.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_propertyId"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "15"), New XAttribute(REQUIRED, "Y")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_roomNo"), New XAttribute(TYPE, "Int32"), New XAttribute(START, "1"), New XAttribute(LEN, "0"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_roomType"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "15"), New XAttribute(REQUIRED, "Y")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_dimensions"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "30"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_floor"), New XAttribute(TYPE, "Int32"), New XAttribute(START, "1"), New XAttribute(LEN, "0"), New XAttribute(REQUIRED, "")))
                    ' _comments is 50 long. Because every START in this layout is 1, adding up the
                    ' LEN values does not give a record length.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_comments"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "50"), New XAttribute(REQUIRED, "")))
                End With
                Return result
            ' _img uses the type string "Byte()" with LEN 0.
            Case "RTP", ToClassSchemaName(GetType(velvatix.BO.RE.RTP))
                ' Only _roomType is required in RTP; _lookup, _descriptn and _img carry an empty
                ' REQUIRED value.
                result = New XElement("RTP")

                With result
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_roomType"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "15"), New XAttribute(REQUIRED, "Y")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_lookup"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "10"), New XAttribute(REQUIRED, "")))
                    ' _descriptn is 100 characters here. PTD's _description and ALS's _descriptn
                    ' are each 50.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_descriptn"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "100"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_img"), New XAttribute(TYPE, "Byte()"), New XAttribute(START, "1"), New XAttribute(LEN, "0"), New XAttribute(REQUIRED, "")))
                End With
                Return result

            ' _description covers 1 to 50, so _lookUp starts at 51, and _lookUp's 10 characters
            ' put _taxInFirst at 61.
            Case "PTD", ToClassSchemaName(GetType(velvatix.BO.RE.PTD))
                ' PTD's last field is the one-character _taxInFirst at 61, so the highest position
                ' this layout uses is 61.
                result = New XElement("PTD")

                With result
                    ' _code and _description both start at 1 and are both required. _code's 15
                    ' characters do not move where _description begins.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_code"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "15"), New XAttribute(REQUIRED, "Y")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_description"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "50"), New XAttribute(REQUIRED, "Y")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_lookUp"), New XAttribute(TYPE, "String"), New XAttribute(START, "51"), New XAttribute(LEN, "10"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_taxInFirst"), New XAttribute(TYPE, "String"), New XAttribute(START, "61"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                End With
                Return result

            ' LEN is not tied to TYPE in this layout: _sourceLDG is a Boolean of length 1, while
            ' the other Boolean fields have length 4.
            Case "ALS", ToClassSchemaName(GetType(velvatix.BO.CO.ALS))
                ' Only _alsCode and _descriptn are required in ALS; every other entry carries an
                ' empty REQUIRED value.
                result = New XElement("ALS")

                With result
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_alsCode"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "15"), New XAttribute(REQUIRED, "Y")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_descriptn"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "50"), New XAttribute(REQUIRED, "Y")))
                    ' _sourceDTB is a 3-character string.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_sourceDTB"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "3"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_sourceLDG"), New XAttribute(TYPE, "Boolean"), New XAttribute(START, "1"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_consAccnt"), New XAttribute(TYPE, "Boolean"), New XAttribute(START, "1"), New XAttribute(LEN, "4"), New XAttribute(REQUIRED, "")))
                    ' _consT0 to _consT9 are ten optional Boolean fields, each with LEN 4, the
                    ' same type and width as _consAccnt before them.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_consT0"), New XAttribute(TYPE, "Boolean"), New XAttribute(START, "1"), New XAttribute(LEN, "4"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_consT1"), New XAttribute(TYPE, "Boolean"), New XAttribute(START, "1"), New XAttribute(LEN, "4"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_consT2"), New XAttribute(TYPE, "Boolean"), New XAttribute(START, "1"), New XAttribute(LEN, "4"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_consT3"), New XAttribute(TYPE, "Boolean"), New XAttribute(START, "1"), New XAttribute(LEN, "4"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_consT4"), New XAttribute(TYPE, "Boolean"), New XAttribute(START, "1"), New XAttribute(LEN, "4"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_consT5"), New XAttribute(TYPE, "Boolean"), New XAttribute(START, "1"), New XAttribute(LEN, "4"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_consT6"), New XAttribute(TYPE, "Boolean"), New XAttribute(START, "1"), New XAttribute(LEN, "4"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_consT7"), New XAttribute(TYPE, "Boolean"), New XAttribute(START, "1"), New XAttribute(LEN, "4"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_consT8"), New XAttribute(TYPE, "Boolean"), New XAttribute(START, "1"), New XAttribute(LEN, "4"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_consT9"), New XAttribute(TYPE, "Boolean"), New XAttribute(START, "1"), New XAttribute(LEN, "4"), New XAttribute(REQUIRED, "")))
                    ' _myQd is the widest ALS field at 999 characters. _updated here is an
                    ' 8-character String, whereas CD and LO type their _updated as SmartDate with
                    ' LEN 8.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_myQd"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "999"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_updated"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "8"), New XAttribute(REQUIRED, "")))
                End With
                Return result

            ' Each flag is one character wide, and the STARTs run from 1 to 59 without gaps, one
            ' position per flag in listing order. A new flag belongs at 60; inserting one in the
            ' middle means renumbering every START after it.
            Case "AUD", ToClassSchemaName(GetType(velvatix.BO.PS.AUD))
                ' AUD holds 59 entries, none required and none with a regex. The last one,
                ' _audWOL, sits at 59, so the layout spans exactly 59 positions.
                result = New XElement("AUD")

                With result
                    ' The flag at place k in the listing sits at position k. For example, _audCa
                    ' is at 1, _audNa at 10, _audAa at 25 and _audAb at 40.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audCa"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audAr"), New XAttribute(TYPE, "String"), New XAttribute(START, "2"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audNd"), New XAttribute(TYPE, "String"), New XAttribute(START, "3"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audNc"), New XAttribute(TYPE, "String"), New XAttribute(START, "4"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audCn"), New XAttribute(TYPE, "String"), New XAttribute(START, "5"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audCv"), New XAttribute(TYPE, "String"), New XAttribute(START, "6"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audDc"), New XAttribute(TYPE, "String"), New XAttribute(START, "7"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audJd"), New XAttribute(TYPE, "String"), New XAttribute(START, "8"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audJp"), New XAttribute(TYPE, "String"), New XAttribute(START, "9"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audNa"), New XAttribute(TYPE, "String"), New XAttribute(START, "10"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audBk"), New XAttribute(TYPE, "String"), New XAttribute(START, "11"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audIr"), New XAttribute(TYPE, "String"), New XAttribute(START, "12"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audLo"), New XAttribute(TYPE, "String"), New XAttribute(START, "13"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audLoc"), New XAttribute(TYPE, "String"), New XAttribute(START, "14"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audCl"), New XAttribute(TYPE, "String"), New XAttribute(START, "15"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audSn"), New XAttribute(TYPE, "String"), New XAttribute(START, "16"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audMd"), New XAttribute(TYPE, "String"), New XAttribute(START, "17"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audMp"), New XAttribute(TYPE, "String"), New XAttribute(START, "18"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audLd"), New XAttribute(TYPE, "String"), New XAttribute(START, "19"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audDb"), New XAttribute(TYPE, "String"), New XAttribute(START, "20"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audRd"), New XAttribute(TYPE, "String"), New XAttribute(START, "21"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audOd"), New XAttribute(TYPE, "String"), New XAttribute(START, "22"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audOg"), New XAttribute(TYPE, "String"), New XAttribute(START, "23"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audLQ"), New XAttribute(TYPE, "String"), New XAttribute(START, "24"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audAa"), New XAttribute(TYPE, "String"), New XAttribute(START, "25"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    ' Longer ids such as _audJline, _audARLQ and _audMIline are still one
                    ' character wide, so the length of an id says nothing about its field's width.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audJline"), New XAttribute(TYPE, "String"), New XAttribute(START, "26"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audARLQ"), New XAttribute(TYPE, "String"), New XAttribute(START, "27"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audCtr"), New XAttribute(TYPE, "String"), New XAttribute(START, "28"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audPro"), New XAttribute(TYPE, "String"), New XAttribute(START, "29"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audPre"), New XAttribute(TYPE, "String"), New XAttribute(START, "30"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audIa"), New XAttribute(TYPE, "String"), New XAttribute(START, "31"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audMv"), New XAttribute(TYPE, "String"), New XAttribute(START, "32"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audMline"), New XAttribute(TYPE, "String"), New XAttribute(START, "33"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audMIline"), New XAttribute(TYPE, "String"), New XAttribute(START, "34"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audWBI"), New XAttribute(TYPE, "String"), New XAttribute(START, "35"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audBIV"), New XAttribute(TYPE, "String"), New XAttribute(START, "36"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audFCV"), New XAttribute(TYPE, "String"), New XAttribute(START, "37"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audFCA"), New XAttribute(TYPE, "String"), New XAttribute(START, "38"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    ' _audHoldJournal at 39 is the longest id in the layout, yet it keeps the same
                    ' one-character width as its neighbours.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audHoldJournal"), New XAttribute(TYPE, "String"), New XAttribute(START, "39"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audAb"), New XAttribute(TYPE, "String"), New XAttribute(START, "40"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audEPR"), New XAttribute(TYPE, "String"), New XAttribute(START, "41"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audEMP"), New XAttribute(TYPE, "String"), New XAttribute(START, "42"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audELC"), New XAttribute(TYPE, "String"), New XAttribute(START, "43"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audINS"), New XAttribute(TYPE, "String"), New XAttribute(START, "44"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audEEV"), New XAttribute(TYPE, "String"), New XAttribute(START, "45"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audEAS"), New XAttribute(TYPE, "String"), New XAttribute(START, "46"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audCER"), New XAttribute(TYPE, "String"), New XAttribute(START, "47"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audECV"), New XAttribute(TYPE, "String"), New XAttribute(START, "48"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audEHR"), New XAttribute(TYPE, "String"), New XAttribute(START, "49"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audESN"), New XAttribute(TYPE, "String"), New XAttribute(START, "50"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audWLO"), New XAttribute(TYPE, "String"), New XAttribute(START, "51"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audTSH"), New XAttribute(TYPE, "String"), New XAttribute(START, "52"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audLTN"), New XAttribute(TYPE, "String"), New XAttribute(START, "53"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audEAH"), New XAttribute(TYPE, "String"), New XAttribute(START, "54"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audEAD"), New XAttribute(TYPE, "String"), New XAttribute(START, "55"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audWO"), New XAttribute(TYPE, "String"), New XAttribute(START, "56"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audWOP"), New XAttribute(TYPE, "String"), New XAttribute(START, "57"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audWOE"), New XAttribute(TYPE, "String"), New XAttribute(START, "58"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_audWOL"), New XAttribute(TYPE, "String"), New XAttribute(START, "59"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                End With
                Return result

            ' _fieldDescriptn starts at 20 with 30 characters and ends at 49. That puts
            ' _fieldHeader at 50, and its 15 characters put the two one-character flags at 65 and
            ' 66.
            Case "CATMAP", ToClassSchemaName(GetType(CATMAP))
                ' Two CATMAP fields are required, _fieldID and _lookupCategory, and both start at
                ' 1.
                result = New XElement("CATMAP")

                With result
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_fieldID"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "20"), New XAttribute(REQUIRED, "Y")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_lookupCategory"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "15"), New XAttribute(REQUIRED, "Y")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_fieldDescriptn"), New XAttribute(TYPE, "String"), New XAttribute(START, "20"), New XAttribute(LEN, "30"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_fieldHeader"), New XAttribute(TYPE, "String"), New XAttribute(START, "50"), New XAttribute(LEN, "15"), New XAttribute(REQUIRED, "")))
                    ' _nonValidated and _isMultiValue each take one character, at 65 and 66. These
                    ' are the last positions the layout uses.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_nonValidated"), New XAttribute(TYPE, "String"), New XAttribute(START, "65"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_isMultiValue"), New XAttribute(TYPE, "String"), New XAttribute(START, "66"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                End With
                Return result

            ' _lookupType is 5 long, so _descriptn starts at 6, followed by _header at 56, _linkTo
            ' at 71 and _len at 81. _len's 3 characters end at 83, which leaves 84 unassigned
            ' before _nonValidated at 85, and 86 to 89 unassigned before _infoQdId at 90.
            Case "CATEGORY", ToClassSchemaName(GetType(CATEGORY))
                ' Three CATEGORY fields are required: _lookupCategory, _descriptn and _header.
                result = New XElement("CATEGORY")

                With result
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_lookupCategory"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "10"), New XAttribute(REQUIRED, "Y")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_lookupType"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "5"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_descriptn"), New XAttribute(TYPE, "String"), New XAttribute(START, "6"), New XAttribute(LEN, "50"), New XAttribute(REQUIRED, "Y")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_header"), New XAttribute(TYPE, "String"), New XAttribute(START, "56"), New XAttribute(LEN, "15"), New XAttribute(REQUIRED, "Y")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_linkTo"), New XAttribute(TYPE, "String"), New XAttribute(START, "71"), New XAttribute(LEN, "10"), New XAttribute(REQUIRED, "")))
                    ' _len is typed Integer with LEN 3, so it spans 81 to 83 and holds at most
                    ' three characters, such as "120".
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_len"), New XAttribute(TYPE, "Integer"), New XAttribute(START, "81"), New XAttribute(LEN, "3"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_nonValidated"), New XAttribute(TYPE, "String"), New XAttribute(START, "85"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                    ' _infoQdId covers 90 to 99 and ends directly before the info block that
                    ' starts at 100.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_infoQdId"), New XAttribute(TYPE, "String"), New XAttribute(START, "90"), New XAttribute(LEN, "10"), New XAttribute(REQUIRED, "")))
                    ' The five info fields are each 50 long and start at 100, 150, 200, 250 and
                    ' 300, so together they end at 349.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_infoCode"), New XAttribute(TYPE, "String"), New XAttribute(START, "100"), New XAttribute(LEN, "50"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_infoLookupAlt"), New XAttribute(TYPE, "String"), New XAttribute(START, "150"), New XAttribute(LEN, "50"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_infoDescriptn"), New XAttribute(TYPE, "String"), New XAttribute(START, "200"), New XAttribute(LEN, "50"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_infoDescriptn1"), New XAttribute(TYPE, "String"), New XAttribute(START, "250"), New XAttribute(LEN, "50"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_infoStatus"), New XAttribute(TYPE, "String"), New XAttribute(START, "300"), New XAttribute(LEN, "50"), New XAttribute(REQUIRED, "")))
                End With
                Return result

            ' Most fields here start at 1; _status is 5 long, so _dag starts at 6.
            Case "LOOKUP", ToClassSchemaName(GetType(LOOKUP))
                ' LOOKUP requires only _lookupCategory and _descriptn.
                result = New XElement("LOOKUP")

                With result
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_lookupCategory"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "10"), New XAttribute(REQUIRED, "Y")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_code"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "15"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_lookupAlt"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "10"), New XAttribute(REQUIRED, "")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_descriptn"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "50"), New XAttribute(REQUIRED, "Y")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_descriptn1"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "50"), New XAttribute(REQUIRED, "")))
                    ' The _status pattern is a character class repeated with * between ^ and $. It
                    ' accepts the empty string and any run made only of C, S, s, comma and
                    ' whitespace, so "CS" passes and "X" fails.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_status"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "5"), New XAttribute(REQUIRED, "") _
                        , New XAttribute(REGEX, "^[C,S,C,s,\s]*$")))
                    ' _dag covers 6 to 10, right after _status's 1 to 5.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_dag"), New XAttribute(TYPE, "String"), New XAttribute(START, "6"), New XAttribute(LEN, "5"), New XAttribute(REQUIRED, "")))

                End With
                Return result

            ' _code (5) and _ledger (1) fill positions 1 to 6. In the second run, _description
            ' covers 1 to 30, _mode is at 31 and _nextNumber covers 32 to 38. That leaves 39
            ' unassigned before _format at 40, and _format's 25 characters put _autoReset at 65.
            Case "SN", ToClassSchemaName(GetType(velvatix.BO.LA.SN))
                ' SN requires _code, _ledger and _description.
                result = New XElement("SN")

                With result
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_code"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "5"), New XAttribute(REQUIRED, "Y")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_ledger"), New XAttribute(TYPE, "String"), New XAttribute(START, "6"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "Y")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_description"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "30"), New XAttribute(REQUIRED, "Y")))
                    ' _mode and _nextNumber carry a regex but no REQUIRED attribute.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_mode"), New XAttribute(TYPE, "String"), New XAttribute(START, "31"), New XAttribute(LEN, "1") _
                                   , New XAttribute(REGEX, "^[A,M,D,E]$")))
                    ' The _mode pattern above takes exactly one character from A, M, D, E and
                    ' comma, so "M" passes and "MA" fails. This pattern instead repeats its class
                    ' with *, so any number of digits, commas and whitespace passes, "0001234" and
                    ' an empty value included. The 7-character limit comes from LEN alone.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_nextNumber"), New XAttribute(TYPE, "String"), New XAttribute(START, "32"), New XAttribute(LEN, "7") _
                                   , New XAttribute(REGEX, "^[0-9,\s]*$")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_format"), New XAttribute(TYPE, "String"), New XAttribute(START, "40"), New XAttribute(LEN, "25"), New XAttribute(REQUIRED, "")))
                    ' _autoReset at 65 is the last position SN uses; _format covers 40 to 64
                    ' before it.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_autoReset"), New XAttribute(TYPE, "String"), New XAttribute(START, "65"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "")))
                End With
                Return result

            ' "SCHEMABC" yields the same layout as "BD", and the root is named BD in both cases.
            Case "BD", "SCHEMABC", ToClassSchemaName(GetType(velvatix.BO.LA.BD))
                ' BD has two required fields, _budgetCode and _descriptn. The remaining entries
                ' leave REQUIRED out.
                result = New XElement("BD")

                With result
                    ' This layout uses the type string "text" where most other layouts use
                    ' "String", so anything that compares TYPE values sees two different
                    ' spellings.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_budgetCode"), New XAttribute(TYPE, "text"), New XAttribute(START, "1"), New XAttribute(LEN, "1"), New XAttribute(REQUIRED, "Y")))
                    ' _descriptn is 25 characters starting at 1, the same START as _budgetCode.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_descriptn"), New XAttribute(TYPE, "text"), New XAttribute(START, "1"), New XAttribute(LEN, "25"), New XAttribute(REQUIRED, "Y")))
                    ' _dag and _allowsUnbalanceJournal sit at 442 and 447, apart from the other
                    ' fields; _dag's 5 characters end at 446, directly before the flag.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_dag"), New XAttribute(TYPE, "text"), New XAttribute(START, "442"), New XAttribute(LEN, "5")))
                    ' The flag's pattern has two alternatives. "[Y,\s]{1}" is a one-character
                    ' class written without anchors, and "^$" matches the empty string.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_allowsUnbalanceJournal"), New XAttribute(TYPE, "text"), New XAttribute(START, "447"), New XAttribute(LEN, "1") _
                      , New XAttribute(REGEX, "[Y,\s]{1}|^$")))
                    ' _updated here is text with LEN 8 at 1, whereas CD and LO type the same id as
                    ' SmartDate.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_updated"), New XAttribute(TYPE, "text"), New XAttribute(START, "1"), New XAttribute(LEN, "8")))
                End With
                Return result

            ' Positions restart at 1 twice in this layout. _budAccnt through _anal2Value form one
            ' run (1, 16, 19, 34, 37). The amounts form another, where each 19-character amount
            ' follows the last at 1, 20 and 39, and _budgetType comes at 58.
            Case "BS", "SCHEMABS", ToClassSchemaName(GetType(velvatix.BO.LA.BS))
                ' No BS field has a REQUIRED attribute or a regex, and every TYPE is text, the
                ' amounts included.
                result = New XElement("BS")

                With result
                    ' _budAccnt covers 1 to 10, which leaves 11 to 15 unassigned before _anal1 at
                    ' 16. _anal1 ends at 17 and _anal1Value begins at 19, leaving 18 unused; the
                    ' same one-position gap appears at 36 before _anal2Value.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_budAccnt"), New XAttribute(TYPE, "text"), New XAttribute(START, "1"), New XAttribute(LEN, "10")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_anal1"), New XAttribute(TYPE, "text"), New XAttribute(START, "16"), New XAttribute(LEN, "2")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_anal1Value"), New XAttribute(TYPE, "text"), New XAttribute(START, "19"), New XAttribute(LEN, "15")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_anal2"), New XAttribute(TYPE, "text"), New XAttribute(START, "34"), New XAttribute(LEN, "2")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_anal2Value"), New XAttribute(TYPE, "text"), New XAttribute(START, "37"), New XAttribute(LEN, "15")))
                    ' _actual, _budget and _commitment are 19 characters each, covering 1 to 19,
                    ' 20 to 38 and 39 to 57.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_actual"), New XAttribute(TYPE, "text"), New XAttribute(START, "1"), New XAttribute(LEN, "19")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_budget"), New XAttribute(TYPE, "text"), New XAttribute(START, "20"), New XAttribute(LEN, "19")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_commitment"), New XAttribute(TYPE, "text"), New XAttribute(START, "39"), New XAttribute(LEN, "19")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_budgetType"), New XAttribute(TYPE, "text"), New XAttribute(START, "58"), New XAttribute(LEN, "1")))
                End With
                Return result

            ' _descriptn covers 10 to 39, so _shortDescriptn at 41 leaves 40 unassigned.
            ' _shortDescriptn ends at 55, and _formula starts at 61. _formula's 100 characters put
            ' _priceBook at 161, then _noSpliting at 171 and _decimalPlace at 172.
            Case "CD", "SCHEMACD", ToClassSchemaName(GetType(velvatix.BO.PB.CD))
                ' CD requires _calCode, _descriptn and _shortDescriptn.
                result = New XElement("CD")

                With result
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_calCode"), New XAttribute(TYPE, "text"), New XAttribute(START, "1"), New XAttribute(LEN, "5"), New XAttribute(REQUIRED, "Y")))
                    ' _updated is a SmartDate with LEN 8 at 1, the same type and width as LO's
                    ' _updated.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_updated"), New XAttribute(TYPE, "SmartDate"), New XAttribute(START, "1"), New XAttribute(LEN, "8")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_descriptn"), New XAttribute(TYPE, "text"), New XAttribute(START, "10"), New XAttribute(LEN, "30"), New XAttribute(REQUIRED, "Y")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_shortDescriptn"), New XAttribute(TYPE, "text"), New XAttribute(START, "41"), New XAttribute(LEN, "15"), New XAttribute(REQUIRED, "Y")))
                    ' _formula spans 61 to 160 and is the widest field in CD.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_formula"), New XAttribute(TYPE, "text"), New XAttribute(START, "61"), New XAttribute(LEN, "100")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_priceBook"), New XAttribute(TYPE, "text"), New XAttribute(START, "161"), New XAttribute(LEN, "10")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_noSpliting"), New XAttribute(TYPE, "text"), New XAttribute(START, "171"), New XAttribute(LEN, "1")))
                    ' The pattern admits only the digits 0 to 5, or an empty value.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_decimalPlace"), New XAttribute(TYPE, "text"), New XAttribute(START, "172"), New XAttribute(LEN, "1") _
                      , New XAttribute(REGEX, "^[0-5]*$")))
                End With
                Return result

            ' Besides its fields, this root records the namespace LA, the class LI, the table
            ' velvatix_RFMSC, the sub-table code PLI and a merge2Table flag of N.
            Case "LI", "SCHEMALI", ToClassSchemaName(GetType(velvatix.BO.LA.LI))
                ' The root attributes are added before any field. They appear on the finished root
                ' in the order NameSpace, ClassName, DBTable, merge2Table, SubTableCode.
                result = New XElement("LI")
                result.Add(New XAttribute(NAME_SPACE, "LA"))
                result.Add(New XAttribute(CLASS_NAME, "LI"))
                result.Add(New XAttribute(DBTABLE, "velvatix_RFMSC"))
                result.Add(New XAttribute(MERGE2_TABLE, "N"))
                result.Add(New XAttribute(SUB_TABLE_CODE, "PLI"))

                ' _liCode is the only LI entry with IS_PK, and it combines a regex, REQUIRED "Y"
                ' and the Code info position. Its pattern is a single character class without
                ' anchors, and its LEN of 5 matches SN's _code and LO's _locationCode.
                With result
                    ' _liCode is the primary key and, like _lookUp, has no START attribute.
                    ' _updated below has neither START nor LEN, so readers of this layout cannot
                    ' assume that every field carries both.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_liCode"), New XAttribute(TYPE, "String"), New XAttribute(LEN, "5"), New XAttribute(REGEX, "[A-Z0-9]"), New XAttribute(IS_PK, "Y"), New XAttribute(REQUIRED, "Y"), New XAttribute(INFO_POS, "Code")))
                    ' _lookUp is required, 10 characters wide, and mapped to the LookUp info
                    ' position.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_lookUp"), New XAttribute(TYPE, "String"), New XAttribute(LEN, "10"), New XAttribute(INFO_POS, "LookUp"), New XAttribute(REQUIRED, "Y")))
                    ' _descriptn takes 1 to 50, and _ledger at 51 is the position right after it.
                    ' _ledger carries no REQUIRED attribute.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_descriptn"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "50"), New XAttribute(REQUIRED, "Y"), New XAttribute(INFO_POS, "Description")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_ledger"), New XAttribute(TYPE, "String"), New XAttribute(START, "51"), New XAttribute(LEN, "1")))
                    ' _updated is a SmartDate here, as it is in CD and LO.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_updated"), New XAttribute(TYPE, "SmartDate")))


                End With
                Return result

            ' From _suppressStockTaking at 43 onward the positions run back to back. Two
            ' one-character flags sit at 43 and 44 and _parentLocationCode covers 45 to 49. Three
            ' 15-character accounts follow at 50, 65 and 80, then _suspend at 95 and _dag at 96.
            Case "LO", "SCHEMALO", ToClassSchemaName(GetType(velvatix.BO.PB.LO))
                ' LO requires _locationCode and _descriptn; the other entries leave REQUIRED out.
                result = New XElement("LO")

                With result
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_locationCode"), New XAttribute(TYPE, "text"), New XAttribute(START, "1"), New XAttribute(LEN, "5"), New XAttribute(REQUIRED, "Y")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_updated"), New XAttribute(TYPE, "SmartDate"), New XAttribute(START, "1"), New XAttribute(LEN, "8")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_descriptn"), New XAttribute(TYPE, "text"), New XAttribute(START, "1"), New XAttribute(LEN, "30"), New XAttribute(REQUIRED, "Y")))
                    ' Both flags use "^[Y,\s]$|^$", which accepts exactly one character from Y,
                    ' comma and whitespace, or the empty string. "Y" and " " pass; "N" and "YY"
                    ' fail.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_suppressStockTaking"), New XAttribute(TYPE, "text"), New XAttribute(START, "43"), New XAttribute(LEN, "1") _
                      , New XAttribute(REGEX, "^[Y,\s]$|^$")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_allowNegativeQty"), New XAttribute(TYPE, "text"), New XAttribute(START, "44"), New XAttribute(LEN, "1") _
                      , New XAttribute(REGEX, "^[Y,\s]$|^$")))
                    ' _parentLocationCode has LEN 5, the same width as _locationCode.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_parentLocationCode"), New XAttribute(TYPE, "text"), New XAttribute(START, "45"), New XAttribute(LEN, "5")))
                    ' The three account fields are 15 characters each, covering 50 to 64, 65 to 79
                    ' and 80 to 94.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_glAcc"), New XAttribute(TYPE, "text"), New XAttribute(START, "50"), New XAttribute(LEN, "15")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_receiptAcc"), New XAttribute(TYPE, "text"), New XAttribute(START, "65"), New XAttribute(LEN, "15")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_purchAcc"), New XAttribute(TYPE, "text"), New XAttribute(START, "80"), New XAttribute(LEN, "15")))
                    ' Accepts C or S, or a value that is empty or only whitespace.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_suspend"), New XAttribute(TYPE, "text"), New XAttribute(START, "95"), New XAttribute(LEN, "1") _
                      , New XAttribute(REGEX, "^[CS]$|^\s*$")))
                    ' _dag covers 96 to 100, the last positions LO uses.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_dag"), New XAttribute(TYPE, "text"), New XAttribute(START, "96"), New XAttribute(LEN, "5")))
                End With
                Return result

            ' _convertFrom and _convertTo fill positions 1 to 10. The operator and factor form a
            ' second run, in which the one-character operator puts _factor at 2.
            Case "UC", "SCHEMAUC", ToClassSchemaName(GetType(velvatix.BO.PB.UC))
                ' UC requires _convertFrom, _convertTo and _convertOperator. _factor carries no
                ' REQUIRED attribute.
                result = New XElement("UC")

                With result
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_convertFrom"), New XAttribute(TYPE, "text"), New XAttribute(START, "1"), New XAttribute(LEN, "5"), New XAttribute(REQUIRED, "Y")))
                    ' _convertTo starts at 6, and its 5 characters end at 10.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_convertTo"), New XAttribute(TYPE, "text"), New XAttribute(START, "6"), New XAttribute(LEN, "5"), New XAttribute(REQUIRED, "Y")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_convertOperator"), New XAttribute(TYPE, "text"), New XAttribute(START, "1"), New XAttribute(LEN, "1") _
                      , New XAttribute(REGEX, "^[\*,\/]$"), New XAttribute(REQUIRED, "Y")))
                    ' _factor is a SmartFloat with LEN 18, covering 2 to 19. The operator's
                    ' pattern above takes exactly one character from *, comma and /, so "*" and
                    ' "/" pass and "+" fails.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_factor"), New XAttribute(TYPE, "SmartFloat"), New XAttribute(START, "2"), New XAttribute(LEN, "18")))
                End With
                Return result

            ' _category is 2 long, so _subCategory sits at 3. In the second run, _description (20)
            ' puts _shortDesc at 21, _shortDesc (5) puts _mask at 26, and _mask (15) puts
            ' _nonValidated at 41 and _amendable at 42.
            Case "ND", "SCHEMAND", ToClassSchemaName(GetType(velvatix.BO.LA.ND))
                ' ND requires _category, _description and _shortDesc.
                result = New XElement("ND")

                With result
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_category"), New XAttribute(TYPE, "text"), New XAttribute(START, "1"), New XAttribute(LEN, "2"), New XAttribute(REQUIRED, "Y")))
                    ' _subCategory is a single character at 3, right after _category's 1 to 2.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_subCategory"), New XAttribute(TYPE, "text"), New XAttribute(START, "3"), New XAttribute(LEN, "1")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_lookUp"), New XAttribute(TYPE, "text"), New XAttribute(START, "1"), New XAttribute(LEN, "10")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_description"), New XAttribute(TYPE, "text"), New XAttribute(START, "1"), New XAttribute(LEN, "20"), New XAttribute(REQUIRED, "Y")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_shortDesc"), New XAttribute(TYPE, "text"), New XAttribute(START, "21"), New XAttribute(LEN, "5"), New XAttribute(REQUIRED, "Y")))
                    ' _mask's pattern is a class of *, comma and whitespace repeated with *,
                    ' written without ^ or $.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_mask"), New XAttribute(TYPE, "text"), New XAttribute(START, "26"), New XAttribute(LEN, "15") _
                      , New XAttribute(REGEX, "[\*,\s]*")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_nonValidated"), New XAttribute(TYPE, "text"), New XAttribute(START, "41"), New XAttribute(LEN, "1")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_amendable"), New XAttribute(TYPE, "text"), New XAttribute(START, "42"), New XAttribute(LEN, "1")))
                    ' _updated here is text with LEN 10, compared with 8 in BD and the SmartDate
                    ' typing in CD and LO.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_updated"), New XAttribute(TYPE, "text"), New XAttribute(START, "1"), New XAttribute(LEN, "10")))
                End With
                Return result

            ' This code maps to the class UTRInfo. _loginTime is 19 characters, so _loginAttempt
            ' sits at 20, _workStation covers 21 to 120, and _currentActivity starts at 121.
            Case "UTR", "SCHEMAUTR", ToClassSchemaName(GetType(velvatix.BO.PS.UTRInfo))
                ' Only _odCode is required in UTR.
                result = New XElement("UTR")

                With result
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_odCode"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "3"), New XAttribute(REQUIRED, "Y")))
                    ' _loginTime spans 1 to 19.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_loginTime"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "19")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_loginAttempt"), New XAttribute(TYPE, "String"), New XAttribute(START, "20"), New XAttribute(LEN, "1") _
                      , New XAttribute(REGEX, "[0-9]")))
                    ' _workStation and _currentActivity are 100 characters each, so
                    ' _currentActivity runs from 121 to 220.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_workStation"), New XAttribute(TYPE, "String"), New XAttribute(START, "21"), New XAttribute(LEN, "100")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "_currentActivity"), New XAttribute(TYPE, "String"), New XAttribute(START, "121"), New XAttribute(LEN, "100")))
                End With
                Return result

            ' This root carries ClassName, merge2Table and DBTable, but no NameSpace or
            ' SubTableCode as LI's does.
            Case "DOC", "SCHEMADOC", ToClassSchemaName(GetType(velvatix.BO.DM.DOC))
                ' This root gets three attributes, in the order ClassName, merge2Table, DBTable.
                ' Its table name includes the dbo prefix, unlike LI's.
                result = New XElement("DOC")
                result.Add(New XAttribute(CLASS_NAME, "DOC"))
                result.Add(New XAttribute(MERGE2_TABLE, "N"))
                result.Add(New XAttribute(DBTABLE, "dbo.velvatix_DOC"))

                With result
                    ' Id is the only field marked as primary key, and the other fields state IS_PK
                    ' "N" explicitly. Id carries a regex but no REQUIRED attribute.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "Id"), New XAttribute(TYPE, "int"), New XAttribute(START, "1"), New XAttribute(LEN, "4"), New XAttribute(IS_PK, "Y"), New XAttribute(REGEX, "[0-9]+")))
                    ' Id's type is spelled int with LEN 4, against Int32 in PRR and Integer in
                    ' CATEGORY, and its pattern needs at least one digit. Url, Title and Category
                    ' are required; Subject, Author, Keywords and Comments have no REQUIRED
                    ' attribute.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "Url"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "512"), New XAttribute(IS_PK, "N"), New XAttribute(REQUIRED, "Y")))
                    ' Title and Subject are 256 characters wide, Url and Comments 512, and
                    ' Category, Author and Keywords 50.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "Title"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "256"), New XAttribute(IS_PK, "N"), New XAttribute(REQUIRED, "Y")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "Category"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "50"), New XAttribute(IS_PK, "N"), New XAttribute(REQUIRED, "Y")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "Subject"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "256"), New XAttribute(IS_PK, "N")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "Author"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "50"), New XAttribute(IS_PK, "N")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "Keywords"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "50"), New XAttribute(IS_PK, "N")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "Comments"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "512"), New XAttribute(IS_PK, "N")))
                End With
                Return result
            ' This layout names the same table, velvatix_RFMSC, as LI, here with the dbo. prefix.
            ' Every field is marked IS_PK "N", so no key field is declared.
            Case "DMD", "SCHEMADMD", ToClassSchemaName(GetType(velvatix.BO.DM.DMD))
                ' In DMD, MonitoringLoc and StorageLoc are required. The other four fields have no
                ' REQUIRED attribute.
                result = New XElement("DMD")
                result.Add(New XAttribute(CLASS_NAME, "DMD"))
                result.Add(New XAttribute(MERGE2_TABLE, "N"))
                result.Add(New XAttribute(DBTABLE, "dbo.velvatix_RFMSC"))

                With result
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "MonitoringLoc"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "50"), New XAttribute(IS_PK, "N"), New XAttribute(REQUIRED, "Y")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "StorageLoc"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "50"), New XAttribute(IS_PK, "N"), New XAttribute(REQUIRED, "Y")))
                    ' Overwrite and ClearSource are each one character wide.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "Overwrite"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "1"), New XAttribute(IS_PK, "N")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "ClearSource"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "1"), New XAttribute(IS_PK, "N")))
                    ' LAReference and ICReference are 100 characters each, the widest fields in
                    ' DMD.
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "LAReference"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "100"), New XAttribute(IS_PK, "N")))
                    .Add(New XElement(SCHEMA_ENTRY, New XAttribute(ID, "ICReference"), New XAttribute(TYPE, "String"), New XAttribute(START, "1"), New XAttribute(LEN, "100"), New XAttribute(IS_PK, "N")))
                End With
                Return result
        End Select
        ' Nothing means "not built in" and sends GetSchemaByCode on to the embedded resources.
        ' Returning an empty element here instead would stop the resources from ever being
        ' consulted.
        Return Nothing
    End Function

End Class

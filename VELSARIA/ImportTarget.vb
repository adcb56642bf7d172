' Supplies the column layouts for each kind of data import, as a dictionary from a target name to
' its ordered list of Mapping entries. A built-in XML layout is created once, in the shared
' constructor. GetTargets then either replaces that layout with the XML stored in the mapping
' file, or writes the current layout to that file when it does not exist yet. Either way, it
' converts each target element and its row elements into Mapping objects. The shared field is the
' only state, and it holds whichever XML was used most recently.
Imports velvatix.Helper
Imports velvatix.Helper.StrUtilities
Imports velvatix.Helper.SatResourceProxy
''' <summary>
''' Holds no instance state; callers use only the shared GetTargets function, and the shared
''' constructor has always run before that first call.
''' </summary>
Public Class ImportTarget

    ''' <summary>
    ''' Holds the XML that GetTargets converts. It starts as the built-in layout and is overwritten
    ''' whenever the mapping file is read. So if the file is later deleted, the next call recreates
    ''' it from the last file contents rather than from the built-in layout.
    ''' </summary>
    Private Shared _sampleTargets As XElement
    ''' <summary>
    ''' Runs once per application domain, before the first access to the class, so _sampleTargets is
    ''' never Nothing when GetTargets uses it.
    ''' </summary>
    Shared Sub New()
        ' Each target element is keyed by its id, and each child row gives a column id. An
        ' optional name attribute gives the display text, and required="Y" flags a mandatory
        ' column. The same row id may appear under several targets, such as Email, because lookups
        ' are per target. Only Address1 carries a name attribute; every other row's text comes
        ' from the resource lookup in GetTargets.
        _sampleTargets = <Targets>
                             <target id="velvatix.BO.LA.NA">
                                 <row id="AddCode" required="Y"/>
                                 <row id="Lookup"/>
                                 <row id="Address1" name="ten cong ty"/>
                                 <row id="Address2"/>
                                 <row id="Address3"/>
                                 <row id="Address4"/>
                                 <row id="Address5"/>
                                 <row id="Address6"/>
                                 <row id="Email"/>
                             </target>
                             <target id="velvatix.BO.LA.CA">
                                 <row id="AccntCode" required="Y"/>
                                 <row id="Code"/>
                                 <row id="Lookup"/>
                                 <row id="AccntName"/>
                                 <row id="Description"/>
                                 <row id="AccntType"/>
                                 <row id="BalnceOpn"/>
                                 <row id="Suspend"/>
                                 <row id="Status"/>
                                 <row id="ConvCntrl"/>
                                 <row id="ConvCode"/>
                                 <row id="SuppReval"/>
                                 <row id="Comments"/>
                                 <row id="DataAccessGroup"/>
                                 <row id="AnalA0"/>
                                 <row id="AnalA1"/>
                                 <row id="AnalA2"/>
                                 <row id="AnalA3"/>
                                 <row id="AnalA4"/>
                                 <row id="AnalA5"/>
                                 <row id="AnalA6"/>
                                 <row id="AnalA7"/>
                                 <row id="AnalA8"/>
                                 <row id="AnalA9"/>
                                 <row id="LinkAcc"/>
                                 <row id="AddCode"/>
                                 <row id="DefBankCode"/>
                                 <row id="DirectDb"/>
                                 <row id="Priority"/>
                                 <row id="PayMethod"/>
                                 <row id="CreditLim"/>
                                 <row id="PaymntDay"/>
                                 <row id="PaymntTrm"/>
                                 <row id="DiscDays"/>
                                 <row id="Discount"/>
                                 <row id="DiscDays2"/>
                                 <row id="Discount2"/>
                                 <row id="TaxCode"/>
                                 <row id="Settlement"/>
                                 <row id="LastTrans"/>
                                 <row id="TransPres"/>
                                 <row id="AccBalnce"/>
                                 <row id="OrdBalnce"/>
                                 <row id="EsrTemplate"/>
                                 <row id="RequiredT0"/>
                                 <row id="RequiredT1"/>
                                 <row id="RequiredT2"/>
                                 <row id="RequiredT3"/>
                                 <row id="RequiredT4"/>
                                 <row id="RequiredT5"/>
                                 <row id="RequiredT6"/>
                                 <row id="RequiredT7"/>
                                 <row id="RequiredT8"/>
                                 <row id="RequiredT9"/>
                             </target>
                             <target id="velvatix.BO.PCM.WBI">
                                 <row id="WbsId"/>
                                 <row id="WbsCode"/>
                                 <row id="WbsName"/>
                                 <row id="WbsStatus"/>
                                 <row id="Suspend"/>
                                 <row id="Status"/>
                                 <row id="RespManager"/>
                                 <row id="IsBdgItem"/>
                                 <row id="DataAccessGroup"/>
                                 <row id="StartDate"/>
                                 <row id="FinishDate"/>
                                 <row id="Updated"/>
                                 <row id="UpdatedBy"/>
                                 <row id="AnalW0"/>
                                 <row id="AnalW1"/>
                                 <row id="AnalW2"/>
                                 <row id="AnalW3"/>
                                 <row id="AnalW4"/>
                                 <row id="AnalW5"/>
                                 <row id="AnalW6"/>
                                 <row id="AnalW7"/>
                                 <row id="AnalW8"/>
                                 <row id="AnalW9"/>
                             </target>
                             <target id="velvatix.BO.HR.EMP">
                                 <row id="EmplCode" required="Y"/>
                                 <row id="FirstName"/>
                                 <row id="MidName"/>
                                 <row id="LastName"/>
                                 <row id="OtherName"/>
                                 <row id="Gender"/>
                                 <row id="Dob"/>
                                 <row id="Pob"/>
                                 <row id="MaritalStatus"/>
                                 <row id="Ethnic"/>
                                 <row id="Nationality"/>
                                 <row id="IdCardNo"/>
                                 <row id="PassportNo"/>
                                 <row id="CurrentAddr"/>
                                 <row id="CurrentCity"/>
                                 <row id="PermanentAddr"/>
                                 <row id="PermanentCity"/>
                                 <row id="HomeTel"/>
                                 <row id="CellPhone"/>
                                 <row id="Im"/>
                                 <row id="Email"/>
                                 <row id="Www"/>
                                 <row id="Hobby"/>
                                 <row id="EmergencyContact"/>
                                 <row id="AnalE0"/>
                                 <row id="AnalE1"/>
                                 <row id="AnalE2"/>
                                 <row id="AnalE3"/>
                                 <row id="AnalE4"/>
                                 <row id="AnalE5"/>
                                 <row id="AnalE6"/>
                                 <row id="AnalE7"/>
                                 <row id="AnalE8"/>
                                 <row id="AnalE9"/>
                                 <row id="Notes"/>
                                 <row id="Updated"/>
                                 <row id="UpdatedBy"/>
                                 <row id="Status"/>
                                 <row id="Suspend"/>
                                 <row id="DataAccessGroup"/>
                                 <row id="Code"/>
                                 <row id="LookUp"/>
                                 <row id="Description"/>
                                 <row id="EmpDesc0"/>
                                 <row id="EmpDesc1"/>
                                 <row id="EmpDesc2"/>
                                 <row id="EmpDesc3"/>
                                 <row id="EmpDesc4"/>
                                 <row id="EmpDesc5"/>
                                 <row id="EmpDesc6"/>
                                 <row id="EmpDesc7"/>
                                 <row id="EmpDesc8"/>
                                 <row id="EmpDesc9"/>
                                 <row id="EmpDate0"/>
                                 <row id="EmpDate1"/>
                                 <row id="EmpDate2"/>
                                 <row id="EmpDate3"/>
                                 <row id="EmpDate4"/>
                                 <row id="EmpDate5"/>
                                 <row id="EmpDate6"/>
                                 <row id="EmpDate7"/>
                                 <row id="EmpDate8"/>
                                 <row id="EmpDate9"/>
                                 <row id="EmpPeriod0"/>
                                 <row id="EmpPeriod1"/>
                                 <row id="EmpPeriod2"/>
                                 <row id="EmpPeriod3"/>
                                 <row id="EmpPeriod4"/>
                                 <row id="EmpNote1"/>
                                 <row id="EmpNote2"/>
                                 <row id="EmpNote3"/>
                                 <row id="EmpNote4"/>
                                 <row id="EmpNote5"/>
                             </target>
                             <target id="velvatix.BO.LA.CNT">
                                 <row id="ContactId" required="Y"/>
                                 <row id="FirstName"/>
                                 <row id="MiddleName"/>
                                 <row id="LastName"/>
                                 <row id="Title"/>
                                 <row id="DisplayName"/>
                                 <row id="DearName"/>
                                 <row id="ContactType"/>
                                 <row id="Street"/>
                                 <row id="TownCity"/>
                                 <row id="StateCountry"/>
                                 <row id="ZipPostCode"/>
                                 <row id="Country"/>
                                 <row id="HPhone"/>
                                 <row id="HFax"/>
                                 <row id="Mobile"/>
                                 <row id="Email"/>
                                 <row id="Im"/>
                                 <row id="CompanyId"/>
                                 <row id="JobTitle"/>
                                 <row id="Department"/>
                                 <row id="Office"/>
                                 <row id="WPhone"/>
                                 <row id="WEmail"/>
                                 <row id="WFax"/>
                                 <row id="Notes"/>
                                 <row id="Code"/>
                                 <row id="LookUp"/>
                                 <row id="Description"/>
                             </target>
                             <target id="Journal Import (JI)">
                                 <row id="JrnalType"/>
                                 <row id="Period"/>
                                 <row id="TransDate"/>
                                 <row id="Treference" required="Y"/>
                                 <row id="DueDate"/>
                                 <row id="Descriptn"/>
                                 <row id="AccntCode"/>
                                 <row id="ExtDesc0"/>
                                 <row id="Amount"/>
                                 <row id="D_C"/>
                                 <row id="TransAmount"/>
                                 <row id="ConvCode"/>
                                 <row id="MemoAmt"/>
                                 <row id="AnalT0"/>
                                 <row id="AnalT1"/>
                                 <row id="AnalT2"/>
                                 <row id="AnalT3"/>
                                 <row id="AnalT4"/>
                                 <row id="AnalT5"/>
                                 <row id="AnalT6"/>
                                 <row id="AnalT7"/>
                                 <row id="AnalT8"/>
                                 <row id="AnalT9"/>
                             </target>
                             <target id="Movement Import (MI)">
                                 <row id="MvmntLine" required="Y"/>
                                 <row id="MvmntType"/>
                                 <row id="Period"/>
                                 <row id="MvmntDate"/>
                                 <row id="MvmntRef"/>
                                 <row id="Recpt_Ref"/>
                                 <row id="MovDesc1"/>
                                 <row id="MovDate1"/>
                                 <row id="DocPref1"/>
                                 <row id="MovDesc2"/>
                                 <row id="MovDate2"/>
                                 <row id="DocPref2"/>
                                 <row id="MovDesc3"/>
                                 <row id="MovDate3"/>
                                 <row id="DocPref3"/>
                                 <row id="MovDesc4"/>
                                 <row id="MovDate4"/>
                                 <row id="DocPref4"/>
                                 <row id="AccntCode"/>
                                 <row id="Quantity"/>
                                 <row id="ItemCode"/>
                                 <row id="Location"/>
                                 <row id="Cost"/>
                                 <row id="MvmntValue"/>
                                 <row id="ConvCode"/>
                                 <row id="AnalM0"/>
                                 <row id="AnalM1"/>
                                 <row id="AnalM2"/>
                                 <row id="AnalM3"/>
                                 <row id="AnalM4"/>
                                 <row id="AnalM5"/>
                                 <row id="AnalM6"/>
                                 <row id="AnalM7"/>
                                 <row id="AnalM8"/>
                                 <row id="AnalM9"/>
                             </target>
                             <target id="velvatix.BO.HR.TSH">
                                 <row id="LineNo" required="Y"/>
                                 <row id="EmplCode"/>
                                 <row id="TimesheetDate"/>
                                 <row id="Period"/>
                                 <row id="TimesheetNo"/>
                                 <row id="Qty"/>
                                 <row id="Unit"/>
                                 <row id="Descriptn"/>
                                 <row id="Ts0"/>
                                 <row id="Ts1"/>
                                 <row id="Ts2"/>
                                 <row id="Ts3"/>
                                 <row id="Ts4"/>
                                 <row id="Ts5"/>
                                 <row id="Ts6"/>
                                 <row id="Ts7"/>
                                 <row id="Ts8"/>
                                 <row id="Ts9"/>
                                 <row id="Value1"/>
                                 <row id="Value2"/>
                                 <row id="Value3"/>
                                 <row id="Value4"/>
                                 <row id="Value5"/>
                             </target>
                             <target id="Payroll Import (EPI)">
                                 <row id="JrnalLine" required="Y"/>
                                 <row id="Period"/>
                                 <row id="TransDate"/>
                                 <row id="Treference"/>
                                 <row id="Descriptn"/>
                                 <row id="EmplCode"/>
                                 <row id="AnalY0"/>
                                 <row id="AnalY1"/>
                                 <row id="AnalY2"/>
                                 <row id="AnalY3"/>
                                 <row id="AnalY4"/>
                                 <row id="AnalY5"/>
                                 <row id="AnalY6"/>
                                 <row id="AnalY7"/>
                                 <row id="AnalY8"/>
                                 <row id="BaseSalary"/>
                                 <row id="Value01"/>
                                 <row id="Value02"/>
                                 <row id="Value03"/>
                                 <row id="Value04"/>
                                 <row id="Value05"/>
                                 <row id="Value06"/>
                                 <row id="Value07"/>
                                 <row id="Value08"/>
                                 <row id="Value09"/>
                                 <row id="Value10"/>
                             </target>
                         </Targets>

    End Sub
    ''' <summary>
    ''' Builds a fresh dictionary on every call, with one entry per distinct target id and its rows
    ''' in document order. Callers may therefore change the result without affecting later calls. On
    ''' any error the dictionary is returned only as far as it had been filled, and may be empty.
    ''' </summary>
    Public Shared Function GetTargets() As Dictionary(Of String, List(Of Mapping))
        Dim targets As New Dictionary(Of String, List(Of Mapping))
        ' The implicit String-to-XName conversion gives names with no XML namespace. A mapping
        ' file that declares a default namespace would therefore match no elements, and the result
        ' would be an empty dictionary.
        Dim rowName As XName = "row"
        Dim targetName As XName = "target"
        Try
            ' The mapping file is XML stored under a .txt name in the Lanletec subfolder of the
            ' application folder. It is reread on every call, so edits take effect without a
            ' restart.
            Dim fileName = My.Computer.FileSystem.CombinePath(velvatix.Helper.FileRepository.GetAppFolder(), "Lanletec\MapData.txt")

            ' When the file exists, its contents win over the built-in layout. When it does not,
            ' the current layout is written out so that it can be edited, and that same layout is
            ' used for this call.
            If My.Computer.FileSystem.FileExists(fileName) Then
                ' The whole file is read as text in one pass and parsed from memory, so the file
                ' is not kept open while the XML is processed.
                Dim dataString As String = My.Computer.FileSystem.ReadAllText(fileName)
                ' Prohibiting DTDs makes a file containing a DOCTYPE throw an XmlException, which
                ' the catch below reports. Because the load then fails, _sampleTargets keeps its
                ' previous value. IgnoreWhitespace drops the indentation nodes between elements.
                Dim settings As New System.Xml.XmlReaderSettings With {.DtdProcessing = System.Xml.DtdProcessing.Prohibit, _
                                                                       .XmlResolver = Nothing, _
                                                                       .IgnoreWhitespace = True}
                ' The Using block disposes of the reader once loading ends, including when parsing
                ' throws.
                Using reader = System.Xml.XmlReader.Create(New System.IO.StringReader(dataString), settings)
                    ' XElement.Load accepts any root element name. Targets are found with
                    ' Descendants, so the root does not have to be Targets, as long as the target
                    ' and row element names match.
                    _sampleTargets = XElement.Load(reader)
                End Using
            Else
                ' Passing False overwrites rather than appends. If the write throws, the catch
                ' reports it and the loop below never runs, so an empty dictionary is returned.
                My.Computer.FileSystem.WriteAllText(fileName, _sampleTargets.ToString, False)
            End If
            ' Descendants finds target elements at any depth, in document order. That order
            ' decides which entry wins when ids repeat.
            For Each t In _sampleTargets.Descendants(targetName)
                ' The @id axis property returns Nothing when the attribute is missing. ContainsKey
                ' then throws ArgumentNullException, which ends processing, and only the targets
                ' added before that point are returned.
                Dim targetId As String = t.@id
                ' When two target elements share an id, only the first is kept and later ones are
                ' skipped whole. For example, a file with two "Journal Import (JI)" targets yields
                ' only the rows of the first.
                If Not targets.ContainsKey(targetId) Then
                    Dim columns As New List(Of Mapping)
                    ' Because Descendants searches at any depth, rows inside a target nested
                    ' within another target are also added to the outer target's list.
                    For Each r In t.Descendants(rowName)
                        ' Id is the raw attribute, and it is Nothing if the row lacks one. ResStr
                        ' is called for every row, even one that has a name, because Visual Basic
                        ' evaluates all arguments before the DNz call. In the built-in layout, the
                        ' column is mandatory where required="Y"; "N" is the alternative supplied
                        ' when the attribute is absent.
                        columns.Add(New Mapping With {.Id = r.@id, _
                                                      .Descriptn = DNz(r.@name, ResStr(r.@id)), _
                                                      .IsMandatory = DNz(r.@required, "N")})
                    Next
                    ' The list is stored only after all of its rows have been converted. A failure
                    ' partway through a target therefore leaves that target out, rather than
                    ' adding it with a partial list.
                    targets.Add(targetId, columns)
                End If
            Next
        Catch ex As Exception
            ' Errors are shown to the user and not rethrown, so callers get a normal return value.
            ' From that value alone they cannot tell a failed load from a file with no targets.
            ConfirmDialog.ShowError(ex)
        End Try

        ' The dictionary returned is the local one created on entry, never a cached instance, so
        ' each caller gets its own copy of the layout.
        Return targets
    End Function

End Class

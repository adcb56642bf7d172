' Holds the application's start-up settings in shared fields, reads them from the repository entry
' "StartUpSettings" and writes them back there as XML. The shared constructor runs once, before
' any shared member is first used. It loads and parses the entry and fills each field, and if any
' step throws, it logs the error and writes the current field values back with StoreSettings.
' StoreSettings rebuilds the whole XML tree from the fields, saves it under the same key, then
' calls Save_RF_Settings. Several property setters also push their value to another component, so
' assigning through the property rather than the field keeps that component in step.
Imports velvatix.Helper


Public Class SettingsProvider

    ' The properties in this class will always be returned the same way:
    ' return the in-memory copy of the custom setting.
#Region " Own Properties * Variable "
    ''' <summary>
    ''' In-memory copies of the settings; the Public fields can be assigned directly, which skips
    ''' any setter logic a matching property has.
    ''' </summary>
    Public Shared _debugMode As Boolean = False
    Public Shared _isolatedStorageMode As Boolean = False
    Public Shared _Check_Integrity_On_Start As Boolean = False
    Public Shared _Set_Highest_Post_Number_On_Start As Boolean = False
    Public Shared _SQLDebugMode As Boolean = False
    Public Shared _SoldeLioDefaultDTB As String = String.Empty
    Public Shared _Variable_Seperator As String = ","
    ''' <summary>
    ''' These three fields are neither written by StoreSettings nor read by the shared constructor,
    ''' so they change only through their properties and are not kept between runs.
    ''' </summary>
    Shared _Convert_VNI_To_Unicode As Boolean = False
    Shared _Using_Unicode As Boolean = False
    Shared _LockRefRec As Boolean = False
    Public Shared _ShowWarning As Boolean = True
    Public Shared _ActionBarMode As String = String.Empty
    Public Shared _ActionBarSize As String = String.Empty
    Public Shared _Current_Skin_Mode As String = String.Empty
    Public Shared _Current_Skin_File As String = String.Empty
    Public Shared _DefaultLanguage As String = "en"
    Shared _Always_Check_New_Template As Boolean = False


#End Region
#Region " Store Data from UI to local storage file "
    ''' <summary>
    ''' Save current UI settings to local storage file
    ''' </summary>
    Public Shared Sub StoreSettings()

        ' An empty namespace keeps every element unqualified, so the names written here match the
        ' plain names the shared constructor looks up.
        Dim ns As XNamespace = ""
        Dim dataName As XName = ns.GetName("Settings")
        Dim debugName As XName = ns.GetName("DebugMode")
        Dim isolatedName As XName = ns.GetName("IsolatedStorageMode")
        Dim checkIntegrityName As XName = ns.GetName("Check_Integrity_On_Start")
        Dim setDefaultPostNumber As XName = ns.GetName("Set_Highest_Post_Number_On_Start")
        Dim SQLDebugMode As XName = ns.GetName("SQLDebugMode")
        Dim SoldeLioDefaultDTBName As XName = ns.GetName("SoldeLioDefaultDTB")
        Dim soldeLioName As XName = ns.GetName("SoldeLio")
        Dim variableSeperatorName As XName = ns.GetName("Variable_Seperator")
        ' Behaviors is a container element; its children are read back with Descendants because
        ' they are not direct children of the root.
        Dim templateName As XName = ns.GetName("Behaviors")
        Dim alwaysCheckVerisonName As XName = ns.GetName("Always_Check_New_Template")
        Dim EnableDocLinkTrackerName As XName = ns.GetName("EnableDocLinkTracker")
        Dim convertFormula2ValueName As XName = ns.GetName("Convert_Formula_To_Value")
        Dim xlsxName As XName = ns.GetName("XLSX")
        Dim showWarningName As XName = ns.GetName("ShowWarning")
        Dim UINamame As XName = XNamespace.Get("").GetName("UserInterface")
        Dim defaultLanguageName As XName = XNamespace.Get("").GetName("DefaultLanguage")
        Dim languageName As XName = XNamespace.Get("").GetName("Language")
        Dim htmViewerName As XName = "HtmViewer"
        '----------------

        Dim storageProvider As New FileRepository

        Dim [global] As XElement

        Dim child As XElement
        Dim sub_child As XElement
        Dim behaviors As XElement
        ' Create new settings document
        [global] = New XElement(dataName)
        '-- debug mode
        child = New XElement(debugName)
        ' Each Boolean is added as element content and serialises as "true" or "false", which is
        ' the text the shared constructor converts back.
        child.Add(_debugMode)
        [global].Add(child)
        '-- isolatedstorage
        child = New XElement(isolatedName)
        child.Add(_isolatedStorageMode)
        [global].Add(child)
        '-- Check integrity
        child = New XElement(checkIntegrityName)
        child.Add(_Check_Integrity_On_Start)
        [global].Add(child)
        '-- set default post numbers
        child = New XElement(setDefaultPostNumber)
        child.Add(_Set_Highest_Post_Number_On_Start)
        [global].Add(child)
        '-- SQLDebugMode
        child = New XElement(SQLDebugMode)
        child.Add(_SQLDebugMode)
        [global].Add(child)
        ' SoldeLio properties to be stored
        '-- Default DTB
        child = New XElement(SoldeLioDefaultDTBName)
        child.Add(_SoldeLioDefaultDTB)
        [global].Add(child)
        '-- SoldeLio properties to be stored
        child = New XElement(soldeLioName)
        ' Variable_Seperator sits under SoldeLio, not under the root.
        sub_child = New XElement(variableSeperatorName)
        sub_child.Add(_Variable_Seperator)
        child.Add(sub_child)
        [global].Add(child)
        '-- Behaviors
        '-- Define default behaviors: 
        child = New XElement(templateName)
        sub_child = New XElement(alwaysCheckVerisonName)
        sub_child.Add(_Always_Check_New_Template)
        child.Add(sub_child)
        sub_child = New XElement(EnableDocLinkTrackerName)
        sub_child.Add(_EnableDocLinkTracker)
        child.Add(sub_child)
        sub_child = New XElement(convertFormula2ValueName)
        sub_child.Add(_Convert_Formula_To_Value)
        child.Add(sub_child)
        sub_child = New XElement(xlsxName)
        sub_child.Add(_XLSX)
        child.Add(sub_child)
        sub_child = New XElement(showWarningName)
        sub_child.Add(_ShowWarning)
        child.Add(sub_child)
        [global].Add(child)
        '-- UI
        child = New XElement(UINamame)
        sub_child = New XElement(defaultLanguageName)
        sub_child.Add(_DefaultLanguage)
        child.Add(sub_child)
        ' Both DefaultLanguage and Language are written from _DefaultLanguage, and the constructor
        ' reads only the element named exactly "Language".
        sub_child = New XElement(languageName)
        sub_child.Add(_DefaultLanguage)
        child.Add(sub_child)


        '-- ActionBar
        behaviors = <ActionBar mode=<%= _ActionBarMode %> size=<%= _ActionBarSize %>/>
        child.Add(behaviors)

        '-- help
        sub_child = <Help helpfile=<%= _Help_File_Name %> width=<%= _Help_Size_Width %> height=<%= _Help_Size_Height %>/>
        child.Add(sub_child)

        ' Store current html viewer
        sub_child = New XElement(htmViewerName)
        sub_child.Add(_htmViewer)
        child.Add(sub_child)
        '-- Text Box Font
        sub_child = <TextBox font=<%= _textBox.ToText %>/>
        child.Add(sub_child)
        '-- Status Text Font
        sub_child = <StatusText font=<%= _statusText.ToText %>/>
        child.Add(sub_child)

        '-- Function Tree Font
        sub_child = <FunctionTree font=<%= _functionTree.ToText %>/>
        child.Add(sub_child)

        '-- Caption Font
        sub_child = <CaptionFont font=<%= _captionFont.ToText %>/>
        child.Add(sub_child)

        '-- Header Font
        sub_child = <HeaderFont font=<%= _headerFont.ToText %>/>
        child.Add(sub_child)

        '-- grid font
        sub_child = <GridFont font=<%= _gridFont.ToText %>/>
        child.Add(sub_child)

        '-- Skin
        sub_child = <Skin mode=<%= _Current_Skin_Mode %> skinfile=<%= _Current_Skin_File %>/>
        child.Add(sub_child)

        ' The UI element is attached to the root only after all its children are added, so the
        ' saved document carries the complete UserInterface group.
        [global].Add(child)
        ' send to repository

        storageProvider.SaveToRepository("StartUpSettings", [global].ToString, True)

        ' Save other settings.
        Save_RF_Settings()

    End Sub
#End Region
#Region " SoldeLio "
    ''' <summary>
    ''' Settings missing from the document fall back to the DNz defaults given on each line, while a
    ''' parse or conversion failure leaves later fields at their initializer values before the Catch
    ''' saves them.
    ''' </summary>
    Shared Sub New()
        Try
            Dim storageProvider As New FileRepository

            ' If the entry cannot be loaded or parsed, control goes straight to the Catch and the
            ' initializer values are what gets stored.
            Dim serializedSettings As String = _
                storageProvider.LoadFromRepository("StartUpSettings", True)
            Dim xml As XElement = XElement.Parse(serializedSettings)
            Dim ns As XNamespace = ""


            ' Names are built in the same empty namespace that StoreSettings uses, so Elements and
            ' Descendants find the stored elements.
            Dim dataName As XName = ns.GetName("SoldeLioDefaultDTB")
            Dim variableSeperatorName As XName = ns.GetName("Variable_Seperator")
            Dim debugName As XName = ns.GetName("DebugMode")
            Dim isolatedName As XName = ns.GetName("IsolatedStorageMode")
            Dim checkIntegrityName As XName = ns.GetName("Check_Integrity_On_Start")
            Dim setDefaultPostNumber As XName = ns.GetName("Set_Highest_Post_Number_On_Start")
            Dim SQLDebugMode As XName = ns.GetName("SQLDebugMode")
            Dim templateName As XName = ns.GetName("Always_Check_New_Template")
            Dim EnableDocLinkTrackerName As XName = ns.GetName("EnableDocLinkTracker")
            Dim convertFormula2ValueName As XName = ns.GetName("Convert_Formula_To_Value")
            Dim xlsxName As XName = ns.GetName("XLSX")
            Dim showWarningName As XName = ns.GetName("ShowWarning")
            Dim languageName As XName = "Language"
            Dim ActionBarName As XName = ns.GetName("ActionBar")
            Dim helpName As XName = ns.GetName("Help")
            '-- skin
            Dim skinName As XName = ns.GetName("Skin")
            Dim textboxName As XName = ns.GetName("TextBox")
            Dim statusTextName As XName = ns.GetName("StatusText")
            Dim tvName As XName = ns.GetName("FunctionTree")
            Dim captionName As XName = ns.GetName("CaptionFont")
            Dim headerName As XName = ns.GetName("HeaderFont")
            Dim gridName As XName = ns.GetName("GridFont")
            Dim htmViewerName As XName = ns.GetName("HtmViewer")

            ' Elements looks only at direct children of the root, which is where StoreSettings
            ' puts SoldeLioDefaultDTB and the flags below it.
            _SoldeLioDefaultDTB = StrUtilities.DNz(xml.Elements(dataName).Value, "AAA")
            ' Descendants is needed because Variable_Seperator is nested under SoldeLio, not
            ' under the root.
            _Variable_Seperator = StrUtilities.DNz(xml.Descendants(variableSeperatorName).Value, ",")
            _debugMode = StrUtilities.DNz(xml.Elements(debugName).Value, False)
            _isolatedStorageMode = xml.Elements(isolatedName).Value
            _Check_Integrity_On_Start = xml.Elements(checkIntegrityName).Value
            _Set_Highest_Post_Number_On_Start = xml.Elements(setDefaultPostNumber).Value
            _SQLDebugMode = xml.Elements(SQLDebugMode).Value
            _Always_Check_New_Template = StrUtilities.DNz(xml.Descendants(templateName).Value, True)
            _EnableDocLinkTracker = StrUtilities.DNz(xml.Descendants(EnableDocLinkTrackerName).Value, False)
            _Convert_Formula_To_Value = StrUtilities.DNz(xml.Descendants(convertFormula2ValueName).Value, True)
            _XLSX = StrUtilities.DNz(xml.Descendants(xlsxName).Value, False)
            _ShowWarning = StrUtilities.DNz(xml.Descendants(showWarningName).Value, True)

            ' Descendants matches the element named exactly "Language", not "DefaultLanguage", so
            ' the value comes from the Language element under UserInterface.
            _DefaultLanguage = StrUtilities.DNz(xml.Descendants(languageName).Value, "en")
            ' On a sequence, @mode returns the attribute of the first matching ActionBar element.
            _ActionBarMode = StrUtilities.DNz(xml.Descendants(ActionBarName).@mode, String.Empty)
            _ActionBarSize = StrUtilities.DNz(xml.Descendants(ActionBarName).@size, String.Empty)
            ' setting help file
            Help_File_Name = StrUtilities.DNz(xml.Descendants(helpName).@helpfile, "velvatixHelp")
            _Help_Size_Width = StrUtilities.DNz(xml.Descendants(helpName).@width, 0)
            _Help_Size_Height = StrUtilities.DNz(xml.Descendants(helpName).@height, 0)

            '-- Skin
            _Current_Skin_File = StrUtilities.DNz(xml.Descendants(skinName).@skinfile, String.Empty)
            _Current_Skin_Mode = StrUtilities.DNz(xml.Descendants(skinName).@mode, String.Empty)

            '-- Fonts
            TextBox = StrUtilities.DNz(xml.Descendants(textboxName).@font, String.Empty).toFont
            StatusText = StrUtilities.DNz(xml.Descendants(statusTextName).@font, String.Empty).toFont
            FunctionTree = StrUtilities.DNz(xml.Descendants(tvName).@font, String.Empty).toFont
            CaptionFont = StrUtilities.DNz(xml.Descendants(captionName).@font, String.Empty).toFont
            HeaderFont = StrUtilities.DNz(xml.Descendants(headerName).@font, String.Empty).toFont
            ' After the fonts, HTMViewer is also set through its property, which passes the value
            ' on to GridEXExporter.
            GridFont = StrUtilities.DNz(xml.Descendants(gridName).@font, String.Empty).toFont
            ' set export to default html viewer
            HTMViewer = StrUtilities.DNz(xml.Descendants(htmViewerName).Value, String.Empty)

            '-- reset logic: the one-time switches are stored as off, but stay on for this session
            Dim checkIntegrity As Boolean = _Check_Integrity_On_Start
            ' Worked example: the stored file has Check_Integrity_On_Start true and the other two
            ' false; all three are saved as false, then the in-memory integrity flag is set back
            ' to true, so it applies for this run only.
            Dim setHighestPostNumber As Boolean = _Set_Highest_Post_Number_On_Start
            Dim sqlDebug As Boolean = _SQLDebugMode
            ' Only when at least one switch is on is the file rewritten; otherwise nothing is
            ' saved here.
            If checkIntegrity OrElse setHighestPostNumber OrElse sqlDebug Then
                _Check_Integrity_On_Start = False
                _Set_Highest_Post_Number_On_Start = False
                _SQLDebugMode = False
                ' StoreSettings writes every other field exactly as just loaded, so only the three
                ' switches change in the stored file.
                StoreSettings()
            End If
            ' Restoring after the save keeps the switches active for the rest of this session
            ' while the stored copy is off.
            _Check_Integrity_On_Start = checkIntegrity
            _Set_Highest_Post_Number_On_Start = setHighestPostNumber
            _SQLDebugMode = sqlDebug
        Catch ex As Exception
            ' The Catch handles load, parse and conversion failures alike.
            TextLogger.Log(ex)
            ' Make sure bad settings are overwritten with 
            ' default values.
            Try
                ' Writing the current values replaces settings that could not be read, so the next
                ' start can parse them; a failure here is logged and not rethrown.
                StoreSettings()
            Catch ex1 As Exception
                TextLogger.Log(ex1)
            End Try
        End Try
    End Sub

    Public Shared Property Convert_VNI_To_Unicode() As Boolean
        Get
            Return _Convert_VNI_To_Unicode
        End Get

        Set(ByVal Value As Boolean)
            ' The equality test only avoids a redundant assignment; the line after it runs on
            ' every set.
            If Not _Convert_VNI_To_Unicode.Equals(Value) Then
                _Convert_VNI_To_Unicode = Value
            End If
            ' Setting the property is what keeps StrUtilities.ConvertVNI2Unicode in step with this
            ' field.
            StrUtilities.ConvertVNI2Unicode = _Convert_VNI_To_Unicode
        End Set
    End Property

    Public Shared Property Using_Unicode() As Boolean
        Get
            Return _Using_Unicode
        End Get

        Set(ByVal Value As Boolean)
            If Not _Using_Unicode.Equals(Value) Then
                _Using_Unicode = Value
            End If
            ' spcExtensions.UsingUnicode receives the value on every set, even when it is
            ' unchanged.
            spcExtensions.UsingUnicode = _Using_Unicode
        End Set
    End Property
    Public Shared Property LockRefRec() As Boolean
        Get
            Return _LockRefRec
        End Get

        Set(ByVal Value As Boolean)
            If Not _LockRefRec.Equals(Value) Then
                _LockRefRec = Value
            End If
            ' spcExtensions.LockRefRec is kept equal to the field on every set.
            spcExtensions.LockRefRec = _LockRefRec
        End Set
    End Property

    '--DocLinkTracker
    Shared _EnableDocLinkTracker As Boolean = False
    Public Shared Property EnableDocLinkTracker() As Boolean
        Get
            Return _EnableDocLinkTracker
        End Get

        Set(ByVal Value As Boolean)
            If Not _EnableDocLinkTracker.Equals(Value) Then
                _EnableDocLinkTracker = Value
            End If
            ' The flag is published through Csla LocalContext under "EnableDocLinkTracker"; the
            ' constructor assigns the field directly, so this happens only when the property is
            ' set.
            Csla.ApplicationContext.LocalContext("EnableDocLinkTracker") = _EnableDocLinkTracker
        End Set
    End Property

    ''' <summary>
    ''' No property is shown for these two; they are changed by field and saved under Behaviors.
    ''' </summary>
    Shared _Convert_Formula_To_Value As Boolean = True
    Shared _XLSX As Boolean = False

    ''' <summary>
    ''' The help size fields are strings, and both are written as attributes of the Help element.
    ''' </summary>
    Shared _Help_File_Name As String = String.Empty
    Public Shared _Help_Size_Width As String = String.Empty
    Public Shared _Help_Size_Height As String = String.Empty
    Public Shared Property Help_File_Name() As String
        Get
            Return _Help_File_Name
        End Get

        Set(ByVal Value As String)
            ' The value goes through StrUtilities.Nz with String.Empty before it is compared and
            ' stored.
            Value = StrUtilities.Nz(Value, String.Empty)
            If Not _Help_File_Name.Equals(Value) Then
                _Help_File_Name = Value
            End If
            Csla.ApplicationContext.LocalContext("HelpFile") = _Help_File_Name
        End Set
    End Property
    Shared _htmViewer As String = String.Empty
    Public Shared Property HTMViewer() As String
        Get
            Return _htmViewer
        End Get

        Set(ByVal Value As String)
            Value = StrUtilities.Nz(Value, String.Empty)
            If Not _htmViewer.Equals(Value) Then
                _htmViewer = Value
            End If
            ' The viewer choice is pushed to GridEXExporter on every set.
            GridEXExporter._Open_Html_With = _htmViewer
        End Set
    End Property

#End Region
#Region " Fonts "
    Shared _textBox As Font = Nothing
    Public Shared Property TextBox() As Font
        Get
            Return _textBox
        End Get
        Set(ByVal Value As Font)
            ' A Nothing field is always replaced; otherwise the LocalContext entry "TextBoxFont"
            ' is updated only when the font actually changes.
            If _textBox Is Nothing OrElse Not _textBox.Equals(Value) Then
                _textBox = Value
                Csla.ApplicationContext.LocalContext("TextBoxFont") = _textBox
            End If
        End Set

    End Property

    Shared _statusText As Font = Nothing
    Public Shared Property StatusText() As Font
        Get
            Return _statusText
        End Get
        Set(ByVal Value As Font)
            ' The remaining font setters only store the field and publish nothing elsewhere.
            If _statusText Is Nothing OrElse Not _statusText.Equals(Value) Then
                _statusText = Value

            End If

        End Set

    End Property

    Shared _functionTree As Font = Nothing
    Public Shared Property FunctionTree() As Font
        Get
            Return _functionTree
        End Get
        Set(ByVal Value As Font)
            If _functionTree Is Nothing OrElse Not _functionTree.Equals(Value) Then
                _functionTree = Value
            End If
        End Set

    End Property

    Shared _captionFont As Font = Nothing
    Public Shared Property CaptionFont() As Font
        Get
            Return _captionFont
        End Get
        Set(ByVal Value As Font)
            If _captionFont Is Nothing OrElse Not _captionFont.Equals(Value) Then
                _captionFont = Value
            End If
        End Set

    End Property

    Shared _headerFont As Font = Nothing
    Public Shared Property HeaderFont() As Font
        Get
            Return _headerFont
        End Get
        Set(ByVal Value As Font)
            If _headerFont Is Nothing OrElse Not _headerFont.Equals(Value) Then
                _headerFont = Value
            End If
        End Set

    End Property

    Shared _gridFont As Font = Nothing
    Public Shared Property GridFont() As Font
        Get
            Return _gridFont
        End Get
        Set(ByVal Value As Font)
            If _gridFont Is Nothing OrElse Not _gridFont.Equals(Value) Then
                _gridFont = Value
            End If
        End Set

    End Property
#End Region

#Region " Other function will be called for two functionality "
    Public Shared Sub Load_RF_Settings()
    End Sub
    ''' <summary>
    ''' StoreSettings calls this after saving the start-up settings.
    ''' </summary>
    Public Shared Sub Save_RF_Settings()
    End Sub
#End Region

End Class

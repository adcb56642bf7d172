' Applies the application's saved skin through one KryptonManager and one KryptonPalette, both
' created on first use and shared by all callers. LoadDefaultSkin reads the saved mode from
' SettingsProvider. For the custom mode it first imports the saved palette file, which applies the
' custom mode itself, and then applies the mode again. Set_Current_Skin turns a mode string into
' matching manager and palette modes, sets caption and header fonts from settings, and saves the
' mode back. Import_Skin resets the palette, fills it from a file and records that file; on any
' failure it logs a message instead of throwing.
Imports System.IO
Imports velvatix.Helper

Public Class Skin

    ''' <summary>
    ''' These fields stay Nothing until KryptonManager1 or KryptonPalette1 creates them, so other
    ''' code should call those functions rather than read the fields.
    ''' </summary>
    Shared _km As ComponentFactory.Krypton.Toolkit.KryptonManager
    Shared _pl As ComponentFactory.Krypton.Toolkit.KryptonPalette
    Public Shared Sub LoadDefaultSkin()
        ' For "MnuSkinCustom", Set_Current_Skin runs twice with the same mode. If the import
        ' fails, the custom mode is still applied to whatever the palette already holds.
        If SettingsProvider._Current_Skin_Mode = "MnuSkinCustom" Then Import_Skin(SettingsProvider._Current_Skin_File)
        Set_Current_Skin(SettingsProvider._Current_Skin_Mode)
    End Sub
    Public Shared Function KryptonManager1() As ComponentFactory.Krypton.Toolkit.KryptonManager
        ' The manager is built only once, with the shared palette as its global palette in Custom
        ' mode, before any skin mode replaces that mode.
        If _km Is Nothing Then
            _km = New ComponentFactory.Krypton.Toolkit.KryptonManager()

            _km.GlobalPalette = KryptonPalette1()
            _km.GlobalPaletteMode = ComponentFactory.Krypton.Toolkit.PaletteModeManager.Custom

        End If
        Return _km
    End Function
    Public Shared Function KryptonPalette1() As ComponentFactory.Krypton.Toolkit.KryptonPalette
        If (_pl Is Nothing) Then
            _pl = New ComponentFactory.Krypton.Toolkit.KryptonPalette()
        End If
        Return _pl
    End Function
    Private Shared Sub Set_Current_Skin(ByVal mode As String)
        ' A null or empty mode changes nothing: no palette mode, no fonts and no saved mode.
        If Not String.IsNullOrEmpty(mode) Then

            ' Each case sets both the manager's global mode and the palette's base mode. An
            ' unknown mode such as "MnuSkinFoo" falls to Office2007Blue, yet that same unknown
            ' string is still saved as the current mode.
            Select Case mode
                Case "mnuSkinSystem", "MnuSkinSystem"
                    KryptonManager1.GlobalPaletteMode = ComponentFactory.Krypton.Toolkit.PaletteModeManager.ProfessionalSystem
                    KryptonPalette1.BasePaletteMode = ComponentFactory.Krypton.Toolkit.PaletteMode.ProfessionalSystem
                Case "mnuSkinOffice2003", "MnuSkinOffice2003"
                    KryptonManager1.GlobalPaletteMode = ComponentFactory.Krypton.Toolkit.PaletteModeManager.ProfessionalOffice2003
                    KryptonPalette1.BasePaletteMode = ComponentFactory.Krypton.Toolkit.PaletteMode.ProfessionalOffice2003
                Case "mnuSkinVistaBlack", "MnuSkinVistaBlack"
                    KryptonManager1.GlobalPaletteMode = ComponentFactory.Krypton.Toolkit.PaletteModeManager.Office2007Black
                    KryptonPalette1.BasePaletteMode = ComponentFactory.Krypton.Toolkit.PaletteMode.Office2007Black
                Case "mnuSkinVistaGray", "MnuSkinVistaGray"
                    KryptonManager1.GlobalPaletteMode = ComponentFactory.Krypton.Toolkit.PaletteModeManager.Office2007Silver
                    KryptonPalette1.BasePaletteMode = ComponentFactory.Krypton.Toolkit.PaletteMode.Office2007Silver
                Case "mnuSkinSparkleBlue", "MnuSkinSparkleBlue"
                    KryptonManager1.GlobalPaletteMode = ComponentFactory.Krypton.Toolkit.PaletteModeManager.SparkleBlue
                    KryptonPalette1.BasePaletteMode = ComponentFactory.Krypton.Toolkit.PaletteMode.SparkleBlue
                Case "mnuSkinSparkleOrange", "MnuSkinSparkleOrange"
                    KryptonManager1.GlobalPaletteMode = ComponentFactory.Krypton.Toolkit.PaletteModeManager.SparkleOrange
                    KryptonPalette1.BasePaletteMode = ComponentFactory.Krypton.Toolkit.PaletteMode.SparkleOrange
                Case "mnuSkinSparklePurple", "MnuSkinSparklePurple"
                    KryptonManager1.GlobalPaletteMode = ComponentFactory.Krypton.Toolkit.PaletteModeManager.SparklePurple
                    KryptonPalette1.BasePaletteMode = ComponentFactory.Krypton.Toolkit.PaletteMode.SparklePurple
                Case "MnuSkinCustom" 'Link to imported skin file
                    KryptonManager1.GlobalPaletteMode = ComponentFactory.Krypton.Toolkit.PaletteModeManager.Custom
                    KryptonPalette1.BasePaletteMode = ComponentFactory.Krypton.Toolkit.PaletteMode.Custom
                    ' Only this case assigns the shared palette as GlobalPalette again, so the
                    ' imported palette is the one in use.
                    KryptonManager1.GlobalPalette = KryptonPalette1()
                Case Else
                    KryptonManager1.GlobalPaletteMode = ComponentFactory.Krypton.Toolkit.PaletteModeManager.Office2007Blue
                    KryptonPalette1.BasePaletteMode = ComponentFactory.Krypton.Toolkit.PaletteMode.Office2007Blue
            End Select

            'Set caption & header font style
            KryptonPalette1.LabelStyles.LabelNormalControl.StateCommon.ShortText.Font = SettingsProvider.CaptionFont
            KryptonPalette1.LabelStyles.LabelNormalPanel.StateCommon.ShortText.Font = SettingsProvider.CaptionFont
            KryptonPalette1.HeaderStyles.HeaderPrimary.StateCommon.Content.ShortText.Font = SettingsProvider.HeaderFont
            ' The mode is saved exactly as passed, not normalised, so the next LoadDefaultSkin
            ' repeats the same lookup.
            SettingsProvider._Current_Skin_Mode = mode

        End If
    End Sub
    Private Shared Sub Import_Skin(ByVal IFileName As String)
        Try
            ' The file name is saved and the custom mode applied only if the reset and Import both
            ' finish without throwing.
            KryptonPalette1.ResetToDefaults(True)
            KryptonPalette1.Import(IFileName)
            SettingsProvider._Current_Skin_File = IFileName
            Set_Current_Skin("MnuSkinCustom")
        Catch ex As Exception
            ' The exception is swallowed: the saved file name stays unchanged, and only a
            ' localized message is logged, without the exception's details.
            TextLogger.Log(SatResourceProxy.ResStr("SKIN_FAIL"))
        End Try
    End Sub

End Class

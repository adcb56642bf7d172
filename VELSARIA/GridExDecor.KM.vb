Partial Module GridExDecor
    ''' <summary>The add-in's Krypton manager, set at start-up.</summary>
    Public KM As ComponentFactory.Krypton.Toolkit.KryptonManager
End Module

Namespace Mail
    ''' <summary>Where a mail profile's messages go (MCD target F, S, or blank for the outbox).</summary>
    Public Enum TargetType
        Outbox
        SendImmediatelly
        Folder
    End Enum

    ''' <summary>What a mail profile attaches (MCD attachment type X, H, W, P, or none).</summary>
    Public Enum AttachementType
        NoAttch
        Excel
        Htm
        Word
        Pdf
    End Enum
End Namespace

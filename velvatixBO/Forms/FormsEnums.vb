Namespace Forms

    ''' <summary>The control a form cell is shown with (worked out from its notes and protection).</summary>
    Public Enum CtrlType
        NA
        TextBox
        TextBoxReadonly
        Label
        SystemLabel
        Combo
        CheckBox
        Button
        Progress
        Picture
        Radio
        LinkLabel
        Memo
        QueryLink
        Image
        Line
    End Enum

    ''' <summary>The kind of value a form cell holds (from its number format).</summary>
    Public Enum CellDataType
        Text
        Number
        [Date]
        SDate
        SPeriod
        STime
    End Enum

    ''' <summary>Horizontal placement of a cell's content; Inherit leaves the control's default.</summary>
    Public Enum HorizontalAlignment
        Inherit
        Near
        Center
        Far
    End Enum

    Public Enum TextHorizontalAlignment
        Left
        Center
        Right
    End Enum

    Public Enum ContentAligment
        TopLeft
        TopCenter
        TopRight
        MiddleLeft
        MiddleCenter
        MiddleRight
        BottomLeft
        BottomCenter
        BottomRight
    End Enum

End Namespace

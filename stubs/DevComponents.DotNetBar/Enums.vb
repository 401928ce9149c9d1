' Stand-in for DevComponents DotNetBar: the enumerations that the code uses.
Namespace DevComponents.DotNetBar

    ''' <summary>Corner forms of a border.</summary>
    Public Enum eCornerType
        Inherit = 0
        Square = 1
        Rounded = 2
        Diagonal = 3
    End Enum

    ''' <summary>Border line styles.</summary>
    Public Enum eStyleBorderType
        None = 0
        Solid = 1
        Dash = 2
        Dot = 3
        [Double] = 4
    End Enum

    ''' <summary>The answer of a task dialog; None (0) when no dialog was answered.</summary>
    Public Enum eTaskDialogResult
        None = 0
        Ok = 1
        Cancel = 2
        Yes = 3
        No = 4
        Retry = 5
        Close = 6
    End Enum
End Namespace

Namespace DevComponents.DotNetBar.Controls

    ''' <summary>Colours of a desktop alert. The code casts 5 (success), 9 (news) and 10 (error).</summary>
    Public Enum eDesktopAlertColor
        [Default] = 0
        Blue = 1
        Cyan = 2
        Teal = 3
        Orange = 4
        Green = 5
        Purple = 6
        DarkOrange = 7
        Gray = 8
        Magenta = 9
        Red = 10
    End Enum
End Namespace

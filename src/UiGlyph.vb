''' <summary>
''' Names the icon shapes that interface elements can display.
''' </summary>
Friend Enum UiGlyph
    None
    Files
    Shield
    Settings
    Eye
    Logs
    IdCard
    Plus
    Minus
    Trash
    Play
    StopSquare
    Folder
    Search
    Copy
    Download
    Info
    Checkmark
End Enum

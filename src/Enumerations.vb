''' <summary>
''' Scale reading states, and output formats whose values are stored in settings.
''' </summary>
Public Enum ScaleStatus As Integer

    Offline = 0
    Underflow = 1
    Overflow = 2
    Valid = 3

End Enum

Public Enum OutputFormat As Integer

    Standard = 0
    SingleLine = 1

End Enum

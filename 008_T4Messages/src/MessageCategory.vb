''' <summary>
''' Each value is a distinct bit, so categories combine with Or: Order Or Depth = 5.
''' </summary>
Public Enum MessageCategory
    None = 0 'cannot have 0 as value so None
    Order = 1
    Account = 2
    Depth = 4
    Misc = 8
End Enum

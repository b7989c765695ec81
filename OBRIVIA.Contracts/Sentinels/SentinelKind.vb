' Gives each of the three sentinel kinds a distinct negative Integer value, from -3 to -1.
Namespace Sentinels
    Friend Enum SentinelKind As Integer
        Missing = -3
        Empty = -2
        Invalid = -1
    End Enum
End Namespace

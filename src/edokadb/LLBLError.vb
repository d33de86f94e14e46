' Declares an error enumeration whose only value is AllOk.
Namespace edokadb
Public Enum LLBLError
AllOk
End Enum
End Namespace

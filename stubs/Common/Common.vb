' Stand-in for the maker's shared library Common (not served): only the members EDKB04 calls.
Namespace Common
    ''' <summary>Kind of a journal entry; its value is the log level the service logs it with.</summary>
    Public Enum JournalEntryType
        Info = 1
    End Enum
End Namespace

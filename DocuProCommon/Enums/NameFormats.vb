Namespace Enums
    ''' <summary>
    ''' How a full name string is laid out.
    ''' </summary>
    Public Enum NameFormats
        ''' <summary>"First Middle Last Suffix"</summary>
        FirstMiddleLast
        ''' <summary>"Last First Middle Suffix", with an optional comma after Last</summary>
        LastFirstMiddle
    End Enum
End Namespace

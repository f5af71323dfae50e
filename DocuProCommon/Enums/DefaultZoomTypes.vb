Namespace Enums
    Public Enum DefaultZoomTypes
        ''' <summary>
        ''' Implicit values run from 0 to 3 in declaration order, so reordering the members changes
        ''' them.
        ''' </summary>
        ImageViewer
        DocumentEntry
        Scanning
        Printing
    End Enum
End Namespace

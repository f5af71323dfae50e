Namespace Entities
    Public Class InstrumentGroupEntity
        ''' <summary>
        ''' Only an id and a name; InstrumentEntity holds a list of these.
        ''' </summary>
        Public Property InstrumentGroupId As Integer
        Public Property Name As String
    End Class
End Namespace

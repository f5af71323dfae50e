Namespace POCO.Lookups
    ''' <summary>
    ''' A state entry for a drop-down: a numeric value with its abbreviation, name and display text.
    ''' </summary>
    Public Class StateDropDownItem
        Public Property Value As Integer
        Public Property Abbreviation As String
        Public Property Name As String
        Public Property Display As String
    End Class
End Namespace

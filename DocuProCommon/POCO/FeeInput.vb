Namespace POCO
    ''' <summary>
    ''' A value entered for a receipt item (pages, names, ...), named in fee item formulas by its one-letter code.
    ''' </summary>
    Public Class FeeInput
        Public Property FeeInputId As Integer
        Public Property Code As String
        Public Property Name As String
        Public Property CustomFieldId As Integer?
    End Class
End Namespace

Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO.Lookups

''' <summary>Torrens (registered land) certificates and their types.</summary>
Partial Public Class TorrensCertificateProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Certificates "
    ''' <summary>
    ''' The entity is added as given and saved at once. After SaveChanges, EF fills in its generated
    ''' key.
    ''' </summary>
    Public Sub AddTorrensCertificateEntity(certificateToAdd As TorrensCertificateEntity)
        Using context = CreateContext()
            context.TorrensCertificates.Add(certificateToAdd)
            context.SaveChanges()
        End Using
    End Sub

    Public Function GetCertificateID(certificateNumber As String) As Integer
        ' A Nothing number is treated as empty, and surrounding spaces are dropped before the
        ' exact match.
        Dim number As String = If(certificateNumber, String.Empty).Trim()
        Using context = CreateContext()
            ' FirstOrDefault over an integer id gives 0 when no certificate has that number.
            Return context.TorrensCertificates.Where(Function(c) c.CertificateNumber = number).Select(Function(c) c.TorrensCertificateId).FirstOrDefault()
        End Using
    End Function

    Public Function GetCertificateTypesForSelection(criteria As TorrensCertificateLookupItemCriteria) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Dim items = context.TorrensCertificateTypes.OrderBy(Function(t) t.Name).Select(Function(t) New StandardComboBoxItem(t.TorrensCertificateTypeId, t.Name)).ToList()
            ' The optional blank entry has value 0, and its text defaults to empty.
            If criteria.IncludeBlankEntry Then items.Insert(0, New StandardComboBoxItem(0, If(criteria.InitialEntryText, String.Empty)))
            Return items
        End Using
    End Function

    Public Function GetCertificateInternalTypeForCertificateType(certificateTypeId As Integer) As TorrensCertificateInternalTypes
        Using context = CreateContext()
            ' An unknown type id yields the enum's zero value rather than an error.
            Return CType(context.TorrensCertificateTypes.Where(Function(t) t.TorrensCertificateTypeId = certificateTypeId).Select(Function(t) t.InternalType).FirstOrDefault(), TorrensCertificateInternalTypes)
        End Using
    End Function

    Public Function GetAutoDocumentIndexingOption() As Boolean
        ' Reads the "torrens_auto_doc_indexing" option through UtilitiesProcessor.
        Return New UtilitiesProcessor(ConnectionString).GetBooleanOption(New OptionCriteria("torrens_auto_doc_indexing"))
    End Function
#End Region
End Class

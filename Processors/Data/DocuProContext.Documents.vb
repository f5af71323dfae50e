Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports Microsoft.EntityFrameworkCore

Namespace Data
Partial Public Class DocuProContext
#Region " Document Sets "
    Public Property Documents As DbSet(Of DocumentEntity)
    Public Property DocumentInstruments As DbSet(Of DocumentInstrumentEntity)
    Public Property RelatedDocuments As DbSet(Of RelatedDocumentEntity)
    Public Property Images As DbSet(Of ImageEntity)
    Public Property ImageTypes As DbSet(Of ImageTypeEntity)
    Public Property BookTypes As DbSet(Of BookType)
    Public Property Sources As DbSet(Of DocumentSource)
    Public Property ReturnMethods As DbSet(Of DocumentReturnMethod)
    Public Property AssessorNumbers As DbSet(Of AssessorNumber)
    Public Property DocumentClasses As DbSet(Of DocumentClass)
#End Region
#Region " Document Mapping "
    Private Sub _ConfigureDocuments(modelBuilder As ModelBuilder)
        ' Entity types whose names end in Entity need their keys named, because the convention
        ' would expect DocumentEntityId and the like.
        modelBuilder.Entity(Of DocumentEntity)().HasKey(Function(x) x.DocumentId)
        ' The instruments of a document are loaded on request, not through a relationship.
        modelBuilder.Entity(Of DocumentEntity)().Ignore(Function(x) x.DocumentInstruments)
        modelBuilder.Entity(Of DocumentInstrumentEntity)().HasKey(Function(x) x.DocumentInstrumentId)
        ' Instrument is not mapped, so it is never read from or saved to the instruments table.
        modelBuilder.Entity(Of DocumentInstrumentEntity)().Ignore(Function(x) x.Instrument)
        modelBuilder.Entity(Of RelatedDocumentEntity)().HasKey(Function(x) x.RelatedDocumentId)
        modelBuilder.Entity(Of ImageEntity)().HasKey(Function(x) x.ImageId)
        modelBuilder.Entity(Of ImageTypeEntity)().HasKey(Function(x) x.ImageTypeId)
        ' The convention would expect DocumentSourceId and DocumentReturnMethodId, so SourceId and
        ' ReturnMethodId are named here. These are the ids that CustomerProcessor checks before a
        ' delete.
        modelBuilder.Entity(Of DocumentSource)().HasKey(Function(x) x.SourceId)
        modelBuilder.Entity(Of DocumentReturnMethod)().HasKey(Function(x) x.ReturnMethodId)
    End Sub
#End Region
End Class
End Namespace

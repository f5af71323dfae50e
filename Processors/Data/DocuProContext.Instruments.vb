Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports Microsoft.EntityFrameworkCore

Namespace Data
Partial Public Class DocuProContext
#Region " Sets "
    Public Property Instruments As DbSet(Of InstrumentEntity)
    Public Property InstrumentGroups As DbSet(Of InstrumentGroupEntity)
    Public Property InstrumentForms As DbSet(Of InstrumentForm)
    Public Property WorkflowSchemas As DbSet(Of WorkflowSchemaEntity)
    Public Property WorkflowTasks As DbSet(Of WorkflowTask)
    Public Property WorkflowTaskUsers As DbSet(Of WorkflowTaskUser)
    Public Property WorkflowTaskOptions As DbSet(Of WorkflowTaskOption)
    Public Property DocumentWorkflowStates As DbSet(Of DocumentWorkflowState)
    Public Property AutoIndexConfidences As DbSet(Of AutoIndexConfidence)
#End Region
#Region " Area Hooks "
    Private Sub _ConfigureInstruments(modelBuilder As ModelBuilder)
        ' The keys are named here because InstrumentId and InstrumentGroupId do not follow EF's
        ' key convention of Id or the type name plus Id, which for these types would be
        ' InstrumentEntityId and InstrumentGroupEntityId.
        modelBuilder.Entity(Of InstrumentEntity)().HasKey(Function(x) x.InstrumentId)
        modelBuilder.Entity(Of InstrumentGroupEntity)().HasKey(Function(x) x.InstrumentGroupId)
        ' Many-to-many through the join table instrument_group_instruments. Its rows are a
        ' Dictionary property bag, so no join class exists. Both foreign key columns are named
        ' here, and a group has no navigation back to its instruments.
        modelBuilder.Entity(Of InstrumentEntity)().HasMany(Function(x) x.InstrumentGroups).WithMany().
            UsingEntity(Of Dictionary(Of String, Object))("instrument_group_instruments",
                Function(r) r.HasOne(Of InstrumentGroupEntity)().WithMany().HasForeignKey("instrument_group_id"),
                Function(l) l.HasOne(Of InstrumentEntity)().WithMany().HasForeignKey("instrument_id"))
        modelBuilder.Entity(Of WorkflowSchemaEntity)().HasKey(Function(x) x.WorkflowSchemaId)
        ' WorkflowTaskUser has no id of its own, so the task and user pair is the key and a user
        ' can be listed once per task. The option key on the next line works the same way, with
        ' one value per OptionKey per task.
        modelBuilder.Entity(Of WorkflowTaskUser)().HasKey(Function(x) New With {x.WorkflowTaskId, x.UserId})
        modelBuilder.Entity(Of WorkflowTaskOption)().HasKey(Function(x) New With {x.WorkflowTaskId, x.OptionKey})
        ' DocumentId alone is the key, so each document has at most one workflow state row.
        modelBuilder.Entity(Of DocumentWorkflowState)().HasKey(Function(x) x.DocumentId)
    End Sub
#End Region
End Class
End Namespace

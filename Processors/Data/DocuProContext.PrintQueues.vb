Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports Microsoft.EntityFrameworkCore

Namespace Data
Partial Public Class DocuProContext
#Region " Print Queue And Dashboard Sets "
    ''' <summary>
    ''' These sets map to the tables print_queues and print_queue_items. DocumentProcessor queries
    ''' those tables by name in raw SQL, so renaming the sets breaks those queries.
    ''' </summary>
    Public Property PrintQueues As DbSet(Of PrintQueueEntity)
    Public Property PrintQueueItems As DbSet(Of PrintQueueItemEntity)
    Public Property Dashboards As DbSet(Of DashboardEntity)
    Public Property WidgetCategories As DbSet(Of WidgetCategory)
    Public Property Widgets As DbSet(Of WidgetEntity)
    Public Property UserDashboardWidgets As DbSet(Of UserDashboardWidgetEntity)
#End Region
#Region " Print Queue And Dashboard Mapping "
    Private Sub _ConfigurePrintQueues(modelBuilder As ModelBuilder)
        modelBuilder.Entity(Of PrintQueueEntity)().HasKey(Function(x) x.PrintQueueId)
        ' A queue owns many items through each item's PrintQueueId. WithOne() with no argument
        ' means an item has no navigation back to its queue.
        modelBuilder.Entity(Of PrintQueueEntity)().HasMany(Function(x) x.Items).WithOne().HasForeignKey(Function(x) x.PrintQueueId)
        modelBuilder.Entity(Of PrintQueueItemEntity)().HasKey(Function(x) x.PrintQueueItemId)
        modelBuilder.Entity(Of DashboardEntity)().HasKey(Function(x) x.DashboardId)
        ' The same one-way pattern ties a category's Widgets to their WidgetCategoryId.
        modelBuilder.Entity(Of WidgetCategory)().HasMany(Function(x) x.Widgets).WithOne().HasForeignKey(Function(x) x.WidgetCategoryId)
        modelBuilder.Entity(Of WidgetEntity)().HasKey(Function(x) x.WidgetId)
        modelBuilder.Entity(Of UserDashboardWidgetEntity)().HasKey(Function(x) x.UserDashboardWidgetId)
    End Sub
#End Region
End Class
End Namespace

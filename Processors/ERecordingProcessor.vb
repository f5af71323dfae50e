Imports System.IO
Imports System.ServiceModel
Imports DocuProCommon.Arguments
Imports DocuProCommon.Core
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports Processors.Data

''' <summary>
''' eRecording: the vendors that send packages, the reasons packages are rejected, the packages
''' themselves, and their G2G submission and archive folders.
''' </summary>
Partial Public Class ERecordingProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Private Class Members "
    ' Package statuses (e_packages.status_id); new and pending packages still wait for work.
    Private Const _statusNew As Integer = 1
    Private Const _statusPending As Integer = 2
#End Region
#Region " Vendors "
    Public Function SaveEVendor(vendor As EVendor, doValidation As Boolean) As List(Of ValidationItem)
        Dim items As New List(Of ValidationItem)
        Using context = CreateContext()
            If doValidation Then
                If String.IsNullOrWhiteSpace(vendor.Code) Then items.Add(New ValidationItem(NameOf(vendor.Code), "The vendor code is required."))
                If String.IsNullOrWhiteSpace(vendor.Name) Then items.Add(New ValidationItem(NameOf(vendor.Name), "The vendor name is required."))
                Dim code As String = If(vendor.Code, String.Empty).Trim().ToUpper()
                Dim vendorId As Integer = vendor.EVendorId
                If context.EVendors.Any(Function(v) v.Code.ToUpper() = code AndAlso v.EVendorId <> vendorId) Then
                    items.Add(New ValidationItem(NameOf(vendor.Code), $"The vendor code {vendor.Code} is taken."))
                End If
                If items.Count > 0 Then Return items
            End If
            vendor.Code = vendor.Code?.Trim()
            If vendor.EVendorId = 0 Then context.EVendors.Add(vendor) Else context.EVendors.Update(vendor)
            context.SaveChanges()
        End Using
        Return items
    End Function

    ''' <summary>Refused while any package names the vendor.</summary>
    Public Function DeleteEVendor(eVendorId As Integer) As List(Of ValidationItem)
        Dim items As New List(Of ValidationItem)
        Using context = CreateContext()
            If context.EPackages.Any(Function(p) p.EVendorId = eVendorId) Then
                items.Add(New ValidationItem("EVendorId", "The vendor has packages and can't be deleted."))
                Return items
            End If
            Dim vendor = context.EVendors.Find(eVendorId)
            If vendor IsNot Nothing Then
                context.EVendors.Remove(vendor)
                context.SaveChanges()
            End If
        End Using
        Return items
    End Function

    Public Function GetEVendorList() As List(Of EVendor)
        Using context = CreateContext()
            Return context.EVendors.OrderBy(Function(v) v.Name).ToList()
        End Using
    End Function

    Public Function GetEVendorName(vendorCode As String) As String
        Using context = CreateContext()
            Return If(context.EVendors.Where(Function(v) v.Code = vendorCode).Select(Function(v) v.Name).FirstOrDefault(), String.Empty)
        End Using
    End Function

    Public Function IsEVendorCodeValid(vendorCode As String) As Boolean
        Using context = CreateContext()
            Return context.EVendors.Any(Function(v) v.Code = vendorCode)
        End Using
    End Function

    ''' <summary>The known vendors that the office may set up, code and name.</summary>
    Public Function GetStandardEVendorList() As List(Of StringValueComboBoxItem)
        Using context = CreateContext()
            Return context.StandardEVendors.OrderBy(Function(v) v.Name).
                Select(Function(v) New StringValueComboBoxItem With {.Value = v.Code, .Display = v.Name}).ToList()
        End Using
    End Function
#End Region
#Region " Rejection Reasons "
    Public Function SaveERejectionReason(reason As ERejectionReason, doValidation As Boolean) As List(Of ValidationItem)
        Dim items As New List(Of ValidationItem)
        If doValidation AndAlso String.IsNullOrWhiteSpace(reason.Reason) Then
            items.Add(New ValidationItem(NameOf(reason.Reason), "The rejection reason is required."))
            Return items
        End If
        Using context = CreateContext()
            If reason.ERejectionReasonId = 0 Then context.ERejectionReasons.Add(reason) Else context.ERejectionReasons.Update(reason)
            context.SaveChanges()
        End Using
        Return items
    End Function

    ''' <summary>A reason that a rejection names is made inactive instead of deleted.</summary>
    Public Function DeleteERejectionReason(eRejectionReasonId As Integer) As DeleteModelThatCanBeMadeInactiveResult
        Using context = CreateContext()
            Dim reason = context.ERejectionReasons.Find(eRejectionReasonId)
            If reason Is Nothing Then Return New DeleteModelThatCanBeMadeInactiveResult With {.Message = "The rejection reason does not exist."}
            Dim result As New DeleteModelThatCanBeMadeInactiveResult
            If context.EPackageRejections.Any(Function(r) r.ERejectionReasonId = eRejectionReasonId) Then
                reason.Active = False
                result.MadeInactive = True
                result.Message = "The rejection reason is in use, so it was made inactive."
            Else
                context.ERejectionReasons.Remove(reason)
                result.Deleted = True
            End If
            context.SaveChanges()
            Return result
        End Using
    End Function

    Public Function GetERejectionReasons(criteria As ERejectionReasonCriteria) As List(Of ERejectionReason)
        Dim includeInactive As Boolean = criteria IsNot Nothing AndAlso criteria.IncludeInactive
        Using context = CreateContext()
            Return context.ERejectionReasons.Where(Function(r) includeInactive OrElse r.Active).OrderBy(Function(r) r.Reason).ToList()
        End Using
    End Function
#End Region
#Region " Packages "
    Public Sub AddEPackageRejection(eRejection As EPackageRejectionEntity)
        If eRejection.RejectionDate = DateTime.MinValue Then eRejection.RejectionDate = Now
        Using context = CreateContext()
            context.EPackageRejections.Add(eRejection)
            context.SaveChanges()
        End Using
    End Sub

    ''' <summary>Rejections of the prior package and of the packages it in turn resubmitted.</summary>
    Public Function GetRejectionCount(priorPackageNumber As String) As Integer
        Using context = CreateContext()
            Dim packageIds = _GetPackageChain(context, priorPackageNumber).Select(Function(p) p.EPackageId).ToList()
            Return context.EPackageRejections.Count(Function(r) packageIds.Contains(r.EPackageId))
        End Using
    End Function

    ''' <summary>The prior package and its own priors, newest first, each with its latest rejection.</summary>
    Public Function GetPriorPackageListing(priorPackageNumber As String) As List(Of PriorPackage)
        Using context = CreateContext()
            Dim listing As New List(Of PriorPackage)
            For Each package In _GetPackageChain(context, priorPackageNumber).OrderByDescending(Function(p) p.ReceivedDate)
                Dim item As New PriorPackage With {.EPackageId = package.EPackageId, .PackageNumber = package.PackageNumber, .ReceivedDate = package.ReceivedDate}
                Dim rejection = _GetLatestRejection(context, package.EPackageId)
                If rejection IsNot Nothing Then
                    item.RejectionDate = rejection.RejectionDate
                    item.RejectionReason = context.ERejectionReasons.Where(Function(r) r.ERejectionReasonId = rejection.ERejectionReasonId).Select(Function(r) r.Reason).FirstOrDefault()
                    item.RejectedBy = _GetUserName(context, rejection.RejectedByUserId)
                End If
                listing.Add(item)
            Next
            Return listing
        End Using
    End Function

    ''' <summary>Who made the package's latest rejection; empty when it has none.</summary>
    Public Function GetRejectedByUser(ePackageId As Integer) As String
        Using context = CreateContext()
            Dim rejection = _GetLatestRejection(context, ePackageId)
            Return If(rejection Is Nothing, String.Empty, _GetUserName(context, rejection.RejectedByUserId))
        End Using
    End Function

    Public Sub UpdatePackageStatus(ePackageId As Integer, statusId As Integer)
        Using context = CreateContext()
            Dim package = context.EPackages.Find(ePackageId)
            If package Is Nothing Then Throw New ArgumentException($"No package has the id {ePackageId}.", NameOf(ePackageId))
            package.StatusId = statusId
            context.SaveChanges()
        End Using
    End Sub

    ''' <summary>Deletes the page rows and their files of the packages with that number; new packages are skipped when asked.</summary>
    Public Sub RemovePackageImages(ePackageNumber As String, ignoreNewPackages As Boolean)
        Using context = CreateContext()
            Dim packageIds = context.EPackages.Where(Function(p) p.PackageNumber = ePackageNumber AndAlso Not (ignoreNewPackages AndAlso p.StatusId = _statusNew)).
                Select(Function(p) p.EPackageId).ToList()
            Dim images = context.EPackageImages.Where(Function(i) packageIds.Contains(i.EPackageId)).ToList()
            For Each image In images
                If Not String.IsNullOrWhiteSpace(image.FilePath) AndAlso File.Exists(image.FilePath) Then File.Delete(image.FilePath)
            Next
            context.EPackageImages.RemoveRange(images)
            context.SaveChanges()
        End Using
    End Sub

    ''' <summary>The page numbers the office added to a package document, comma separated.</summary>
    Public Function GetUserAddedPagesForDocument(packageNumber As String, documentSequence As Integer, imageType As eRecordingImageTypes, eVendorId As Integer) As String
        Dim type As Integer = imageType
        Using context = CreateContext()
            Dim pages = (From image In context.EPackageImages
                         Join package In context.EPackages On image.EPackageId Equals package.EPackageId
                         Where package.PackageNumber = packageNumber AndAlso package.EVendorId = eVendorId AndAlso image.DocumentSequence = documentSequence AndAlso
                             image.ImageType = type AndAlso image.UserAdded
                         Select image.PageNumber).Distinct().OrderBy(Function(p) p).ToList()
            Return String.Join(",", pages)
        End Using
    End Function

    ''' <summary>Packages at the workflow task that are still new or pending.</summary>
    Public Function GetPendingTaskCount(workflowTaskId As Integer) As Integer
        Using context = CreateContext()
            Return context.EPackages.Count(Function(p) p.WorkflowTaskId = workflowTaskId AndAlso (p.StatusId = _statusNew OrElse p.StatusId = _statusPending))
        End Using
    End Function
#End Region
#Region " G2G Files "
    ''' <summary>
    ''' Each package folder, oldest first: its PRIA XML and the G4 images already archived for it go
    ''' to the endpoint; the answer is written as "(package)_response.xml" in the response folder and
    ''' the package's remaining files move into its archive folder. A package whose call fails stays
    ''' where it is, for the next run.
    ''' </summary>
    Public Sub ProcessG2GERecordingPackages(args As SubmitG2GPriaPackageArgs)
        Directory.CreateDirectory(args.ResponseFolder)
        Dim factory As New ChannelFactory(Of IG2GEndpoint)(args.Binding, args.EndpointAddress)
        Try
            Dim endpoint As IG2GEndpoint = factory.CreateChannel()
            For Each packageDirectory In New DirectoryInfo(args.SubmissionFolder).GetDirectories().OrderBy(Function(d) d.CreationTime)
                Dim archiveFolder As String = Path.Combine(args.ArchiveFolder, packageDirectory.Name)
                Dim xmlFile = packageDirectory.GetFiles("*.xml").OrderBy(Function(f) f.Name).FirstOrDefault()
                Dim packageXml As String = If(xmlFile Is Nothing, String.Empty, File.ReadAllText(xmlFile.FullName))
                Dim imageFiles As String() = If(Directory.Exists(archiveFolder), Directory.GetFiles(archiveFolder, "*.tif*").Order().ToArray(), Array.Empty(Of String)())
                Dim answer As String = endpoint.SubmitPackage(packageDirectory.Name, packageXml,
                    imageFiles.Select(Function(f) Path.GetFileName(f)).ToArray(), imageFiles.Select(Function(f) File.ReadAllBytes(f)).ToArray())
                File.WriteAllText(Path.Combine(args.ResponseFolder, packageDirectory.Name & "_response.xml"), answer)
                _ArchivePackage(packageDirectory, archiveFolder)
            Next
            DirectCast(endpoint, ICommunicationObject).Close()
            factory.Close()
        Catch
            factory.Abort()
            Throw
        End Try
    End Sub

    ''' <summary>Copies the document's image files into the response folder as (vendor)_(instrument)_(page).</summary>
    Public Sub WriteG2GImagesToResponseFolder(images As List(Of ImageInfo), resourcePath As String, eRecordingResponseFolder As String, instrumentCode As String, vendorCode As String)
        Directory.CreateDirectory(eRecordingResponseFolder)
        For Each image In images.OrderBy(Function(i) i.PageNumber)
            Dim source As String = Path.Combine(resourcePath, image.FilePath)
            File.Copy(source, Path.Combine(eRecordingResponseFolder, $"{vendorCode}_{instrumentCode}_{image.PageNumber:D4}{Path.GetExtension(source)}"), True)
        Next
    End Sub

    ''' <summary>Deletes the files last written more than that many days ago from both folders and their subfolders.</summary>
    Public Sub CleanupG2GERecordingArchiveFiles(daysToKeepFiles As Integer, archivedSubmissionFolder As String, responseFolder As String)
        Dim cutoff As DateTime = Now.AddDays(-daysToKeepFiles)
        For Each folder In {archivedSubmissionFolder, responseFolder}.Where(Function(f) Directory.Exists(f))
            For Each fileInfo In New DirectoryInfo(folder).GetFiles("*", SearchOption.AllDirectories).Where(Function(f) f.LastWriteTime < cutoff)
                fileInfo.Delete()
            Next
        Next
    End Sub
#End Region
#Region " Private Methods "
    ''' <summary>The package with that number, the package it resubmitted, and so on back.</summary>
    Private Function _GetPackageChain(context As DocuProContext, packageNumber As String) As List(Of EPackage)
        Dim chain As New List(Of EPackage)
        Dim seen As New HashSet(Of String)
        Dim number As String = packageNumber
        While Not String.IsNullOrWhiteSpace(number) AndAlso seen.Add(number)
            Dim current As String = number
            Dim packages = context.EPackages.Where(Function(p) p.PackageNumber = current).ToList()
            chain.AddRange(packages)
            number = packages.Select(Function(p) p.PriorPackageNumber).FirstOrDefault(Function(n) Not String.IsNullOrWhiteSpace(n))
        End While
        Return chain
    End Function

    Private Function _GetLatestRejection(context As DocuProContext, ePackageId As Integer) As EPackageRejectionEntity
        Return context.EPackageRejections.Where(Function(r) r.EPackageId = ePackageId).
            OrderByDescending(Function(r) r.RejectionDate).ThenByDescending(Function(r) r.EPackageRejectionId).FirstOrDefault()
    End Function

    Private Function _GetUserName(context As DocuProContext, userId As Integer) As String
        Dim user = context.Users.Find(userId)
        If user Is Nothing Then Return String.Empty
        Return If(String.IsNullOrWhiteSpace(user.FullName), user.UserName, user.FullName)
    End Function

    ''' <summary>Moves what is left of a package into its archive folder, numbering a clashing name.</summary>
    Private Sub _ArchivePackage(packageDirectory As DirectoryInfo, archiveFolder As String)
        Directory.CreateDirectory(archiveFolder)
        For Each fileInfo In packageDirectory.GetFiles()
            Dim target As String = Path.Combine(archiveFolder, fileInfo.Name)
            Dim counter As Integer = 1
            While File.Exists(target)
                target = Path.Combine(archiveFolder, $"{Path.GetFileNameWithoutExtension(fileInfo.Name)}_{counter}{fileInfo.Extension}")
                counter += 1
            End While
            fileInfo.MoveTo(target)
        Next
        packageDirectory.Delete(True)
    End Sub
#End Region
End Class

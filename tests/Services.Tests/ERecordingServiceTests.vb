Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.ServiceModel
Imports BitMiracle.LibTiff.Classic
Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports G2GEndpoint
Imports Processors.Data
Imports Xunit

Public Class ERecordingServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture
    Private ReadOnly _service As ERecordingService
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "erec_" & Guid.NewGuid().ToString("N"))

    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New ERecordingService(db.ConnectionString)
    End Sub

    Private Function _AddVendor(code As String) As EVendor
        Dim vendor As New EVendor With {.Code = code, .Name = code & " Vendor"}
        Assert.Empty(_service.SaveEVendor(vendor, True))
        Return vendor
    End Function

    Private Function _AddPackage(number As String, vendorId As Integer, Optional prior As String = Nothing, Optional status As Integer = 1, Optional taskId As Integer? = Nothing) As EPackage
        Using context = _db.CreateContext()
            Dim package As New EPackage With {.PackageNumber = number, .PriorPackageNumber = prior, .EVendorId = vendorId, .StatusId = status, .WorkflowTaskId = taskId, .ReceivedDate = Now}
            context.EPackages.Add(package)
            context.SaveChanges()
            Return package
        End Using
    End Function

    <Fact>
    Public Sub Vendors_SaveValidateListDelete()
        Dim vendor = _AddVendor("V1")
        Dim problems = _service.SaveEVendor(New EVendor With {.Code = "v1", .Name = ""}, True)
        Assert.Equal({"Code", "Name"}, problems.Select(Function(p) p.PropertyName).OrderBy(Function(p) p))
        Assert.Contains(_service.GetEVendorList(), Function(v) v.Code = "V1")
        Assert.Equal("V1 Vendor", _service.GetEVendorName("V1"))
        Assert.True(_service.IsEVendorCodeValid("V1"))
        Assert.False(_service.IsEVendorCodeValid("NONE"))
        Assert.Contains(_service.GetStandardEVendorList(), Function(i) i.Value = "SIMP")
        _AddPackage("VP-1", vendor.EVendorId)
        Assert.Single(_service.DeleteEVendor(vendor.EVendorId))
        Dim unused = _AddVendor("V2")
        Assert.Empty(_service.DeleteEVendor(unused.EVendorId))
        Assert.False(_service.IsEVendorCodeValid("V2"))
    End Sub

    <Fact>
    Public Sub RejectionReasons_SaveListDeleteOrMakeInactive()
        Assert.Single(_service.SaveERejectionReason(New ERejectionReason With {.Reason = " "}, True))
        Dim used As New ERejectionReason With {.Reason = "Illegible"}
        Dim unused As New ERejectionReason With {.Reason = "Wrong county"}
        _service.SaveERejectionReason(used, True)
        _service.SaveERejectionReason(unused, True)
        Dim package = _AddPackage("RR-1", _AddVendor("RR").EVendorId)
        _service.AddEPackageRejection(New EPackageRejectionEntity With {.EPackageId = package.EPackageId, .ERejectionReasonId = used.ERejectionReasonId, .RejectedByUserId = 1})
        Assert.True(_service.DeleteERejectionReason(used.ERejectionReasonId).MadeInactive)
        Assert.True(_service.DeleteERejectionReason(unused.ERejectionReasonId).Deleted)
        Assert.DoesNotContain(_service.GetERejectionReasons(New ERejectionReasonCriteria()), Function(r) r.Reason = "Illegible")
        Assert.Contains(_service.GetERejectionReasons(New ERejectionReasonCriteria With {.IncludeInactive = True}), Function(r) r.Reason = "Illegible" AndAlso Not r.Active)
    End Sub

    <Fact>
    Public Sub Packages_RejectionsChainStatusImagesAndTasks()
        Dim vendor = _AddVendor("PK")
        Dim reason As New ERejectionReason With {.Reason = "Missing page"}
        _service.SaveERejectionReason(reason, True)
        Dim first = _AddPackage("P-1", vendor.EVendorId)
        Dim second = _AddPackage("P-2", vendor.EVendorId, "P-1")
        Dim third = _AddPackage("P-3", vendor.EVendorId, "P-2", taskId:=7)
        For Each package In {first, second}
            _service.AddEPackageRejection(New EPackageRejectionEntity With {.EPackageId = package.EPackageId, .ERejectionReasonId = reason.ERejectionReasonId, .RejectedByUserId = 1})
        Next
        Assert.Equal(2, _service.GetRejectionCount("P-2"))
        Dim listing = _service.GetPriorPackageListing("P-2")
        Assert.Equal({"P-2", "P-1"}, listing.Select(Function(p) p.PackageNumber))
        Assert.All(listing, Sub(p) Assert.Equal("Missing page", p.RejectionReason))
        Assert.Equal("Administrator", _service.GetRejectedByUser(first.EPackageId))
        Assert.Equal("", _service.GetRejectedByUser(third.EPackageId))
        Assert.Equal(1, _service.GetPendingTaskCount(7))
        _service.UpdatePackageStatus(third.EPackageId, 3)
        Assert.Equal(0, _service.GetPendingTaskCount(7))
        Directory.CreateDirectory(_folder)
        Dim pageFile = Path.Combine(_folder, "p3.tif")
        File.WriteAllText(pageFile, "x")
        Using context = _db.CreateContext()
            context.EPackageImages.AddRange(
                New EPackageImage With {.EPackageId = third.EPackageId, .DocumentSequence = 1, .PageNumber = 1, .ImageType = 1},
                New EPackageImage With {.EPackageId = third.EPackageId, .DocumentSequence = 1, .PageNumber = 3, .ImageType = 1, .UserAdded = True, .FilePath = pageFile},
                New EPackageImage With {.EPackageId = third.EPackageId, .DocumentSequence = 1, .PageNumber = 2, .ImageType = 1, .UserAdded = True})
            context.SaveChanges()
        End Using
        Assert.Equal("2,3", _service.GetUserAddedPagesForDocument("P-3", 1, eRecordingImageTypes.Original, vendor.EVendorId))
        Assert.Equal("", _service.GetUserAddedPagesForDocument("P-3", 1, eRecordingImageTypes.Recorded, vendor.EVendorId))
        _service.UpdatePackageStatus(third.EPackageId, 1)
        _service.RemovePackageImages("P-3", True)
        Assert.Equal("2,3", _service.GetUserAddedPagesForDocument("P-3", 1, eRecordingImageTypes.Original, vendor.EVendorId))
        _service.RemovePackageImages("P-3", False)
        Assert.Equal("", _service.GetUserAddedPagesForDocument("P-3", 1, eRecordingImageTypes.Original, vendor.EVendorId))
        Assert.False(File.Exists(pageFile))
    End Sub

    <Fact>
    Public Sub G2G_PackagesConvertedSubmittedAnsweredAndArchived()
        Dim submission = Path.Combine(_folder, "in"), archive = Path.Combine(_folder, "archive"), response = Path.Combine(_folder, "out")
        For Each package In {"pkgA", "pkgB"}
            Directory.CreateDirectory(Path.Combine(submission, package))
            ' The service moves the G4 images into the package's archive folder without making it.
            Directory.CreateDirectory(Path.Combine(archive, package))
            _WriteGrayTiff(Path.Combine(submission, package, "page1.tif"))
        Next
        File.WriteAllText(Path.Combine(submission, "pkgA", "pkgA.xml"), "<PRIA_DOCUMENT/>")
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Using stub As New G2GStubServer($"http://127.0.0.1:{port}/g2g/")
            _service.ProcessG2GERecordingPackages(New SubmitG2GPriaPackageArgs With {.SubmissionFolder = submission, .ArchiveFolder = archive, .ResponseFolder = response,
                .Binding = New BasicHttpBinding() With {.MaxReceivedMessageSize = 1 << 20}, .EndpointAddress = New EndpointAddress($"http://127.0.0.1:{port}/g2g/")})
            Assert.Equal({"pkgA"}, stub.AcceptedPackages)
        End Using
        Assert.Contains("<Status>Accepted</Status>", File.ReadAllText(Path.Combine(response, "pkgA_response.xml")))
        Assert.Contains("<Status>Refused</Status>", File.ReadAllText(Path.Combine(response, "pkgB_response.xml")))
        Assert.Empty(Directory.GetDirectories(submission))
        Assert.Equal({"page1.tif", "page1_g4.tif", "pkgA.xml"}, Directory.GetFiles(Path.Combine(archive, "pkgA")).Select(Function(f) Path.GetFileName(f)).Order(StringComparer.Ordinal))
        Using g4 = Tiff.Open(Path.Combine(archive, "pkgA", "page1_g4.tif"), "r")
            Assert.Equal(Compression.CCITTFAX4, CType(g4.GetField(TiffTag.COMPRESSION)(0).ToInt(), Compression))
        End Using
        Assert.Throws(Of ArgumentException)(Sub() _service.ProcessG2GERecordingPackages(New SubmitG2GPriaPackageArgs With {.SubmissionFolder = submission}))
    End Sub

    <Fact>
    Public Sub WriteG2GImages_CopiedFromResourcePathNamedForVendorAndInstrument()
        Dim resources = Path.Combine(_folder, "res"), response = Path.Combine(_folder, "resp")
        Directory.CreateDirectory(Path.Combine(resources, "2026"))
        File.WriteAllText(Path.Combine(resources, "2026", "d1p1.tif"), "page one")
        Dim utilities As New UtilitiesService(_db.ConnectionString)
        utilities.SetOption(New OptionCriteria With {.OptionKey = "resource_path", .OptionValue = resources})
        utilities.SetOption(New OptionCriteria With {.OptionKey = "er_g2g_response_folder", .OptionValue = response})
        Using context = _db.CreateContext()
            context.Images.Add(New ImageEntity With {.DocumentId = 41, .PageNumber = 1, .FilePath = Path.Combine("2026", "d1p1.tif")})
            context.SaveChanges()
        End Using
        _service.WriteG2GImagesToResponseFolder(41, "DEED", "SIMP")
        Assert.Equal("page one", File.ReadAllText(Path.Combine(response, "SIMP_DEED_0001.tif")))
    End Sub

    <Fact>
    Public Sub Cleanup_OldFilesDeletedNewKept()
        Dim archive = Path.Combine(_folder, "old_archive"), response = Path.Combine(_folder, "old_response")
        Directory.CreateDirectory(Path.Combine(archive, "pkg"))
        Directory.CreateDirectory(response)
        For Each folder In {Path.Combine(archive, "pkg"), response}
            File.WriteAllText(Path.Combine(folder, "old.tif"), "")
            File.SetLastWriteTime(Path.Combine(folder, "old.tif"), Now.AddDays(-10))
            File.WriteAllText(Path.Combine(folder, "new.tif"), "")
        Next
        _service.CleanupG2GERecordingArchiveFiles(5, archive, response)
        Assert.Equal({"new.tif", "new.tif"}, Directory.GetFiles(_folder, "*.tif", SearchOption.AllDirectories).Select(Function(f) Path.GetFileName(f)))
    End Sub

    Private Shared Sub _WriteGrayTiff(file As String)
        Using image = Tiff.Open(file, "w")
            For Each field In {(TiffTag.IMAGEWIDTH, 16), (TiffTag.IMAGELENGTH, 16), (TiffTag.BITSPERSAMPLE, 8), (TiffTag.SAMPLESPERPIXEL, 1),
                               (TiffTag.PHOTOMETRIC, CInt(Photometric.MINISBLACK)), (TiffTag.ROWSPERSTRIP, 16)}
                image.SetField(field.Item1, field.Item2)
            Next
            For row As Integer = 0 To 15
                image.WriteScanline(Enumerable.Range(0, 16).Select(Function(x) CByte(If(x < row, 0, 255))).ToArray(), row)
            Next
        End Using
    End Sub
End Class

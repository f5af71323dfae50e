Imports System.IO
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
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "erec_" & Guid.NewGuid().ToString("N"))

    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New ERecordingService(db.ConnectionString)
    End Sub

    Private Function _Vendor(code As String) As EVendor
        Dim vendor As New EVendor With {.Code = code, .Name = code & " Vendor"}
        Assert.Empty(_service.SaveEVendor(vendor, True))
        Return vendor
    End Function

    Private Function _Package(number As String, vendorId As Integer, Optional prior As String = Nothing, Optional taskId As Integer? = Nothing) As EPackage
        Using context = _db.CreateContext()
            Dim package As New EPackage With {.PackageNumber = number, .PriorPackageNumber = prior, .EVendorId = vendorId, .StatusId = 1, .WorkflowTaskId = taskId, .ReceivedDate = Now}
            context.EPackages.Add(package)
            context.SaveChanges()
            Return package
        End Using
    End Function

    <Fact>
    Public Sub Vendors_SaveValidateListDelete()
        Dim vendor = _Vendor("V1")
        Assert.Equal({"Name", "Code"}, _service.SaveEVendor(New EVendor With {.Code = "v1"}, True).Select(Function(p) p.PropertyName))
        Assert.Contains(_service.GetEVendorList(), Function(v) v.Code = "V1")
        Assert.Equal("V1 Vendor", _service.GetEVendorName("V1"))
        Assert.True(_service.IsEVendorCodeValid("V1"))
        Assert.Contains(_service.GetStandardEVendorList(), Function(i) i.Value = "SIMP")
        _Package("VP-1", vendor.EVendorId)
        Assert.Single(_service.DeleteEVendor(vendor.EVendorId))
        Assert.Empty(_service.DeleteEVendor(_Vendor("V2").EVendorId))
        Assert.False(_service.IsEVendorCodeValid("V2"))
    End Sub

    <Fact>
    Public Sub RejectionReasons_SaveListDeleteOrMakeInactive()
        Assert.Single(_service.SaveERejectionReason(New ERejectionReason With {.Reason = " "}, True))
        Dim used As New ERejectionReason With {.Reason = "Illegible"}, unused As New ERejectionReason With {.Reason = "Wrong county"}
        _service.SaveERejectionReason(used, True)
        _service.SaveERejectionReason(unused, True)
        _service.AddEPackageRejection(New EPackageRejectionEntity With {.EPackageId = _Package("R-1", _Vendor("RR").EVendorId).EPackageId, .ERejectionReasonId = used.ERejectionReasonId, .RejectedByUserId = 1})
        Assert.True(_service.DeleteERejectionReason(used.ERejectionReasonId).MadeInactive)
        Assert.True(_service.DeleteERejectionReason(unused.ERejectionReasonId).Deleted)
        Assert.Empty(_service.GetERejectionReasons(New ERejectionReasonCriteria()))
        Assert.False(_service.GetERejectionReasons(New ERejectionReasonCriteria With {.IncludeInactive = True}).Single().Active)
    End Sub

    <Fact>
    Public Sub Packages_RejectionsChainStatusPagesAndTasks()
        Dim vendorId = _Vendor("PK").EVendorId
        Dim reason As New ERejectionReason With {.Reason = "Missing page"}
        _service.SaveERejectionReason(reason, True)
        Dim first = _Package("P-1", vendorId), second = _Package("P-2", vendorId, "P-1"), third = _Package("P-3", vendorId, "P-2", 7)
        For Each package In {first, second}
            _service.AddEPackageRejection(New EPackageRejectionEntity With {.EPackageId = package.EPackageId, .ERejectionReasonId = reason.ERejectionReasonId, .RejectedByUserId = 1})
        Next
        Assert.Equal(2, _service.GetRejectionCount("P-2"))
        Assert.Equal({"P-2", "P-1"}, _service.GetPriorPackageListing("P-2").Select(Function(p) p.PackageNumber))
        Assert.Equal("Administrator", _service.GetRejectedByUser(first.EPackageId))
        Assert.Equal("", _service.GetRejectedByUser(third.EPackageId))
        Assert.Equal(1, _service.GetPendingTaskCount(7))
        _service.UpdatePackageStatus(third.EPackageId, 3)
        Assert.Equal(0, _service.GetPendingTaskCount(7))
        Directory.CreateDirectory(_dir)
        Dim pageFile = Path.Combine(_dir, "p3.tif")
        File.WriteAllText(pageFile, "x")
        Using context = _db.CreateContext()
            For Each page In {(1, False, ""), (3, True, pageFile), (2, True, "")}
                context.EPackageImages.Add(New EPackageImage With {.EPackageId = third.EPackageId, .DocumentSequence = 1, .PageNumber = page.Item1, .ImageType = 1, .UserAdded = page.Item2, .FilePath = page.Item3})
            Next
            context.SaveChanges()
        End Using
        Dim pages = Function() _service.GetUserAddedPagesForDocument("P-3", 1, eRecordingImageTypes.Original, vendorId)
        Assert.Equal("2,3", pages())
        Assert.Equal("", _service.GetUserAddedPagesForDocument("P-3", 1, eRecordingImageTypes.Recorded, vendorId))
        _service.UpdatePackageStatus(third.EPackageId, 1)
        _service.RemovePackageImages("P-3", True)
        Assert.Equal("2,3", pages())
        _service.RemovePackageImages("P-3", False)
        Assert.Equal("", pages())
        Assert.False(File.Exists(pageFile))
    End Sub

    <Fact>
    Public Sub G2G_PackagesConvertedSubmittedAnsweredAndArchived()
        Dim submission = Path.Combine(_dir, "in"), archive = Path.Combine(_dir, "archive"), response = Path.Combine(_dir, "out")
        For Each package In {"pkgA", "pkgB"}
            Directory.CreateDirectory(Path.Combine(submission, package))
            ' The service moves the G4 images into the package's archive folder without making it.
            Directory.CreateDirectory(Path.Combine(archive, package))
            Using image = Tiff.Open(Path.Combine(submission, package, "page1.tif"), "w")
                For Each field In {(TiffTag.IMAGEWIDTH, 16), (TiffTag.IMAGELENGTH, 16), (TiffTag.BITSPERSAMPLE, 8), (TiffTag.SAMPLESPERPIXEL, 1), (TiffTag.ROWSPERSTRIP, 16)}
                    image.SetField(field.Item1, field.Item2)
                Next
                image.SetField(TiffTag.PHOTOMETRIC, Photometric.MINISBLACK)
                For row As Integer = 0 To 15
                    image.WriteScanline(Enumerable.Range(0, 16).Select(Function(x) CByte(If(x < row, 0, 255))).ToArray(), row)
                Next
            End Using
        Next
        File.WriteAllText(Path.Combine(submission, "pkgA", "pkgA.xml"), "<PRIA_DOCUMENT/>")
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim address = $"http://127.0.0.1:{CType(listener.LocalEndpoint, Net.IPEndPoint).Port}/g2g/"
        listener.Stop()
        Using stub As New G2GStubServer(address)
            _service.ProcessG2GERecordingPackages(New SubmitG2GPriaPackageArgs With {.SubmissionFolder = submission, .ArchiveFolder = archive, .ResponseFolder = response,
                .Binding = New BasicHttpBinding() With {.MaxReceivedMessageSize = 1 << 20}, .EndpointAddress = New EndpointAddress(address)})
            Assert.Equal({"pkgA"}, stub.AcceptedPackages)
        End Using
        Assert.Contains("<Status>Accepted</Status>", File.ReadAllText(Path.Combine(response, "pkgA_response.xml")))
        Assert.Contains("<Status>Refused</Status>", File.ReadAllText(Path.Combine(response, "pkgB_response.xml")))
        Assert.Empty(Directory.GetDirectories(submission))
        Assert.Equal({"page1.tif", "page1_g4.tif", "pkgA.xml"}, Directory.GetFiles(Path.Combine(archive, "pkgA")).Select(Function(f) Path.GetFileName(f)).Order(StringComparer.Ordinal))
        Using g4 = Tiff.Open(Path.Combine(archive, "pkgA", "page1_g4.tif"), "r")
            Assert.Equal(CInt(Compression.CCITTFAX4), g4.GetField(TiffTag.COMPRESSION)(0).ToInt())
        End Using
        Assert.Throws(Of ArgumentException)(Sub() _service.ProcessG2GERecordingPackages(New SubmitG2GPriaPackageArgs With {.SubmissionFolder = submission}))
    End Sub

    <Fact>
    Public Sub WriteG2GImages_CopiedFromResourcePathNamedForVendorAndInstrument()
        Directory.CreateDirectory(Path.Combine(_dir, "res", "2026"))
        File.WriteAllText(Path.Combine(_dir, "res", "2026", "d1p1.tif"), "page one")
        Dim utilities As New UtilitiesService(_db.ConnectionString)
        utilities.SetOption(New OptionCriteria With {.OptionKey = "resource_path", .OptionValue = Path.Combine(_dir, "res")})
        utilities.SetOption(New OptionCriteria With {.OptionKey = "er_g2g_response_folder", .OptionValue = Path.Combine(_dir, "resp")})
        Using context = _db.CreateContext()
            context.Images.Add(New ImageEntity With {.DocumentId = 41, .PageNumber = 1, .FilePath = Path.Combine("2026", "d1p1.tif")})
            context.SaveChanges()
        End Using
        _service.WriteG2GImagesToResponseFolder(41, "DEED", "SIMP")
        Assert.Equal("page one", File.ReadAllText(Path.Combine(_dir, "resp", "SIMP_DEED_0001.tif")))
    End Sub

    <Fact>
    Public Sub Cleanup_OldFilesDeletedNewKept()
        For Each folder In {Path.Combine(_dir, "archive", "pkg"), Path.Combine(_dir, "response")}
            Directory.CreateDirectory(folder)
            File.WriteAllText(Path.Combine(folder, "old.tif"), "")
            File.SetLastWriteTime(Path.Combine(folder, "old.tif"), Now.AddDays(-10))
            File.WriteAllText(Path.Combine(folder, "new.tif"), "")
        Next
        _service.CleanupG2GERecordingArchiveFiles(5, Path.Combine(_dir, "archive"), Path.Combine(_dir, "response"))
        Assert.Equal({"new.tif", "new.tif"}, Directory.GetFiles(_dir, "*.tif", SearchOption.AllDirectories).Select(Function(f) Path.GetFileName(f)))
    End Sub
End Class

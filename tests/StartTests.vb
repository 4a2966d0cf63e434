Imports System.IO
Imports System.Net.Http

Public Class StartTests
    Private ReadOnly _core As DesktopCore
    Private ReadOnly _service As DesktopService
    Private ReadOnly _info As AppFileInfo

    Public Sub New()
        TestServer.EnsureStarted()
        _core = StartModule.Core
        _service = _core.GetService(_core)
        ' Every test works on the file info of the current package in this server session.
        _info = _service.GetFileInfo(_service.CurrentWkrInfo, _service.serverSession)
    End Sub

    <Fact>
    Public Sub ThePackagePulledAsTheSplashDoesIsSetUpUntilANewPullFails()
        ' Emptying the package folder leaves GoWk nothing to set up, so the config does not load.
        For Each file In Directory.GetFiles(_service.WkrPath)
            IO.File.Delete(file)
        Next
        _core.GetApp.GoWk()
        Assert.False(_core.GetApp.LoadWkrConfig)

        Using memStream As New MemoryStream
            ' Chunks of 4096 bytes with the last one cut short: a length of 10000 is read at
            ' offsets 0, 4096 and 8192 with sizes 4096, 4096 and 1808.
            For i = 0 To _info.length - 1 Step 4096
                Dim dataBuff = _service.GetApiFile(_service.CurrentWkrInfo, _service.serverSession, _info.attributes, i, Math.Min(4096, _info.length - i))
                memStream.Write(dataBuff, 0, dataBuff.Length)
            Next
            Dim data = memStream.ToArray()
            ' The two MD5 texts are compared ignoring case.
            Assert.Equal(0, String.Compare(_service.GetFileMD5(_info.attributes), _service.GetMD5(data), True))
            ' The path is joined without a separator, so WkrPath has to end in one.
            Dim path = String.Format("{0}{1}.zip", _service.WkrPath, _info.attributes.PackageId)
            IO.File.WriteAllBytes(path, data)
            _service.SetInfoPackageSetupPercent(10)
            ' Writing the zip and setting a setup percent of 10 is not enough; the config loads
            ' only after SetWkrLatestInfo records the path.
            Assert.False(_core.GetApp.LoadWkrConfig)
            _service.SetWkrLatestInfo(path)
        End Using
        Assert.True(_core.GetApp.LoadWkrConfig)

        ' Setting the percent to 10 again stops the config loading until GoWk runs once more.
        _service.SetInfoPackageSetupPercent(10)
        Assert.False(_core.GetApp.LoadWkrConfig)
        _core.GetApp.GoWk()
        Assert.True(_core.GetApp.LoadWkrConfig)
    End Sub

    <Fact>
    Public Sub ARangePastTheEndOrAWrongMD5IsCaught()
        ' Offset length - 1 with a count of 2 asks for one byte past the end, which the server
        ' refuses.
        Assert.Throws(Of HttpRequestException)(Function() _service.GetApiFile(_service.CurrentWkrInfo, _service.serverSession, _info.attributes, _info.length - 1, 2))

        Dim data = _service.GetApiFile(_service.CurrentWkrInfo, _service.serverSession, _info.attributes, 0, _info.length)
        ' Flipping the lowest bit of the first byte must change the MD5.
        data(0) = data(0) Xor CByte(1)
        Assert.NotEqual(0, String.Compare(_service.GetFileMD5(_info.attributes), _service.GetMD5(data), True))
    End Sub
End Class

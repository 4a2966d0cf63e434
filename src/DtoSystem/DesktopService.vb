Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text.Json
Imports Normelia.A2.Foom.Models

Namespace Global.Normelia.A2.DtoSystem
    ''' <summary>
    ''' Talks HTTP to the program's server within the session it opens, and keeps the record of
    ''' the worker package in the worker folder.
    ''' </summary>
    Public Class DesktopService
        Implements IDisposable

        ''' <summary>
        ''' Matching is case-insensitive, so server keys such as "id" or "md5" bind to Id and MD5.
        ''' All instances share these options.
        ''' </summary>
        Private Shared ReadOnly JsonOptions As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
        Private ReadOnly _http As HttpClient

        Public Sub New(serverUrl As String, workerFolder As String)
            ' Relative paths built by Url resolve against this base by standard URI rules. A base
            ' whose path lacks a trailing slash therefore loses its last segment.
            _http = New HttpClient With {.BaseAddress = New Uri(serverUrl)}
            ' Both "workers" and "workers/" become the full path with exactly one trailing
            ' separator. This lets RecordPath simply append a name, and lets LoadWkrConfig's
            ' StartsWith match only files inside the folder.
            WkrPath = Path.TrimEndingDirectorySeparator(Path.GetFullPath(workerFolder)) & Path.DirectorySeparatorChar
            Directory.CreateDirectory(WkrPath)
            ' With no latest.txt, this is an empty WkrInfo with Path Nothing and SetupPercent 0,
            ' which LoadWkrConfig rejects.
            CurrentWkrInfo = LastWholeWkrInfo()
        End Sub

        Public ReadOnly Property WkrPath As String
        Public Property CurrentWkrInfo As WkrInfo
        Public Property serverSession As ServerSession

        Private ReadOnly Property RecordPath As String
            Get
                Return WkrPath & "latest.txt"
            End Get
        End Property

        Public Sub OpenSession()
            ' Must run before GetJson or GetFileInfo, because Url reads the session's Id; it
            ' blocks until the server answers.
            serverSession = Fetch(Of ServerSession)("session")
        End Sub

        Public Function GetFileInfo(wkrInfo As WkrInfo, session As ServerSession) As AppFileInfo
            Return Fetch(Of AppFileInfo)(Url(session, "package"))
        End Function

        ''' <summary>count bytes of the package from offset; the server refuses a range past its end.</summary>
        Public Function GetApiFile(wkrInfo As WkrInfo, session As ServerSession, attributes As AppFileAttributes, offset As Integer, count As Integer) As Byte()
            ' For example, offset 0 and count 4096 request
            ' "package/data?session=…&package=<id>&offset=0&count=4096". The call blocks, and a
            ' non-success status throws HttpRequestException.
            Return _http.GetByteArrayAsync(Url(session, "package/data", "package", attributes.PackageId, "offset", offset, "count", count)).GetAwaiter().GetResult()
        End Function

        Public Function GetMD5(data As Byte()) As String
            ' Gives 32 lowercase hex characters, so a digest from the server compares equal only
            ' if it is lowercase too.
            Return Convert.ToHexString(MD5.HashData(data)).ToLowerInvariant()
        End Function

        Public Function GetFileMD5(attributes As AppFileAttributes) As String
            Return attributes.MD5
        End Function

        Public Sub SetInfoPackageSetupPercent(percent As Integer)
            ' Changes the WkrInfo object that CurrentWkrInfo currently holds; LoadWkrConfig treats
            ' any value below 100 as not set up.
            CurrentWkrInfo.SetupPercent = percent
        End Sub

        ''' <summary>Records the package at path as the current one, set up whole.</summary>
        Public Sub SetWkrLatestInfo(path As String)
            ' latest.txt keeps only the path. LastWholeWkrInfo treats whatever is recorded there
            ' as set up at 100.
            File.WriteAllText(RecordPath, path)
            CurrentWkrInfo = New WkrInfo With {.Path = path, .SetupPercent = 100}
        End Sub

        ''' <summary>The package last recorded by SetWkrLatestInfo, or none.</summary>
        Public Function LastWholeWkrInfo() As WkrInfo
            ' Falls back to the same empty WkrInfo that the constructor gets when nothing has been
            ' recorded.
            If Not File.Exists(RecordPath) Then Return New WkrInfo()
            Return New WkrInfo With {.Path = File.ReadAllText(RecordPath), .SetupPercent = 100}
        End Function

        Public Function GetSectionList(key As String) As SectionList
            Return GetJson(Of SectionList)("rss/sections", "key", key)
        End Function

        Public Function GetRssList(key As String, page As UInteger, size As UInteger) As RssList
            ' page and size are written with the invariant culture by Url.
            Return GetJson(Of RssList)("rss/items", "key", key, "page", page, "size", size)
        End Function

        Friend Function GetJson(Of T)(path As String, ParamArray query As Object()) As T
            Return Fetch(Of T)(Url(serverSession, path, query))
        End Function

        Private Function Fetch(Of T)(url As String) As T
            ' GetStringAsync throws on a non-success status; a JSON body of null deserializes to
            ' Nothing.
            Return JsonSerializer.Deserialize(Of T)(_http.GetStringAsync(url).GetAwaiter().GetResult(), JsonOptions)
        End Function

        ''' <summary>The path with the session and each name/value pair of query.</summary>
        Private Shared Function Url(session As ServerSession, path As String, ParamArray query As Object()) As String
            ' The session is always first. A session with no Id, or no session, fails here.
            Dim result = path & "?session=" & Uri.EscapeDataString(session.Id)
            ' Reads the query in name/value pairs, and an odd trailing name is dropped. For
            ' example, ("key", "a b") adds "&key=a%20b". Names are not escaped, and a Nothing
            ' value becomes an empty value.
            For i = 0 To query.Length - 2 Step 2
                result &= "&" & CStr(query(i)) & "=" & Uri.EscapeDataString(If(Convert.ToString(query(i + 1), CultureInfo.InvariantCulture), ""))
            Next
            Return result
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Later requests on this service throw ObjectDisposedException.
            _http.Dispose()
        End Sub
    End Class
End Namespace

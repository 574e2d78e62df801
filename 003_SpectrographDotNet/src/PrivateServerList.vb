' Keeps a text file of private servers and turns its lines into RemoteServerInfo records. Load
' creates the file with a commented template if it is missing. It then reads each non-blank line
' that does not start with # as either host:port or Name|host:port. Add appends a line only when
' no loaded entry already has the same address. TryParseAddress is the one endpoint parser, used
' by Load and by the dialog.
Imports System.IO

Public Class RemoteServerInfo
    Public Property Name As String = ""
    Public Property Host As String = ""
    Public Property Port As Integer
    Public Property Description As String = ""
    Public Property Latitude As Double
    Public Property Longitude As Double
    Public Property PublishedAtUtc As Date?
    Public Property IsPrivate As Boolean

    ''' <summary>
    ''' The host:port text is the key used to compare entries, case-insensitively, when deciding
    ''' whether a server is already listed.
    ''' </summary>
    Public ReadOnly Property Address As String
        Get
            Return $"{Host}:{Port}"
        End Get
    End Property
End Class

Public NotInheritable Class PrivateServerList
    Private Sub New()
    End Sub

    Public Shared Function FilePath(ByVal options As SpectrographOptions) As String
        Return Path.Combine(RssDataLayout.RootDirectory(options), "private_server_list.txt")
    End Function

    Public Shared Function Load(ByVal options As SpectrographOptions) As List(Of RemoteServerInfo)
        Dim listPath As String = FilePath(options)
        EnsureFile(listPath)
        Dim servers As New List(Of RemoteServerInfo)
        For Each raw As String In File.ReadLines(listPath)
            Dim line As String = raw.Trim
            If line.Length = 0 OrElse line.StartsWith("#") Then Continue For
            Dim name As String = "Private server"
            Dim endpoint As String = line
            ' Splitting into at most two pieces keeps any later bar inside the endpoint; a line
            ' with no bar is taken whole as the endpoint under the default name.
            Dim parts() As String = line.Split({"|"c}, 2)
            If parts.Length = 2 Then
                name = parts(0).Trim
                endpoint = parts(1).Trim
            End If
            Dim parsed As RemoteServerInfo = Nothing
            ' A line that fails to parse is skipped, so one bad entry does not stop the rest from
            ' loading.
            If TryParseAddress(endpoint, parsed) Then
                ' An empty name before the bar, as in "|h:8888", falls back to the host "h".
                parsed.Name = If(name.Length > 0, name, parsed.Host)
                parsed.IsPrivate = True
                servers.Add(parsed)
            End If
        Next
        Return servers
    End Function

    Public Shared Sub Add(ByVal options As SpectrographOptions, ByVal server As RemoteServerInfo)
        Dim listPath As String = FilePath(options)
        ' Load creates the folder and template file first, so the appended line always lands after
        ' the header comments.
        If Load(options).Any(Function(item) item.Address.Equals(server.Address, StringComparison.OrdinalIgnoreCase)) Then Return
        Using writer As New StreamWriter(listPath, True)
            writer.WriteLine($"{If(String.IsNullOrWhiteSpace(server.Name), server.Host, server.Name)}|{server.Address}")
        End Using
    End Sub

    Public Shared Function TryParseAddress(ByVal value As String, ByRef server As RemoteServerInfo) As Boolean
        server = Nothing
        Dim endpoint As String = value.Trim
        If endpoint.StartsWith("tcp://", StringComparison.OrdinalIgnoreCase) Then endpoint = endpoint.Substring(6)
        Dim split As Integer = endpoint.LastIndexOf(":"c)
        If split <= 0 OrElse split = endpoint.Length - 1 Then Return False
        Dim host As String = endpoint.Substring(0, split).Trim
        Dim portValue As Integer
        ' The port must be an integer from 1 to 65535, so "h:0" or "h:70000" returns False with
        ' server left Nothing.
        If host.Length = 0 OrElse Not Integer.TryParse(endpoint.Substring(split + 1), portValue) OrElse
            portValue < 1 OrElse portValue > 65535 Then Return False
        server = New RemoteServerInfo() With {.Name = host, .Host = host, .Port = portValue, .IsPrivate = True}
        Return True
    End Function

    Private Shared Sub EnsureFile(ByVal listPath As String)
        Directory.CreateDirectory(Path.GetDirectoryName(listPath))
        If Not File.Exists(listPath) Then
            File.WriteAllLines(listPath,
                               {"# CaldaTra Spectrograph private servers",
                                "# One server per line. Use either host:port or Name|host:port.",
                                "# Examples:", "# rss-server.example:8888", "# My Observatory|192.168.1.20:8888"})
        End If
    End Sub
End Class

' Keeps a de-duplicated list of time server names in a text file under local application data.
' Load reads that file, or a seed file if it is absent, normalises each line and appends any
' built-in defaults that are missing. Load always writes the merged list back. Remember moves a
' server to the top of the list, and duplicates are compared without regard to case.
Imports System.IO
Imports System.Net

Public NotInheritable Class SntpTimeServerList
	Private Shared ReadOnly Property ListPath As String
		Get
			Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "CaldaTra Spectrograph", "sntp_time_servers.txt")
		End Get
	End Property

	Public Shared Function Load() As String()
		Dim servers As New List(Of String)

		If File.Exists(ListPath) Then
			AddLines(servers, File.ReadAllLines(ListPath))
		Else
			' The seed file is read only when the user's own list does not exist yet.
			Dim seedPath As String = "C:\Users\TALROBEX\Dropbox\Spectrograph\SNTPtimeserverlist.txt"
			If File.Exists(seedPath) Then AddLines(servers, File.ReadAllLines(seedPath))
		End If
		For Each defaultServer As String In {"pool.ntp.org", "time.nist.gov", "time.cloudflare.com", "time.google.com"}
			If Not servers.Contains(defaultServer, StringComparer.OrdinalIgnoreCase) Then servers.Add(defaultServer)
		Next
		Save(servers)
		Return servers.ToArray()
	End Function

	Public Shared Sub Remember(ByVal server As String)
		server = NormalizeServer(server)
		If server.Length = 0 Then Return
		' Load here also rewrites the file before the reordered list is saved again.
		Dim servers As List(Of String) = Load().Where(Function(item) Not item.Equals(server, StringComparison.OrdinalIgnoreCase)).ToList()
		servers.Insert(0, server)
		Save(servers)
	End Sub

	Private Shared Sub AddLines(ByVal destination As List(Of String), ByVal lines As IEnumerable(Of String))
		For Each line As String In lines
			Dim server As String = NormalizeServer(line)
			If server.Length > 0 AndAlso Not destination.Contains(server, StringComparer.OrdinalIgnoreCase) Then destination.Add(server)
		Next
	End Sub

	''' <summary>
	''' Takes the first whitespace-separated token after stripping trailing semicolons, and keeps it
	''' only if it is an IP literal or a dotted name without a colon. For example, "pool.ntp.org
	''' 123;" gives "pool.ntp.org", while "localhost" and "host:123" give an empty string.
	''' </summary>
	Private Shared Function NormalizeServer(ByVal line As String) As String
		Dim value As String = (If(line, "")).Trim().TrimEnd(";"c)
		If value.Length = 0 Then Return ""
		value = value.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)(0).TrimEnd(";"c)
		Dim address As IPAddress = Nothing
		If IPAddress.TryParse(value, address) Then Return value
		If value.Contains("."c) AndAlso Not value.Contains(":"c) Then Return value
		Return ""
	End Function

	Private Shared Sub Save(ByVal entries As IEnumerable(Of String))
		Directory.CreateDirectory(Path.GetDirectoryName(ListPath))
		File.WriteAllLines(ListPath, entries)
	End Sub
End Class

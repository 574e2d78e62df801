' Keeps one process-wide copy of the options, guarded by gate and stored as indented JSON. Load
' reads the file lazily once and hands out copies, so callers cannot change the cache. Save writes
' the file, replaces the cache and then raises SettingsChanged. LoadProfile goes through Save, so
' a loaded profile becomes the current settings and listeners are notified.
Imports System.IO
Imports System.Text.Json

Public NotInheritable Class SpectrographSettings
	Public Delegate Sub SettingsChangedEventHandler(ByVal options As SpectrographOptions)
	Public Shared Event SettingsChanged As SettingsChangedEventHandler

	Private Shared ReadOnly gate As New Object()
	Private Shared ReadOnly jsonOptions As New JsonSerializerOptions With {.WriteIndented = True}
	Private Shared currentOptions As SpectrographOptions

	Private Shared ReadOnly Property SettingsPath As String
		Get
			Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "CaldaTra Spectrograph", "settings.json")
		End Get
	End Property

	Public Shared ReadOnly Property ProfilesDirectory As String
		Get
			Return Path.Combine(Path.GetDirectoryName(SettingsPath), "Profiles")
		End Get
	End Property

	Public Shared Function Load() As SpectrographOptions
		SyncLock gate
			If currentOptions Is Nothing Then currentOptions = ReadOptions(SettingsPath)
			' A copy is returned, so changes by the caller stay private until it calls Save.
			Return currentOptions.Copy()
		End SyncLock
	End Function

	Public Shared Sub Save(ByVal options As SpectrographOptions)
		If options Is Nothing Then Return
		Dim savedOptions As SpectrographOptions = options.Copy()
		SyncLock gate
			' The file is written before the cache is swapped. If the write throws, the cache
			' keeps the old options and no event is raised.
			WriteOptions(SettingsPath, savedOptions)
			currentOptions = savedOptions
		End SyncLock
		' The event is raised after the lock is released, and handlers receive a copy, not the
		' cached instance.
		RaiseEvent SettingsChanged(savedOptions.Copy())
	End Sub

	Public Shared Sub SaveProfile(ByVal filePath As String)
		SyncLock gate
			If currentOptions Is Nothing Then currentOptions = ReadOptions(SettingsPath)
			WriteOptions(filePath, currentOptions)
		End SyncLock
	End Sub

	Public Shared Function LoadProfile(ByVal filePath As String) As SpectrographOptions
		' A missing, locked or invalid profile throws to the caller and leaves the current
		' settings as they are.
		Dim options As SpectrographOptions = If(JsonSerializer.Deserialize(Of SpectrographOptions)(File.ReadAllText(filePath)), New SpectrographOptions())
		Save(options)
		Return options.Copy()
	End Function

	Private Shared Function ReadOptions(ByVal filePath As String) As SpectrographOptions
		Try
			If Not File.Exists(filePath) Then Return New SpectrographOptions()
			' Input that deserialises to Nothing, such as a bare null, falls back to defaults,
			' just as missing or invalid files do.
			Return If(JsonSerializer.Deserialize(Of SpectrographOptions)(File.ReadAllText(filePath)), New SpectrographOptions())
		Catch
			Return New SpectrographOptions()
		End Try
	End Function

	Private Shared Sub WriteOptions(ByVal filePath As String, ByVal options As SpectrographOptions)
		Directory.CreateDirectory(Path.GetDirectoryName(filePath))
		' The process ID in the name keeps two processes from writing the same temporary file.
		Dim temporaryPath As String = filePath & "." & Process.GetCurrentProcess().Id.ToString(Globalization.CultureInfo.InvariantCulture) & ".tmp"
		File.WriteAllText(temporaryPath, JsonSerializer.Serialize(options, jsonOptions))
		' File.Replace needs an existing target, so a first save moves the temporary file into
		' place instead.
		If File.Exists(filePath) Then File.Replace(temporaryPath, filePath, Nothing) Else File.Move(temporaryPath, filePath)
	End Sub
End Class

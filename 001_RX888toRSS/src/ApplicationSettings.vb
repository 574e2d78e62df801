Imports System.IO
Imports System.Text.Json

''' <summary>
''' The window's operating settings, kept as JSON in the user's local application data folder.
''' Load gives the defaults when there is no readable file.
''' </summary>
Friend NotInheritable Class ApplicationSettings

    Private Shared ReadOnly Property SettingsPath As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "RX888toRSS", "settings.json")
        End Get
    End Property

    ''' <summary>
    ''' The defaults are those of Rx888OperatingSettings.
    ''' </summary>
    Friend Class Values
        Public Property StartFrequencyMhz As Double = 6.0
        Public Property StopFrequencyMhz As Double = 13.984375
        Public Property InputMode As String = "Direct"
        Public Property AttenuationDb As Decimal = 3D
        Public Property VgaSetting As Integer = 150
        Public Property OutputBits As Integer = 16
        Public Property OutputOffset As Integer = -15500
        Public Property OutputGain As Decimal = 3.2D
        Public Property IntegrationTimeMs As Decimal = 102.4D
        Public Property ShowTestControls As Boolean
    End Class

    Friend Shared Function Load() As Values
        Try
            If Not File.Exists(SettingsPath) Then Return New Values()
            Return If(JsonSerializer.Deserialize(Of Values)(File.ReadAllText(SettingsPath)), New Values())
        Catch
            Return New Values()
        End Try
    End Function

    Friend Shared Sub Save(settings As Values)
        Directory.CreateDirectory(Path.GetDirectoryName(SettingsPath))
        File.WriteAllText(SettingsPath, JsonSerializer.Serialize(settings, New JsonSerializerOptions With {.WriteIndented = True}))
    End Sub

End Class

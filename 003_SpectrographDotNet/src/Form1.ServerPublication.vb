' Runs the form's server-side and export work: it starts or stops the local pipe server, exports
' the loaded observation to a FITS file on a background thread, and registers the live server with
' a remote directory over HTTP. Publication state is shared across calls. serverPublishBusy blocks
' overlapping attempts, serverPublished decides between a login and a refresh request, and
' serverPublishTimer is restarted after each success. lastServerPublicationLogState keeps repeated
' outcomes from flooding the log. UnpublishServer stops the timer before it logs out, so no later
' refresh re-registers the server.
Imports System.Net.Http
Imports System.IO

Imports System.Text.Json

Imports System.Globalization 'needed for any culture convert and fractional seconds format
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Threading.Channels
Imports System.IO.Ports
Imports Microsoft.Win32.SafeHandles

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' A client-only instance only stops the server. Otherwise the server is started with the
    ''' current options, and any stored preamble is reapplied so it is present after a start. Start
    ''' failures are reported through the status callback, because an Async Sub cannot pass
    ''' exceptions back to its caller.
    ''' </summary>
    Private Async Sub UpdateSkyPipeServer()
        If clientOnlyInstance Then
            Await skyPipeServer.StopAsync()
            Return
        End If

        Try
            Await skyPipeServer.StartAsync(appOptions)
            If livePreamble IsNot Nothing Then skyPipeServer.SetPreamble(livePreamble)
        Catch ex As Exception
            SkyPipeStatusChanged("Unable to start SkyPipe UDS: " & ex.Message)
        End Try
    End Sub

    Private Async Sub ExportToFits(sender As Object, e As EventArgs)
        If currentFile Is Nothing Then
            MessageBox.Show(Me, "Load an SPS file before exporting to FITS.", "FITS Export", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Using exportSaveDialog As New SaveFileDialog()
            exportSaveDialog.Title = "Export FITS Observation"
            exportSaveDialog.Filter = "FITS files (*.fits)|*.fits|FITS files (*.fit)|*.fit"
            exportSaveDialog.DefaultExt = "fits"
            exportSaveDialog.AddExtension = True
            exportSaveDialog.InitialDirectory = Path.GetDirectoryName(DisplaySourcePath(currentFile))
            exportSaveDialog.FileName = Path.GetFileNameWithoutExtension(DisplaySourcePath(currentFile)) & ".fits"

            If exportSaveDialog.ShowDialog(Me) <> DialogResult.OK Then Return

            ' The previous operation on the shared source is cancelled and disposed before a new
            ' source replaces it, so only the newest token stays live.
            cancellation?.Cancel()
            cancellation?.Dispose()
            cancellation = New CancellationTokenSource()
            Dim ct = cancellation.Token

            progressBar.Value = 0
            progressBar.Visible = True
            UseWaitCursor = True
            coordinates.Text = "Exporting " & Path.GetFileName(exportSaveDialog.FileName) & "…"
            ' Progress(Of T) is created on the UI thread, so UpdateProgressBar callbacks from the
            ' worker run on the UI thread.
            Dim progress As IProgress(Of Integer) = New Progress(Of Integer)(AddressOf UpdateProgressBar)

            Try
                ' The export runs on the thread pool. If ct is cancelled before the task starts,
                ' Task.Run cancels it, and the OperationCanceledException handler below shows the
                ' cancelled status.
                Await Task.Run(Sub()
                                   ExportCurrentObservationToFits(exportSaveDialog.FileName, progress, ct)
                               End Sub, ct)
                coordinates.Text = "FITS export complete: " & Path.GetFileName(exportSaveDialog.FileName)
                Add2Log("FITS file saved: " & exportSaveDialog.FileName)
            Catch ex As OperationCanceledException
                coordinates.Text = "FITS export canceled."
            Catch ex As Exception
                coordinates.Text = "Unable to export FITS file."
                MessageBox.Show(Me, ex.Message, "FITS Export Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                UseWaitCursor = False
                progressBar.Visible = False
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Async Sub wrapper for fire-and-forget callers. The function handles its own exceptions.
    ''' </summary>
    Private Async Sub PublishServer(refresh As Boolean)
        Await PublishServerAsync(refresh)
    End Sub

    Private Async Function PublishServerAsync(refresh As Boolean) As Task
        ' Returns silently if a publish is already running, the mode is not Server, no live
        ' connection exists, or publishing is turned off.
        If serverPublishBusy OrElse currentModeName <> "Server" OrElse Not liveConnectionActive OrElse Not appOptions.MakeServerPublic Then Return
        ' The value "unknown" counts as an unset name, in any letter case.
        If String.IsNullOrWhiteSpace(appOptions.ObservatoryName) OrElse appOptions.ObservatoryName.Equals("unknown", StringComparison.OrdinalIgnoreCase) Then
            coordinates.Text = "Server publication requires a Local Name in Settings → Observatory."
            Add2Log("Server publication skipped: Observatory Local Name is not configured.")
            Return
        End If

        ' The flag is set before the first await, so a timer tick that fires during the HTTP calls
        ' returns at the guard.
        serverPublishBusy = True
        Try
            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromSeconds(15)
                client.DefaultRequestHeaders.UserAgent.ParseAdd("CaldaTra-Spectrograph-DotNET/1.0")

                ' A configured address takes priority. Only an empty one triggers a lookup, and
                ' the result is saved to settings, so later calls skip the lookup. Replies that
                ' are empty or longer than 255 characters are rejected.
                Dim publicIp As String = appOptions.ServerPublicAddress.Trim()
                If publicIp.Length = 0 Then
                    Dim ipResponse As String = Await client.GetStringAsync("http://ipcheck.example/cgi-bin/ipcheck.cgi?")
                    publicIp = ipResponse.Trim()
                    If publicIp.Length = 0 OrElse publicIp.Length > 255 Then
                        Throw New InvalidDataException("The public-IP service returned an invalid address.")
                    End If
                    appOptions.ServerPublicAddress = publicIp
                    SpectrographSettings.Save(appOptions)
                End If

                ' For example, the first call sends login even when refresh is True, because
                ' serverPublished is False. Later timer refreshes send refresh. If the directory
                ' answers "not registered", the code falls back to one login.
                Dim action As String = If(refresh AndAlso serverPublished, "refresh", "login")
                Dim response As String = Await SendServerDirectoryRequest(client, action, publicIp)
                If action = "refresh" AndAlso response.IndexOf("not registered", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    action = "login"
                    response = Await SendServerDirectoryRequest(client, action, publicIp)
                End If

                ' Success is judged only by matching either phrase in the reply text.
                If response.IndexOf("registered successfully", StringComparison.OrdinalIgnoreCase) < 0 AndAlso
                   response.IndexOf("refreshed successfully", StringComparison.OrdinalIgnoreCase) < 0 Then
                    Throw New InvalidDataException("specpipe.cgi did not confirm publication: " & response.Trim())
                End If

                serverPublished = True
                serverPublishTimer.Start()
                coordinates.Text = $"Server published as {appOptions.ObservatoryName} at {publicIp}:{appOptions.ServerPort}."
                ' Logins are always logged. A refresh is logged only when the previous outcome was
                ' not "published", such as the first success after a failure.
                If action <> "refresh" OrElse lastServerPublicationLogState <> "published" Then
                    Add2Log($"Server {action} succeeded: {publicIp}:{appOptions.ServerPort}.")
                End If
                lastServerPublicationLogState = "published"
            End Using
        Catch ex As Exception
            ' Clearing serverPublished makes the next attempt a login. The same error message is
            ' logged once until the outcome changes. The timer keeps its current state.
            serverPublished = False
            coordinates.Text = "Server publication failed: " & ex.Message
            Dim failedLogState As String = "failed:" & ex.Message
            If lastServerPublicationLogState <> failedLogState Then Add2Log("Server publication failed: " & ex.Message)
            lastServerPublicationLogState = failedLogState
        Finally
            serverPublishBusy = False
        End Try
    End Function

    Private Async Function SendServerDirectoryRequest(client As HttpClient, action As String, publishedAddress As String) As Task(Of String)
        ' Uses "&" when the base URL already has a query string, otherwise "?". Only login adds
        ' the name and desc parameters, and the port is formatted with invariant culture.
        Dim separator As String = If(appOptions.ServerDirectoryUrl.Contains("?"c), "&", "?")
        Dim url As String = appOptions.ServerDirectoryUrl & separator & "action=" & Uri.EscapeDataString(action) & "&port=" & appOptions.ServerPort.ToString(CultureInfo.InvariantCulture) & "&calling_ip=" & Uri.EscapeDataString(publishedAddress)
        If action = "login" Then
            url &= "&name=" & Uri.EscapeDataString(appOptions.ObservatoryName.Trim()) & "&desc=" & Uri.EscapeDataString(appOptions.Location.Trim())
        End If
        Return Await client.GetStringAsync(url)
    End Function

    ''' <summary>
    ''' serverPublished is cleared before the await, so a failed logout still leaves the state
    ''' unpublished. The logout reuses the stored public address, and the reply text is logged as
    ''' received.
    ''' </summary>
    Private Async Sub UnpublishServer()
        serverPublishTimer.Stop()
        If Not serverPublished Then Return
        serverPublished = False

        Try
            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromSeconds(10)
                client.DefaultRequestHeaders.UserAgent.ParseAdd("CaldaTra-Spectrograph-DotNET/1.0")
                Dim response As String = Await SendServerDirectoryRequest(client, "logout", appOptions.ServerPublicAddress.Trim())
                Add2Log("Server unpublished: " & response.Trim())
            End Using
        Catch ex As Exception
            Add2Log("Server logout failed: " & ex.Message)
        End Try
    End Sub

End Class

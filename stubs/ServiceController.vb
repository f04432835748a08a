' Stand-in for the Windows service control manager's ServiceController, which Mono does not
' implement off Windows. A service's state is the one-line file services/<ServiceName> in the
' working folder, holding a ServiceControllerStatus name; no file means Stopped.
Public Class ServiceController
    Private state As ServiceControllerStatus?

    Public Property ServiceName As String

    ' Read when first asked, then cached until Refresh, as the real controller does.
    Public ReadOnly Property Status As ServiceControllerStatus
        Get
            If Not state.HasValue Then Refresh()
            Return state.Value
        End Get
    End Property

    Private ReadOnly Property StateFile As String
        Get
            Return IO.Path.Combine("services", ServiceName)
        End Get
    End Property

    Public Sub Refresh()
        If IO.File.Exists(StateFile) Then
            state = [Enum].Parse(GetType(ServiceControllerStatus), IO.File.ReadAllText(StateFile).Trim())
        Else
            state = ServiceControllerStatus.Stopped
        End If
    End Sub

    Public Sub Start()
        WriteState(ServiceControllerStatus.Running)
    End Sub

    Public Sub [Stop]()
        WriteState(ServiceControllerStatus.Stopped)
    End Sub

    Public Sub WaitForStatus(ByVal desiredStatus As ServiceControllerStatus, ByVal timeout As TimeSpan)
        Dim deadline = Date.UtcNow + timeout
        Do
            Refresh()
            If state.Value = desiredStatus Then Exit Sub
            If Date.UtcNow >= deadline Then Throw New System.ServiceProcess.TimeoutException(ServiceName & " is not " & desiredStatus.ToString() & " after " & timeout.ToString())
            Threading.Thread.Sleep(250)
        Loop
    End Sub

    Private Sub WriteState(ByVal newState As ServiceControllerStatus)
        IO.Directory.CreateDirectory("services")
        IO.File.WriteAllText(StateFile, newState.ToString())
    End Sub
End Class

' Stand-in for another computer's service control manager, which is not here: each service's status
' is held by machine and service name, and the tests set it. A controller holds a handle to the
' manager from its creation until Dispose.
Namespace Global.System.ServiceProcess
  Public Enum ServiceControllerStatus
    Stopped = 1
    Running = 4
    Paused = 7
  End Enum

  Public Class ServiceController
    Implements IDisposable
    ' Statuses keyed by "machine\service".
    Public Shared ReadOnly Statuses As New Dictionary(Of String, ServiceControllerStatus)(StringComparer.OrdinalIgnoreCase)
    ' Controllers created and not yet disposed.
    Public Shared OpenHandles As Integer
    Private ReadOnly key As String

    Public Sub New(name As String, machineName As String)
      key = machineName & "\" & name
      OpenHandles += 1
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      OpenHandles -= 1
    End Sub

    Public ReadOnly Property Status As ServiceControllerStatus
      Get
        Dim held As ServiceControllerStatus
        If Not Statuses.TryGetValue(key, held) Then
          Throw New InvalidOperationException("Cannot open service " & key & ".")
        End If
        Return held
      End Get
    End Property
  End Class
End Namespace

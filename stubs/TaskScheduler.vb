' Stand-in for Windows' Task Scheduler service and its COM library, which are not here: an in-memory
' scheduler holding each computer's folders and tasks, which the tests fill.
Namespace Global.TaskScheduler
  Public Enum TaskState
    Unknown
    Disabled
    Queued
    Ready
    Running
  End Enum

  Public Class TaskSchedulerClass
    ' Each computer's root folder, by the name that Connect is given; this computer by its own name.
    Public Shared ReadOnly Computers As New Dictionary(Of String, ITaskFolder)(StringComparer.OrdinalIgnoreCase)
    Private root As ITaskFolder

    Public Sub Connect(serverName As String, user As String, domain As String, password As String)
      If Not Computers.TryGetValue(If(serverName, Environment.MachineName), root) Then
        Throw New Runtime.InteropServices.COMException("The RPC server is unavailable: " & serverName)
      End If
    End Sub

    Public Function GetFolder(path As String) As ITaskFolder
      Dim folder As ITaskFolder = root
      For Each name As String In path.Split({"\"c, "/"c}, StringSplitOptions.RemoveEmptyEntries)
        folder = folder.Folders.Find(Function(child) String.Equals(child.Name, name, StringComparison.OrdinalIgnoreCase))
        If folder Is Nothing Then
          Throw New IO.FileNotFoundException("The folder does not exist: " & path)
        End If
      Next
      Return folder
    End Function
  End Class

  Public Class ITaskFolder
    Public ReadOnly Name As String
    Public ReadOnly Folders As New List(Of ITaskFolder)
    Public ReadOnly Tasks As New List(Of IRegisteredTask)

    Public Sub New(name As String)
      Me.Name = name
    End Sub

    Public Function GetFolders(flags As Integer) As List(Of ITaskFolder)
      Return Folders
    End Function

    ' Flag 1 includes hidden tasks.
    Public Function GetTasks(flags As Integer) As IRegisteredTaskCollection
      Dim found As New IRegisteredTaskCollection
      found.AddRange(Tasks.Where(Function(task) (flags And 1) = 1 OrElse Not task.Hidden))
      Return found
    End Function
  End Class

  Public Class IRegisteredTaskCollection
    Inherits List(Of IRegisteredTask)
  End Class

  Public Class IRegisteredTask
    Public Path As String
    Public Hidden As Boolean
    Public State As TaskState
    Public LastTaskResult As Integer
    Public LastRunTime As DateTime
    Public NextRunTime As DateTime
    Public NumberOfMissedRuns As Integer
    Public ReadOnly Definition As New TaskDefinition
  End Class

  Public Class TaskDefinition
    ' Each trigger and action by a description of its own.
    Public ReadOnly Triggers As New List(Of String)
    Public ReadOnly Actions As New List(Of String)
  End Class
End Namespace

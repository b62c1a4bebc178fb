' Each test runs the check through ScheduledTaskChecker.Run, with the module's fields set as
' ParseArguments would set them from the command line, whose option names are hidden strings.
Public Class ScheduledTaskCheckerTests
  ''' <summary>
  ''' Passed as both computer and host in the other-computer test; the remote tree and the service
  ''' entry are keyed from it.
  ''' </summary>
  Private Const RemoteComputer As String = "server1"
  ''' <summary>
  ''' Keys of the eight channel names in the order the check emits them; the usage test expects each
  ''' name too.
  ''' </summary>
  Private Shared ReadOnly ChannelKeys As Integer() = {615662629, 615662644, 615663043, 615663061, 615663076, 615663090, 615663015, 615663037}
  ''' <summary>
  ''' Built in ServiceController's "machine\service" form; setting this entry to Stopped makes the
  ''' remote check fail.
  ''' </summary>
  Private Shared ReadOnly ServiceKey As String = RemoteComputer & "\" & StringDecoder.Decode(615662365)
  Private ReadOnly errors As New StringWriter

  ''' <summary>
  ''' Rebuilt for every test, so the shared scheduler and service state is reset each time. Reports
  ''' is added before Backup, which fixes the depth-first order the list test expects.
  ''' </summary>
  Public Sub New()
    Dim root As New ITaskFolder(String.Empty), reports As New ITaskFolder("Reports"), archive As New ITaskFolder("Archive"), backup As New ITaskFolder("Backup")
    root.Folders.AddRange({reports, backup})
    reports.Folders.Add(archive)
    AddTask(root, "\Cleanup")
    Dim nightly As IRegisteredTask = AddTask(reports, "\Reports\Nightly")
    nightly.State = TaskState.Running
    ' The 4294967295 expected twice for this task is -1 with its 32 bits read as unsigned.
    nightly.LastTaskResult = -1
    nightly.NumberOfMissedRuns = 4
    nightly.Definition.Triggers.AddRange({"daily", "at logon"})
    nightly.Definition.Actions.Add("start a program")
    Dim never As IRegisteredTask = AddTask(reports, "\Reports\Never")
    ' More than ten years back, so the check reports this task as not yet run.
    never.LastRunTime = New DateTime(1999, 11, 30)
    never.LastTaskResult = 1
    AddTask(reports, "\Reports\Hidden").Hidden = True
    AddTask(archive, "\Reports\Archive\Purge")
    AddTask(backup, "\Backup\Weekly")
    TaskSchedulerClass.Computers(Environment.MachineName) = root

    Dim remote As New ITaskFolder(String.Empty), remoteFolder As New ITaskFolder("Remote")
    remote.Folders.Add(remoteFolder)
    AddTask(remoteFolder, "\Remote\Sync")
    ' Keyed with the prefix that IsLocalComputer strips, so only a name in that form finds the
    ' other computer.
    TaskSchedulerClass.Computers(StringDecoder.Decode(615664655) & RemoteComputer) = remote
    ServiceController.Statuses(ServiceKey) = ServiceControllerStatus.Running
  End Sub

  Private Shared Function AddTask(folder As ITaskFolder, path As String) As IRegisteredTask
    ' This gives about 7200 seconds since the last run and 10800 until the next. The first grows
    ' and the second shrinks while the test runs, hence the ranges.
    Dim task As New IRegisteredTask With {.Path = path, .State = TaskState.Ready, .LastRunTime = DateTime.Now.AddHours(-2), .NextRunTime = DateTime.Now.AddHours(3)}
    folder.Tasks.Add(task)
    Return task
  End Function

  ' Runs the check and returns what it wrote on standard output; the log is kept in errors.
  Private Function Check(computer As String, task As String, Optional list As Boolean = False, Optional hidden As Boolean = False, Optional user As String = "", Optional password As String = "") As String
    ' Each name must match a private shared field of ScheduledTaskChecker, or SetValue throws. A
    ' fresh CheckResultSender for each run stops channels from piling up, since AddChannel only
    ' appends.
    Dim fields As New Dictionary(Of String, Object) From {
      {"computerName", computer}, {"hostName", computer}, {"taskPath", task}, {"listTasks", list}, {"includeHidden", hidden},
      {"userName", user}, {"password", password}, {"resultSender", New CheckResultSender(New ResultLog())}
    }
    For Each field As KeyValuePair(Of String, Object) In fields
      GetType(ScheduledTaskChecker).GetField(field.Key, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, field.Value)
    Next
    ' HandleError sets this process-wide value, so it is cleared before each run.
    Environment.ExitCode = 0
    errors.GetStringBuilder().Clear()
    Dim output As New StringWriter, standardOutput As TextWriter = Console.Out, standardError As TextWriter = Console.Error
    Console.SetOut(output)
    Console.SetError(errors)
    Try
      ScheduledTaskChecker.Run()
    Finally
      ' Restored even when Run throws.
      Console.SetOut(standardOutput)
      Console.SetError(standardError)
    End Try
    Return output.ToString()
  End Function

  Private Shared Function ChannelValues(document As String) As List(Of Long)
    Return XElement.Parse(document).Elements("channel").Select(Function(channel) CLng(channel.Element("value").Value)).ToList()
  End Function

  Private Shared Sub AssertError(document As String)
    Dim result As XElement = XElement.Parse(document)
    Assert.Equal("1", result.Element("error").Value)
    Assert.Empty(result.Elements("channel"))
    ' An error rather than a warning, so exit code 2 and no channels.
    Assert.Equal(2, Environment.ExitCode)
  End Sub

  <Fact>
  Public Sub ChecksATaskOnThisComputer()
    Dim result As XElement = XElement.Parse(Check("localhost", "\Reports\Nightly"))
    Assert.Equal(ChannelKeys.Select(AddressOf StringDecoder.Decode), result.Elements("channel").Select(Function(channel) channel.Element("name").Value))
    Dim values As List(Of Long) = ChannelValues(result.ToString())
    Assert.InRange(values(0), 7199, 7210)
    Assert.InRange(values(1), 10790, 10801)
    Assert.Equal({4L, 2, 1, 4294967295L, 4294967295L, Convert.ToInt64(StringDecoder.Decode(615662714), 16)}, values.Skip(2))
    Assert.Equal(StringDecoder.Decode(615665525), result.Element("text").Value)
    Assert.Equal(0, Environment.ExitCode)
  End Sub

  <Fact>
  Public Sub ATaskLastRunOverTenYearsAgoReportsNotYetRun()
    ' The sixth and seventh channels both read 267011 for this task.
    Assert.Equal({267011L, 267011L}, ChannelValues(Check("localhost", "\Reports\Never")).Skip(5).Take(2))
  End Sub

  <Fact>
  Public Sub ChecksATaskOnAnotherComputerWhileItsSchedulerRuns()
    Assert.Equal(8, ChannelValues(Check(RemoteComputer, "\Remote\Sync")).Count)
    ServiceController.Statuses(ServiceKey) = ServiceControllerStatus.Stopped
    AssertError(Check(RemoteComputer, "\Remote\Sync"))
    ' Zero shows that every ServiceController from both runs was disposed, the failing run's
    ' included.
    Assert.Equal(0, ServiceController.OpenHandles)
  End Sub

  <Fact>
  Public Sub ChecksAsAnotherUserWithABase64Password()
    ' Base64 of UTF-8 text with a non-ASCII letter. The second password is not Base64, so decoding
    ' throws and the run yields the error document.
    Dim password As String = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("pa$$wörd"))
    Assert.Equal(8, ChannelValues(Check("localhost", "\Reports\Nightly", user:="DOMAIN\user", password:=password)).Count)
    AssertError(Check("localhost", "\Reports\Nightly", user:="DOMAIN\user", password:="not Base64!"))
  End Sub

  <Fact>
  Public Sub ListsTasksDepthFirstWithHiddenOnesOnlyOnRequest()
    Dim separator As String = StringDecoder.Decode(615665517)
    ' List mode writes nothing to standard output; the list goes to the log.
    Assert.Equal(String.Empty, Check("localhost", String.Empty, list:=True))
    ' Reports' own tasks come before its Archive subfolder, and Backup comes last; the hidden task
    ' is absent.
    Assert.Contains(StringDecoder.Decode(615664441) & String.Join(separator, {"\Cleanup", "\Reports\Nightly", "\Reports\Never", "\Reports\Archive\Purge", "\Backup\Weekly"}) & Environment.NewLine, errors.ToString())
    Check("localhost", String.Empty, list:=True, hidden:=True)
    Assert.Contains(String.Join(separator, {"\Reports\Never", "\Reports\Hidden", "\Reports\Archive\Purge"}), errors.ToString())
    ' Checking by path finds the hidden task without the hidden flag.
    Assert.Equal(8, ChannelValues(Check("localhost", "\Reports\Hidden")).Count)
  End Sub

  <Fact>
  Public Sub ATaskThatTheComputerDoesNotHoldIsAnError()
    AssertError(Check("localhost", "\Reports\Missing"))
  End Sub

  <Fact>
  Public Sub StartedWithoutArgumentsShowsTheUsage()
    ' Runs the built program with no arguments. Standard error is read to the end before
    ' WaitForExit, so a full pipe cannot stall the child.
    Dim start As New ProcessStartInfo("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TaskSchedulerMonitor.exe")) With {.UseShellExecute = False, .RedirectStandardError = True}
    Using program As Process = Process.Start(start)
      Dim usage As String = program.StandardError.ReadToEnd()
      program.WaitForExit()
      Assert.Equal(2, program.ExitCode)
      For Each key As Integer In ChannelKeys.Concat({615663228})
        Assert.Contains(StringDecoder.Decode(key), usage)
      Next
    End Using
  End Sub
End Class

' Reports the state of one Windows scheduled task, or lists task paths, through the Task Scheduler
' COM API. Run parses the command line into the module fields, opens a ConnectionSession only when
' a user name is given, checks the remote Task Scheduler service and then reads task data.
' ReadTaskState either logs every task path or finds one task and sends eight channels through
' resultSender. The fields are shared state: ParseArguments fills them, and CheckRemoteService and
' ReadTaskState depend on the normalized computerName it leaves behind. Any exception goes to
' SupportHelpers.HandleError.
Imports System.Collections.ObjectModel, System.ServiceProcess, System.Xml, TaskScheduler

Module ScheduledTaskChecker
  Private debugMode As Boolean = SupportHelpers.IsDebugMode()
  Private log As New ResultLog()
  Private resultSender As New CheckResultSender(log)

  Private userName As String = String.Empty
  Private password As String = String.Empty
  Private computerName As String = String.Empty
  ''' <summary>
  ''' Holds the computer name as the user typed it, before stripping and prefixing. It is used only
  ''' in the not-found message, and this value applies when no computer option is given.
  ''' </summary>
  Private hostName As String = StringDecoder.Decode(615662584)
  Private taskPath As String = String.Empty
  Private listTasks As Boolean = False
  Private includeHidden As Boolean = False
  ''' <summary>
  ''' Filled by ReadTaskState. In list mode the root folder sits at index 0, followed by its
  ''' descendants.
  ''' </summary>
  Private folders As New List(Of ITaskFolder)

  <STAThread>
  Public Sub Run()
    ' Stays Nothing when no user name is given, so the Finally block closes only a session that
    ' this method created.
    Dim session As ConnectionSession = Nothing
    Try
      ParseArguments()
      If userName.Trim.Length > 0 Then
        session = New ConnectionSession(userName, password)
        session.Open()
      End If
      ' The service check must run after ParseArguments has normalized computerName, and before
      ' ReadTaskState clears that name for local use.
      CheckRemoteService()
      ReadTaskState()
    Catch ex As Exception
      SupportHelpers.HandleError(ex, log, False)
    Finally
      If session IsNot Nothing Then
        session.Close()
      End If
    End Try
  End Sub

  Private Sub ParseArguments()
    Dim args As ReadOnlyCollection(Of String) = My.Application.CommandLineArgs

    If args Is Nothing Then
      ShowUsage()
    End If

    ' Each option is either a two-character flag or a three-character prefix followed by its
    ' value. Each value option accepts two prefix spellings. A later argument overwrites an
    ' earlier one.
    For Each arg As String In args
      If arg.Length = 2 Then
        If arg = StringDecoder.Decode(615662472) Then
          listTasks = True
        ElseIf arg = StringDecoder.Decode(615662481) Then
          includeHidden = True
        End If
      End If
      If arg.Length > 3 Then
        Dim prefix As String = arg.Substring(0, 3)
        Select Case prefix
          Case StringDecoder.Decode(615662490), StringDecoder.Decode(615662500)
            userName = arg.Substring(3)
          Case StringDecoder.Decode(615662510), StringDecoder.Decode(615662520)
            password = arg.Substring(3)
          Case StringDecoder.Decode(615662402), StringDecoder.Decode(615662412)
            computerName = arg.Substring(3)
            ' hostName keeps the raw value, while computerName is normalized below.
            hostName = arg.Substring(3)
          Case StringDecoder.Decode(615662422), StringDecoder.Decode(615662432)
            taskPath = arg.Substring(3)
        End Select
      End If
    Next

    log.Write(args, {userName, password})
    ' A computer is always required. A task path is required only when not listing tasks.
    If computerName = String.Empty OrElse (taskPath = String.Empty AndAlso Not listTasks) Then
      ShowUsage()
    End If

    password = SupportHelpers.DecodePassword(password)
    ' Strips every leading occurrence of the StringDecoder value and then adds the prefix back
    ' exactly once, so input with zero or several leading prefixes ends up with one.
    While computerName.StartsWith(StringDecoder.Decode(615663720))
      computerName = computerName.Substring(1)
    End While
    computerName = StringDecoder.Decode(615664655) & computerName
  End Sub

  Private Sub CheckRemoteService()
    ' computerName equals the bare prefix only when nothing was left after stripping. That case,
    ' like a local machine, skips the remote service check.
    If computerName = StringDecoder.Decode(615664655) OrElse SupportHelpers.IsLocalComputer(computerName) Then
      Return
    End If
    log.Write(StringDecoder.Decode(615662442), True)
    ' ServiceController expects the machine name without the prefix, so the prefix is removed for
    ' this call only.
    Using service As New ServiceController(StringDecoder.Decode(615662365), computerName.Replace(StringDecoder.Decode(615664655), String.Empty))
      If service.Status <> ServiceControllerStatus.Running Then
        ' Any status other than Running, including stopped or pending, aborts the run before the
        ' scheduler connection is attempted.
        Throw New ApplicationException(String.Format(StringDecoder.Decode(615662386), service.Status.ToString()))
      End If
    End Using
    log.Write(StringDecoder.Decode(615662828), True)
  End Sub

  ''' <summary>
  ''' Recurses depth-first and adds each child before its own subfolders. A parent therefore always
  ''' precedes its descendants in folders. Passing 0 to GetFolders is the only flag value the API
  ''' accepts.
  ''' </summary>
  Private Sub CollectFolders(parent As ITaskFolder)
    For Each child As ITaskFolder In parent.GetFolders(0)
      folders.Add(child)
      CollectFolders(child)
    Next
  End Sub

  Private Sub ReadTaskState()
    Dim scheduler As New TaskSchedulerClass()
    If computerName = StringDecoder.Decode(615664655) OrElse SupportHelpers.IsLocalComputer(computerName) Then
      ' Passing Nothing to Connect makes the scheduler connect to the local machine with the
      ' current credentials.
      computerName = Nothing
    End If
    scheduler.Connect(computerName, Nothing, Nothing, Nothing)
    folders.Clear()
    If listTasks Then
      folders.Add(scheduler.GetFolder(String.Empty))
      CollectFolders(folders(0))
    Else
      ' For a single task, only the folder that holds it is searched. GetDirectoryName gives that
      ' folder from the full task path.
      folders.Add(scheduler.GetFolder(IO.Path.GetDirectoryName(taskPath)))
    End If

    Dim enumFlags As Integer = 0
    ' Flag 1 asks GetTasks to include hidden tasks. When a specific task is requested, hidden
    ' tasks are always included so the named task can be found. In list mode they are included
    ' only with the hidden-tasks flag.
    If includeHidden OrElse Not listTasks Then
      enumFlags = 1
    End If
    Dim taskCollections As New List(Of IRegisteredTaskCollection)

    For Each folder As ITaskFolder In folders
      taskCollections.Add(folder.GetTasks(enumFlags))
    Next

    If listTasks Then
      Dim taskPaths As New List(Of String)
      For Each collection As IRegisteredTaskCollection In taskCollections
        For Each task As IRegisteredTask In collection
          ' The join separator used below is replaced inside each path, so an entry cannot be
          ' split at a spot that belongs to a path.
          taskPaths.Add(task.Path.Replace(StringDecoder.Decode(615665517), StringDecoder.Decode(615662742)))
        Next
      Next

      log.Write(StringDecoder.Decode(615664441), False)
      log.Write(String.Join(StringDecoder.Decode(615665517), taskPaths.ToArray), True)
      Return
    End If

    Dim foundTask As IRegisteredTask = Nothing
    For Each collection As IRegisteredTaskCollection In taskCollections
      For Each task As IRegisteredTask In collection
        ' The comparison ignores case. In single-task mode there is only one collection, so the
        ' first match is the result.
        If task.Path.ToLower = taskPath.ToLower Then
          foundTask = task
          Exit For
        End If
      Next
    Next

    If foundTask Is Nothing Then
      ' The message reports the task path as given and hostName, the computer name before
      ' normalization.
      Throw New ApplicationException(String.Format(StringDecoder.Decode(615662751), taskPath, hostName))
    End If

    Dim stateValue As Int64 = 0
    Select Case foundTask.State
      Case TaskState.Disabled
        ' Each state value comes from parsing a StringDecoder string as hexadecimal. A state not
        ' listed here leaves stateValue at 0.
        stateValue = Convert.ToInt64(StringDecoder.Decode(615662663), 16)
      Case TaskState.Queued
        stateValue = Convert.ToInt64(StringDecoder.Decode(615662680), 16)
      Case TaskState.Ready
        stateValue = Convert.ToInt64(StringDecoder.Decode(615662697), 16)
      Case TaskState.Running
        stateValue = Convert.ToInt64(StringDecoder.Decode(615662714), 16)
      Case TaskState.Unknown
        stateValue = Convert.ToInt64(StringDecoder.Decode(615662603), 16)
    End Select

    ' LastTaskResult is a signed 32-bit code but is reported as unsigned (see ToUnsigned).
    Dim lastResult As Int64 = ToUnsigned(foundTask.LastTaskResult)
    ' A last-run year more than ten years below the current year is taken to mean the task never
    ' ran. Such a time would also produce a huge elapsed value.
    If foundTask.LastRunTime.Year < DateTime.Now.Year - 10 Then
      lastResult = 267011 'task has not yet run
    End If

    Dim secondsSinceLastRun As String = StringDecoder.Decode(615662620)
    ' If the subtraction or CLng overflows, secondsSinceLastRun keeps its default from
    ' StringDecoder. The same holds for secondsToNextRun below.
    Try
      secondsSinceLastRun = CStr(CLng((DateTime.Now - foundTask.LastRunTime).TotalSeconds))
    Catch
    End Try
    Dim secondsToNextRun As String = StringDecoder.Decode(615662620)
    Try
      secondsToNextRun = CStr(CLng((foundTask.NextRunTime - DateTime.Now).TotalSeconds))
    Catch
    End Try

    ' The eight channels are added in the same order as the channelNames list in ShowUsage.
    resultSender.AddChannel(StringDecoder.Decode(615662629), secondsSinceLastRun, True, CheckResultSender.IntervalUnit.TimeSeconds, String.Empty, CheckResultSender.Comparison.notset, CheckResultSender.[Operator].notset, CheckResultSender.Scale.notset, CheckResultSender.ValueMode.Absolute, CheckResultSender.Severity.Normal, CheckResultSender.Priority.Normal, CheckResultSender.Category.Default, CheckResultSender.DataKind.NotSet, String.Empty, 999, CheckResultSender.Flag.None, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
    resultSender.AddChannel(StringDecoder.Decode(615662644), secondsToNextRun, True, CheckResultSender.IntervalUnit.TimeSeconds, String.Empty, CheckResultSender.Comparison.notset, CheckResultSender.[Operator].notset, CheckResultSender.Scale.notset, CheckResultSender.ValueMode.Absolute, CheckResultSender.Severity.Normal, CheckResultSender.Priority.Normal, CheckResultSender.Category.Default, CheckResultSender.DataKind.NotSet, String.Empty, 999, CheckResultSender.Flag.None, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
    resultSender.AddChannel(StringDecoder.Decode(615663043), CStr(foundTask.NumberOfMissedRuns), True, CheckResultSender.IntervalUnit.Count, String.Empty, CheckResultSender.Comparison.notset, CheckResultSender.[Operator].notset, CheckResultSender.Scale.notset, CheckResultSender.ValueMode.Absolute, CheckResultSender.Severity.Normal, CheckResultSender.Priority.Normal, CheckResultSender.Category.Default, CheckResultSender.DataKind.NotSet, String.Empty, 999, CheckResultSender.Flag.None, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
    resultSender.AddChannel(StringDecoder.Decode(615663061), CStr(foundTask.Definition.Triggers.Count), True, CheckResultSender.IntervalUnit.Count, String.Empty, CheckResultSender.Comparison.notset, CheckResultSender.[Operator].notset, CheckResultSender.Scale.notset, CheckResultSender.ValueMode.Absolute, CheckResultSender.Severity.Normal, CheckResultSender.Priority.Normal, CheckResultSender.Category.Default, CheckResultSender.DataKind.NotSet, String.Empty, 999, CheckResultSender.Flag.None, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
    resultSender.AddChannel(StringDecoder.Decode(615663076), CStr(foundTask.Definition.Actions.Count), True, CheckResultSender.IntervalUnit.Count, String.Empty, CheckResultSender.Comparison.notset, CheckResultSender.[Operator].notset, CheckResultSender.Scale.notset, CheckResultSender.ValueMode.Absolute, CheckResultSender.Severity.Normal, CheckResultSender.Priority.Normal, CheckResultSender.Category.Default, CheckResultSender.DataKind.NotSet, String.Empty, 999, CheckResultSender.Flag.None, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
    ' The last result goes out twice: once with a Custom unit and the lookup-style string
    ' argument, and once as a plain Count.
    resultSender.AddChannel(StringDecoder.Decode(615663090), CStr(lastResult), True, CheckResultSender.IntervalUnit.Custom, String.Empty, CheckResultSender.Comparison.notset, CheckResultSender.[Operator].notset, CheckResultSender.Scale.notset, CheckResultSender.ValueMode.Absolute, CheckResultSender.Severity.Normal, CheckResultSender.Priority.Normal, CheckResultSender.Category.Default, CheckResultSender.DataKind.NotSet, StringDecoder.Decode(615662980), 999, CheckResultSender.Flag.None, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
    resultSender.AddChannel(StringDecoder.Decode(615663015), CStr(lastResult), True, CheckResultSender.IntervalUnit.Count, String.Empty, CheckResultSender.Comparison.notset, CheckResultSender.[Operator].notset, CheckResultSender.Scale.notset, CheckResultSender.ValueMode.Absolute, CheckResultSender.Severity.Normal, CheckResultSender.Priority.Normal, CheckResultSender.Category.Default, CheckResultSender.DataKind.NotSet, String.Empty, 999, CheckResultSender.Flag.None, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
    resultSender.AddChannel(StringDecoder.Decode(615663037), CStr(stateValue), True, CheckResultSender.IntervalUnit.Custom, String.Empty, CheckResultSender.Comparison.notset, CheckResultSender.[Operator].notset, CheckResultSender.Scale.notset, CheckResultSender.ValueMode.Absolute, CheckResultSender.Severity.Normal, CheckResultSender.Priority.Normal, CheckResultSender.Category.Default, CheckResultSender.DataKind.NotSet, StringDecoder.Decode(615662980), 999, CheckResultSender.Flag.None, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty)

    ' Called after the eight channels, just before Send. This overload takes only a StringDecoder
    ' value.
    resultSender.AddChannel(StringDecoder.Decode(615665525))
    resultSender.Send()
  End Sub

  ''' <summary>
  ''' Reinterprets the bits of a negative Int32 as an unsigned value by adding 2^32. For example, -1
  ''' becomes 4294967295, while 5 stays 5.
  ''' </summary>
  Private Function ToUnsigned(ByVal value As Int32) As Int64
    If value < 0 Then
      Return value + 4294967296
    Else
      Return value
    End If
  End Function

  ''' <summary>
  ''' Passes the usage text and the same eight channel names that ReadTaskState emits to
  ''' SupportHelpers.ShowUsage. The names must stay in step with the AddChannel calls.
  ''' </summary>
  Private Sub ShowUsage()
    Dim usageLines As New List(Of String) From {
      StringDecoder.Decode(615662926), StringDecoder.Decode(615662871), StringDecoder.Decode(615662905), StringDecoder.Decode(615663327), StringDecoder.Decode(615663244), StringDecoder.Decode(615663286)
    }

    Dim channelNames As New List(Of String) From {
      StringDecoder.Decode(615662629), StringDecoder.Decode(615662644), StringDecoder.Decode(615663043), StringDecoder.Decode(615663061), StringDecoder.Decode(615663076), StringDecoder.Decode(615663090), StringDecoder.Decode(615663015), StringDecoder.Decode(615663037)
    }

    SupportHelpers.ShowUsage(StringDecoder.Decode(615663228), usageLines, log, channelNames, False)
  End Sub

End Module

''' <summary>
''' Collects the channels of a check and writes them as the result document on standard output.
''' </summary>
Public Class CheckResultSender
  Public Enum IntervalUnit
    TimeSeconds
    Count
    Custom
  End Enum

  Public Enum Comparison
    notset
  End Enum

  Public Enum [Operator]
    notset
  End Enum

  Public Enum Scale
    notset
  End Enum

  Public Enum ValueMode
    Absolute
  End Enum

  Public Enum Severity
    Normal
  End Enum

  Public Enum Priority
    Normal
  End Enum

  Public Enum Category
    [Default]
  End Enum

  Public Enum DataKind
    NotSet
  End Enum

  Public Enum Flag
    None
  End Enum

  Private ReadOnly log As ResultLog
  Private ReadOnly channels As New List(Of XElement)
  Private message As String = String.Empty

  Public Sub New(log As ResultLog)
    Me.log = log
  End Sub

  ''' <summary>
  ''' Adds a channel with an element for each argument, named after its parameter. Empty texts and
  ''' the members that mean unset are left out.
  ''' </summary>
  Public Sub AddChannel(name As String, value As String, enabled As Boolean, unit As IntervalUnit, customUnit As String, comparison As Comparison, [operator] As [Operator], scale As Scale, valueMode As ValueMode, severity As Severity, priority As Priority, category As Category, dataKind As DataKind, valueLookup As String, limit As Integer, flag As Flag, text1 As String, text2 As String, text3 As String, text4 As String, text5 As String, text6 As String)
    Dim values As Object() = {name, value, enabled, unit, customUnit, comparison, [operator], scale, valueMode, severity, priority, category, dataKind, valueLookup, limit, flag, text1, text2, text3, text4, text5, text6}
    Dim parameters As Reflection.ParameterInfo() = Reflection.MethodBase.GetCurrentMethod().GetParameters()
    Dim channel As New XElement("channel")
    For i As Integer = 0 To values.Length - 1
      Dim text As String = values(i).ToString()
      If text <> String.Empty AndAlso Not (TypeOf values(i) Is [Enum] AndAlso (text.ToLower = "notset" OrElse text = "None")) Then
        channel.Add(New XElement(parameters(i).Name, text))
      End If
    Next
    channels.Add(channel)
  End Sub

  Public Sub AddChannel(text As String)
    message = text
  End Sub

  Public Sub Send()
    Console.WriteLine(<result><%= channels %><text><%= message %></text></result>)
    log.Write("Result sent.", True)
  End Sub
End Class

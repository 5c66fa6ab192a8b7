''' <summary>
''' Does the display program's part: standard input stands in for the decoder's serial line, each
''' byte goes to PassByte, and every DataReady prints the slots that changed since the last one.
''' </summary>
Module Program

  Private ReadOnly Screen As New Object
  Private Board As clsConsole
  ''' <summary>What the last DataReady showed; the screen starts blank.</summary>
  Private Shown() As String

  Sub Main()
    Board = New clsConsole
    Console.WriteLine(Board.ConsoleDescription)
    Shown = Enumerable.Repeat("", Board.Data_Fields.Length).ToArray()
    AddHandler Board.DataReady, AddressOf OnDataReady
    AddHandler Board.DataEvent, AddressOf OnDataEvent

    Using input = Console.OpenStandardInput()
      Dim b As Integer = input.ReadByte()
      Do While b >= 0
        Board.PassByte(CByte(b))
        b = input.ReadByte()
      Loop
    End Using

    ' The columns are rebuilt every 5 s on the class's timer: wait past the next rebuild.
    Threading.Thread.Sleep(6000)
  End Sub

  Private Sub OnDataReady(ByVal Data_Fields() As String)
    SyncLock Screen
      For i As Integer = 0 To Data_Fields.Length - 1
        Dim value As String = Data_Fields(i)
        If value <> Shown(i) Then
          Shown(i) = value
          If value.EndsWith(vbCrLf) Then value = value.Substring(0, value.Length - 2)
          Console.WriteLine(Board.AvailableDataFields(i) & " = " & value.Replace(vbCrLf, " | "))
        End If
      Next
    End SyncLock
  End Sub

  Private Sub OnDataEvent(ByVal EventDescription As String)
    SyncLock Screen
      Console.WriteLine("Event: " & EventDescription)
    End SyncLock
  End Sub

End Module

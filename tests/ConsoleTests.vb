''' <summary>
''' Drives clsConsole as the display program does: records go in byte by byte through PassByte and
''' results are read from Data_Fields and the two events.
''' </summary>
Public Class ConsoleTests

  ''' <summary>
  ''' Wraps one clsConsole for a test. It counts the DataReady events raised while feeding, collects
  ''' each DataEvent name, and signals when a timer-driven column rebuild is seen.
  ''' </summary>
  Private Class Board
    Public WithEvents Console As New clsConsole
    ''' <summary>DataReady events raised on the feeding thread, so timer ticks don't count.</summary>
    Public Ready As Integer
    Public ReadOnly Events As New List(Of String)
    Public ReadOnly ColumnsBuilt As New Threading.ManualResetEventSlim
    ''' <summary>
    ''' Records the id of the thread that builds the Board, which is the thread that later calls
    ''' Feed. A DataReady on any other thread therefore comes from the class's timer.
    ''' </summary>
    Private ReadOnly feeder As Integer = Environment.CurrentManagedThreadId

    Public Sub Raw(ByVal chars As String)
      For Each b In Text.Encoding.ASCII.GetBytes(chars)
        Console.PassByte(b)
      Next
    End Sub

    ''' <summary>
    ''' Each record is closed with a bare CR. Raw is used instead where a test needs CRLF, a missing
    ''' terminator or junk between records.
    ''' </summary>
    Public Sub Feed(ByVal ParamArray records() As String)
      For Each r In records
        Raw(r & vbCr)
      Next
    End Sub

    Public Function F(ByVal i As Integer) As String
      Return Console.Data_Fields(i)
    End Function

    ''' <summary>
    ''' Feed-thread events only bump Ready. A timer event counts as a finished rebuild only once
    ''' slot 170 no longer holds the starting "#", so that Wait in the timer test returns after real
    ''' columns exist.
    ''' </summary>
    Private Sub OnReady(ByVal fields() As String) Handles Console.DataReady
      If Environment.CurrentManagedThreadId = feeder Then
        Ready += 1
      ElseIf fields(170) <> "#" Then
        ColumnsBuilt.Set()
      End If
    End Sub

    Private Sub OnEvent(ByVal name As String) Handles Console.DataEvent
      Events.Add(name)
    End Sub
  End Class

  ''' <summary>
  ''' The surname holds extra characters that the race-position test expects stripped to "Smith".
  ''' The first name is expected back as the initial "J".
  ''' </summary>
  Private Const JohnSmith As String = "$A,""R1"",""7"",100,""John"",""Sm*ith(i)"",""U-SA"",5"
  Private Const AnnLee As String = "$A,""R2"",""8"",101,""Ann"",""Lee"",""GBR"",6"

  <Fact>
  Public Sub Framing_SkipsNoiseHalfRecordsAndRecordsWithoutComma()
    Dim b As New Board
    ' A line that does not start with "$" is dropped. Ready stays 0 and slot 5 keeps its starting
    ' "#".
    b.Raw("noise,1,2" & vbCr & vbLf)
    Assert.Equal(0, b.Ready)
    Assert.Equal("#", b.F(5))

    ' The unterminated "$B,9" is cut off by the next "$" and never applied. Both complete records
    ' that follow it do land.
    b.Raw("$B,9,""Half" & "$B,5,""Heat 1""" & vbCr & vbLf & "$C,3,""Karts""" & vbCr & vbLf)
    Assert.Equal("5", b.F(5))
    Assert.Equal("Heat 1", b.F(6))
    Assert.Equal("Karts", b.F(9))

    ' A bare "$I" with no comma is ignored and does not clear the slots.
    b.Feed("$I")
    Assert.Equal("5", b.F(5))
  End Sub

  <Fact>
  Public Sub RunRecord_FillsRunSlotsAndRedrawsOnlyOnChange()
    Dim b As New Board
    b.Feed("$B,5,""Heat 1""")
    Assert.Equal(1, b.Ready)
    Assert.Equal("5", b.F(5))
    Assert.Equal("Heat 1", b.F(6))

    ' A record identical to the last one raises no second DataReady.
    b.Feed("$B,5,""Heat 1""")
    Assert.Equal(1, b.Ready)

    b.Feed("$B,5,""Heat 2""")
    Assert.Equal(2, b.Ready)
    Assert.Equal("Heat 2", b.F(6))
  End Sub

  <Fact>
  Public Sub ClassRecord_FillsRaceClassWithoutRedraw()
    Dim b As New Board
    b.Feed("$C,3,""Junior Karts""")
    Assert.Equal("Junior Karts", b.F(9))
    Assert.Equal(0, b.Ready)
  End Sub

  <Fact>
  Public Sub TrackInfo_FillsNameAndLength()
    Dim b As New Board
    b.Feed("$E,""TRACKNAME"",""Lakeside""", "$E,""TRACKLENGTH"",""1.25""")
    Assert.Equal("Lakeside", b.F(7))
    Assert.Equal("1.25", b.F(8))
  End Sub

  <Fact>
  Public Sub Heartbeat_FillsTimesAndRaisesFlagAndOneLapEvents()
    Dim b As New Board
    ' The count "001" shows as "1" and "Green " loses its trailing space.
    b.Feed("$F,001,""00:09:00"",""14:01:02"",""00:01:00"",""Green """)
    ' The first heartbeat after start raises no one-lap event, even at one lap to go.
    Assert.Equal({"AMB_RMon_GreenFlag"}, b.Events)
    Assert.Equal({"1", "00:09:00", "14:01:02", "00:01:00", "Green"}, b.Console.Data_Fields.Take(5))

    b.Feed("$F,002,""00:08:00"",""14:02:02"",""00:02:00"",""Green""",
           "$F,001,""00:07:00"",""14:03:02"",""00:03:00"",""Yellow""",
           "$F,000,""00:06:00"",""14:04:02"",""00:04:00"",""Red""",
           "$F,000,""00:05:00"",""14:05:02"",""00:05:00"",""Finish""")
    ' Going from 2 laps to 1 raises OneLapToGo before the Yellow flag event of the same record.
    Assert.Equal({"AMB_RMon_GreenFlag", "AMB_RMon_OneLapToGo", "AMB_RMon_YellowFlag",
                  "AMB_RMon_RedFlag", "AMB_RMon_FinishFlag"}, b.Events)
    ' A count of "000" leaves slot 0 empty.
    Assert.Equal("", b.F(0))
  End Sub

  <Fact>
  Public Sub RacePosition_FillsTopTenAndLastVehicle()
    Dim b As New Board
    b.Feed(JohnSmith, AnnLee, "$G,1,""R1"",3,""00:01:02.500""", "$G,2,""R2"",3,""00:00:58.1""")
    Assert.Equal({"1", "2", "*"}, {b.F(100), b.F(101), b.F(102)})
    ' The 10x slots take the number, 12x the registration, 13x the initial, 14x the surname, 15x
    ' the laps and 16x the time. The time's leading "00:" is dropped, so "00:01:02.500" becomes
    ' "01:02.500".
    Assert.Equal({"7", "R1", "J", "Smith", "3", "01:02.500", ""},
                 {b.F(110), b.F(120), b.F(130), b.F(140), b.F(150), b.F(160), b.F(171)})
    Assert.Equal({"8", "A", "Lee", "58.1"}, {b.F(111), b.F(131), b.F(141), b.F(161)})
    ' Slots 181–183 hold the last vehicle's position, laps and time. Slots 187–189 hold its
    ' initial, surname and number.
    Assert.Equal({"2", "3", "58.1", "A", "Lee", "8"},
                 {b.F(181), b.F(182), b.F(183), b.F(187), b.F(188), b.F(189)})

    ' Two drivers are known, so position 5 is not placed, though it is the last vehicle.
    b.Feed("$G,5,""R1"",4,""00:02:00""")
    Assert.Equal("*", b.F(104))
    ' The unplaced position still becomes the last vehicle.
    Assert.Equal({"5", "J"}, {b.F(181), b.F(187)})

    ' A first position above one keeps the slots before it blank for their own drivers.
    b = New Board
    b.Feed(JohnSmith, AnnLee, "$G,2,""R2"",3,""1:00""")
    ' Position 2 is placed while slot 110 stays blank until position 1 arrives.
    Assert.Equal({"1", "", "2", "8"}, {b.F(100), b.F(110), b.F(101), b.F(111)})
    b.Feed("$G,1,""R1"",3,""1:00""")
    Assert.Equal({"7", "8"}, {b.F(110), b.F(111)})
  End Sub

  <Fact>
  Public Sub PracticePosition_FillsTopTenAndLastVehicle()
    Dim b As New Board
    b.Feed(JohnSmith, AnnLee, "$H,1,""R2"",4,""00:00:59.9""", "$H,2,""R1"",2,""00:01:03.0""")
    ' Practice uses the 30–90 slot groups in the same order as the race groups. Slots 184–186 hold
    ' the last practice vehicle.
    Assert.Equal({"1", "8", "R2", "A", "Lee", "4", "59.9"},
                 {b.F(30), b.F(40), b.F(50), b.F(60), b.F(70), b.F(80), b.F(90)})
    Assert.Equal({"2", "7", "J", "Smith", "01:03.0"}, {b.F(31), b.F(41), b.F(61), b.F(71), b.F(91)})
    Assert.Equal("*", b.F(32))
    Assert.Equal({"2", "2", "01:03.0", "J", "Smith", "7"},
                 {b.F(184), b.F(185), b.F(186), b.F(187), b.F(188), b.F(189)})

    b = New Board
    b.Feed(JohnSmith, AnnLee, "$H,2,""R2"",4,""1:00""")
    Assert.Equal({"1", "", "2", "8"}, {b.F(30), b.F(40), b.F(31), b.F(41)})
  End Sub

  <Fact>
  Public Sub Passing_ShowsLastLapAfterNextRacePosition()
    Dim b As New Board
    b.Feed(JohnSmith, "$G,1,""R1"",1,""00:01:00""", "$J,""R1"",""00:01:01.250"",""00:02:01.250""")
    ' A passing record alone does not fill slot 171. The last lap 01:01.250 appears only with the
    ' next race-position record for that car.
    Assert.Equal("", b.F(171))
    b.Feed("$G,1,""R1"",2,""00:02:01.250""")
    Assert.Equal("01:01.250", b.F(171))
  End Sub

  <Fact>
  Public Sub Clear_BlanksEverySlotAndForgetsDrivers()
    Dim b As New Board
    b.Feed("$B,5,""Heat 1""", JohnSmith, AnnLee, "$G,1,""R1"",3,""1:00""")
    Dim before = b.Ready
    ' An "$I" with fields blanks every slot and raises DataReady.
    b.Feed("$I,""14:00:00.000"",""14 dec 26""")
    Assert.True(b.Ready > before)
    Assert.All(b.Console.Data_Fields, Sub(v) Assert.Equal("", v))

    ' Only R2 is known since the clear, so position 2 is not placed.
    b.Feed("$G,2,""R2"",3,""1:00""")
    Assert.Equal({"*", "*"}, {b.F(100), b.F(101)})
    b.Feed("$G,1,""R1"",3,""1:00""")
    ' Slot 130 is blank because R1's driver record was dropped by the clear.
    Assert.Equal({"1", "R1", ""}, {b.F(100), b.F(120), b.F(130)})
  End Sub

  <Fact>
  Public Sub Timer_BuildsTenRowColumnsWithRotatingExtraRows()
    Dim b As New Board
    For i As Integer = 1 To 12
      b.Feed($"$A,""R{i}"",""{i}"",{i},""First"",""Driver{i}"",""NZL"",1", $"$G,{i},""R{i}"",{i},""00:00:{i:00}""")
    Next
    b.Feed("$J,""R2"",""00:00:41.5"",""00:01:00""", "$H,1,""R3"",2,""00:00:40.0""")

    ' Rebuilds run on the class's timer, so the test waits up to 15 s for the flag set in OnReady.
    Assert.True(b.ColumnsBuilt.Wait(TimeSpan.FromSeconds(15)), "no column rebuild within 15 s")
    ' Each column is joined with CRLF, so splitting leaves a trailing empty element. In rows(10),
    ' ten rows give eleven elements.
    Dim rows = Function(i As Integer) b.F(i).Split({vbCrLf}, StringSplitOptions.None)
    Assert.Equal({"1", "-", "-", "-", "-", "-", "-", "-", "-", "-", ""}, rows(10))
    Assert.Equal({"R3", "-"}, rows(17).Take(2))
    ' Slot 20 lists all twelve positions, not just ten.
    Assert.Equal({"1", "2", "3", "4", "5", "6", "7", "8", "9", "10", "11", "12", ""}, rows(20))
    Assert.Equal("Driver11", rows(23)(10))
    ' Row 2 shows R2's passing lap "41.5", while rows 1 and 3 have none.
    Assert.Equal({"", "41.5", ""}, rows(170).Take(3))
    Assert.Equal(13, rows(29).Length)
  End Sub

  <Theory>
  <InlineData("SMITH, JOHN", "John Smith")>
  <InlineData("o'brien, pat", "Pat O'Brien")>
  <InlineData("MARY ANN SMITH", "Mary Ann Smith")>
  <InlineData("smith", "Smith")>
  <InlineData("  ", "")>
  Public Sub ConvertToCamelCase_PutsFirstNameFirst(ByVal name As String, ByVal expected As String)
    ' A fresh clsConsole is enough. "LAST, FIRST" is reordered to "First Last", each word is
    ' capitalised, and a blank name gives "".
    Assert.Equal(expected, New clsConsole().glob_ConvertToCamelCase(name))
  End Sub

End Class

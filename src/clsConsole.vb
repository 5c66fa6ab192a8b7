' Turns a byte stream of '$'-started, carriage-return-ended, comma-separated timing packets into a
' flat array of display strings, and raises DataReady when that array changes. PassByte frames the
' bytes into a buffer, ValidatePacket cuts the packet at its last carriage return, and ParsePacket
' sends the fields to a Command_* handler chosen by the first field. The handlers update one
' shared driver list, the race and practice position lists, and Data_Fields. A System.Timers.Timer
' rebuilds multi-line column strings every five seconds: the top ten positions plus a rotating
' block of extra rows. Parsing and the timer rebuild both hold oDataLock, because they read and
' write the same lists and array from different threads.
Imports System.Text
Imports System.Timers
Public Class clsConsole

  Public bDEBUGSTOP As Boolean = False

  ''' <summary>
  ''' Starting buffer of 1025 bytes. PassByte replaces it with a 513-byte buffer (indices 0 to 512)
  ''' at every start byte, so the 512 limit checks in PassByte match that re-created size rather
  ''' than this one.
  ''' </summary>
  Private myBytes(1024) As Byte
  ''' <summary>
  ''' Subscribers receive the Data_Fields array itself, not a copy. A handler that keeps the
  ''' reference will see later writes by the parser or the timer unless it copies the values out.
  ''' </summary>
  Public Event DataReady(ByVal Data_Fields() As String)
  ''' <summary>
  ''' Carries one of the AvailableDataEvents strings. Command_F raises it for the one-lap-to-go and
  ''' flag changes.
  ''' </summary>
  Public Event DataEvent(ByVal EventDescription As String)
  Public Event ChangeDrawSpeed(ByVal HighSpeed As Boolean)

  ''' <summary>
  ''' PassByte stores ordinary bytes only while the state is InPacket. EndReached, set after a
  ''' carriage return, makes it ignore bytes until the next '$'. StartFound is set and overwritten
  ''' within the same branch.
  ''' </summary>
  Public Enum ReadState As Integer
    Created = 0
    StartFound = 1
    InPacket = 2
    EndReached = 3
  End Enum

  ''' <summary>
  ''' Each member's value is the serial setting itself: 9600 baud, 8 data bits, parity 0, 1 stop
  ''' bit, flow control 0. _Parity and _FlowCntrl share the value 0.
  ''' </summary>
  Public Enum SerialPortInfo As Integer
    _Baud = 9600
    _DataBits = 8
    _Parity = 0
    _StopBit = 1
    _FlowCntrl = 0
  End Enum

  ''' <summary>
  ''' Starts as Created, so every byte before the first '$' is discarded.
  ''' </summary>
  Private rs As ReadState = ReadState.Created

  ''' <summary>
  ''' Next free index in myBytes. It is reset to 1 on each '$' because index 0 holds the '$' itself.
  ''' </summary>
  Private iNextBytePos As Integer = 255
  ''' <summary>
  ''' STX is ASCII '$' and ETX is carriage return. The '$' is kept as the first buffered byte, which
  ''' is why the first split field reads "$A", "$F" and so on in ParsePacket.
  ''' </summary>
  Private Const STX As Integer = &H24
  Private Const ETX As Integer = &HD
  Private Const Delimiter As Integer = &H2C

  ''' <summary>
  ''' Defaults to 9600 through the _Baud member.
  ''' </summary>
  Public SerialBaudRate As Integer = SerialPortInfo._Baud
  Public mySerialPortInfo As SerialPortInfo

#Region "variables"
  ''' <summary>
  ''' Drives BuildPracticeColumns and BuildRaceColumns. Its Elapsed handler runs on a thread-pool
  ''' thread, separate from whatever thread feeds PassByte.
  ''' </summary>
  Private WithEvents tmrBlockMove As New Timers.Timer
  Private Const iBlockMoveInterval As Integer = 5000
  ''' <summary>
  ''' Guards the lists and Data_Fields. PassByte holds it around packet handling, and the timer
  ''' handler holds it around the column rebuild.
  ''' </summary>
  Private ReadOnly oDataLock As New Object
  ''' <summary>
  ''' Number of list slots always written as the top rows of each column string. Slots beyond it
  ''' appear only through the rotating block.
  ''' </summary>
  Private iNumStaticFieldRows As Integer = 10
  ''' <summary>
  ''' The rotating loop runs from 0 To this value inclusive, so a value of 1 appends up to two extra
  ''' rows per timer tick.
  ''' </summary>
  Private iNumOfAdditionalFieldBlockSize As Integer = 1
#End Region

  Public ConsoleDescription As String = "RMon_20250317_Top10Static_1RowField"

#Region "DataStore"
  ''' <summary>
  ''' Each name carries its Data_Fields index in brackets, and the handlers write by those fixed
  ''' numbers. Inserting or reordering names would shift the meaning of every later slot; the array
  ''' has 190 entries, indices 0 to 189.
  ''' </summary>
  Public AvailableDataFields() As String = {"Laps To Go[0]", "Time To Go[1]", "Time Of Day[2]", "Race Time[3]",
                                            "Flag Status[4]", "Run ID[5]", "Run Desc[6]", "TrackName[7]", "TrackLength[8]", "RaceClass[9]",
                                            "PracField_Position[10]", "PracField_VehicleNum[11]", "PracField_FirstName[12]",
                                            "PracField_LastName[13]", "PracField_Nationality[14]", "PracField_Class[15]",
                                            "PracField_AddInfo[16]", "PracField_VRegNumber[17]", "PracField_BestLap[18]",
                                            "PracField_BestTime[19]", "RaceField_Position[20]", "RaceField_VehicleNum[21]",
                                            "RaceField_FirstName[22]", "RaceField_LastName[23]", "RaceField_Nationality[24]",
                                            "RaceField_Class[25]", "RaceField_AddInfo[26]", "RaceField_VRegNumber[27]",
                                            "RaceField_RaceNumerOfLaps[28]", "RaceField_TotalTime[29]",
                                            "POS1_Prac_Pos[30]", "POS2_Prac_Pos[31]", "POS3_Prac_Pos[32]",
                                            "POS4_Prac_Pos[33]", "POS5_Prac_Pos[34]", "POS6_Prac_Pos[35]",
                                            "POS7_Prac_Pos[36]", "POS8_Prac_Pos[37]", "POS9_Prac_Pos[38]", "POS10_Prac_Pos[39]",
                                            "POS1_Prac_VNum[40]", "POS2_Prac_VNum[41]", "POS3_Prac_VNum[42]", "POS4_Prac_VNum[43]",
                                            "POS5_Prac_VNum[44]", "POS6_Prac_VNum[45]", "POS7_Prac_VNum[46]",
                                            "POS8_Prac_VNum[47]", "POS9_Prac_VNum[48]", "POS10_Prac_VNum[49]",
                                            "POS1_Prac_VRegNum[50]", "POS2_Prac_VRegNum[51]", "POS3_Prac_VRegNum[52]",
                                            "POS4_Prac_VRegNum[53]", "POS5_Prac_VRegNum[54]", "POS6_Prac_VRegNum[55]",
                                            "POS7_Prac_VRegNum[56]", "POS8_Prac_VRegNum[57]", "POS9_Prac_VRegNum[58]",
                                            "POS10_Prac_VRegNum[59]",
                                            "POS1_Prac_FirstName[60]", "POS2_Prac_FirstName[61]", "POS3_Prac_FirstName[62]",
                                            "POS4_Prac_FirstName[63]", "POS5_Prac_FirstName[64]", "POS6_Prac_FirstName[65]",
                                            "POS7_Prac_FirstName[66]", "POS8_Prac_FirstName[67]", "POS9_Prac_FirstName[68]",
                                            "POS10_Prac_FirstName[69]",
                                            "POS1_Prac_LastName[70]", "POS2_Prac_LastName[71]", "POS3_Prac_LastName[72]",
                                            "POS4_Prac_LastName[73]", "POS5_Prac_LastName[74]", "POS6_Prac_LastName[75]",
                                            "POS7_Prac_LastName[76]", "POS8_Prac_LastName[77]", "POS9_Prac_LastName[78]",
                                            "POS10_Prac_LastName[79]",
                                            "POS1_Prac_BestLap[80]", "POS2_Prac_BestLap[81]", "POS3_Prac_BestLap[82]",
                                            "POS4_Prac_BestLap[83]", "POS5_Prac_BestLap[84]", "POS6_Prac_BestLap[85]",
                                            "POS7_Prac_BestLap[86]", "POS8_Prac_BestLap[87]", "POS9_Prac_BestLap[88]",
                                            "POS10_Prac_BestLap[89]",
                                            "POS1_Prac_BestTime[90]", "POS2_Prac_BestTime[91]", "POS3_Prac_BestTime[92]",
                                            "POS4_Prac_BestTime[93]", "POS5_Prac_BestTime[94]", "POS6_Prac_BestTime[95]",
                                            "POS7_Prac_BestTime[96]", "POS8_Prac_BestTime[97]", "POS9_Prac_BestTime[98]",
                                            "POS10_Prac_BestTime[99]",
                                            "POS1_Race_Pos[100]", "POS2_Race_Pos[101]", "POS3_Race_Pos[102]",
                                            "POS4_Race_Pos[103]", "POS5_Race_Pos[104]", "POS6_Race_Pos[105]",
                                            "POS7_Race_Pos[106]", "POS8_Race_Pos[107]", "POS9_Race_Pos[108]", "POS10_Race_Pos[109]",
                                            "POS1_Race_VNum[110]", "POS2_Race_VNum[111]", "POS3_Race_VNum[112]", "POS4_Race_VNum[113]",
                                            "POS5_Race_VNum[114]", "POS6_Race_VNum[115]", "POS7_Race_VNum[116]",
                                            "POS8_Race_VNum[117]", "POS9_Race_VNum[118]", "POS10_Race_VNum[119]",
                                            "POS1_Race_VRegNum[120]", "POS2_Race_VRegNum[121]", "POS3_Race_VRegNum[122]",
                                            "POS4_Race_VRegNum[123]", "POS5_Race_VRegNum[124]", "POS6_Race_VRegNum[125]",
                                            "POS7_Race_VRegNum[126]", "POS8_Race_VRegNum[127]", "POS9_Race_VRegNum[128]",
                                            "POS10_Race_VRegNum[129]",
                                            "POS1_Race_FirstName[130]", "POS2_Race_FirstName[131]", "POS3_Race_FirstName[132]",
                                            "POS4_Race_FirstName[133]", "POS5_Race_FirstName[134]", "POS6_Race_FirstName[135]",
                                            "POS7_Race_FirstName[136]", "POS8_Race_FirstName[137]", "POS9_Race_FirstName[138]",
                                            "POS10_Race_FirstName[139]",
                                            "POS1_Race_LastName[140]", "POS2_Race_LastName[141]", "POS3_Race_LastName[142]",
                                            "POS4_Race_LastName[143]", "POS5_Race_LastName[144]", "POS6_Race_LastName[145]",
                                            "POS7_Race_LastName[146]", "POS8_Race_LastName[147]", "POS9_Race_LastName[148]",
                                            "POS10_Race_LastName[149]",
                                            "POS1_Race_Laps[150]", "POS2_Race_Laps[151]", "POS3_Race_Laps[152]",
                                            "POS4_Race_Laps[153]", "POS5_Race_Laps[154]", "POS6_Race_Laps[155]",
                                            "POS7_Race_Laps[156]", "POS8_Race_Laps[157]", "POS9_Race_Laps[158]", "POS10_Race_Laps[159]",
                                            "POS1_Race_TotalTime[160]", "POS2_Race_TotalTime[161]", "POS3_Race_TotalTime[162]",
                                            "POS4_Race_TotalTime[163]", "POS5_Race_TotalTime[164]", "POS6_Race_TotalTime[165]",
                                            "POS7_Race_TotalTime[166]", "POS8_Race_TotalTime[167]", "POS9_Race_TotalTime[168]",
                                            "POS10_Race_TotalTime[169]",
                                            "Field_LastLapTime[170]",
                                            "POS1_LastLapTime[171]", "POS2_LastLapTime[172]", "POS3_LastLapTime[173]",
                                            "POS4_LastLapTime[174]", "POS5_LastLapTime[175]", "POS6_LastLapTime[176]",
                                            "POS7_LastLapTime[177]", "POS8_LastLapTime[178]", "POS9_LastLapTime[179]",
                                            "POS10_LastLapTime[180]",
                                            "LastVehicle_RacePos[181]", "LastVehicle_RaceLaps[182]", "LastVehicle_RaceTotalTime[183]",
                                            "LastVehicle_PracPos[184]", "LastVehicle_PracBestLap[185]", "LastVehicle_PracBestLapTime[186]",
                                            "LastVehicle_DriverFirstname[187]", "LastVehicle_DriverLastname[188]",
                                            "LastVehicle_VehicleNumber[189]"}

  ''' <summary>
  ''' These are the exact strings passed through DataEvent. Command_F chooses among the lap-to-go
  ''' and flag entries.
  ''' </summary>
  Public AvailableDataEvents() As String = {"AMB_RMon_OneLapToGo", "AMB_RMon_NoFlag", "AMB_RMon_GreenFlag",
                                            "AMB_RMon_YellowFlag", "AMB_RMon_RedFlag", "AMB_RMon_FinishFlag"}

  ''' <summary>
  ''' Holds one display string per AvailableDataFields entry, at the same index. The constructor
  ''' sizes it; Command_I and PurgeData blank it; the handlers and the timer overwrite their own
  ''' index ranges.
  ''' </summary>
  Public Data_Fields() As String
#End Region

#Region "clsClasses"
  ''' <summary>
  ''' Holds one record per vehicle, matched by registration number. Its setters normalise values:
  ''' the first name is cut to one character, timing strings lose leading "00:" groups, and identity
  ''' strings are trimmed. Timing strings and lap counts are stored as received.
  ''' </summary>
  Private Class clsDriver
    Private _FirstName As String = ""
    Private _LastName As String = ""
    Private _Nationality As String = ""
    Private _Additional As String = ""
    Private _VNum As String = ""
    Private _VRNum As String = ""
    Private _ClassNum As String = ""
    Private _pBestLap As String = ""
    Private _pBestTime As String = ""
    Private _PracPoss As Integer = 0
    Private _rLaps As String = ""
    Private _rTotTime As String = ""
    Private _RacePoss As Integer = 0
    Private _rLastLapTime As String = ""

    ''' <summary>
    ''' Only the first character survives, so "John" is stored as "J". Callers pass trimmed text,
    ''' because a leading space would become the kept character and then trim to empty.
    ''' </summary>
    Public Property DriverFirstName() As String
      Get
        Return _FirstName.Trim
      End Get
      Set(ByVal value As String)
        TrimFirstName(value)
        _FirstName = value.Trim
      End Set
    End Property
    Public Property DriverLastName() As String
      Get
        Return _LastName.Trim
      End Get
      Set(ByVal value As String)
        _LastName = value.Trim
      End Set
    End Property
    Public Property DriverNationality() As String
      Get
        Return _Nationality.Trim
      End Get
      Set(ByVal value As String)
        _Nationality = value.Trim
      End Set
    End Property
    Public Property DriverAdditional() As String
      Get
        Return _Additional.Trim
      End Get
      Set(ByVal value As String)
        _Additional = value.Trim
      End Set
    End Property
    Public Property VehicleNumber() As String
      Get
        Return _VNum.Trim
      End Get
      Set(ByVal value As String)
        _VNum = value.Trim
      End Set
    End Property
    Public Property VehicleRegistrationNumber() As String
      Get
        Return _VRNum.Trim
      End Get
      Set(ByVal value As String)
        _VRNum = value.Trim
      End Set
    End Property
    Public Property ClassNumber() As String
      Get
        Return _ClassNum.Trim
      End Get
      Set(ByVal value As String)
        _ClassNum = value.Trim
      End Set
    End Property
    ''' <summary>
    ''' The value is stored untrimmed. Add_Update_Driver trims it before assigning.
    ''' </summary>
    Public Property Practice_BestLap() As String
      Get
        Return _pBestLap
      End Get
      Set(ByVal value As String)
        _pBestLap = value
      End Set
    End Property
    ''' <summary>
    ''' The same "00:" stripping applies to Race_TotalTime and Pass_LastLapTime. For example,
    ''' "00:01:05.2" is stored as "01:05.2".
    ''' </summary>
    Public Property Practice_BestLapTime() As String
      Get
        Return _pBestTime
      End Get
      Set(ByVal value As String)
        TrimTimeZeros(value)
        _pBestTime = value
      End Set
    End Property
    ''' <summary>
    ''' Assigned from the packet's position field. The column builders print this stored number,
    ''' while Update_PracticeField writes the slot number instead.
    ''' </summary>
    Public Property iCurrentPracticePosition() As Integer
      Get
        Return _PracPoss
      End Get
      Set(ByVal value As Integer)
        _PracPoss = value
      End Set
    End Property
    Public Property Race_NumberOfLaps() As String
      Get
        Return _rLaps
      End Get
      Set(ByVal value As String)
        _rLaps = value
      End Set
    End Property
    Public Property Race_TotalTime() As String
      Get
        Return _rTotTime
      End Get
      Set(ByVal value As String)
        TrimTimeZeros(value)
        _rTotTime = value
      End Set
    End Property
    Public Property iCurrentRacePosition() As Integer
      Get
        Return _RacePoss
      End Get
      Set(ByVal value As Integer)
        _RacePoss = value
      End Set
    End Property
    Public Property Pass_LastLapTime() As String
      Get
        Return _rLastLapTime
      End Get
      Set(ByVal value As String)
        TrimTimeZeros(value)
        _rLastLapTime = value
      End Set
    End Property

#Region "Private_Declarations"
    ''' <summary>
    ''' Removes leading "00:" groups one at a time and turns Nothing into "". For example,
    ''' "00:00:12.345" becomes "12.345", and "00:00:00" becomes "00" because the last pair has no
    ''' colon after it.
    ''' </summary>
    Private Sub TrimTimeZeros(ByRef sTrimThis As String)
      If sTrimThis IsNot Nothing Then
        Do While sTrimThis.StartsWith("00:")
          sTrimThis = sTrimThis.Substring(3)
        Loop
      Else
        sTrimThis = ""
      End If
    End Sub
    ''' <summary>
    ''' Cuts the text to its first character and turns Nothing into "". An empty string is left as
    ''' it is.
    ''' </summary>
    Private Sub TrimFirstName(ByRef sTrimThis As String)
      If sTrimThis IsNot Nothing Then
        If sTrimThis.Length > 0 Then
          sTrimThis = sTrimThis.Substring(0, 1)
        End If
      Else
        sTrimThis = ""
      End If
    End Sub

#End Region
  End Class

  Private Class clsPracticeColumnResults
    Public sColPos As String = ""
    Public sColVNumber As String = ""
    Public sColVRegNum As String = ""
    Public sColLastName As String = ""
    Public sColFirstName As String = ""
    Public sColNation As String = ""
    Public sColClass As String = ""
    Public sColAdd As String = ""
    Public sColPracBestLap As String = ""
    Public sColPracBestTime As String = ""
  End Class

  Private Class clsRaceColumnResults
    Public sColPos As String = ""
    Public sColVNumber As String = ""
    Public sColVRegNum As String = ""
    Public sColLastName As String = ""
    Public sColFirstName As String = ""
    Public sColNation As String = ""
    Public sColClass As String = ""
    Public sColAdd As String = ""
    Public sColRaceLaps As String = ""
    Public sColRaceTime As String = ""
  End Class

#End Region

#Region "Variables"
  ''' <summary>
  ''' Slot list indexed by race position minus one. Each entry is either a reference to a record in
  ''' lDrivers or a blank padding record, so later changes to a driver show up here without copying.
  ''' </summary>
  Private lRaceField As New List(Of clsDriver)
  ''' <summary>
  ''' Practice counterpart of lRaceField, filled by Update_PracticeField.
  ''' </summary>
  Private lPracticeField As New List(Of clsDriver)
  ''' <summary>
  ''' Master list with one record per registration number. $A, $G, $H and $J packets all merge into
  ''' it through Add_Update_Driver, and the field lists point at its records.
  ''' </summary>
  Private lDrivers As New List(Of clsDriver)
  ''' <summary>
  ''' One-based cursors into the rows past the top ten. They advance as rows are shown, and reset to
  ''' 1 once they point past the end of their list.
  ''' </summary>
  Private iNextLine_PRACTICE As Integer = 1
  Private iNextLine_RACE As Integer = 1
#End Region


  ''' <summary>
  ''' Data_Fields has no initializer, so the first check always resizes it to match
  ''' AvailableDataFields, 190 entries.
  ''' </summary>
  Public Sub New()
    If Data_Fields Is Nothing Then

      ReDim Data_Fields(AvailableDataFields.Length - 1)
    End If

    If Data_Fields.Length <> AvailableDataFields.Length Then

      ReDim Data_Fields(AvailableDataFields.Length - 1)

    End If

    ' "#" marks a field that has never been set. Command_F relies on this marker so that the first
    ' laps-to-go value cannot raise the one-lap-to-go event.
    For i As Integer = 0 To Data_Fields.Length - 1
      Data_Fields(i) = "#"
    Next

    'Make a timer to update the columns of data
    tmrBlockMove.Interval = iBlockMoveInterval
    ' Ticks begin at construction, before any byte arrives. The first tick fills indices 10 to 29
    ' and 170 with "-" rows.
    tmrBlockMove.Enabled = True

  End Sub

  Private myInitialized As Boolean

  Public Property Initialized() As Boolean
    Get
      Return myInitialized
    End Get
    Set(ByVal value As Boolean)
      myInitialized = value
    End Set
  End Property

  ''' <summary>
  ''' Feed bytes one at a time in stream order. A '$' always starts a new packet and discards any
  ''' partial one, even in the middle of a packet. A carriage return hands the buffered packet to
  ''' ValidatePacket under the lock.
  ''' </summary>
  Public Sub PassByte(ByVal bPass As Byte)
    Select Case bPass
      Case STX
        'DUMP The bytes captured, this is a new sentance.
        rs = ReadState.StartFound
        ' ReDim without Preserve creates a zeroed buffer. This ensures no carriage return from an
        ' earlier packet remains for ValidatePacket to find.
        ReDim myBytes(512)
        myBytes(0) = bPass
        rs = ReadState.InPacket
        iNextBytePos = 1

      Case ETX
        'Now I know, I will call validate. When This runs of inside byte array are enough byte.
        'I will begin to read the string.
        'I must look for End string byte,
        If iNextBytePos = 512 Then Exit Sub 'Arg Array full
        ' The carriage return is stored at the current position without advancing it. If the
        ' position has already reached 512 the byte is dropped, so a packet with 511 or more bytes
        ' after the '$' is never parsed.
        myBytes(iNextBytePos) = bPass
        rs = ReadState.EndReached

        ' Parsing runs under the same lock as the timer rebuild, so the handlers and the column
        ' builders never touch the lists at the same time.
        SyncLock oDataLock
          ValidatePacket(myBytes)
        End SyncLock

      Case Else
        ' Ordinary bytes are kept only between a '$' and the next carriage return. Bytes that
        ' arrive after EndReached are skipped until the next '$'.
        If rs = ReadState.InPacket And Not rs = ReadState.EndReached Then

          ' Index 512 is the last slot of the re-created buffer. Once it is reached, further data
          ' bytes are silently dropped.
          If iNextBytePos = 512 Then Exit Sub
          myBytes(iNextBytePos) = bPass
          iNextBytePos += 1
        End If
    End Select

  End Sub
  ''' <summary>
  ''' Cuts the buffer down to the bytes from '$' through the last carriage return and passes that
  ''' slice to ParsePacket. No size or checksum test gates the call.
  ''' </summary>
  Private Sub ValidatePacket(ByVal b() As Byte)
    'End of packet is reached and found.
    'Ensure all areas are present correctly
    '    -> Msg size
    '    -> STX at start
    '    -> ETX at end
    '    -> Checksum
    'So I will find the last position of ETX which is also size in bytes.
    Dim ETXPos As Integer = Array.FindLastIndex(b, AddressOf ETXFound)
    ' Sized ETXPos + 1 so that the slice includes the carriage return. With ETXPos = -1 this gives
    ' an empty array, which the next test skips anyway.
    Dim bDirty(ETXPos) As Byte
    'CheckSumPacket
    'Need to extract the actual packet bytes and return back.
    If ETXPos > 1 Then
      'assume 0 to ETXPos -1 is relevant. Load up data packet array
      For i As Integer = 0 To ETXPos

        ' The copy runs only when ETXPos > 1, which means at least '$', one byte and the carriage
        ' return. For example, "$I" followed by a carriage return has ETXPos 2 and is copied as
        ' three bytes.
        bDirty(i) = b(i)
      Next
      If bDirty IsNot Nothing Then
        If bDirty.Length > 0 Then
          ParsePacket(bDirty)
        End If
      End If
    End If
  End Sub
  ''' <summary>
  ''' Predicate for Array.FindLastIndex. For any byte other than carriage return the function falls
  ''' through and returns the default, False.
  ''' </summary>
  Private Function ETXFound(ByVal b As Byte) As Boolean
    If b = ETX Then
      Return True
    End If
  End Function
  ''' <summary>
  ''' Adds every byte except the last two, keeps the low seven bits, and lifts values below 0x20 by
  ''' 0x20, so the result is a printable character.
  ''' </summary>
  Private Function GetChecksum(ByVal b() As Byte) As Byte
    Dim tot As Integer = 0
    Dim val As Integer = 0
    For i As Integer = 0 To b.Length - 3
      tot += b(i)
    Next
    ' Worked example: a sum of 300 gives 300 And 127 = 44, which is kept. A sum of 133 gives 5,
    ' which is raised to 37.
    val = tot And &H7F
    If val < &H20 Then
      val += &H20
    End If

    Return val
  End Function
  ''' <summary>
  ''' Decodes the packet as ASCII, splits it on commas, takes field 0 as the command, and passes the
  ''' remaining fields to the matching handler. Any exception, from here or from a handler, is
  ''' caught and discarded, so a bad packet only loses its own update.
  ''' </summary>
  Private Sub ParsePacket(ByVal b() As Byte)
    Try
      If b IsNot Nothing Then
        If b.Length > 0 Then
          ' Encoding.ASCII replaces any byte above 127 with '?'.
          Dim strBytes As String = Encoding.ASCII.GetString(b)

          Dim sFields() As String
          If strBytes IsNot Nothing Then
            If Not String.IsNullOrEmpty(strBytes) Then
              ' The last field still ends with the carriage return. The handlers call Trim, which
              ' removes it, and they also strip double quotes.
              sFields = strBytes.Split(",")


              'Now have the string fields in an array. Command field is at index(0)
              If sFields IsNot Nothing Then
                Dim sCommand As String = ""
                If sFields.Length > 0 Then
                  ' Trimming and uppercasing make "$f" and " $F" match the same case below.
                  sCommand = sFields(0).Trim.ToUpper
                Else
                  Exit Sub
                End If

                If sCommand IsNot Nothing Then
                  If Not sCommand.Trim = "" Then
                    'Good command extracted.
                    'Send the array sub locations 2 to n to the speciffic command sub
                    If sFields.Length < 2 Then Exit Sub
                    ' The data fields are shifted down by one. For example,
                    ' $G,3,"R12",5,"00:04:10" gives sDataFields = {3, "R12", 5, "00:04:10"}, so
                    ' each handler indexes from 0.
                    Dim sDataFields(sFields.Length - 2) As String

                    Array.Copy(sFields, 1, sDataFields, 0, sFields.Length - 1)

                    'Parse the command:
                    If sDataFields IsNot Nothing Then
                      If sDataFields.Length > 0 Then
                        ' Commands not listed are dropped without any state change.
                        Select Case sCommand.Trim.ToUpper
                          Case "$A"
                            Command_A(sDataFields)
                          Case "$B"
                            Command_B(sDataFields)
                          Case "$C"
                            Command_C(sDataFields)
                          Case "$COMP"
                          Case "$E"
                            Command_E(sDataFields)
                          Case "$F"
                            Command_F(sDataFields)
                          Case "$G"
                            Command_G(sDataFields)
                          Case "$H"
                            Command_H(sDataFields)
                          Case "$I"
                            Command_I(sDataFields)
                          Case "$J"
                            Command_J(sDataFields)
                          Case Else
                            'ignore all other commands for now.
                        End Select
                      End If
                    End If

                  End If
                End If
              End If
            End If
          End If

        End If
      End If
    Catch ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' Stores driver details for a registration number. Field 0 is the registration number, field 1
  ''' the vehicle number, fields 3 to 5 the first name, last name and nationality, and field 6 is
  ''' stored as the class number. Field 2 is not read.
  ''' </summary>
  Private Sub Command_A(ByVal sMSG() As String)

    Dim svregnum As String = ""
    Dim svnum As String = ""
    Dim sDrivFirstname As String = ""
    Dim sDrivLastname As String = ""
    Dim sDrivNation As String = ""
    Dim sDrivAdditional As String = ""

    'Should add driver details to an accessible list object. The command allows for vehicle number position if assigned to vehicle
    'This command 'must' be in a single packet, so it is self contained, no need to cache and merge any data.


    Try
      If sMSG IsNot Nothing Then
        If sMSG.Length >= 7 Then
          '0)= VReg num
          '1)= Vnum
          '3)= first name
          '4)= last name
          '5)= Nationality
          '6)= Additional
          If sMSG(0) IsNot Nothing Then
            ' Quotes are removed and the text is trimmed before and after, so "\"  R12 \"" becomes
            ' "R12".
            svregnum = sMSG(0).Trim.Replace(Chr(34), "").Trim
          End If

          If sMSG(1) IsNot Nothing Then
            svnum = sMSG(1).Trim.Replace(Chr(34), "").Trim
          End If

          If sMSG(3) IsNot Nothing Then
            sDrivFirstname = sMSG(3).Trim.Replace(Chr(34), "").Trim
            ' Names and nationality are filtered to ASCII letters, digits and spaces. Anything
            ' left empty becomes "-", so the display shows a placeholder rather than a gap.
            CleanOddCharacters(sDrivFirstname)
            If sDrivFirstname.Trim = "" Then sDrivFirstname = "-"
          End If
          If sMSG(4) IsNot Nothing Then
            sDrivLastname = sMSG(4).Trim.Replace(Chr(34), "").Trim
            CleanOddCharacters(sDrivLastname)
            If sDrivLastname.Trim = "" Then sDrivLastname = "-"
          End If
          If sMSG(5) IsNot Nothing Then

            sDrivNation = sMSG(5).Trim.Replace(Chr(34), "").Trim
            CleanOddCharacters(sDrivNation)
            If sDrivNation.Trim = "" Then sDrivNation = "-"
          End If
          If sMSG(6) IsNot Nothing Then
            sDrivAdditional = sMSG(6).Trim.Replace(Chr(34), "").Trim
            If sDrivAdditional.Trim = "" Then sDrivAdditional = "-"
          End If

          ' Both the registration number and the vehicle number must be present, or the packet is
          ' ignored.
          If Not svregnum.Trim = "" And Not svnum.Trim = "" Then
            Dim r As New clsDriver
            'Add driver to the list.

            With r
              .VehicleRegistrationNumber = svregnum.Trim
              .VehicleNumber = svnum.Trim
              .DriverFirstName = sDrivFirstname.Trim
              .DriverLastName = sDrivLastname.Trim
              .DriverNationality = sDrivNation.Trim
              ' Field 6 goes into ClassNumber. DriverAdditional on this new record stays "", and
              ' that empty value is what Add_Update_Driver copies onto an existing record.
              .ClassNumber = sDrivAdditional.Trim
            End With

            ' A new registration number appends this very object to lDrivers. A known one copies
            ' these values onto the stored record.
            Add_Update_Driver(r, "$A")

          End If

        End If
      End If
    Catch ex As Exception

    End Try

  End Sub

  Private Sub Command_COMP(ByVal sMSG() As String)

  End Sub

  ''' <summary>
  ''' Merges r into lDrivers by registration number. For a known driver, only the property group
  ''' belonging to sCMD is copied onto the stored record, so references already held in lRaceField
  ''' and lPracticeField keep seeing current values. An unknown driver is appended as the r object
  ''' itself.
  ''' </summary>
  Private Sub Add_Update_Driver(ByVal r As clsDriver, Optional ByVal sCMD As String = "")
    'Drivers are removed when 'endCar' (byte command stream closes, used on Command_B, Command_G, Command_H.
    If lDrivers IsNot Nothing Then
      If lDrivers.Count > 0 Then
        Dim bFound As Boolean = False
        For Each d In lDrivers
          ' The match ignores case and surrounding spaces, so "r12" and "R12 " refer to the same
          ' record.
          If d.VehicleRegistrationNumber.Trim.ToLower = r.VehicleRegistrationNumber.Trim.ToLower Then
            bFound = True
            ' With no command, a match only marks the driver as found and nothing is copied.
            If sCMD.Trim = "" Then
              Exit For
            Else
              Select Case sCMD
                Case "$A"
                  'Driver details.
                  'Check that there are differences between them to save half the time, only do this on A command
                  'to identify in case people swap vehicles, VRegNums delegated correctly.
                  'we dont want blanks overwriting existing details
                  'firstname, lastname, nationality, Vnum, class, additional, regNum
                  With d
                    ' Every detail is overwritten, including "-" placeholders, so a later $A with
                    ' blank names replaces real names with "-".
                    .VehicleRegistrationNumber = r.VehicleRegistrationNumber.Trim
                    .VehicleNumber = r.VehicleNumber.Trim
                    .DriverFirstName = r.DriverFirstName.Trim
                    .DriverLastName = r.DriverLastName.Trim
                    .DriverNationality = r.DriverNationality.Trim
                    .DriverAdditional = r.DriverAdditional.Trim
                    .ClassNumber = r.ClassNumber.Trim
                  End With
                Case "$H"
                  '$H - Practice field best time, best lap, pos.
                  With d
                    ' Only the practice fields change. Names and vehicle number set by $A are
                    ' kept.
                    .Practice_BestLap = r.Practice_BestLap.Trim
                    .Practice_BestLapTime = r.Practice_BestLapTime.Trim
                    .iCurrentPracticePosition = r.iCurrentPracticePosition
                  End With

                Case "$G"
                  '$G stream has - VRegNum, Race Pos, RC 2 laps, Race Tot time
                  'Update all the driver info here (race data mostly)
                  'need to set driver position and add to ROD later on.
                  With d
                    ' Only the race lap count, total time and position change on the stored
                    ' record.
                    .Race_NumberOfLaps = r.Race_NumberOfLaps.Trim
                    .Race_TotalTime = r.Race_TotalTime.Trim
                    .iCurrentRacePosition = r.iCurrentRacePosition
                  End With

                Case "$J"
                  'Pass_LastLapTime
                  d.Pass_LastLapTime = r.Pass_LastLapTime.Trim


              End Select

            End If

            ' The loop stops at the first match, so only one record per registration number is
            ' ever updated.
            Exit For
          End If
        Next
        'Driver wasnt found, Add
        If Not bFound Then lDrivers.Add(r)
      Else
        'Drivers list object is empty. add this record
        lDrivers.Add(r)
      End If
    Else
      'make the object and add one
      lDrivers = New List(Of clsDriver)
      lDrivers.Add(r)
    End If

  End Sub

  ''' <summary>
  ''' Writes Run ID and Run Desc (indices 5 and 6) from fields 0 and 1. DataReady is raised only if
  ''' either value differs, ignoring case, from what is already held.
  ''' </summary>
  Private Sub Command_B(ByVal sMSG() As String)

    Try
      ' Only indices 5 and 6 of this full-size scratch array are used.
      Dim sTemp(Data_Fields.Length - 1) As String
      For x As Integer = 0 To sTemp.Length - 1
        sTemp(x) = ""
      Next

      Dim br As Boolean 'signals if data is different .. adds throttle to drawing.

      If sMSG IsNot Nothing Then
        If sMSG.Length >= 2 Then
          If sMSG(0) IsNot Nothing Then
            sTemp(5) = sMSG(0).Trim.Replace(Chr(34), "").Trim
          End If
          If sMSG(1) IsNot Nothing Then
            sTemp(6) = sMSG(1).Trim.Replace(Chr(34), "").Trim
          End If
          'Process all commands now:
          br = False
          For z As Integer = 5 To 6
            ' Initial values are "#", so the first $B after start-up always counts as a change.
            If Not sTemp(z).Trim.ToUpper = Data_Fields(z).Trim.ToUpper Then
              br = True : Exit For
            End If
          Next
          If br Then
            'raise update event
            For y As Integer = 5 To 6
              Data_Fields(y) = sTemp(y)
            Next
            RaiseEvent DataReady(Data_Fields)
          End If

        End If

      End If

    Catch ex As Exception

    End Try


  End Sub

  ''' <summary>
  ''' Writes field 1 into RaceClass, index 9, if it is non-empty; field 0 must be present but is not
  ''' used. No DataReady is raised here, so the value reaches subscribers with the next raise from
  ''' another handler or the five-second timer.
  ''' </summary>
  Private Sub Command_C(ByVal sMSG() As String)

    Try
      If sMSG IsNot Nothing Then
        If sMSG.Length >= 2 Then
          If sMSG(0) IsNot Nothing And sMSG(1) IsNot Nothing Then
            If Not sMSG(1).Trim = "" Then
              'RMon_RunClass
              Data_Fields(9) = sMSG(1).Trim.Replace(Chr(34), "").Trim
            End If

          End If
        End If
      End If
    Catch ex As Exception

    End Try


  End Sub

  ''' <summary>
  ''' Routes field 1 by the name in field 0: "TRACKNAME" goes to index 7 and "TRACKLENGTH" to index
  ''' 8. The name match ignores quotes and case.
  ''' </summary>
  Private Sub Command_E(ByVal sMSG() As String)

    Try
      If sMSG IsNot Nothing Then
        If sMSG.Length >= 2 Then
          If sMSG(0) IsNot Nothing And sMSG(1) IsNot Nothing Then
            If sMSG(0).Replace(Chr(34), "").Trim.ToUpper = "TRACKNAME" Then 'RMon_RunClass
              Data_Fields(7) = sMSG(1).Replace(Chr(34), "").Trim
            ElseIf sMSG(0).Replace(Chr(34), "").Trim.ToUpper = "TRACKLENGTH" Then
              Data_Fields(8) = sMSG(1).Replace(Chr(34), "").Trim
            End If
            ' DataReady is raised even when the name matched neither choice and nothing changed.
            RaiseEvent DataReady(Data_Fields)
          End If
        End If
      End If
    Catch ex As Exception

    End Try


  End Sub


  ''' <summary>
  ''' Resets all stored state. PurgeData already blanks the fields and raises DataReady, and this
  ''' method then blanks them again and raises a second time, so subscribers get two empty updates.
  ''' </summary>
  Private Sub Command_I(ByVal sMSG() As String)

    PurgeData()
    'Clear out all stored data on the screen.
    If Data_Fields IsNot Nothing Then
      If Data_Fields.Length > 0 Then
        For I As Integer = 0 To Data_Fields.Length - 1
          ' Fields become "" rather than "#". After a reset, Command_F's lap check treats a
          ' previous "" the same as never set.
          Data_Fields(I) = ""
        Next
        RaiseEvent DataReady(Data_Fields)
      End If
    End If

  End Sub

  ''' <summary>
  ''' Updates laps to go, time to go, time of day, race time and flag (indices 0 to 4) from fields 0
  ''' to 4. It raises lap and flag DataEvents before storing the new values, then raises DataReady,
  ''' and does all of this only if at least one of the five values changed.
  ''' </summary>
  Private Sub Command_F(ByVal sMSG() As String)
    Dim br As Boolean 'signals if data is different .. adds throttle to drawing.
    Try
      Dim sTemp(Data_Fields.Length - 1) As String
      For x As Integer = 0 To sTemp.Length - 1
        sTemp(x) = ""
      Next

      If sMSG IsNot Nothing Then
        If sMSG.Length >= 5 Then
          'no need to store the jsons, its automatic
          If sMSG(0) IsNot Nothing Then
            sTemp(0) = sMSG(0).Trim.Replace(Chr(34), "").Trim
            ' Leading zeros are stripped, so "0005" becomes "5" and "0000" becomes "".
            sTemp(0) = sTemp(0).TrimStart("0"c)
          End If
          If sMSG(1) IsNot Nothing Then
            sTemp(1) = sMSG(1).Trim.Replace(Chr(34), "").Trim
          End If
          If sMSG(2) IsNot Nothing Then
            sTemp(2) = sMSG(2).Replace(Chr(34), "").Trim
          End If
          If sMSG(3) IsNot Nothing Then
            sTemp(3) = sMSG(3).Replace(Chr(34), "").Trim
          End If
          If sMSG(4) IsNot Nothing Then
            sTemp(4) = sMSG(4).Replace(Chr(34), "").Trim
          End If

          'Process all commands now:
          br = False
          For z As Integer = 0 To 4
            ' Values are compared trimmed and uppercased. A change only in letter case does not
            ' trigger an update.
            If Not sTemp(z).Trim.ToUpper = Data_Fields(z).Trim.ToUpper Then
              br = True : Exit For
            End If
          Next
          If br Then
            'raise update event.. but trigger signals for bottom bits of board to change. indicate one lap to go / finish to rmon
            If Not Data_Fields(0).Trim.ToUpper = sTemp(0).Trim.ToUpper Then
              'Last lap to go.
              If Not Data_Fields(0).Trim.ToUpper = "" And Not Data_Fields(0).Trim.ToUpper.Contains("#") Then
                ' The one-lap event needs a real earlier value (not "" and not containing "#") and
                ' a new value of exactly "1". Example: "2" followed by "0001" fires the event, but
                ' the first packet after start-up with "1" does not, because the old value is "#".
                If Not sTemp(0).Trim.ToUpper = "" Then
                  If IsNumeric(sTemp(0).Trim.ToUpper) Then
                    If sTemp(0).Trim = "1" Then
                      RaiseEvent DataEvent("AMB_RMon_OneLapToGo")
                    End If
                  End If
                End If
              End If
            End If

            ' A flag event fires only when the flag text changes, so repeated GREEN packets raise
            ' the green event once.
            If Not Data_Fields(4).Trim.ToUpper = sTemp(4).Trim.ToUpper Then
              If Not sTemp(4).Trim.ToUpper = "" Then
                ' Only these four words raise an event. Any other non-empty flag text is stored
                ' without an event.
                Select Case sTemp(4).Trim.ToUpper
                  Case "GREEN"
                    RaiseEvent DataEvent("AMB_RMon_GreenFlag")
                  Case "YELLOW"
                    RaiseEvent DataEvent("AMB_RMon_YellowFlag")
                  Case "RED"
                    RaiseEvent DataEvent("AMB_RMon_RedFlag")
                  Case "FINISH"
                    RaiseEvent DataEvent("AMB_RMon_FinishFlag")

                End Select
              End If
            End If

            ' Data_Fields is updated after the DataEvents, so a DataEvent handler that reads
            ' Data_Fields still sees the previous values at indices 0 to 4.
            For y As Integer = 0 To 4
              Data_Fields(y) = sTemp(y)
            Next

            RaiseEvent DataReady(Data_Fields)
          End If

        End If

      End If

    Catch ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' Handles a race passing: field 0 is the position, field 1 the registration number, field 2 laps
  ''' and field 3 total time. It merges these into lDrivers, fills the last-vehicle race slots, then
  ''' places the driver in lRaceField and rebuilds indices 100 to 109 and 110 to 180.
  ''' </summary>
  Private Sub Command_G(ByVal sMSG() As String)
    'Raced Vehicle - 
    ' Pos
    ' VehicleRegistrationNumber
    ' Race - Number of laps
    ' Race Total Time

    'Look up RegNum. if no Vnum and First & last names, then hold off. in ROD, just add dots for now.

    Dim sRPos As String = ""
    Dim svregnum As String = ""
    Dim sRacedLaps As String = ""
    Dim sRacedTime As String = ""

    Try
      If sMSG IsNot Nothing Then
        If sMSG.Length >= 4 Then

          If sMSG(0) IsNot Nothing Then
            sRPos = sMSG(0).Trim.Replace(Chr(34), "").Trim
          End If
          If sMSG(1) IsNot Nothing Then
            svregnum = sMSG(1).Trim.Replace(Chr(34), "").Trim
          End If
          If sMSG(2) IsNot Nothing Then
            sRacedLaps = sMSG(2).Trim.Replace(Chr(34), "").Trim
            ' Empty laps or time become "-", so the display shows a placeholder.
            If sRacedLaps.Trim = "" Then sRacedLaps = "-"
          End If
          If sMSG(3) IsNot Nothing Then
            sRacedTime = sMSG(3).Trim.Replace(Chr(34), "").Trim
            If sRacedTime.Trim = "" Then sRacedTime = "-"
          End If

          ' The position must be numeric and the registration number non-empty, or nothing is
          ' updated.
          If Not svregnum.Trim = "" And IsNumeric(sRPos.Trim) Then
            Dim r As New clsDriver
            'Add driver to the list.

            With r
              .VehicleRegistrationNumber = svregnum.Trim
              ' CInt rounds a numeric string with decimals, so "2.4" becomes 2.
              .iCurrentRacePosition = CInt(sRPos.Trim)
              .Race_NumberOfLaps = sRacedLaps.Trim
              .Race_TotalTime = sRacedTime.Trim
            End With

            ' The merge must come first so that the lookups in the next two calls find this
            ' registration number in lDrivers.
            Add_Update_Driver(r, "$G")

            UpdateLastVehiclePass_G_CMD(r)

            Update_RaceField(sRPos.Trim, svregnum.Trim)
          End If

        End If
      End If
    Catch ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' Copies race position, laps and total time into indices 181 to 183, then copies the looked-up
  ''' driver's first name, last name and vehicle number into 187 to 189.
  ''' </summary>
  Private Sub UpdateLastVehiclePass_G_CMD(ByVal d As clsDriver)
    If d Is Nothing Then Exit Sub
    ' The integer position is converted to its string form when stored, so position 3 becomes "3".
    Data_Fields(181) = d.iCurrentRacePosition
    Data_Fields(182) = d.Race_NumberOfLaps
    Data_Fields(183) = d.Race_TotalTime

    'Driver info:
    Dim dDR As New clsDriver
    If Not String.IsNullOrEmpty(d.VehicleRegistrationNumber) Then
      'get driver info
      fxGetDriverInfo(d.VehicleRegistrationNumber, dDR)
      ' Add_Update_Driver has just stored this registration number, so the lookup finds it. If no
      ' $A has arrived for it yet, indices 187 to 189 become empty strings.
      If dDR IsNot Nothing Then
        Data_Fields(187) = dDR.DriverFirstName
        Data_Fields(188) = dDR.DriverLastName
        Data_Fields(189) = dDR.VehicleNumber
      End If
    End If
  End Sub

  ''' <summary>
  ''' Puts the driver into slot position minus one of lRaceField, padding with blank records as
  ''' needed. It then rewrites the ten race rows in Data_Fields and raises DataReady, even when the
  ''' position was rejected.
  ''' </summary>
  Private Sub Update_RaceField(ByVal sPOS As String, ByVal sVRegNum As String)
    'This sub maintains the race position fields in the cache.. It is triggered in the COMMAND_G
    If Not sPOS.Trim = "" And Not sVRegNum.Trim = "" Then
      If IsNumeric(sPOS) Then
        Dim bError As Boolean = False
        Dim iPos As Integer = 0
        'Get the driver details:
        Try
          iPos = CInt(sPOS.Trim)
        Catch ex As Exception
          bError = True
        End Try
        ' The position must lie from 1 to the number of known drivers. Example: with 4 drivers in
        ' lDrivers, position 7 is ignored and only the rows are refreshed.
        If iPos > 0 And iPos <= lDrivers.Count And Not bError Then
          Dim rr As New clsDriver
          ' The reference from lDrivers is stored in the slot, not a copy, so later $A or $J
          ' merges for this driver show in the race rows.
          fxGetDriverInfo(sVRegNum, rr)
          If rr Is Nothing Then Exit Sub
          If rr.VehicleRegistrationNumber.Trim = "" Then Exit Sub
          'We have a driver object and the details.. add to list
          'check if list is null
          If lRaceField IsNot Nothing Then
            ' An existing slot is overwritten. A driver who moves from position 3 to position 1
            ' stays in slot 3 until another driver's packet claims that slot.
            If lRaceField.Count >= iPos Then
              'just update the one in the list.
              lRaceField(iPos - 1) = rr
            Else
              'Add drivers here and up to one less than the new position.
              For I As Integer = lRaceField.Count To iPos - 1
                ' Padding example: with 2 slots and position 5, blank records go into slots 2 and
                ' 3 and the driver into slot 4.
                If I = iPos - 1 Then
                  lRaceField.Add(rr)
                Else
                  'add to N - 1
                  'need the position to start at count() and go to n-1 while adding to the list. add empties if needed.
                  Dim ee As New clsDriver
                  lRaceField.Add(ee)
                End If
              Next

            End If
          Else
            'list doesnt exist, make the list object and insert the data.
            lRaceField = New List(Of clsDriver)
            ' Same padding as above, starting from slot 0.
            For I As Integer = 0 To iPos - 1
              If I = iPos - 1 Then
                lRaceField.Add(rr)
              Else
                'add to N - 1
                'need the position to start at count() and go to n-1 while adding to the list. add empties if needed.
                Dim ee As New clsDriver
                lRaceField.Add(ee)
              End If
            Next
          End If
        End If
      End If
    End If
    'We now have a list object filled with driver objects.
    'The data fields array is populated based on the Current position values held against each object, 
    'not by the order in the list.

    For i As Integer = 0 To 9
      ' Rows are taken from list slots 0 to 9. A missing slot shows "*", and a blank padding
      ' record shows empty strings.
      If lRaceField.Count > i Then
        ' The position column gets the slot number i + 1, not the driver's stored race position.
        Data_Fields(100 + i) = (i + 1)
      Else
        Data_Fields(100 + i) = "*"
      End If
      If lRaceField.Count > i Then
        Data_Fields(110 + i) = lRaceField(i).VehicleNumber
      Else
        Data_Fields(110 + i) = "*"
      End If
      If lRaceField.Count > i Then
        Data_Fields(120 + i) = lRaceField(i).VehicleRegistrationNumber
      Else
        Data_Fields(120 + i) = "*"
      End If
      If lRaceField.Count > i Then
        Data_Fields(130 + i) = lRaceField(i).DriverFirstName
      Else
        Data_Fields(130 + i) = "*"
      End If
      If lRaceField.Count > i Then
        Data_Fields(140 + i) = lRaceField(i).DriverLastName
      Else
        Data_Fields(140 + i) = "*"
      End If
      If lRaceField.Count > i Then
        Data_Fields(150 + i) = lRaceField(i).Race_NumberOfLaps
      Else
        Data_Fields(150 + i) = "*"
      End If
      If lRaceField.Count > i Then
        Data_Fields(160 + i) = lRaceField(i).Race_TotalTime
      Else
        Data_Fields(160 + i) = "*"
      End If
      If lRaceField.Count > i Then
        ' Last lap times come from $J merges on the shared records, so they appear here only when
        ' a later $G triggers this rebuild.
        Data_Fields(171 + i) = lRaceField(i).Pass_LastLapTime
      Else
        Data_Fields(171 + i) = "*"
      End If
    Next

    RaiseEvent DataReady(Data_Fields)

  End Sub

  ''' <summary>
  ''' Practice counterpart of Command_G: field 0 is the practice position, field 1 the registration
  ''' number, field 2 the best lap and field 3 the best time. It fills indices 184 to 186 and the
  ''' practice rows.
  ''' </summary>
  Private Sub Command_H(ByVal sMSG() As String)
    'Practice Fastest Lap for vehicle.
    ' VehicleRegistrationNumber
    ' best time & Best lap
    'Practice Pos

    'Look up RegNum. if no Vnum and First & last names, then hold off. in ROD, just add dots for now.
    Dim sPPos As String = ""
    Dim svregnum As String = ""
    Dim sBestLap As String = ""
    Dim sBestTime As String = ""

    Try
      If sMSG IsNot Nothing Then
        If sMSG.Length >= 4 Then

          If sMSG(0) IsNot Nothing Then
            sPPos = sMSG(0).Trim.Replace(Chr(34), "").Trim
          End If
          If sMSG(1) IsNot Nothing Then
            svregnum = sMSG(1).Trim.Replace(Chr(34), "").Trim
          End If
          If sMSG(2) IsNot Nothing Then
            sBestLap = sMSG(2).Trim.Replace(Chr(34), "").Trim
            If sBestLap.Trim = "" Then sBestLap = "-"

          End If
          If sMSG(3) IsNot Nothing Then
            sBestTime = sMSG(3).Trim.Replace(Chr(34), "").Trim
            If sBestTime.Trim = "" Then sBestTime = "-"
          End If

          If Not svregnum.Trim = "" And IsNumeric(sPPos.Trim) Then
            Dim r As New clsDriver
            'Add driver to the list.


            With r
              .VehicleRegistrationNumber = svregnum.Trim
              ' The numeric check just above ensures CInt gets a number here. The result is
              ' rounded if it has decimals.
              .iCurrentPracticePosition = CInt(sPPos.Trim)
              .Practice_BestLap = sBestLap.Trim
              .Practice_BestLapTime = sBestTime.Trim
            End With

            ' The merge runs before the lookups so that they find this registration number.
            Add_Update_Driver(r, "$H")

            UpdateLastVehiclePass_H_CMD(r)

            Update_PracticeField(sPPos.Trim, svregnum.Trim)
          End If

        End If
      End If
    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' Writes practice position, best lap and best time into 184 to 186. It shares indices 187 to 189
  ''' with UpdateLastVehiclePass_G_CMD, so the most recent $G or $H decides whose name is shown
  ''' there.
  ''' </summary>
  Private Sub UpdateLastVehiclePass_H_CMD(ByVal d As clsDriver)
    If d Is Nothing Then Exit Sub
    Data_Fields(184) = d.iCurrentPracticePosition
    Data_Fields(185) = d.Practice_BestLap
    Data_Fields(186) = d.Practice_BestLapTime
    'Driver info:
    Dim dDR As New clsDriver
    If Not String.IsNullOrEmpty(d.VehicleRegistrationNumber) Then
      'get driver info
      fxGetDriverInfo(d.VehicleRegistrationNumber, dDR)
      If dDR IsNot Nothing Then
        Data_Fields(187) = dDR.DriverFirstName
        Data_Fields(188) = dDR.DriverLastName
        Data_Fields(189) = dDR.VehicleNumber
      End If
    End If
  End Sub

  ''' <summary>
  ''' Mirrors Update_RaceField for lPracticeField and indices 30 to 99, with the same range check
  ''' against lDrivers.Count and the same padding with blank records.
  ''' </summary>
  Private Sub Update_PracticeField(ByVal sPOS As String, ByVal sVRegNum As String)
    'This sub maintains the practice position fields in the cache.. It is triggered in the COMMAND_H
    If Not sPOS.Trim = "" And Not sVRegNum.Trim = "" Then
      If IsNumeric(sPOS) Then
        Dim bError As Boolean = False
        Dim iPos As Integer = 0
        'Get the driver details:
        Try
          iPos = CInt(sPOS.Trim)
        Catch ex As Exception
          bError = True
        End Try
        ' Positions above the number of known drivers are dropped, but the practice rows below are
        ' still rewritten and raised.
        If iPos > 0 And iPos <= lDrivers.Count And Not bError Then
          Dim rr As New clsDriver
          fxGetDriverInfo(sVRegNum, rr)
          If rr Is Nothing Then Exit Sub
          If rr.VehicleRegistrationNumber.Trim = "" Then Exit Sub
          'We have a driver object and the details.. add to list
          'check if list is null
          If lPracticeField IsNot Nothing Then
            ' An existing slot is replaced by the reference from lDrivers; a shorter list is
            ' padded up to the new slot.
            If lPracticeField.Count >= iPos Then
              'just update the one in the list.
              lPracticeField(iPos - 1) = rr
            Else
              'Add drivers here and up to one less than the new position.
              For I As Integer = lPracticeField.Count To iPos - 1
                If I = iPos - 1 Then
                  lPracticeField.Add(rr)
                Else
                  'add to N - 1
                  'need the position to start at count() and go to n-1 while adding to the list. add empties if needed.
                  Dim ee As New clsDriver
                  lPracticeField.Add(ee)
                End If
              Next

            End If
          Else
            'list doesnt exist, make the list object and insert the data.
            lPracticeField = New List(Of clsDriver)
            For I As Integer = 0 To iPos - 1
              If I = iPos - 1 Then
                lPracticeField.Add(rr)
              Else
                'add to N - 1
                'need the position to start at count() and go to n-1 while adding to the list. add empties if needed.
                Dim ee As New clsDriver
                lPracticeField.Add(ee)
              End If
            Next
          End If
        End If
      End If
    End If
    'We now have a list object filled with driver objects.
    'The data fields array is populated based on the Current position values held against each object, not by the order in the list.

    For i As Integer = 0 To 9
      If lPracticeField.Count > i Then
        ' The slot number i + 1 is written, not iCurrentPracticePosition.
        Data_Fields(30 + i) = (i + 1)
      Else
        Data_Fields(30 + i) = "*"
      End If
      If lPracticeField.Count > i Then
        Data_Fields(40 + i) = lPracticeField(i).VehicleNumber
      Else
        Data_Fields(40 + i) = "*"
      End If
      If lPracticeField.Count > i Then
        Data_Fields(50 + i) = lPracticeField(i).VehicleRegistrationNumber
      Else
        Data_Fields(50 + i) = "*"
      End If
      If lPracticeField.Count > i Then
        Data_Fields(60 + i) = lPracticeField(i).DriverFirstName
      Else
        Data_Fields(60 + i) = "*"
      End If
      If lPracticeField.Count > i Then
        Data_Fields(70 + i) = lPracticeField(i).DriverLastName
      Else
        Data_Fields(70 + i) = "*"
      End If
      If lPracticeField.Count > i Then
        Data_Fields(80 + i) = lPracticeField(i).Practice_BestLap
      Else
        Data_Fields(80 + i) = "*"
      End If
      If lPracticeField.Count > i Then
        Data_Fields(90 + i) = lPracticeField(i).Practice_BestLapTime
      Else
        Data_Fields(90 + i) = "*"
      End If
    Next
    ' Raised on every call, whether or not the list changed.
    RaiseEvent DataReady(Data_Fields)
  End Sub

  ''' <summary>
  ''' Stores the last lap time (field 1) for a registration number (field 0). At least three fields
  ''' are required although only two are read.
  ''' </summary>
  Private Sub Command_J(ByVal sMSG() As String)
    'Pass - LS
    'Last vehicle past SF Line
    'VRegNum
    'Last lap Time

    Dim sVRegNum As String = ""
    Dim sLastLapTime As String = ""
    Try
      If sMSG IsNot Nothing Then
        If sMSG.Length >= 3 Then

          If sMSG(0) IsNot Nothing Then
            sVRegNum = sMSG(0).Trim.Replace(Chr(34), "").Trim
          End If
          If sMSG(1) IsNot Nothing Then
            sLastLapTime = sMSG(1).Trim.Replace(Chr(34), "").Trim
          End If
          If sLastLapTime.Trim = "" Then sLastLapTime = "-"

          ' sLastLapTime is never empty here because of the "-" default above, so only the
          ' registration number decides whether the update happens.
          If Not sVRegNum.Trim = "" And Not sLastLapTime.Trim = "" Then
            Dim r As New clsDriver
            'Add driver to the list.

            With r
              .VehicleRegistrationNumber = sVRegNum
              .Pass_LastLapTime = sLastLapTime.Trim
            End With


            ' No DataReady is raised. The time reaches the display through the shared record on
            ' the next race rebuild, either a $G or the timer. An unknown registration number is
            ' added as a new record that holds only this time.
            Add_Update_Driver(r, "$J")


          End If

        End If
      End If
    Catch ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' Points Driver at the first lDrivers record whose registration number matches, ignoring case
  ''' and spaces. If nothing matches, or sRegNum is empty, Driver keeps whatever the caller passed
  ''' in, which is a fresh blank record at every call site.
  ''' </summary>
  Private Sub fxGetDriverInfo(ByVal sRegNum As String, ByRef Driver As clsDriver)
    Try
      If sRegNum IsNot Nothing Then
        If Not sRegNum.Trim = "" Then
          If lDrivers.Count > 0 Then
            For Each d In lDrivers
              If d IsNot Nothing Then
                If d.VehicleRegistrationNumber.Trim.ToLower = sRegNum.Trim.ToLower Then
                  ' The caller receives the stored record itself, which is why the slot lists stay
                  ' in sync with later merges.
                  Driver = d
                  Exit Sub
                End If
              End If
            Next
          End If
        End If

      End If

    Catch ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' Blanks every field to "", empties all three driver lists and raises DataReady. It runs under
  ''' oDataLock because it is reached only through ParsePacket.
  ''' </summary>
  Private Sub PurgeData()
    'Clear data fields and lists
    If Data_Fields IsNot Nothing Then
      If Data_Fields.Length > 0 Then
        For i As Integer = 0 To Data_Fields.Length - 1
          Data_Fields(i) = ""
        Next
      End If
    End If
    ' The rotating cursors are not reset here. The column builders reset them to 1 once they point
    ' past the end of a list.
    lRaceField.Clear()
    lPracticeField.Clear()
    lDrivers.Clear()
    RaiseEvent DataReady(Data_Fields)
  End Sub

#Region "TimerEvent"
  ''' <summary>
  ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so DataReady arrives both from
  ''' this thread and from whichever thread calls PassByte. Both hold oDataLock while they read the
  ''' lists, write Data_Fields and raise DataReady. Stopping first keeps a slow build from
  ''' overlapping the next tick.
  ''' </summary>
  Private Sub tmrBlockMove_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrBlockMove.Elapsed
    tmrBlockMove.Stop()
    Try
      SyncLock oDataLock
        BuildPracticeColumns()
        BuildRaceColumns()
      End SyncLock
    Finally
      tmrBlockMove.Start()
    End Try
  End Sub

  ''' <summary>
  ''' Builds one newline-separated string per column for the practice list: ten fixed rows, then up
  ''' to two rotating rows from slots past the top ten. It writes the strings to indices 10 to 19
  ''' and raises DataReady. Each string ends with a newline after its last row.
  ''' </summary>
  Private Sub BuildPracticeColumns()

    Dim sPracColPOS As String = ""
    Dim sPracColVNum As String = ""
    Dim sPracColPFname As String = ""
    Dim sPracColPLname As String = ""
    Dim sPracColNat As String = ""
    Dim sPracColClass As String = ""
    Dim sPracColAdd As String = ""
    Dim sPracColVRegNum As String = ""
    Dim sPracColBLap As String = ""
    Dim sPracColBTime As String = ""

    Dim k As Integer = 0
    ' Always produces exactly ten rows. Missing or null slots become "-", so the column height
    ' stays fixed whatever the list size.
    For I As Integer = 0 To iNumStaticFieldRows - 1
      If lPracticeField IsNot Nothing Then
        If lPracticeField.Count > I Then
          If lPracticeField(I) IsNot Nothing Then
            ' Prints the stored practice position, so a blank padding record shows "0". The first
            ' name is the single initial kept by clsDriver.
            sPracColPOS &= lPracticeField(I).iCurrentPracticePosition.ToString & vbNewLine
            sPracColVNum &= lPracticeField(I).VehicleNumber.Trim & vbNewLine
            sPracColPFname &= lPracticeField(I).DriverFirstName.Trim & vbNewLine
            sPracColPLname &= lPracticeField(I).DriverLastName.Trim & vbNewLine
            sPracColNat &= lPracticeField(I).DriverNationality.Trim & vbNewLine
            sPracColClass &= lPracticeField(I).ClassNumber.Trim & vbNewLine
            sPracColAdd &= lPracticeField(I).DriverAdditional.Trim & vbNewLine
            sPracColVRegNum &= lPracticeField(I).VehicleRegistrationNumber.Trim & vbNewLine
            sPracColBLap &= lPracticeField(I).Practice_BestLap.Trim & vbNewLine
            sPracColBTime &= lPracticeField(I).Practice_BestLapTime.Trim & vbNewLine

          Else
            sPracColPOS &= "-" & vbNewLine
            sPracColVNum &= "-" & vbNewLine
            sPracColPFname &= "-" & vbNewLine
            sPracColPLname &= "-" & vbNewLine
            sPracColNat &= "-" & vbNewLine
            sPracColClass &= "-" & vbNewLine
            sPracColAdd &= "-" & vbNewLine
            sPracColVRegNum &= "-" & vbNewLine
            sPracColBLap &= "-" & vbNewLine
            sPracColBTime &= "-" & vbNewLine
          End If
        Else
          sPracColPOS &= "-" & vbNewLine
          sPracColVNum &= "-" & vbNewLine
          sPracColPFname &= "-" & vbNewLine
          sPracColPLname &= "-" & vbNewLine
          sPracColNat &= "-" & vbNewLine
          sPracColClass &= "-" & vbNewLine
          sPracColAdd &= "-" & vbNewLine
          sPracColVRegNum &= "-" & vbNewLine
          sPracColBLap &= "-" & vbNewLine
          sPracColBTime &= "-" & vbNewLine
        End If
      Else
        sPracColPOS &= "-" & vbNewLine
        sPracColVNum &= "-" & vbNewLine
        sPracColPFname &= "-" & vbNewLine
        sPracColPLname &= "-" & vbNewLine
        sPracColNat &= "-" & vbNewLine
        sPracColClass &= "-" & vbNewLine
        sPracColAdd &= "-" & vbNewLine
        sPracColVRegNum &= "-" & vbNewLine
        sPracColBLap &= "-" & vbNewLine
        sPracColBTime &= "-" & vbNewLine
      End If
    Next
    If bDEBUGSTOP Then
      k = k
    End If

    ' Worked rotation with 13 slots: tick 1 shows slots 10 and 11 (cursor becomes 3); tick 2 shows
    ' slot 12, then finds 13 < 14, resets the cursor to 1 and stops; tick 3 shows slots 10 and 11
    ' again.
    If lPracticeField.Count > iNumStaticFieldRows Then
      For j As Integer = 0 To iNumOfAdditionalFieldBlockSize
        ' The row at 10 + cursor - 1 exists only while the count is at least 10 + cursor.
        If lPracticeField.Count >= iNumStaticFieldRows + iNextLine_PRACTICE Then
          If lPracticeField(iNumStaticFieldRows + (iNextLine_PRACTICE - 1)) IsNot Nothing Then
            sPracColPOS &= lPracticeField(iNumStaticFieldRows + (iNextLine_PRACTICE - 1)).iCurrentPracticePosition.ToString & vbNewLine
            sPracColVNum &= lPracticeField(iNumStaticFieldRows + (iNextLine_PRACTICE - 1)).VehicleNumber.Trim & vbNewLine
            sPracColPFname &= lPracticeField(iNumStaticFieldRows + (iNextLine_PRACTICE - 1)).DriverFirstName.Trim & vbNewLine
            sPracColPLname &= lPracticeField(iNumStaticFieldRows + (iNextLine_PRACTICE - 1)).DriverLastName.Trim & vbNewLine
            sPracColNat &= lPracticeField(iNumStaticFieldRows + (iNextLine_PRACTICE - 1)).DriverNationality.Trim & vbNewLine
            sPracColClass &= lPracticeField(iNumStaticFieldRows + (iNextLine_PRACTICE - 1)).ClassNumber.Trim & vbNewLine
            sPracColAdd &= lPracticeField(iNumStaticFieldRows + (iNextLine_PRACTICE - 1)).DriverAdditional.Trim & vbNewLine
            sPracColVRegNum &= lPracticeField(iNumStaticFieldRows + (iNextLine_PRACTICE - 1)).VehicleRegistrationNumber.Trim & vbNewLine
            sPracColBLap &= lPracticeField(iNumStaticFieldRows + (iNextLine_PRACTICE - 1)).Practice_BestLap.Trim & vbNewLine
            sPracColBTime &= lPracticeField(iNumStaticFieldRows + (iNextLine_PRACTICE - 1)).Practice_BestLapTime.Trim & vbNewLine
            iNextLine_PRACTICE += 1
          End If
        Else
          ' Resetting ends this tick's block early, so a tick at the end of the list can show only
          ' one extra row.
          iNextLine_PRACTICE = 1
          Exit For
        End If
      Next
    End If

    ' Only indices 10 to 19 are replaced. Values written by Update_PracticeField at 30 to 99 are
    ' left as they are.
    Data_Fields(10) = sPracColPOS
    Data_Fields(11) = sPracColVNum
    Data_Fields(12) = sPracColPFname
    Data_Fields(13) = sPracColPLname
    Data_Fields(14) = sPracColNat
    Data_Fields(15) = sPracColClass
    Data_Fields(16) = sPracColAdd
    Data_Fields(17) = sPracColVRegNum
    Data_Fields(18) = sPracColBLap
    Data_Fields(19) = sPracColBTime

    ' Subscribers get one DataReady for practice and a second one from BuildRaceColumns on every
    ' tick.
    RaiseEvent DataReady(Data_Fields)
  End Sub

  ''' <summary>
  ''' Race counterpart of BuildPracticeColumns. It uses the same ten fixed rows and rotating block,
  ''' writes indices 20 to 29, and adds a last-lap-time column at index 170.
  ''' </summary>
  Private Sub BuildRaceColumns()

    Dim sRaceColPOS As String = ""
    Dim sRaceColVNum As String = ""
    Dim sRaceColPFname As String = ""
    Dim sRaceColPLname As String = ""
    Dim sRaceColNat As String = ""
    Dim sRaceColClass As String = ""
    Dim sRaceColAdd As String = ""
    Dim sRaceColVRegNum As String = ""
    Dim sRaceColLaps As String = ""
    Dim sRaceColTime As String = ""
    Dim sRaceLastLapTime As String = ""

    Dim k As Integer = 0
    For I As Integer = 0 To iNumStaticFieldRows - 1
      If lRaceField IsNot Nothing Then
        If lRaceField.Count > I Then
          If lRaceField(I) IsNot Nothing Then
            sRaceColPOS &= lRaceField(I).iCurrentRacePosition.ToString & vbNewLine
            sRaceColVNum &= lRaceField(I).VehicleNumber.Trim & vbNewLine
            sRaceColPFname &= lRaceField(I).DriverFirstName.Trim & vbNewLine
            sRaceColPLname &= lRaceField(I).DriverLastName.Trim & vbNewLine
            sRaceColNat &= lRaceField(I).DriverNationality.Trim & vbNewLine
            sRaceColClass &= lRaceField(I).ClassNumber.Trim & vbNewLine
            sRaceColAdd &= lRaceField(I).DriverAdditional.Trim & vbNewLine
            sRaceColVRegNum &= lRaceField(I).VehicleRegistrationNumber.Trim & vbNewLine
            sRaceColLaps &= lRaceField(I).Race_NumberOfLaps.Trim & vbNewLine
            sRaceColTime &= lRaceField(I).Race_TotalTime.Trim & vbNewLine
            ' Pass_LastLapTime is filled by $J merges, or is "" if none has arrived for that
            ' driver.
            sRaceLastLapTime &= lRaceField(I).Pass_LastLapTime.Trim & vbNewLine
          Else
            sRaceColPOS &= "-" & vbNewLine
            sRaceColVNum &= "-" & vbNewLine
            sRaceColPFname &= "-" & vbNewLine
            sRaceColPLname &= "-" & vbNewLine
            sRaceColNat &= "-" & vbNewLine
            sRaceColClass &= "-" & vbNewLine
            sRaceColAdd &= "-" & vbNewLine
            sRaceColVRegNum &= "-" & vbNewLine
            sRaceColLaps &= "-" & vbNewLine
            sRaceColTime &= "-" & vbNewLine
            sRaceLastLapTime &= "-" & vbNewLine
          End If
        Else
          sRaceColPOS &= "-" & vbNewLine
          sRaceColVNum &= "-" & vbNewLine
          sRaceColPFname &= "-" & vbNewLine
          sRaceColPLname &= "-" & vbNewLine
          sRaceColNat &= "-" & vbNewLine
          sRaceColClass &= "-" & vbNewLine
          sRaceColAdd &= "-" & vbNewLine
          sRaceColVRegNum &= "-" & vbNewLine
          sRaceColLaps &= "-" & vbNewLine
          sRaceColTime &= "-" & vbNewLine
          sRaceLastLapTime &= "-" & vbNewLine
        End If
      Else
        sRaceColPOS &= "-" & vbNewLine
        sRaceColVNum &= "-" & vbNewLine
        sRaceColPFname &= "-" & vbNewLine
        sRaceColPLname &= "-" & vbNewLine
        sRaceColNat &= "-" & vbNewLine
        sRaceColClass &= "-" & vbNewLine
        sRaceColAdd &= "-" & vbNewLine
        sRaceColVRegNum &= "-" & vbNewLine
        sRaceColLaps &= "-" & vbNewLine
        sRaceColTime &= "-" & vbNewLine
        sRaceLastLapTime &= "-" & vbNewLine
      End If
    Next
    If bDEBUGSTOP Then
      k = k
    End If
    ' Uses the same rotation rules as the practice block, with its own cursor iNextLine_RACE.
    If lRaceField.Count > iNumStaticFieldRows Then
      For j As Integer = 0 To iNumOfAdditionalFieldBlockSize
        If lRaceField.Count >= iNumStaticFieldRows + iNextLine_RACE Then
          If lRaceField(iNumStaticFieldRows + (iNextLine_RACE - 1)) IsNot Nothing Then
            sRaceColPOS &= lRaceField(iNumStaticFieldRows + (iNextLine_RACE - 1)).iCurrentRacePosition.ToString & vbNewLine
            sRaceColVNum &= lRaceField(iNumStaticFieldRows + (iNextLine_RACE - 1)).VehicleNumber.Trim & vbNewLine
            sRaceColPFname &= lRaceField(iNumStaticFieldRows + (iNextLine_RACE - 1)).DriverFirstName.Trim & vbNewLine
            sRaceColPLname &= lRaceField(iNumStaticFieldRows + (iNextLine_RACE - 1)).DriverLastName.Trim & vbNewLine
            sRaceColNat &= lRaceField(iNumStaticFieldRows + (iNextLine_RACE - 1)).DriverNationality.Trim & vbNewLine
            sRaceColClass &= lRaceField(iNumStaticFieldRows + (iNextLine_RACE - 1)).ClassNumber.Trim & vbNewLine
            sRaceColAdd &= lRaceField(iNumStaticFieldRows + (iNextLine_RACE - 1)).DriverAdditional.Trim & vbNewLine
            sRaceColVRegNum &= lRaceField(iNumStaticFieldRows + (iNextLine_RACE - 1)).VehicleRegistrationNumber.Trim & vbNewLine
            sRaceColLaps &= lRaceField(iNumStaticFieldRows + (iNextLine_RACE - 1)).Race_NumberOfLaps.Trim & vbNewLine
            sRaceColTime &= lRaceField(iNumStaticFieldRows + (iNextLine_RACE - 1)).Race_TotalTime.Trim & vbNewLine
            sRaceLastLapTime &= lRaceField(iNumStaticFieldRows + (iNextLine_RACE - 1)).Pass_LastLapTime.Trim & vbNewLine
            iNextLine_RACE += 1
          End If
        Else
          iNextLine_RACE = 1
          Exit For
        End If
      Next
    End If

    Data_Fields(20) = sRaceColPOS
    Data_Fields(21) = sRaceColVNum
    Data_Fields(22) = sRaceColPFname
    Data_Fields(23) = sRaceColPLname
    Data_Fields(24) = sRaceColNat
    Data_Fields(25) = sRaceColClass
    Data_Fields(26) = sRaceColAdd
    Data_Fields(27) = sRaceColVRegNum
    Data_Fields(28) = sRaceColLaps
    Data_Fields(29) = sRaceColTime
    ' The last-lap column goes to index 170, apart from the other race columns, matching
    ' Field_LastLapTime in AvailableDataFields.
    Data_Fields(170) = sRaceLastLapTime

    ' Raised on every tick, even if no packet arrived since the previous tick.
    RaiseEvent DataReady(Data_Fields)
  End Sub
#End Region

  ''' <summary>
  ''' Converts a name to "First Last" using the current culture's title casing. Text containing ", "
  ''' is read as "Last, First"; otherwise the first space separates first from last; a single word
  ''' is just title-cased. Nothing or blank input returns "".
  ''' </summary>
  Public Function glob_ConvertToCamelCase(ByVal sName As String) As String
    If sName IsNot Nothing Then
      If Not sName.Trim = "" Then
        'option 1: xxxx, xxxx  or xxxx xxxx
        If sName.Contains(", ") Then
          ' The split happens at the first comma only. Example: "SMITH, JOHN" gives "SMITH" and "
          ' JOHN", and the result is "John Smith".
          Dim sNames() As String = sName.Split(New Char() {","c}, 2)
          If sNames IsNot Nothing Then
            If sNames.Length >= 2 Then
              If Not sNames(0) Is Nothing And Not sNames(1) Is Nothing Then
                'Good to go
                Dim sFirstN As String = ""
                Dim sLastN As String = ""
                sLastN = Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(sNames(0).ToLower.Trim)
                sFirstN = Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(sNames(1).ToLower.Trim)

                'Add the extra catches for apostraphys in the text as previously allocated to the O'Brie names.
                If sLastN.Contains("'") Or sLastN.Contains("`") Then 'do extra text loops.
                  Dim s2() As String
                  ' If both marks occur, the backtick split replaces the apostrophe split. Only
                  ' the first two pieces are rejoined.
                  If sLastN.Contains("'") Then s2 = sLastN.Split("'"c)
                  If sLastN.Contains("`") Then s2 = sLastN.Split("`"c)


                  If Not s2 Is Nothing Then
                    If s2.Length >= 2 Then
                      'get the todamentle letters
                      'Capital, lower, capital, lower
                      'O'Brie
                      Dim sF As String = ""
                      Dim sL As String = ""
                      sF = Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(s2(0).ToLower.Trim)
                      sL = Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(s2(1).ToLower.Trim)

                      ' Pieces are rejoined with an apostrophe even after a backtick split.
                      ' Example: "O`BRIEN, PAT" gives "Pat O'Brien".
                      sLastN = sF & "'" & sL
                    End If
                  End If
                End If

                Return (sFirstN & " " & sLastN)
              End If
            End If
          End If
        Else
          If sName IsNot Nothing Then
            If Not sName.Trim = "" Then
              If sName.Contains(" ") Then
                ' Splits at the first space only, so "JOHN VAN DYKE" gives first name "John" and
                ' last name "Van Dyke".
                Dim sNames() As String = sName.Split(New Char() {" "c}, 2)
                If sNames IsNot Nothing Then
                  If sNames.Length >= 2 Then
                    If Not sNames(0) Is Nothing And Not sNames(1) Is Nothing Then
                      'Good to go
                      Dim sFirstN As String = ""
                      Dim sLastN As String = ""
                      sLastN = Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(sNames(1).ToLower.Trim)
                      sFirstN = Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(sNames(0).ToLower.Trim)

                      If sLastN.Contains("'") Or sLastN.Contains("`") Then
                        'do this bit twice, for the next letter cap up.
                        Dim s2() As String
                        If sLastN.Contains("'") Then s2 = sLastN.Split("'"c)
                        If sLastN.Contains("`") Then s2 = sLastN.Split("`"c)


                        If Not s2 Is Nothing Then
                          If s2.Length >= 2 Then
                            'get the todamentle letters
                            'Mac or O
                            Dim sF As String = ""
                            Dim sL As String = ""
                            sF = Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(s2(0).ToLower.Trim)
                            sL = Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(s2(1).ToLower.Trim)

                            sLastN = sF & "'" & sL
                          End If
                        End If
                      End If

                      Return (sFirstN & " " & sLastN)
                    Else
                      Return ""
                    End If
                  Else
                    Return ""
                  End If
                Else
                  Return ""
                End If
              Else
                ' A single word with no space is returned title-cased, for example "SMITH" becomes
                ' "Smith".
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(sName.ToLower.Trim)
              End If
            Else
              Return ""
            End If
          Else
            Return ""
          End If
        End If
      Else
        Return ""
      End If
    Else
      Return ""
    End If
  End Function

  ''' <summary>
  ''' Strips marker text, then keeps only ASCII digits, letters and spaces. The input must not be
  ''' Nothing, because Contains is called on it directly.
  ''' </summary>
  Private Sub CleanOddCharacters(ByRef sCleanThis As String)
    'Clean the name.
    If sCleanThis.Contains("*") Then
      sCleanThis = sCleanThis.Trim.Replace("*", "").Trim
    End If
    If sCleanThis.Contains("#") Then
      sCleanThis = sCleanThis.Trim.Replace("#", "").Trim
    End If
    If sCleanThis.Contains("(i)") Then
      ' "(i)" is removed before the character filter. Without this step the filter would drop the
      ' brackets and leave a stray "i", so "Smith (i)" would become "Smith i" instead of "Smith".
      sCleanThis = sCleanThis.Trim.Replace("(i)", "").Trim
    End If
    Dim c As Char
    Dim sNew As String = ""
    For i As Integer = 0 To sCleanThis.Length - 1
      c = sCleanThis.Chars(i)
      ' The ranges 48 to 57, 65 to 90 and 97 to 122 are digits, uppercase and lowercase letters,
      ' and 32 is the space. For example, "O'Brien-José" becomes "OBrienJos".
      If (Asc(c) >= 48 And Asc(c) <= 57) Or (Asc(c) >= 65 And Asc(c) <= 90) Or (Asc(c) >= 97 And Asc(c) <= 122) Or (Asc(c) = 32) Then
        sNew &= c
      Else
        'do Nothing for now.
      End If
    Next

    'Return the clean string.
    sCleanThis = sNew
  End Sub

End Class

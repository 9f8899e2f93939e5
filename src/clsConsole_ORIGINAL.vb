''' <summary>
''' Turns a byte stream of packets that start with '$' and end with a CR into a fixed array of
''' display strings, and raises events when that array changes. PassByte frames each packet,
''' ValidatePacket cuts it at its last CR, and ParsePacket hands each command to a handler while
''' holding myListLock. The handlers update Data_Fields, or they update the driver records and the
''' practice and race position lists. Drivers are kept once per registration number in lDrivers, and
''' both position lists hold those same objects. A timer thread takes the same lock each tick to
''' rebuild the multi-line column slots, so DataReady can arrive on the reader's thread or on the
''' timer's thread.
''' </summary>
Public Class clsConsole_ORIGINAL

#Region "Enumerations"
    ''' <summary>
    ''' These serial settings are constants: 9600 baud and 8 data bits, with 0, 1 and 0 for parity,
    ''' stop bits and flow control. Nothing in this class opens a port; bytes reach it only through
    ''' PassByte.
    ''' </summary>
    Public Enum SerialPortInfo
        _Baud = 9600
        _DataBits = 8
        _Parity = 0
        _StopBit = 1
        _FlowCntrl = 0
    End Enum
#End Region

#Region "Declarations"

    Public bDEBUGSTOP As Boolean = False

    ''' <summary>
    ''' Raised with the live Data_Fields array itself, not a copy, so a subscriber that keeps the
    ''' reference sees later writes. Every raise happens inside myListLock, from a command handler
    ''' or a timer build. A slow handler therefore holds up both packet parsing and the next tick.
    ''' </summary>
    Public Event DataReady(ByVal Data_Fields() As String)   'Event that returns data to the class that initialized me
    ''' <summary>
    ''' Carries one of the AvailableDataEvents names. Only Command_F raises it, and it does so
    ''' before it saves that packet's values into Data_Fields.
    ''' </summary>
    Public Event DataEvent(ByVal EventDescription As String) 'Event that returns data to the class that initialized me
    Public Event ChangeDrawSpeed(ByVal HighSpeed As Boolean) 'Event that returns data to the class that initialized me

    ''' <summary>
    ''' Packet buffer that PassByte replaces at each '$'; index 0 holds the '$' itself.
    ''' </summary>
    Private myBytes() As Byte = New Byte(1024) {}

#Region "Reader State"
    'Must define the reader's state
    Public Enum ReadState
        Created = 0
        StartFound = 1
        InPacket = 2
        EndReached = 3
    End Enum
#End Region

    ''' <summary>
    ''' Only InPacket lets ordinary bytes be stored. StartFound is set and replaced within the same
    ''' '$' case. EndReached, set by a CR, makes PassByte ignore every byte until the next '$'.
    ''' </summary>
    Private rs As ReadState = ReadState.Created

    'Define trigger characters
    Dim iNextBytePos As Integer = 255
    Private Const STX As Integer = &H24 '$, PacketStart
    Private Const ETX As Integer = &HD 'CR, PacketEnd
    Private Const Delimiter As Integer = &H2C
    Public SerialBaudRate As Integer = 9600

#Region "Declare Timers"
    ''' <summary>
    ''' Enabled at the end of the constructor. Each Elapsed tick rebuilds the column slots 10 to 29
    ''' and slot 170 from the two position lists.
    ''' </summary>
    WithEvents tmrBlockMove As New System.Timers.Timer
    Private Const iBlockMoveInterval As Integer = 5000

#End Region
    Public mySerialPortInfo As SerialPortInfo

#End Region 'END REGION DECLARATIONS

#Region "Structures and Classes"

    ''' <summary>
    ''' One car's record, matched by VehicleRegistrationNumber. Every string field starts as "" and
    ''' both positions start at 0, so blank padding records in the position lists can be read and
    ''' trimmed without null checks. Some setters reshape what they are given: the first-name setter
    ''' keeps one character, and the three time setters strip leading "00:" groups.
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
        ''' TrimFirstName runs before Trim, so "John" is stored as "J". A value with a leading
        ''' space, such as " John", keeps only " ", which Trim then turns into "".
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
        ''' Stored exactly as given, and the getter does not trim; the column builders call Trim on
        ''' it when they read it.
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
        ''' Given "00:01:05.2", this stores "01:05.2"; the reshaping is done by TrimTimeZeros.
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
        ''' Command_H sets this from the packet's position. BuildPracticeColumns prints it as the
        ''' row's position, so blank padding rows show 0.
        ''' </summary>
        Public Property iCurrentPracticePosition() As Integer
            Get
                Return _PracPoss
            End Get
            Set(ByVal value As Integer)
                _PracPoss = value
            End Set
        End Property

        ''' <summary>
        ''' Stored unchanged. Command_G passes "-" when the packet's laps field is empty.
        ''' </summary>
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

        ''' <summary>
        ''' Only $J sets this. It reaches slots 171 to 180 on the next $G, and slot 170 on the next
        ''' timer tick, because Command_J raises no event itself.
        ''' </summary>
        Public Property Pass_LastLapTime() As String
            Get
                Return _rLastLapTime
            End Get
            Set(ByVal value As String)
                TrimTimeZeros(value)
                _rLastLapTime = value
            End Set
        End Property

        ''' <summary>
        ''' Removes every leading "00:" group, not just one. For example, "00:00:59.10" loses both
        ''' groups and becomes "59.10". "01:00:05" is unchanged, because the loop stops at the first
        ''' group that is not "00:". Nothing becomes "", so the backing field never holds Nothing.
        ''' </summary>
        Private Sub TrimTimeZeros(ByRef sTrimThis As String)
            If sTrimThis IsNot Nothing Then
                While sTrimThis.StartsWith("00:")
                    sTrimThis = sTrimThis.Substring(3)
                End While
            Else
                sTrimThis = ""
            End If
        End Sub

        ''' <summary>
        ''' Keeps only the first character; "" stays "" and Nothing becomes "". Because the
        ''' parameter is ByRef, the setter's own value is changed before it is stored.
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

#End Region 'END REGION STRUCTURES AND CLASSES

#Region "Properties and Methods"

#Region "Field Names"

    Public ConsoleDescription As String = "RMon_20250321_Top10Static_1RowField"

#Region "Available Field Names (0-189)"

    ''' <summary>
    ''' The bracketed number in each name is the Data_Fields index that holds that value, and the
    ''' constructor sizes Data_Fields from this array's 190 entries. Slots 10 to 29 and slot 170
    ''' hold multi-line columns, one CRLF-ended row per car. Slots 30 to 169 and 171 to 180 hold one
    ''' value each for positions 1 to 10. Slots 181 to 189 describe the car in the latest $G or $H
    ''' packet.
    ''' </summary>
    Public AvailableDataFields() As String = {"Laps To Go[0]", _
    "Time To Go[1]", _
    "Time Of Day[2]", _
    "Race Time[3]", _
    "Flag Status[4]", _
    "Run ID[5]", _
    "Run Desc[6]", _
    "TrackName[7]", _
    "TrackLength[8]", _
    "RaceClass[9]", _
    "PracField_Position[10]", _
    "PracField_VehicleNum[11]", _
    "PracField_FirstName[12]", _
    "PracField_LastName[13]", _
    "PracField_Nationality[14]", _
    "PracField_Class[15]", _
    "PracField_AddInfo[16]", _
    "PracField_VRegNumber[17]", _
    "PracField_BestLap[18]", _
    "PracField_BestTime[19]", _
    "RaceField_Position[20]", _
    "RaceField_VehicleNum[21]", _
    "RaceField_FirstName[22]", _
    "RaceField_LastName[23]", _
    "RaceField_Nationality[24]", _
   "RaceField_Class[25]", _
   "RaceField_AddInfo[26]", _
   "RaceField_VRegNumber[27]", _
   "RaceField_RaceNumerOfLaps[28]", _
   "RaceField_TotalTime[29]", _
   "POS1_Prac_Pos[30]", _
   "POS2_Prac_Pos[31]", _
   "POS3_Prac_Pos[32]", _
   "POS4_Prac_Pos[33]", _
   "POS5_Prac_Pos[34]", _
   "POS6_Prac_Pos[35]", _
   "POS7_Prac_Pos[36]", _
   "POS8_Prac_Pos[37]", _
   "POS9_Prac_Pos[38]", _
   "POS10_Prac_Pos[39]", _
   "POS1_Prac_VNum[40]", _
   "POS2_Prac_VNum[41]", _
   "POS3_Prac_VNum[42]", _
   "POS4_Prac_VNum[43]", _
   "POS5_Prac_VNum[44]", _
   "POS6_Prac_VNum[45]", _
   "POS7_Prac_VNum[46]", _
   "POS8_Prac_VNum[47]", _
   "POS9_Prac_VNum[48]", _
   "POS10_Prac_VNum[49]", _
   "POS1_Prac_VRegNum[50]", _
   "POS2_Prac_VRegNum[51]", _
   "POS3_Prac_VRegNum[52]", _
   "POS4_Prac_VRegNum[53]", _
   "POS5_Prac_VRegNum[54]", _
   "POS6_Prac_VRegNum[55]", _
   "POS7_Prac_VRegNum[56]", _
   "POS8_Prac_VRegNum[57]", _
   "POS9_Prac_VRegNum[58]", _
   "POS10_Prac_VRegNum[59]", _
   "POS1_Prac_FirstName[60]", _
   "POS2_Prac_FirstName[61]", _
   "POS3_Prac_FirstName[62]", _
   "POS4_Prac_FirstName[63]", _
   "POS5_Prac_FirstName[64]", _
   "POS6_Prac_FirstName[65]", _
   "POS7_Prac_FirstName[66]", _
   "POS8_Prac_FirstName[67]", _
   "POS9_Prac_FirstName[68]", _
   "POS10_Prac_FirstName[69]", _
   "POS1_Prac_LastName[70]", _
   "POS2_Prac_LastName[71]", _
   "POS3_Prac_LastName[72]", _
   "POS4_Prac_LastName[73]", _
   "POS5_Prac_LastName[74]", _
   "POS6_Prac_LastName[75]", _
   "POS7_Prac_LastName[76]", _
   "POS8_Prac_LastName[77]", _
   "POS9_Prac_LastName[78]", _
   "POS10_Prac_LastName[79]", _
   "POS1_Prac_BestLap[80]", _
   "POS2_Prac_BestLap[81]", _
   "POS3_Prac_BestLap[82]", _
   "POS4_Prac_BestLap[83]", _
   "POS5_Prac_BestLap[84]", _
   "POS6_Prac_BestLap[85]", _
   "POS7_Prac_BestLap[86]", _
   "POS8_Prac_BestLap[87]", _
   "POS9_Prac_BestLap[88]", _
   "POS10_Prac_BestLap[89]", _
   "POS1_Prac_BestTime[90]", _
   "POS2_Prac_BestTime[91]", _
   "POS3_Prac_BestTime[92]", _
   "POS4_Prac_BestTime[93]", _
   "POS5_Prac_BestTime[94]", _
   "POS6_Prac_BestTime[95]", _
   "POS7_Prac_BestTime[96]", _
   "POS8_Prac_BestTime[97]", _
   "POS9_Prac_BestTime[98]", _
   "POS10_Prac_BestTime[99]", _
   "POS1_Race_Pos[100]", _
   "POS2_Race_Pos[101]", _
   "POS3_Race_Pos[102]", _
   "POS4_Race_Pos[103]", _
   "POS5_Race_Pos[104]", _
   "POS6_Race_Pos[105]", _
   "POS7_Race_Pos[106]", _
   "POS8_Race_Pos[107]", _
   "POS9_Race_Pos[108]", _
   "POS10_Race_Pos[109]", _
   "POS1_Race_VNum[110]", _
   "POS2_Race_VNum[111]", _
   "POS3_Race_VNum[112]", _
   "POS4_Race_VNum[113]", _
   "POS5_Race_VNum[114]", _
   "POS6_Race_VNum[115]", _
   "POS7_Race_VNum[116]", _
   "POS8_Race_VNum[117]", _
   "POS9_Race_VNum[118]", _
   "POS10_Race_VNum[119]", _
   "POS1_Race_VRegNum[120]", _
   "POS2_Race_VRegNum[121]", _
   "POS3_Race_VRegNum[122]", _
   "POS4_Race_VRegNum[123]", _
   "POS5_Race_VRegNum[124]", _
   "POS6_Race_VRegNum[125]", _
   "POS7_Race_VRegNum[126]", _
   "POS8_Race_VRegNum[127]", _
   "POS9_Race_VRegNum[128]", _
   "POS10_Race_VRegNum[129]", _
   "POS1_Race_FirstName[130]", _
   "POS2_Race_FirstName[131]", _
   "POS3_Race_FirstName[132]", _
   "POS4_Race_FirstName[133]", _
   "POS5_Race_FirstName[134]", _
   "POS6_Race_FirstName[135]", _
   "POS7_Race_FirstName[136]", _
   "POS8_Race_FirstName[137]", _
   "POS9_Race_FirstName[138]", _
   "POS10_Race_FirstName[139]", _
   "POS1_Race_LastName[140]", _
   "POS2_Race_LastName[141]", _
   "POS3_Race_LastName[142]", _
   "POS4_Race_LastName[143]", _
   "POS5_Race_LastName[144]", _
   "POS6_Race_LastName[145]", _
   "POS7_Race_LastName[146]", _
   "POS8_Race_LastName[147]", _
   "POS9_Race_LastName[148]", _
   "POS10_Race_LastName[149]", _
   "POS1_Race_Laps[150]", _
   "POS2_Race_Laps[151]", _
   "POS3_Race_Laps[152]", _
   "POS4_Race_Laps[153]", _
   "POS5_Race_Laps[154]", _
   "POS6_Race_Laps[155]", _
   "POS7_Race_Laps[156]", _
   "POS8_Race_Laps[157]", _
   "POS9_Race_Laps[158]", _
   "POS10_Race_Laps[159]", _
   "POS1_Race_TotalTime[160]", _
   "POS2_Race_TotalTime[161]", _
   "POS3_Race_TotalTime[162]", _
   "POS4_Race_TotalTime[163]", _
   "POS5_Race_TotalTime[164]", _
   "POS6_Race_TotalTime[165]", _
   "POS7_Race_TotalTime[166]", _
   "POS8_Race_TotalTime[167]", _
   "POS9_Race_TotalTime[168]", _
   "POS10_Race_TotalTime[169]", _
    "Field_LastLapTime[170]", _
   "POS1_LastLapTime[171]", _
   "POS2_LastLapTime[172]", _
   "POS3_LastLapTime[173]", _
   "POS4_LastLapTime[174]", _
   "POS5_LastLapTime[175]", _
   "POS6_LastLapTime[176]", _
   "POS7_LastLapTime[177]", _
   "POS8_LastLapTime[178]", _
   "POS9_LastLapTime[179]", _
   "POS10_LastLapTime[180]", _
   "LastVehicle_RacePos[181]", _
   "LastVehicle_RaceLaps[182]", _
   "LastVehicle_RaceTotalTime[183]", _
   "LastVehicle_PracPos[184]", _
   "LastVehicle_PracBestLap[185]", _
   "LastVehicle_PracBestLapTime[186]", _
   "LastVehicle_DriverFirstname[187]", _
   "LastVehicle_DriverLastname[188]", _
   "LastVehicle_VehicleNumber[189]"}

#End Region 'END REGION OF FIELD NAMES LIST

#Region "Field Event Names (6)"

    ''' <summary>
    ''' These are the only texts DataEvent carries. Command_F raises the lap-count name, and it
    ''' picks one of the five flag names from the flag field's text.
    ''' </summary>
    Public AvailableDataEvents() As String = {"AMB_RMon_OneLapToGo", _
                                              "AMB_RMon_NoFlag", _
                                              "AMB_RMon_GreenFlag", _
                                              "AMB_RMon_YellowFlag", _
                                              "AMB_RMon_RedFlag", _
                                              "AMB_RMon_FinishFlag"}

#End Region 'END REGION OF EVENT NAMES

#End Region

#Region "Technical Specifications"

    Public Data_Fields() As String   'This property defines what and where the field data values can be saved and it is also populated by the serial reader thread

    ''' <summary>
    ''' Race order, where index 0 is position 1. Entries are the same objects held in lDrivers, so
    ''' later $A or $J updates to a driver show here without placing the car again. Gaps are filled
    ''' with blank clsDriver records.
    ''' </summary>
    Private lRaceField As New List(Of clsDriver)
    ''' <summary>
    ''' Practice order, kept by Update_PracticeField under the same rules as lRaceField.
    ''' </summary>
    Private lPracticeField As New List(Of clsDriver)
    ''' <summary>
    ''' Holds one record per registration number, matched without regard to case. Add_Update_Driver
    ''' is the only place that adds to it.
    ''' </summary>
    Private lDrivers As New List(Of clsDriver)
    ' Held while a packet is parsed and while the timer builds the columns from the lists.
    Private ReadOnly myListLock As New Object

    Private myINI As Boolean

#End Region

#Region "New Class"

    '################################################
    'Each console object should be designed in such a way that when it is created (instantitated) it automatically
    'declares itself with:
    '-a list of available Field Names it supports
    '-creates and populates the Impact_Cannonical_Field_Down array to be used as the Impact_Field_Data array filler
    'Note that this is the only place within the entire business logic that this field data array should ever be
    'populated with anything!
    '################################################
    Public Sub New()
        ' Sizes Data_Fields to the field-name list and fills each slot with "#" before the timer
        ' is enabled. The order matters because the first tick writes into Data_Fields on another
        ' thread. Both branches of the fill store "#", so any earlier content is replaced.
        If Me.Data_Fields Is Nothing Then
            ReDim Me.Data_Fields(Me.AvailableDataFields.Length - 1)
        End If
        If Me.Data_Fields.Length <> Me.AvailableDataFields.Length Then
            ReDim Me.Data_Fields(Me.AvailableDataFields.Length - 1)
        End If
        Dim i As Integer = 0
        For i = 0 To Me.Data_Fields.Length - 1
            If Me.Data_Fields(i) Is Nothing Then
                Me.Data_Fields(i) = "#"
            Else
                Me.Data_Fields(i) = "#"
            End If
        Next

        tmrBlockMove.Interval = iBlockMoveInterval
        tmrBlockMove.Enabled = True
    End Sub

    Public Property Initialized() As Boolean
        Get
            Return myINI
        End Get
        Set(ByVal value As Boolean)
            myINI = value
        End Set
    End Property

#End Region 'END REGION OF NEW CLASS


    ''' <summary>
    ''' A 1-based offset into the rows after the ten static ones. Each practice build moves it past
    ''' the extra rows it shows, and resets it to 1 when the list runs out.
    ''' </summary>
    Private iNextLine_PRACTICE As Integer = 1
    ''' <summary>
    ''' The race list's offset, kept by BuildRaceColumns in the same way.
    ''' </summary>
    Private iNextLine_RACE As Integer = 1


#Region "Reader Implementation"

#Region "Pass Byte and Build Packet"
    ''' <summary>
    ''' Called once for each received byte. A '$' always starts a new packet, even partway through
    ''' one, and the bytes gathered so far are thrown away. A body that reaches index 511 leaves the
    ''' position at 512; the closing CR then hits the same guard, so the packet is never validated.
    ''' The reader stays InPacket until the next '$'. The longest packet that gets through is 512
    ''' bytes, with its CR at index 511.
    ''' </summary>
    Public Sub PassByte(ByVal bPass As Byte)
        'Notes: this is the subroutine that gets called by the serial port data reader
        '       in this function the bytes can be appended into a packet until a delimeter or an end trigger is reached
        Select Case bPass
            Case STX
                rs = ReadState.StartFound
                ' ReDim without Preserve gives a new zeroed 513-byte array. As a result, no CR
                ' from an earlier, longer packet is left for ValidatePacket's last-CR search to
                ' find.
                ReDim Me.myBytes(512)
                myBytes(0) = bPass
                rs = ReadState.InPacket
                iNextBytePos = 1
                '################################################
            Case ETX
                If iNextBytePos = 512 Then
                    Exit Sub
                End If
                ' The CR is stored at the current position without moving it forward, and then the
                ' whole buffer is passed on. EndReached keeps later bytes out until the next '$'.
                myBytes(iNextBytePos) = bPass
                rs = ReadState.EndReached
                ValidatePacket(Me.myBytes)
                '################################################
            Case Else
                'Here is where any other byte is handled
                If rs = ReadState.InPacket And rs <> ReadState.EndReached Then
                    If iNextBytePos = 512 Then
                        Exit Sub
                    End If
                    myBytes(iNextBytePos) = bPass
                    iNextBytePos = iNextBytePos + 1
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Copies the buffer, up to and including its last CR, into an array of exactly that size,
    ''' which drops the zero padding. FindLastIndex returns -1 when there is no CR. The test i &gt;
    ''' 1 also rejects a packet with nothing between the '$' and the CR. For "$I,1" plus CR, the CR
    ''' sits at index 4, so a 5-byte packet goes to ParsePacket. Any exception is swallowed, and the
    ''' packet is lost.
    ''' </summary>
    Private Sub ValidatePacket(ByVal b() As Byte)
        Try
            'Make sure the packet contains the STX, ETX, and Checksum
            'Note: Not performing checksum testing yet since the byte conversion needs to be tested further
            Dim i As Integer = System.Array.FindLastIndex(b, AddressOf ETXFound)
            If i > 1 Then
                Dim myPacket(i) As Byte
                If i > 1 Then
                    Dim iPos As Integer = 0
                    For iPos = 0 To i
                        myPacket(iPos) = b(iPos)
                    Next
                    If myPacket IsNot Nothing Then
                        If myPacket.Length > 0 Then
                            ParsePacket(myPacket)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Predicate for Array.FindLastIndex; it is true for a CR byte.
    ''' </summary>
    Private Function ETXFound(ByVal b As Byte) As Boolean
        If b = ETX Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function GetChecksum(ByVal b() As Byte) As Byte
        Dim iTotal As Integer = 0
        For z As Integer = 0 To b.Length - 3
            iTotal = iTotal + b(z)
        Next
        Dim chk As Integer = iTotal And &H7F '127
        If chk < &H20 Then chk = chk + &H20
        Return CByte(chk)
    End Function
#End Region

#Region "Parse Packet (for correct incoming data)"

    'This is only the framework for the parsing computations . . . for each interface type
    'the user should define the data as received and determine how to parse each field into
    'the Impact_Cannonical_Data array to be sent out to the Impact software client
    'Note that some form of error detection may be used to toss out any garbage data that may
    'be received or big errors on what should otherwise be clean data.  In this way, scoring 
    'software will know when to ignore that data and use the last good instance
    private Sub ParsePacket(ByVal b() As Byte)
        ' The packet is split on every comma outside double quotes; field 0
        ' is the command including its '$'. The trailing CR stays on the last field, and the
        ' Trim calls in each command remove it. At least one field after the command is
        ' required; unknown commands and $COMP have no effect.
        Dim blnError As Boolean = False
        Try
            If b Is Nothing OrElse b.Length = 0 Then
                Exit Sub
            End If

            ' ASCII decoding turns any byte above 127 into '?'. In names that mark is later
            ' removed by CleanOddCharacters; in every other field it stays.
            Dim sPacketStr As String = System.Text.Encoding.ASCII.GetString(b)
            If String.IsNullOrEmpty(sPacketStr) Then
                Exit Sub
            End If

            ' The lookbehind accepts a comma only when an even number of double quotes come before
            ' it, so a comma inside quoted text stays in its field. For example, $B,"5","Heat,
            ' Final" splits into $B, "5" and "Heat, Final" (the last with the CR still attached).
            ' The quotes stay on the fields, and each command strips them with Replace(Chr(34),
            ' "").
            Dim s() As String = System.Text.RegularExpressions.Regex.Split(sPacketStr, "(?<=^(?:[^""]*""[^""]*"")*[^""]*),")
            If s Is Nothing OrElse s.Length < 2 Then
                Exit Sub
            End If

            ' Case is ignored, so "$g" is handled the same as "$G".
            Dim sCMD As String = (s(0)).Trim.ToUpper

            If String.IsNullOrEmpty(sCMD) Then
                Exit Sub
            End If

            ' s1 holds the fields after the command, so each handler's index 0 is the first data
            ' field. In the $B example, s1 has two entries: "5" and "Heat, Final" with its quotes
            ' and the CR.
            Dim s1() As String = New String(s.Length - 2) {}
            Array.Copy(s, 1, s1, 0, s.Length - 1)

            If s1 Is Nothing OrElse s1.Length = 0 Then
                Exit Sub
            End If

            '###########################
            'PROCESS SCORING DATA SENT
            '###########################

            SyncLock myListLock
                ' The lock covers every handler, including those that only write Data_Fields, so a
                ' timer build never runs between a handler's list update and its slot writes. If
                ' an exception is thrown inside, SyncLock still releases the lock before the Catch
                ' below runs.
                Select Case sCMD.Trim.ToUpper
                    Case "$A" : Command_A(s1)
                    Case "$B" : Command_B(s1)
                    Case "$C" : Command_C(s1)
                    Case "$COMP"
                    Case "$E" : Command_E(s1)
                    Case "$F" : Command_F(s1)
                    Case "$G" : Command_G(s1)
                    Case "$H" : Command_H(s1)
                    Case "$I" : Command_I(s1)
                    Case "$J" : Command_J(s1)
                        '###########################
                End Select
            End SyncLock

        Catch ex As Exception
            blnError = True
        End Try

        If blnError = True Then
        End If

    End Sub

#Region "$A Data Section"

    '#####################################
    '# Begin Section for $A Data (start)
    '#####################################

    Private Sub Command_A(ByVal sMSG() As String)
        ' Driver identity record. Field 0 is the registration number, field 1 the vehicle number,
        ' and fields 3 to 6 are first name, last name, nationality and class; field 2 is not read.
        ' A packet with fewer than seven fields, or with a blank registration or vehicle number,
        ' changes nothing.
        Dim sVRegNum As String = ""
        Dim sVNum As String = ""
        Dim sFName As String = ""
        Dim sLName As String = ""
        Dim sNation As String = ""
        Dim sVClass As String = ""

        Try

            '######################
            'Set driver information 
            '######################

            If sMSG IsNot Nothing AndAlso sMSG.Length >= 7 Then
                If sMSG(0) IsNot Nothing Then
                    sVRegNum = (sMSG(0)).Trim.Replace(Chr(34), "").Trim
                End If
                If sMSG(1) IsNot Nothing Then
                    sVNum = (sMSG(1)).Trim.Replace(Chr(34), "").Trim
                End If
                If sMSG(3) IsNot Nothing Then
                    ' Names and nationality pass through CleanOddCharacters, and any value left
                    ' empty becomes "-", so the columns never show a gap; class is not cleaned.
                    ' The first-name setter later cuts the name down to one character.
                    sFName = (sMSG(3)).Trim.Replace(Chr(34), "").Trim
                    CleanOddCharacters(sFName)
                    If sFName.Trim = "" Then
                        sFName = "-"
                    End If
                End If
                If sMSG(4) IsNot Nothing Then
                    sLName = (sMSG(4)).Trim.Replace(Chr(34), "").Trim
                    CleanOddCharacters(sLName)
                    If sLName.Trim = "" Then
                        sLName = "-"
                    End If
                End If
                If sMSG(5) IsNot Nothing Then
                    sNation = (sMSG(5)).Trim.Replace(Chr(34), "").Trim
                    CleanOddCharacters(sNation)
                    If sNation.Trim = "" Then
                        sNation = "-"
                    End If
                End If
                If sMSG(6) IsNot Nothing Then
                    sVClass = (sMSG(6)).Trim.Replace(Chr(34), "").Trim
                    If sVClass.Trim = "" Then
                        sVClass = "-"
                    End If
                End If


                ' A new car is added with these values. For a known car the values are copied
                ' over, which also sets DriverAdditional to "", because this record never fills
                ' it.
                If sVRegNum.Trim <> "" And sVNum.Trim <> "" Then
                    Dim sData As New clsDriver
                    With sData
                        .VehicleRegistrationNumber = sVRegNum.Trim
                        .VehicleNumber = sVNum.Trim
                        .DriverFirstName = sFName.Trim
                        .DriverLastName = sLName.Trim
                        .DriverNationality = sNation.Trim
                        .ClassNumber = sVClass.Trim
                    End With
                    Add_Update_Driver(sData, "$A")
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "$COMP Command"
    Private Sub Command_COMP(ByVal sMSG() As String)
        'Not handling right now
    End Sub

#End Region

#Region "Common Add/Update and Fx Procedures"

    ''' <summary>
    ''' Finds the stored record with the same registration number, ignoring case and outer spaces,
    ''' and copies only the fields that belong to sCMD. $A copies identity, $H practice results, $G
    ''' race results and $J the last lap time. With an empty sCMD, a match changes nothing. When
    ''' there is no match, the passed record itself is stored, so a car first seen in $G, $H or $J
    ''' exists with blank names until its $A arrives.
    ''' </summary>
    Private Sub Add_Update_Driver(ByVal r As clsDriver, Optional ByVal sCMD As String = "")
        'create driver record if not already existing within decoder database
        If lDrivers IsNot Nothing Then
            If lDrivers.Count > 0 Then
                Dim bFound As Boolean = False
                For Each rc As clsDriver In lDrivers
                    If rc.VehicleRegistrationNumber.Trim.ToLower = r.VehicleRegistrationNumber.Trim.ToLower Then
                        bFound = True
                        If sCMD.Trim = "" Then
                            Exit For
                        End If
                        'update driver record if already existing within decoder database
                        Select Case sCMD
                            Case "$A"
                                With rc
                                    .VehicleRegistrationNumber = r.VehicleRegistrationNumber.Trim
                                    .VehicleNumber = r.VehicleNumber.Trim
                                    .DriverFirstName = r.DriverFirstName.Trim
                                    .DriverLastName = r.DriverLastName.Trim
                                    .DriverNationality = r.DriverNationality.Trim
                                    .DriverAdditional = r.DriverAdditional.Trim

                                    .ClassNumber = r.ClassNumber.Trim
                                End With
                            Case "$H"
                                rc.Practice_BestLap = r.Practice_BestLap.Trim
                                rc.Practice_BestLapTime = r.Practice_BestLapTime.Trim
                                rc.iCurrentPracticePosition = r.iCurrentPracticePosition
                            Case "$G"
                                rc.Race_NumberOfLaps = r.Race_NumberOfLaps.Trim
                                rc.Race_TotalTime = r.Race_TotalTime.Trim
                                rc.iCurrentRacePosition = r.iCurrentRacePosition
                            Case "$J"
                                rc.Pass_LastLapTime = r.Pass_LastLapTime.Trim
                        End Select
                        Exit For
                    End If
                Next
                'add new record to driver database if one was not found of a matching one
                If bFound = False Then
                    lDrivers.Add(r)
                End If
            Else
                lDrivers.Add(r)
            End If
        Else
            lDrivers = New List(Of clsDriver)
            lDrivers.Add(r)
        End If
    End Sub

#End Region

#Region "$B Command - General Display Information"

    '#####################################
    '# Begin Section for $B Data (start)
    '#####################################

    Private Sub Command_B(ByVal sMSG() As String)
        ' Updates Run ID (slot 5) and Run Desc (slot 6) from the first two fields. tempData is
        ' sized like Data_Fields and blanked, so indexes 5 and 6 line up with the slots they are
        ' compared against.
        Try
            Dim tempData(4) As String
            ReDim tempData(Me.Data_Fields.Length - 1)
            Dim i As Integer = -255
            i = tempData.Length - 1
            If (i <> -255) Then
                Dim y As Integer = 0
                For y = 0 To i
                    tempData(y) = ""
                Next
            End If

            If sMSG IsNot Nothing AndAlso sMSG.Length >= 2 Then
                If sMSG(0) IsNot Nothing Then
                    'event passed 
                    tempData(5) = (sMSG(0)).Trim.Replace(Chr(34), "").Trim
                End If
                If sMSG(1) IsNot Nothing Then
                    tempData(6) = (sMSG(1)).Trim.Replace(Chr(34), "").Trim
                End If

                Dim bDataFound As Boolean = False
                Dim x As Integer = 5
                Do
                    ' Stops at the first of the two slots that differs, ignoring case and outer
                    ' spaces. For example, with stored "5" and "Heat" against incoming "5" and
                    ' "Final", the loop stops at x = 6 and both slots are rewritten. A change only
                    ' in letter case raises nothing and leaves the old text stored.
                    If tempData(x).Trim.ToUpper <> Me.Data_Fields(x).Trim.ToUpper() Then
                        bDataFound = True
                        Exit Do
                    End If
                    x = x + 1
                Loop Until x > 6

                If bDataFound = True Then
                    'save data to array
                    For z As Integer = 5 To 6
                        Me.Data_Fields(z) = tempData(z)
                    Next
                    RaiseEvent DataReady(Me.Data_Fields)
                End If

            End If

        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "$C Command - Track Information"

    '####################################
    '# Begin Section for $C Data (Start)
    '####################################

    Private Sub Command_C(ByVal sMSG() As String)
        ' Stores field 1 as RaceClass (slot 9) when it is not blank; field 0 must be present but
        ' is not stored. No event is raised, so the new class reaches subscribers with the next
        ' DataReady from any other command or from the timer.
        Try
            If sMSG IsNot Nothing AndAlso (sMSG.Length >= 2) Then
                Dim sPass1 As String = ""
                Dim sPass2 As String = ""
                '**** DO NOT UPDATE AND RAISE EVENT HERE[GrandPrixYes or No] i (>6)
                'event passed - GrandPrixYes or No *** should be sent within the $B
                If (sMSG(0) IsNot Nothing) And (sMSG(1) IsNot Nothing) Then
                    ' The blank test runs before the quotes are removed. A field made only of two
                    ' quotes therefore passes the test, and "" is stored.
                    If Not sMSG(1).Trim = "" Then
                        Me.Data_Fields(9) = (sMSG(1)).Trim.Replace(Chr(34), "").Trim
                    End If
                End If
                '##############################################
            End If

        Catch ex As Exception

        End Try
    End Sub

    '#################################################
    '# Begin Section for $E Data (start) - GrandPrix
    '#################################################

    Private Sub Command_E(ByVal sMSG() As String)
        ' Handles a name-value pair. Field 0 chooses the slot, TRACKNAME for 7 and TRACKLENGTH for
        ' 8, matched without case or quotes, and field 1 is stored without its quotes. DataReady
        ' is raised for every pair, even one whose name matches neither slot and changes nothing.
        Try
            If sMSG IsNot Nothing AndAlso sMSG.Length >= 2 Then
                If sMSG(0) IsNot Nothing And sMSG(1) IsNot Nothing Then
                    'save to data array
                    If sMSG(0).Replace(Chr(34), "").Trim.ToUpper = "TRACKNAME" Then
                        Me.Data_Fields(7) = sMSG(1).Replace(Chr(34), "").Trim
                    ElseIf sMSG(0).Replace(Chr(34), "").Trim.ToUpper = "TRACKLENGTH" Then
                        Me.Data_Fields(8) = sMSG(1).Replace(Chr(34), "").Trim
                    End If
                    RaiseEvent DataReady(Me.Data_Fields)
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

    '#################################################
    '# Begin Section for $I Command - Purge Console
    '#################################################

    Private Sub Command_I(ByVal sMSG() As String)
        ' PurgeData already blanks the array, clears the three driver lists and raises DataReady.
        ' The blanking here runs a second time, so subscribers get DataReady twice for one $I. The
        ' packet's fields are not read.
        Me.PurgeData()
        If Me.Data_Fields IsNot Nothing AndAlso Me.Data_Fields.Length > 0 Then
            For i As Integer = 0 To Me.Data_Fields.Length - 1
                Me.Data_Fields(i) = ""
            Next
            RaiseEvent DataReady(Me.Data_Fields)
        End If
    End Sub
#End Region

#Region "$F Command"

    Private Sub Command_F(ByVal sMSG() As String)
        ' Run status: fields 0 to 4 go to Laps To Go, Time To Go, Time Of Day, Race Time and Flag
        ' Status (slots 0 to 4). Both event tests compare against the stored values before they
        ' are overwritten, so DataEvent handlers still see the previous state in Data_Fields.
        ' DataReady follows once all five slots are saved.
        Try
            Dim tempData(4) As String
            ReDim tempData(Me.Data_Fields.Length - 1)
            Dim i As Integer = -255
            i = tempData.Length - 1
            If (i <> -255) Then
                Dim iPos1 As Integer = 0
                For iPos1 = 0 To i
                    tempData(iPos1) = ""
                Next
            End If

            If sMSG IsNot Nothing AndAlso sMSG.Length >= 5 Then
                If sMSG(0) IsNot Nothing Then
                    'total number of laps in current run
                    tempData(0) = (sMSG(0)).Trim.Replace(Chr(34), "").Trim
                    ' Leading zeros are dropped, so "0005" compares equal to a stored "5". An
                    ' all-zero count such as "000" becomes "".
                    tempData(0) = tempData(0).TrimStart("0")
                End If
                If sMSG(1) IsNot Nothing Then
                    'time remaining 
                    tempData(1) = (sMSG(1)).Trim.Replace(Chr(34), "").Trim
                End If
                If sMSG(2) IsNot Nothing Then
                    'time of day 
                    tempData(2) = (sMSG(2)).Replace(Chr(34), "").Trim
                End If
                If sMSG(3) IsNot Nothing Then
                    'race timer . . . amount of time race has run
                    tempData(3) = (sMSG(3)).Replace(Chr(34), "").Trim
                End If
                If sMSG(4) IsNot Nothing Then
                    'yellow flag or red flag
                    tempData(4) = (sMSG(4)).Replace(Chr(34), "").Trim
                End If

                Dim bDataFound As Boolean = False
                Dim x As Integer = 0
                Do
                    ' If any of the five slots differs, ignoring case and outer spaces, that
                    ' counts as a change. With no change, nothing at all is raised.
                    If tempData(x).Trim.ToUpper <> Me.Data_Fields(x).Trim.ToUpper() Then
                        bDataFound = True
                        Exit Do
                    End If
                    x = x + 1
                Loop Until x > 4

                If bDataFound = True Then
                    'RAISE EVENTS FIRST IF NEED BE
                    If Me.Data_Fields(0).Trim.ToUpper <> tempData(0).Trim.ToUpper AndAlso (Me.Data_Fields(0).Trim.ToUpper <> "" And Not Me.Data_Fields(0).Trim.ToUpper.Contains("#")) AndAlso tempData(0).Trim.ToUpper <> "" AndAlso IsNumeric(tempData(0).Trim.ToUpper) AndAlso tempData(0).Trim = "1" Then
                        RaiseEvent DataEvent("AMB_RMon_OneLapToGo")
                    End If
                    ' Only a change of flag text raises an event, compared without case. An
                    ' empty flag or text other than GREEN, YELLOW, RED or FINISH raises
                    ' AMB_RMon_NoFlag.
                    If Me.Data_Fields(4).Trim.ToUpper <> tempData(4).Trim.ToUpper Then
                        Select Case tempData(4).Trim.ToUpper
                            Case "GREEN" : RaiseEvent DataEvent("AMB_RMon_GreenFlag")
                            Case "YELLOW" : RaiseEvent DataEvent("AMB_RMon_YellowFlag")
                            Case "RED" : RaiseEvent DataEvent("AMB_RMon_RedFlag")
                            Case "FINISH" : RaiseEvent DataEvent("AMB_RMon_FinishFlag")
                            Case Else : RaiseEvent DataEvent("AMB_RMon_NoFlag")
                        End Select
                    End If


                    'save data to array
                    For z As Integer = 0 To 4    'ORIGINAL CODE -- DO NOT CHANGE


                        Me.Data_Fields(z) = tempData(z)
                    Next
                    RaiseEvent DataReady(Me.Data_Fields)
                End If

            End If

        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "$G Command"
    Private Sub Command_G(ByVal sMSG() As String)
        ' Race result for one car: field 0 is the position, 1 the registration number, 2 the laps
        ' and 3 the total time. Empty laps or time become "-". Nothing happens unless the
        ' registration number is present and the position is numeric. The driver record is updated
        ' first, because the two calls after it look the car up in lDrivers and would find nothing
        ' for a car seen for the first time.
        Dim sPos As String = ""
        Dim sVRegNum As String = ""
        Dim sTR As String = ""
        Dim sTT As String = ""
        Try
            If sMSG IsNot Nothing AndAlso sMSG.Length >= 4 Then
                If sMSG(0) IsNot Nothing Then
                    'Driver Position
                    sPos = (sMSG(0)).Trim.Replace(Chr(34), "").Trim
                End If
                If sMSG(1) IsNot Nothing Then
                    'Car Number
                    sVRegNum = (sMSG(1)).Trim.Replace(Chr(34), "").Trim
                End If
                If sMSG(2) IsNot Nothing Then
                    'number of laps
                    sTR = (sMSG(2)).Trim.Replace(Chr(34), "").Trim
                    If sTR.Trim = "" Then
                        sTR = "-"
                    End If
                End If
                If sMSG(3) IsNot Nothing Then
                    'total time
                    sTT = (sMSG(3)).Trim.Replace(Chr(34), "").Trim
                    If sTT.Trim = "" Then
                        sTT = "-"
                    End If
                End If
                If sVRegNum.Trim <> "" And IsNumeric(sPos.Trim) Then
                    Dim sData As New clsDriver
                    With sData
                        .VehicleRegistrationNumber = sVRegNum.Trim
                        .iCurrentRacePosition = CInt(sPos.Trim)
                        .Race_NumberOfLaps = sTR.Trim
                        ' The Race_TotalTime setter strips leading "00:" groups, so "00:12:34.5"
                        ' is stored as "12:34.5".
                        .Race_TotalTime = sTT.Trim
                    End With
                    Add_Update_Driver(sData, "$G")
                    UpdateLastVehiclePass_G_CMD(sData)
                    Me.Update_RaceField(sPos.Trim, sVRegNum.Trim)

                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Slots 181 to 183 take position, laps and total time from the packet's own record. Slots 187
    ''' to 189 take first name, last name and vehicle number from the stored record, because this
    ''' packet carries no names. If the lookup fails, rDriver stays a fresh blank record and the
    ''' three name slots become "".
    ''' </summary>
    Private Sub UpdateLastVehiclePass_G_CMD(ByVal d As clsDriver)
        If d Is Nothing Then
            Exit Sub
        End If

        Me.Data_Fields(181) = d.iCurrentRacePosition
        Me.Data_Fields(182) = d.Race_NumberOfLaps
        Me.Data_Fields(183) = d.Race_TotalTime

        Dim rDriver As New clsDriver
        If Not String.IsNullOrEmpty(d.VehicleRegistrationNumber) Then
            Me.fxGetDriverInfo(d.VehicleRegistrationNumber, rDriver)
            If rDriver IsNot Nothing Then
                Me.Data_Fields(187) = rDriver.DriverFirstName
                Me.Data_Fields(188) = rDriver.DriverLastName
                Me.Data_Fields(189) = rDriver.VehicleNumber
            End If
        End If

    End Sub

    ''' <summary>
    ''' Places the stored driver object at index position minus 1 of lRaceField, then rewrites the
    ''' top-ten slots and raises DataReady. A position above the number of known drivers is ignored:
    ''' with three cars known, a position of 5 changes nothing. A short list is padded with blank
    ''' records first. For example, with two entries and position 5, blanks go to indexes 2 and 3
    ''' and the car goes to index 4.
    ''' </summary>
    Private Sub Update_RaceField(ByVal sPOS As String, ByVal sVRegNum As String)
        If sPOS.Trim <> "" And sVRegNum.Trim <> "" AndAlso IsNumeric(sPOS) Then
            Dim bBADVALUE As Boolean = False
            Dim iPos As Integer = 0
            Try
                iPos = CInt(sPOS.Trim)
            Catch ex As Exception
                bBADVALUE = True
            End Try
            ' Only positions from 1 upward are placed. A position of 0 or below changes no list
            ' but still rebuilds the slots below.
            If iPos > 0 And Not bBADVALUE Then

                Dim r As New clsDriver
                fxGetDriverInfo(sVRegNum, r)
                If r Is Nothing Then
                    Exit Sub
                End If
                If r.VehicleRegistrationNumber.Trim = "" Then
                    Exit Sub
                End If
                If iPos > lDrivers.Count Then
                    Exit Sub
                End If

                If lRaceField IsNot Nothing Then
                    If lRaceField.Count >= iPos Then
                        lRaceField.Item(iPos - 1) = r
                    Else
                        For z As Integer = lRaceField.Count To iPos - 1
                            If z = iPos - 1 Then
                                lRaceField.Add(r)
                            Else
                                Dim rEmptyRec As New clsDriver
                                lRaceField.Add(rEmptyRec)
                            End If
                        Next
                    End If
                Else
                    lRaceField = New List(Of clsDriver)
                    For z As Integer = 0 To iPos - 1
                        If z = iPos - 1 Then
                            lRaceField.Add(r)
                        Else
                            Dim rEmptyRec As New clsDriver
                            lRaceField.Add(rEmptyRec)
                        End If
                    Next
                End If

            End If  'END EVAULATE POSSIBLE POSITION NUMBER

        End If   'END CONTAINS POSITION NUMBER AND VEHICLE ENTRY INFORMATION


        '##################################

        For i As Integer = 0 To 9

            ' This runs even when the placement above was skipped, so slots 100 to 169 and 171 to
            ' 180 always reflect the list. Each row takes its position number from the list index
            ' rather than from iCurrentRacePosition. Rows past the end of the list show "*", and
            ' blank padding rows show empty text.
            If lRaceField.Count > i Then
                Data_Fields(100 + i) = (i + 1)
            Else
                Data_Fields(100 + i) = "*"
            End If
            If lRaceField.Count > i Then
                Data_Fields(110 + i) = lRaceField.Item(i).VehicleNumber
            Else
                Data_Fields(110 + i) = "*"
            End If
            If lRaceField.Count > i Then
                Data_Fields(120 + i) = lRaceField.Item(i).VehicleRegistrationNumber
            Else
                Data_Fields(120 + i) = "*"
            End If
            If lRaceField.Count > i Then
                Data_Fields(130 + i) = lRaceField.Item(i).DriverFirstName
            Else
                Data_Fields(130 + i) = "*"
            End If
            If lRaceField.Count > i Then
                Data_Fields(140 + i) = lRaceField.Item(i).DriverLastName
            Else
                Data_Fields(140 + i) = "*"
            End If

            If lRaceField.Count > i Then
                Data_Fields(150 + i) = lRaceField.Item(i).Race_NumberOfLaps
            Else
                Data_Fields(150 + i) = "*"
            End If
            If lRaceField.Count > i Then
                Data_Fields(160 + i) = lRaceField.Item(i).Race_TotalTime
            Else
                Data_Fields(160 + i) = "*"
            End If

            If lRaceField.Count > i Then
                ' Last lap times reach slots 171 to 180 only through this rebuild, after a $J has
                ' updated the shared driver object.
                Data_Fields(171 + i) = lRaceField.Item(i).Pass_LastLapTime
            Else
                Data_Fields(171 + i) = "*"
            End If
        Next
        RaiseEvent DataReady(Me.Data_Fields)
        '##################################

    End Sub

#End Region

#Region "$H Command"

    Private Sub Command_H(ByVal sMSG() As String)
        ' Practice result for one car, laid out like $G but with best lap in field 2 and best time
        ' in field 3. The order is the same: lDrivers is updated before the last-car slots and the
        ' practice positions are written.
        Dim sPos As String = ""
        Dim sVRegNum As String = ""
        Dim sBL As String = ""
        Dim sBT As String = ""
        Try
            If sMSG IsNot Nothing AndAlso sMSG.Length >= 4 Then
                If sMSG(0) IsNot Nothing Then
                    'Driver Position
                    sPos = (sMSG(0)).Trim.Replace(Chr(34), "").Trim
                End If
                If sMSG(1) IsNot Nothing Then
                    'Car Number
                    sVRegNum = (sMSG(1)).Trim.Replace(Chr(34), "").Trim
                End If
                If sMSG(2) IsNot Nothing Then
                    'best lap
                    sBL = (sMSG(2)).Trim.Replace(Chr(34), "").Trim
                    If sBL.Trim = "" Then
                        sBL = "-"
                    End If
                End If
                If sMSG(3) IsNot Nothing Then
                    'best time
                    sBT = (sMSG(3)).Trim.Replace(Chr(34), "").Trim
                    If sBT.Trim = "" Then
                        sBT = "-"
                    End If
                End If
                If sVRegNum.Trim <> "" And IsNumeric(sPos.Trim) Then
                    Dim sData As New clsDriver
                    With sData
                        .VehicleRegistrationNumber = sVRegNum.Trim
                        .iCurrentPracticePosition = CInt(sPos.Trim)
                        .Practice_BestLap = sBL.Trim
                        ' The setter strips leading "00:" groups, so "00:00:48.9" is stored as
                        ' "48.9".
                        .Practice_BestLapTime = sBT.Trim
                    End With
                    Add_Update_Driver(sData, "$H")
                    UpdateLastVehiclePass_H_CMD(sData)
                    Me.Update_PracticeField(sPos.Trim, sVRegNum.Trim)
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Practice counterpart of UpdateLastVehiclePass_G_CMD: slots 184 to 186 come from the packet.
    ''' Slots 187 to 189 are shared with the race version, so those three describe whichever car
    ''' came in the latest $G or $H.
    ''' </summary>
    Private Sub UpdateLastVehiclePass_H_CMD(ByVal d As clsDriver)
        If d Is Nothing Then
            Exit Sub
        End If
        Me.Data_Fields(184) = d.iCurrentPracticePosition
        Me.Data_Fields(185) = d.Practice_BestLap
        Me.Data_Fields(186) = d.Practice_BestLapTime

        Dim rDriver As New clsDriver
        If Not String.IsNullOrEmpty(d.VehicleRegistrationNumber) Then
            Me.fxGetDriverInfo(d.VehicleRegistrationNumber, rDriver)
            If rDriver IsNot Nothing Then
                Me.Data_Fields(187) = rDriver.DriverFirstName
                Me.Data_Fields(188) = rDriver.DriverLastName
                Me.Data_Fields(189) = rDriver.VehicleNumber
            End If
        End If

    End Sub

    ''' <summary>
    ''' Applies the same placement and padding rules as Update_RaceField to lPracticeField. It then
    ''' rewrites the top-ten practice slots 30 to 99 and raises DataReady.
    ''' </summary>
    Private Sub Update_PracticeField(ByVal sPOS As String, ByVal sVRegNum As String)
        If sPOS.Trim <> "" And sVRegNum.Trim <> "" AndAlso IsNumeric(sPOS) Then
            Dim bBADVALUE As Boolean = False
            Dim iPos As Integer = 0
            Try
                iPos = CInt(sPOS.Trim)
            Catch ex As Exception
                bBADVALUE = True
            End Try
            If iPos > 0 And Not bBADVALUE Then

                Dim r As New clsDriver
                fxGetDriverInfo(sVRegNum, r)
                If r Is Nothing Then
                    Exit Sub
                End If
                If r.VehicleRegistrationNumber.Trim = "" Then
                    Exit Sub
                End If
                If iPos > lDrivers.Count Then
                    Exit Sub
                End If

                If lPracticeField IsNot Nothing Then
                    If lPracticeField.Count >= iPos Then
                        lPracticeField.Item(iPos - 1) = r
                    Else
                        For z As Integer = lPracticeField.Count To iPos - 1
                            If z = iPos - 1 Then
                                lPracticeField.Add(r)
                            Else
                                Dim rEmptyRec As New clsDriver
                                lPracticeField.Add(rEmptyRec)
                            End If
                        Next
                    End If
                Else
                    lPracticeField = New List(Of clsDriver)
                    For z As Integer = 0 To iPos - 1
                        If z = iPos - 1 Then
                            lPracticeField.Add(r)
                        Else
                            Dim rEmptyRec As New clsDriver
                            lPracticeField.Add(rEmptyRec)
                        End If
                    Next
                End If

            End If  'END EVAULATE POSSIBLE POSITION NUMBER

        End If   'END CONTAINS POSITION NUMBER AND VEHICLE ENTRY INFORMATION


        '##################################

        For i As Integer = 0 To 9

            ' As in the race rebuild, the position slot shows the list index plus 1, and missing
            ' rows show "*".
            If lPracticeField.Count > i Then
                Data_Fields(30 + i) = (i + 1)
            Else
                Data_Fields(30 + i) = "*"
            End If
            If lPracticeField.Count > i Then
                Data_Fields(40 + i) = lPracticeField.Item(i).VehicleNumber
            Else
                Data_Fields(40 + i) = "*"
            End If
            If lPracticeField.Count > i Then
                Data_Fields(50 + i) = lPracticeField.Item(i).VehicleRegistrationNumber
            Else
                Data_Fields(50 + i) = "*"
            End If
            If lPracticeField.Count > i Then
                Data_Fields(60 + i) = lPracticeField.Item(i).DriverFirstName
            Else
                Data_Fields(60 + i) = "*"
            End If
            If lPracticeField.Count > i Then
                Data_Fields(70 + i) = lPracticeField.Item(i).DriverLastName
            Else
                Data_Fields(70 + i) = "*"
            End If
            If lPracticeField.Count > i Then
                Data_Fields(80 + i) = lPracticeField.Item(i).Practice_BestLap
            Else
                Data_Fields(80 + i) = "*"
            End If
            If lPracticeField.Count > i Then
                Data_Fields(90 + i) = lPracticeField.Item(i).Practice_BestLapTime
            Else
                Data_Fields(90 + i) = "*"
            End If
        Next
        RaiseEvent DataReady(Me.Data_Fields)
        '##################################

    End Sub

#End Region

#Region "$J Command"
    Private Sub Command_J(ByVal sMSG() As String)
        ' Last-lap record: field 0 is the registration number and field 1 the lap time, and the
        ' setter strips leading "00:" groups. Only the driver record changes and no event is
        ' raised, so the time appears the next time Update_RaceField or a timer build runs.
        Dim sVRegNum As String = ""
        Dim sLT As String = ""
        Dim sN As String = ""
        Try
            If sMSG IsNot Nothing AndAlso sMSG.Length >= 3 Then
                If sMSG(0) IsNot Nothing Then
                    'vehicle registration number
                    sVRegNum = (sMSG(0)).Trim.Replace(Chr(34), "").Trim
                End If
                If sMSG(1) IsNot Nothing Then
                    'last lap time
                    sLT = (sMSG(1)).Trim.Replace(Chr(34), "").Trim
                End If
                If sLT.Trim = "" Then
                    sLT = "-"
                End If
                If sMSG(2) IsNot Nothing Then
                    'laps
                    sN = (sMSG(2)).Trim.Replace(Chr(34), "").Trim
                    If sN.Trim = "" Then
                        sN = "-"
                    End If
                End If

                ' An empty time has already become "-", so only the registration number decides
                ' here. An unknown car is added to lDrivers with nothing but this lap time.
                If sVRegNum.Trim <> "" And sLT.Trim <> "" Then
                    Dim sData As New clsDriver
                    With sData
                        .VehicleRegistrationNumber = sVRegNum
                        .Pass_LastLapTime = sLT.Trim
                    End With
                    Add_Update_Driver(sData, "$J")
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Find Driver by Vehicle Registration Number"

    ''' <summary>
    ''' Returns the stored object itself through Driver, so callers that put it in a position list
    ''' share it with lDrivers. The match trims both values and ignores case. With no match, Driver
    ''' is left as it was passed in and False is returned. The callers ignore the Boolean and test
    ''' the record they passed in instead.
    ''' </summary>
    Private Function fxGetDriverInfo(ByVal sRegNum As String, ByRef Driver As clsDriver) As Boolean
        Try
            If sRegNum IsNot Nothing Then
                If sRegNum.Trim <> "" Then
                    If lDrivers.Count > 0 Then
                        For Each d As clsDriver In lDrivers
                            If d IsNot Nothing Then
                                If d.VehicleRegistrationNumber.Trim.ToLower = sRegNum.Trim.ToLower Then
                                    Driver = d
                                    Return True
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

#End Region

#Region "Purge Data"

    ''' <summary>
    ''' Blanks every slot to "", empties the three driver lists, then raises DataReady. The rotation
    ''' counters are left as they are; the next build that finds more than ten entries resets a
    ''' counter to 1 when it points past the end of the list.
    ''' </summary>
    Private Sub PurgeData()
        'Overall array data fields
        Dim i As Integer = 0
        If Me.Data_Fields IsNot Nothing Then
            If Me.Data_Fields.Length > 0 Then
                For i = 0 To Me.Data_Fields.Length - 1
                    Me.Data_Fields(i) = ""
                Next
            End If
        End If

        'Columns
        lRaceField.Clear()
        lPracticeField.Clear()
        lDrivers.Clear()

        RaiseEvent DataReady(Me.Data_Fields)

    End Sub

#End Region

#End Region

#End Region

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so these DataReady events
    ''' come from a different thread than the PassByte caller. Stop and Start keep a slow build
    ''' from overlapping the next tick, and Start runs even after an exception. The lock keeps
    ''' packets from changing the lists mid-build. The 5000 ms interval sets how fast the extra
    ''' rows rotate.
    ''' </summary>
    Private Sub tmrBlockMove_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrBlockMove.Elapsed
        tmrBlockMove.Stop()
        Try
            SyncLock myListLock
                Me.BuildPracticeColumns()
                Me.BuildRaceColumns()
            End SyncLock
        Finally
            tmrBlockMove.Start()
        End Try
    End Sub

    ''' <summary>
    ''' Rows 1 to 10 of each list always appear at the top of every column.
    ''' </summary>
    Private iNumStaticFieldRows As Integer = 10
    ''' <summary>
    ''' The extra-row loop runs from 0 to this value inclusive, so a value of 1 gives up to two
    ''' rotating rows per build.
    ''' </summary>
    Private iNumOfAdditionalFieldBlockSize As Integer = 1

    ''' <summary>
    ''' Builds slots 10 to 19, one string per column with a CRLF after each row. Each column has ten
    ''' fixed rows, then up to two rows from past the tenth that change from tick to tick. Missing
    ''' rows show "-". It runs on the timer thread while myListLock is held.
    ''' </summary>
    Private Sub BuildPracticeColumns()
        Dim sPos As String = ""
        Dim sVNum As String = ""
        Dim sFN As String = ""
        Dim sLN As String = ""
        Dim sNation As String = ""
        Dim sClass As String = ""
        Dim sAdd As String = ""
        Dim sVRegNum As String = ""
        Dim sPBL As String = ""
        Dim sPBT As String = ""

        'Static fields scroll same reader position
        Dim i As Integer = 0
        For i = 0 To iNumStaticFieldRows - 1

            If lPracticeField IsNot Nothing Then
                If lPracticeField.Count > i Then
                    If lPracticeField(i) IsNot Nothing Then
                        ' The position column prints the stored iCurrentPracticePosition, unlike
                        ' slots 30 to 39, which print the list index plus 1; blank padding rows
                        ' therefore show 0 here.
                        sPos &= lPracticeField.Item(i).iCurrentPracticePosition.ToString & vbCrLf
                        sVNum &= lPracticeField.Item(i).VehicleNumber.Trim & vbCrLf
                        sFN &= lPracticeField.Item(i).DriverFirstName.Trim & vbCrLf
                        sLN &= lPracticeField.Item(i).DriverLastName.Trim & vbCrLf
                        sNation &= lPracticeField.Item(i).DriverNationality.Trim & vbCrLf
                        sClass &= lPracticeField.Item(i).ClassNumber.Trim & vbCrLf
                        sAdd &= lPracticeField.Item(i).DriverAdditional.Trim & vbCrLf
                        sVRegNum &= lPracticeField.Item(i).VehicleRegistrationNumber.Trim & vbCrLf
                        sPBL &= lPracticeField.Item(i).Practice_BestLap.Trim & vbCrLf
                        sPBT &= lPracticeField.Item(i).Practice_BestLapTime.Trim & vbCrLf
                    Else
                        sPos &= "-" & vbCrLf
                        sVNum &= "-" & vbCrLf
                        sFN &= "-" & vbCrLf
                        sLN &= "-" & vbCrLf
                        sNation &= "-" & vbCrLf
                        sClass &= "-" & vbCrLf
                        sAdd &= "-" & vbCrLf
                        sVRegNum &= "-" & vbCrLf
                        sPBL &= "-" & vbCrLf
                        sPBT &= "-" & vbCrLf
                    End If
                Else
                    sPos &= "-" & vbCrLf
                    sVNum &= "-" & vbCrLf
                    sFN &= "-" & vbCrLf
                    sLN &= "-" & vbCrLf
                    sNation &= "-" & vbCrLf
                    sClass &= "-" & vbCrLf
                    sAdd &= "-" & vbCrLf
                    sVRegNum &= "-" & vbCrLf
                    sPBL &= "-" & vbCrLf
                    sPBT &= "-" & vbCrLf
                End If

            Else
                sPos &= "-" & vbCrLf
                sVNum &= "-" & vbCrLf
                sFN &= "-" & vbCrLf
                sLN &= "-" & vbCrLf
                sNation &= "-" & vbCrLf
                sClass &= "-" & vbCrLf
                sAdd &= "-" & vbCrLf
                sVRegNum &= "-" & vbCrLf
                sPBL &= "-" & vbCrLf
                sPBT &= "-" & vbCrLf
            End If
        Next

        If bDEBUGSTOP = True Then
        End If


        ' Example with 13 entries and the counter at 1. The first tick adds indexes 10 and 11 and
        ' leaves the counter at 3. The second tick adds index 12, then finds 13 is less than 14,
        ' resets the counter to 1 and stops. The third tick adds 10 and 11 again. Each column
        ' therefore alternates between twelve and eleven lines.
        If lPracticeField.Count > iNumStaticFieldRows Then
            For i = 0 To iNumOfAdditionalFieldBlockSize 'take maximum of 2 shifts per build
                If lPracticeField.Count >= (iNumStaticFieldRows + iNextLine_PRACTICE) Then
                    If lPracticeField(iNumStaticFieldRows + (iNextLine_PRACTICE - 1)) IsNot Nothing Then
                        sPos &= lPracticeField.Item(iNumStaticFieldRows + (iNextLine_PRACTICE - 1)).iCurrentPracticePosition.ToString & vbCrLf
                        sVNum &= lPracticeField.Item(iNumStaticFieldRows + (iNextLine_PRACTICE - 1)).VehicleNumber.Trim & vbCrLf
                        sFN &= lPracticeField.Item(iNumStaticFieldRows + (iNextLine_PRACTICE - 1)).DriverFirstName.Trim & vbCrLf
                        sLN &= lPracticeField.Item(iNumStaticFieldRows + (iNextLine_PRACTICE - 1)).DriverLastName.Trim & vbCrLf
                        sNation &= lPracticeField.Item(iNumStaticFieldRows + (iNextLine_PRACTICE - 1)).DriverNationality.Trim & vbCrLf
                        sClass &= lPracticeField.Item(iNumStaticFieldRows + (iNextLine_PRACTICE - 1)).ClassNumber.Trim & vbCrLf
                        sAdd &= lPracticeField.Item(iNumStaticFieldRows + (iNextLine_PRACTICE - 1)).DriverAdditional.Trim & vbCrLf
                        sVRegNum &= lPracticeField.Item(iNumStaticFieldRows + (iNextLine_PRACTICE - 1)).VehicleRegistrationNumber.Trim & vbCrLf
                        sPBL &= lPracticeField.Item(iNumStaticFieldRows + (iNextLine_PRACTICE - 1)).Practice_BestLap.Trim & vbCrLf
                        sPBT &= lPracticeField.Item(iNumStaticFieldRows + (iNextLine_PRACTICE - 1)).Practice_BestLapTime.Trim & vbCrLf
                        iNextLine_PRACTICE += 1
                    End If
                Else
                    'reset field to very first line . . . take next start at top only!
                    iNextLine_PRACTICE = 1
                    Exit For
                End If
            Next
        End If

        'Show extra rows as well . . . but on reduced boundary!


        'Save concatenated lists for event to return
        Me.Data_Fields(10) = sPos
        Me.Data_Fields(11) = sVNum
        Me.Data_Fields(12) = sFN
        Me.Data_Fields(13) = sLN
        Me.Data_Fields(14) = sNation
        Me.Data_Fields(15) = sClass
        Me.Data_Fields(16) = sAdd
        Me.Data_Fields(17) = sVRegNum
        Me.Data_Fields(18) = sPBL
        Me.Data_Fields(19) = sPBT

        ' This is the first of two DataReady events per tick; the race build raises the second.
        RaiseEvent DataReady(Me.Data_Fields)

    End Sub


    ''' <summary>
    ''' Race counterpart of BuildPracticeColumns, with the same fixed and rotating rows and its own
    ''' counter, iNextLine_RACE. It writes slots 20 to 29 and adds a last-lap column to slot 170.
    ''' Its position column prints iCurrentRacePosition.
    ''' </summary>
    Private Sub BuildRaceColumns()
        Dim sPos As String = ""
        Dim sVNum As String = ""
        Dim sFN As String = ""
        Dim sLN As String = ""
        Dim sNation As String = ""
        Dim sClass As String = ""
        Dim sAdd As String = ""
        Dim sVRegNum As String = ""
        Dim sRaceLaps As String = ""
        Dim sRaceTime As String = ""
        Dim sLastLapTime As String = ""

        'Static fields scroll same reader position
        Dim i As Integer = 0
        For i = 0 To iNumStaticFieldRows - 1

            If lRaceField IsNot Nothing Then
                If lRaceField.Count > i Then
                    If lRaceField(i) IsNot Nothing Then
                        sPos &= lRaceField.Item(i).iCurrentRacePosition.ToString & vbCrLf
                        sVNum &= lRaceField.Item(i).VehicleNumber.Trim & vbCrLf
                        sFN &= lRaceField.Item(i).DriverFirstName.Trim & vbCrLf
                        sLN &= lRaceField.Item(i).DriverLastName.Trim & vbCrLf
                        sNation &= lRaceField.Item(i).DriverNationality.Trim & vbCrLf
                        sClass &= lRaceField.Item(i).ClassNumber.Trim & vbCrLf
                        sAdd &= lRaceField.Item(i).DriverAdditional.Trim & vbCrLf
                        sVRegNum &= lRaceField.Item(i).VehicleRegistrationNumber.Trim & vbCrLf
                        sRaceLaps &= lRaceField.Item(i).Race_NumberOfLaps.Trim & vbCrLf
                        sRaceTime &= lRaceField.Item(i).Race_TotalTime.Trim & vbCrLf
                        sLastLapTime &= lRaceField.Item(i).Pass_LastLapTime.Trim & vbCrLf
                    Else
                        sPos &= "-" & vbCrLf
                        sVNum &= "-" & vbCrLf
                        sFN &= "-" & vbCrLf
                        sLN &= "-" & vbCrLf
                        sNation &= "-" & vbCrLf
                        sClass &= "-" & vbCrLf
                        sAdd &= "-" & vbCrLf
                        sVRegNum &= "-" & vbCrLf
                        sRaceLaps &= "-" & vbCrLf
                        sRaceTime &= "-" & vbCrLf
                        sLastLapTime &= "-" & vbCrLf
                    End If
                Else
                    sPos &= "-" & vbCrLf
                    sVNum &= "-" & vbCrLf
                    sFN &= "-" & vbCrLf
                    sLN &= "-" & vbCrLf
                    sNation &= "-" & vbCrLf
                    sClass &= "-" & vbCrLf
                    sAdd &= "-" & vbCrLf
                    sVRegNum &= "-" & vbCrLf
                    sRaceLaps &= "-" & vbCrLf
                    sRaceTime &= "-" & vbCrLf
                    sLastLapTime &= "-" & vbCrLf
                End If

            Else
                sPos &= "-" & vbCrLf
                sVNum &= "-" & vbCrLf
                sFN &= "-" & vbCrLf
                sLN &= "-" & vbCrLf
                sNation &= "-" & vbCrLf
                sClass &= "-" & vbCrLf
                sAdd &= "-" & vbCrLf
                sVRegNum &= "-" & vbCrLf
                sRaceLaps &= "-" & vbCrLf
                sRaceTime &= "-" & vbCrLf
                sLastLapTime &= "-" & vbCrLf
            End If
        Next

        If bDEBUGSTOP = True Then
        End If


        If lRaceField.Count > iNumStaticFieldRows Then
            For i = 0 To iNumOfAdditionalFieldBlockSize 'take maximum of 2 shifts per build
                If lRaceField.Count >= (iNumStaticFieldRows + iNextLine_RACE) Then
                    If lRaceField(iNumStaticFieldRows + (iNextLine_RACE - 1)) IsNot Nothing Then
                        sPos &= lRaceField.Item(iNumStaticFieldRows + (iNextLine_RACE - 1)).iCurrentRacePosition.ToString & vbCrLf
                        sVNum &= lRaceField.Item(iNumStaticFieldRows + (iNextLine_RACE - 1)).VehicleNumber.Trim & vbCrLf
                        sFN &= lRaceField.Item(iNumStaticFieldRows + (iNextLine_RACE - 1)).DriverFirstName.Trim & vbCrLf
                        sLN &= lRaceField.Item(iNumStaticFieldRows + (iNextLine_RACE - 1)).DriverLastName.Trim & vbCrLf
                        sNation &= lRaceField.Item(iNumStaticFieldRows + (iNextLine_RACE - 1)).DriverNationality.Trim & vbCrLf
                        sClass &= lRaceField.Item(iNumStaticFieldRows + (iNextLine_RACE - 1)).ClassNumber.Trim & vbCrLf
                        sAdd &= lRaceField.Item(iNumStaticFieldRows + (iNextLine_RACE - 1)).DriverAdditional.Trim & vbCrLf
                        sVRegNum &= lRaceField.Item(iNumStaticFieldRows + (iNextLine_RACE - 1)).VehicleRegistrationNumber.Trim & vbCrLf
                        sRaceLaps &= lRaceField.Item(iNumStaticFieldRows + (iNextLine_RACE - 1)).Race_NumberOfLaps.Trim & vbCrLf
                        sRaceTime &= lRaceField.Item(iNumStaticFieldRows + (iNextLine_RACE - 1)).Race_TotalTime.Trim & vbCrLf
                        sLastLapTime &= lRaceField.Item(iNumStaticFieldRows + (iNextLine_RACE - 1)).Pass_LastLapTime.Trim & vbCrLf
                        iNextLine_RACE += 1
                    End If
                Else
                    'reset field to very first line . . . take next start at top only!
                    iNextLine_RACE = 1
                    Exit For
                End If
            Next
        End If

        'Show extra rows as well . . . but on reduced boundary

        'Save concatenated lists for event to return
        Me.Data_Fields(20) = sPos
        Me.Data_Fields(21) = sVNum
        Me.Data_Fields(22) = sFN
        Me.Data_Fields(23) = sLN
        Me.Data_Fields(24) = sNation
        Me.Data_Fields(25) = sClass
        Me.Data_Fields(26) = sAdd
        Me.Data_Fields(27) = sVRegNum
        Me.Data_Fields(28) = sRaceLaps
        Me.Data_Fields(29) = sRaceTime

        ' The last-lap column is stored apart from the other race columns, in slot 170, but its
        ' rows follow the same order as theirs.
        Me.Data_Fields(170) = sLastLapTime

        RaiseEvent DataReady(Me.Data_Fields)

    End Sub

    ''' <summary>
    ''' Produces "First Last" in title case from input written either as "LAST, FIRST" or as "FIRST
    ''' LAST", using the current culture's casing rules. "SMITH, JOHN" and "john smith" both give
    ''' "John Smith". Only the first comma or space splits, so "mary ann smith" gives the first name
    ''' "Mary" and the last name "Ann Smith". Null, empty or blank input returns "", and a single
    ''' word is title-cased whole.
    ''' </summary>
    Public Function glob_ConvertToCamelCase(ByVal sName As String) As String
        If sName IsNot Nothing Then
            If sName.Trim <> "" Then
                ' The test for a comma followed by a space picks the comma form; a comma with no
                ' space after it falls to the other branch.
                If sName.Contains(", ") Then  'LAST NAME, FIRST NAME
                    Dim sSplit() As String = sName.Split(New Char() {","c}, 2)
                    If sSplit IsNot Nothing Then
                        If sSplit.Length >= 2 Then
                            If sSplit(0) IsNot Nothing And sSplit(1) IsNot Nothing Then
                                Dim sLName As String = ""
                                Dim sFName As String = ""
                                sLName = System.Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(sSplit(0).ToLower.Trim)
                                sFName = System.Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(sSplit(1).ToLower.Trim)

                                'O'Sullivan ==> O'Sullivan
                                If sLName.Contains("'") Or sLName.Contains("`") Then
                                    Dim sApLS() As String
                                    If sLName.Contains("'") Then
                                        sApLS = sLName.Split("'")
                                    End If
                                    If sLName.Contains("`") Then
                                        sApLS = sLName.Split("`")
                                    End If
                                    If sApLS IsNot Nothing AndAlso sApLS.Length >= 2 Then
                                        Dim sPart1 As String = ""
                                        Dim sPart2 As String = ""
                                        sPart1 = System.Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(sApLS(0).ToLower.Trim)
                                        sPart2 = System.Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(sApLS(1).ToLower.Trim)
                                        sLName = sPart1 & "'" & sPart2
                                    End If
                                End If

                                Return sFName & " " & sLName

                            End If
                        End If
                    End If
                Else  'FIRST NAME LAST NAME
                    If sName IsNot Nothing Then
                        If sName.Trim <> "" Then
                            If sName.Contains(" ") Then
                                Dim sSplit() As String = sName.Split(New Char() {" "c}, 2)
                                If sSplit IsNot Nothing Then
                                    If sSplit.Length >= 2 Then
                                        If sSplit(0) IsNot Nothing And sSplit(1) IsNot Nothing Then
                                            Dim sLName As String = ""
                                            Dim sFName As String = ""
                                            sLName = System.Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(sSplit(1).ToLower.Trim)
                                            sFName = System.Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(sSplit(0).ToLower.Trim)

                                            'O'Sullivan ==> O'Sullivan
                                            If sLName.Contains("'") Or sLName.Contains("`") Then
                                                Dim iPos As Integer = -1
                                                Dim sApLS() As String
                                                If sLName.Contains("'") Then
                                                    sApLS = sLName.Split("'")
                                                End If
                                                If sLName.Contains("`") Then
                                                    sApLS = sLName.Split("`")
                                                End If
                                                If sApLS IsNot Nothing AndAlso sApLS.Length >= 2 Then
                                                    Dim sPart1 As String = ""
                                                    Dim sPart2 As String = ""
                                                    sPart1 = System.Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(sApLS(0).ToLower.Trim)
                                                    sPart2 = System.Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(sApLS(1).ToLower.Trim)
                                                    sLName = sPart1 & "'" & sPart2
                                                End If
                                            End If

                                            Return sFName & " " & sLName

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
                                Return System.Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(sName.ToLower.Trim)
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
    ''' Removes "*", "#" and "(i)", then keeps only ASCII digits, the letters A to Z and a to z, and
    ''' spaces, so hyphens, apostrophes and accented letters are dropped. "(i)" is removed before
    ''' the filter, because the filter alone would leave a stray "i". For example, "*Jean-Luc (i)"
    ''' becomes "Jean-Luc" and then "JeanLuc". The argument must not be Nothing; Command_A passes
    ''' only strings it has already built.
    ''' </summary>
    Private Sub CleanOddCharacters(ByRef sCleanThis As String)
        If sCleanThis.Contains("*") Then
            sCleanThis = sCleanThis.Trim.Replace("*", "").Trim
        End If
        If sCleanThis.Contains("#") Then
            sCleanThis = sCleanThis.Trim.Replace("#", "").Trim
        End If

        If sCleanThis.Contains("(i)") Then
            sCleanThis = sCleanThis.Trim.Replace("(i)", "").Trim
        End If

        Dim cIL As Char
        Dim sCleanedUp As String = ""
        For Each cIL In sCleanThis
            If (Asc(cIL) >= 48 And Asc(cIL) <= 57) Or (Asc(cIL) >= 65 And Asc(cIL) <= 90) Or (Asc(cIL) >= 97 And Asc(cIL) <= 122) Or Asc(cIL) = 32 Then
                'PERMIT ALL ALPHABETIC OR NUMERIC CHARACTERS
                sCleanedUp &= cIL
            End If
        Next
        sCleanThis = sCleanedUp

    End Sub

#End Region 'END REGION PROPERTIES, METHODS, AND SUBS

End Class

Public Class clsConsole

    Public bDEBUGSTOP As Boolean = False
    Public bUseFirstInitial As Boolean = True

#Region "Required Declarations"
    ' Required data exchange events, functions, and declarations
    ' - DataReadyEvent simply fires when Data_Fields has new data
    ' - DataEventEvent fires when a selected data field changes
    ' - Data_Fields is an array of Data Fields (Strings)
    '      The specific fields to use are listed in the homologation information
    '      If the Data Field is unavailable, insert the string "*"
    ' - AvailableDataFields contains which of the Data_Field elements are available
    ' - AvailableDataEvents lists which pre-defined events are available
    ' - SerialPortInfo describes which parameters to use for the serial port
    Public Delegate Sub DataReadyEventHandler(ByVal Data_Fields() As String)
    Public Event DataReady As DataReadyEventHandler
    Public Delegate Sub DataEventEventHandler(ByVal EventDescription As String)
    Public Event DataEvent As DataEventEventHandler
    ' - ChangeDrawSpeed allows you the option to slow down the frequency
    '   data is pulled from the interface. The only time you will consider
    '   doing this is if you have dual-views of the Data_Fields and the UI
    '   visibly suffers when the data is within the UI refresh rate.
    '   We have seen some awkward screen draws on the console in those same conditions.
    Public Delegate Sub ChangeDrawSpeedEventHandler(ByVal HighSpeed As Boolean)
    Public Event ChangeDrawSpeed As ChangeDrawSpeedEventHandler
    Public SerialBaudRate As Integer = 9600
    Public mySerialPortInfo As SerialPortInfo
    Public Enum SerialPortInfo
        _Baud = 9600
        _DataBits = 8
        _Parity = 0
        _StopBit = 1
        _FlowCntrl = 0
    End Enum

    ' Required Information; this can be a URL, a Console Manufacturer Name, etc
    Public ConsoleDescription As String = "RMon_20250725_Top10Static_1RowField"

    ' Which fields are available and how are they internally named
    Public AvailableDataFields() As String = { _
            "Laps To Go[0]", "Time To Go[1]", "Time Of Day[2]", "Race Time[3]", "Flag Status[4]", _
            "Run ID[5]", "Run Desc[6]", "TrackName[7]", "TrackLength[8]", "RaceClass[9]", _
            "PracField_Position[10]", "PracField_VehicleNum[11]", "PracField_FirstName[12]", "PracField_LastName[13]", "PracField_Nationality[14]", "PracField_Class[15]", "PracField_AddInfo[16]", "PracField_VRegNumber[17]", "PracField_BestLap[18]", "PracField_BestTime[19]", _
            "RaceField_Position[20]", "RaceField_VehicleNum[21]", "RaceField_FirstName[22]", "RaceField_LastName[23]", "RaceField_Nationality[24]", "RaceField_Class[25]", "RaceField_AddInfo[26]", "RaceField_VRegNumber[27]", "RaceField_RaceNumerOfLaps[28]", "RaceField_TotalTime[29]", _
            "POS1_Prac_Pos[30]", "POS2_Prac_Pos[31]", "POS3_Prac_Pos[32]", "POS4_Prac_Pos[33]", "POS5_Prac_Pos[34]", "POS6_Prac_Pos[35]", "POS7_Prac_Pos[36]", "POS8_Prac_Pos[37]", "POS9_Prac_Pos[38]", "POS10_Prac_Pos[39]", _
            "POS1_Prac_VNum[40]", "POS2_Prac_VNum[41]", "POS3_Prac_VNum[42]", "POS4_Prac_VNum[43]", "POS5_Prac_VNum[44]", "POS6_Prac_VNum[45]", "POS7_Prac_VNum[46]", "POS8_Prac_VNum[47]", "POS9_Prac_VNum[48]", "POS10_Prac_VNum[49]", _
            "POS1_Prac_VRegNum[50]", "POS2_Prac_VRegNum[51]", "POS3_Prac_VRegNum[52]", "POS4_Prac_VRegNum[53]", "POS5_Prac_VRegNum[54]", "POS6_Prac_VRegNum[55]", "POS7_Prac_VRegNum[56]", "POS8_Prac_VRegNum[57]", "POS9_Prac_VRegNum[58]", "POS10_Prac_VRegNum[59]", _
            "POS1_Prac_FirstName[60]", "POS2_Prac_FirstName[61]", "POS3_Prac_FirstName[62]", "POS4_Prac_FirstName[63]", "POS5_Prac_FirstName[64]", "POS6_Prac_FirstName[65]", "POS7_Prac_FirstName[66]", "POS8_Prac_FirstName[67]", "POS9_Prac_FirstName[68]", "POS10_Prac_FirstName[69]", _
            "POS1_Prac_LastName[70]", "POS2_Prac_LastName[71]", "POS3_Prac_LastName[72]", "POS4_Prac_LastName[73]", "POS5_Prac_LastName[74]", "POS6_Prac_LastName[75]", "POS7_Prac_LastName[76]", "POS8_Prac_LastName[77]", "POS9_Prac_LastName[78]", "POS10_Prac_LastName[79]", _
            "POS1_Prac_BestLap[80]", "POS2_Prac_BestLap[81]", "POS3_Prac_BestLap[82]", "POS4_Prac_BestLap[83]", "POS5_Prac_BestLap[84]", "POS6_Prac_BestLap[85]", "POS7_Prac_BestLap[86]", "POS8_Prac_BestLap[87]", "POS9_Prac_BestLap[88]", "POS10_Prac_BestLap[89]", _
            "POS1_Prac_BestTime[90]", "POS2_Prac_BestTime[91]", "POS3_Prac_BestTime[92]", "POS4_Prac_BestTime[93]", "POS5_Prac_BestTime[94]", "POS6_Prac_BestTime[95]", "POS7_Prac_BestTime[96]", "POS8_Prac_BestTime[97]", "POS9_Prac_BestTime[98]", "POS10_Prac_BestTime[99]", _
            "POS1_Race_Pos[100]", "POS2_Race_Pos[101]", "POS3_Race_Pos[102]", "POS4_Race_Pos[103]", "POS5_Race_Pos[104]", "POS6_Race_Pos[105]", "POS7_Race_Pos[106]", "POS8_Race_Pos[107]", "POS9_Race_Pos[108]", "POS10_Race_Pos[109]", _
            "POS1_Race_VNum[110]", "POS2_Race_VNum[111]", "POS3_Race_VNum[112]", "POS4_Race_VNum[113]", "POS5_Race_VNum[114]", "POS6_Race_VNum[115]", "POS7_Race_VNum[116]", "POS8_Race_VNum[117]", "POS9_Race_VNum[118]", "POS10_Race_VNum[119]", _
            "POS1_Race_VRegNum[120]", "POS2_Race_VRegNum[121]", "POS3_Race_VRegNum[122]", "POS4_Race_VRegNum[123]", "POS5_Race_VRegNum[124]", "POS6_Race_VRegNum[125]", "POS7_Race_VRegNum[126]", "POS8_Race_VRegNum[127]", "POS9_Race_VRegNum[128]", "POS10_Race_VRegNum[129]", _
            "POS1_Race_FirstName[130]", "POS2_Race_FirstName[131]", "POS3_Race_FirstName[132]", "POS4_Race_FirstName[133]", "POS5_Race_FirstName[134]", "POS6_Race_FirstName[135]", "POS7_Race_FirstName[136]", "POS8_Race_FirstName[137]", "POS9_Race_FirstName[138]", "POS10_Race_FirstName[139]", _
            "POS1_Race_LastName[140]", "POS2_Race_LastName[141]", "POS3_Race_LastName[142]", "POS4_Race_LastName[143]", "POS5_Race_LastName[144]", "POS6_Race_LastName[145]", "POS7_Race_LastName[146]", "POS8_Race_LastName[147]", "POS9_Race_LastName[148]", "POS10_Race_LastName[149]", _
            "POS1_Race_Laps[150]", "POS2_Race_Laps[151]", "POS3_Race_Laps[152]", "POS4_Race_Laps[153]", "POS5_Race_Laps[154]", "POS6_Race_Laps[155]", "POS7_Race_Laps[156]", "POS8_Race_Laps[157]", "POS9_Race_Laps[158]", "POS10_Race_Laps[159]", _
            "POS1_Race_TotalTime[160]", "POS2_Race_TotalTime[161]", "POS3_Race_TotalTime[162]", "POS4_Race_TotalTime[163]", "POS5_Race_TotalTime[164]", "POS6_Race_TotalTime[165]", "POS7_Race_TotalTime[166]", "POS8_Race_TotalTime[167]", "POS9_Race_TotalTime[168]", "POS10_Race_TotalTime[169]", _
            "Field_LastLapTime[170]", "POS1_LastLapTime[171]", "POS2_LastLapTime[172]", "POS3_LastLapTime[173]", "POS4_LastLapTime[174]", _
            "POS5_LastLapTime[175]", "POS6_LastLapTime[176]", "POS7_LastLapTime[177]", "POS8_LastLapTime[178]", "POS9_LastLapTime[179]", "POS10_LastLapTime[180]", _
            "LastVehicle_RacePos[181]", "LastVehicle_RaceLaps[182]", "LastVehicle_RaceTotalTime[183]", _
            "LastVehicle_PracPos[184]", "LastVehicle_PracBestLap[185]", "LastVehicle_PracBestLapTime[186]", _
            "LastVehicle_DriverFirstname[187]", "LastVehicle_DriverLastname[188]", "LastVehicle_VehicleNumber[189]"}

    ' Which event flags are available
    Public AvailableDataEvents() As String = { _
        "AMB_RMon_OneLapToGo", _
        "AMB_RMon_NoFlag", _
        "AMB_RMon_GreenFlag", _
        "AMB_RMon_YellowFlag", _
        "AMB_RMon_RedFlag", _
        "AMB_RMon_FinishFlag"}

    Public Data_Fields() As String

    Public Property Initialized() As Boolean
        Get
            Return myINI
        End Get
        Set(value As Boolean)
            myINI = value
        End Set
    End Property
    Private myINI As Boolean

#End Region

#Region "Private Data Classes"
    Private Class clsDriver
        Public Property DriverFirstName() As String = ""
        Public Property DriverLastName() As String = ""
        Public Property DriverNationality() As String = ""
        Public Property DriverAdditional() As String = ""
        Public Property VehicleNumber() As String = ""
        Public Property VehicleRegistrationNumber() As String = ""
        Public Property ClassNumber() As String = ""

        ' Practice Position
        Public Property Practice_BestLap() As String = ""
        Public Property Practice_BestLapTime() As String = ""
        Public Property iCurrentPracticePosition() As Integer = 0

        ' Race Position
        Public Property Race_NumberOfLaps() As String = ""
        Public Property Race_TotalTime() As String = ""
        Public Property iCurrentRacePosition() As Integer = 0

        ' Single Pass
        Public Property Pass_LastLapTime() As String = ""
    End Class
#End Region

#Region "Private Data Members"
    ' Thread-safe collections for optimal driver management
    Private ReadOnly dataLock As New Object()
    Private driversByRegNum As New Dictionary(Of String, clsDriver)
    Private racePositions As New Dictionary(Of Integer, clsDriver)
    Private practicePositions As New Dictionary(Of Integer, clsDriver)
    Private lRaceField As New List(Of clsDriver)
    Private lPracticeField As New List(Of clsDriver)

    ' String cache for common values
    Private stringCache As New Dictionary(Of String, String)
    Private pendingDataChanges As Boolean = False
    Private updateTimer As Timers.Timer

    ' Serial communication state
    Private myBytes(1024) As Byte
    Private rs As ReadState = ReadState.Created
    Public Enum ReadState
        Created = 0
        StartFound = 1
        InPacket = 2
        EndReached = 3
    End Enum
    Private iNextBytePos As Integer = 255
    Private Const STX As Integer = &H24 ' "$"
    Private Const ETX As Integer = &HD ' carriage return
    Private Const Delimiter As Integer = &H2C ' ","
#End Region

#Region "Constructor and Initialization"
    ''' <summary>
    ''' Field initializers, including the one for tmrBlockMove, run before this body, so
    ''' InitializeTimers can configure that timer.
    ''' </summary>
    Public Sub New()
        InitializeDataFields()
        InitializeTimers()
    End Sub

    Private Sub InitializeDataFields()
        ' Initialize Data_Fields array
        If Data_Fields Is Nothing OrElse Data_Fields.Length <> AvailableDataFields.Length Then
            ReDim Data_Fields(AvailableDataFields.Length - 1)
        End If

        For i As Integer = 0 To Data_Fields.Length - 1
            ' "#" marks a field never written since construction. "*" marks an empty top-ten slot,
            ' and "" follows a purge.
            Data_Fields(i) = "#"
        Next
    End Sub

    Private Sub InitializeTimers()
        ' Initialize blocking timer
        tmrBlockMove.Interval = iBlockMoveInterval
        tmrBlockMove.Enabled = True

        ' Initialize update timer
        updateTimer = New Timers.Timer(100) ' 100ms updates
        ' TriggerDataUpdate only sets a flag. DataReady fires at most once per 100 ms tick,
        ' however many packets arrived in between.
        updateTimer.Enabled = True
        AddHandler updateTimer.Elapsed, AddressOf UpdateTimer_Elapsed
    End Sub

    Private Sub UpdateTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs)
        If pendingDataChanges Then
            ' Clearing the flag before raising means a change made while handlers run is delivered
            ' on the next tick.
            pendingDataChanges = False
            ' Handlers receive the live Data_Fields array, not a copy, on a thread-pool thread. UI
            ' code has to marshal to its own thread.
            RaiseEvent DataReady(Data_Fields)
        End If
    End Sub
#End Region

#Region "Time Formatting Helper Functions"
    ''' <summary>
    ''' Formats the First Name according to the value of the bUseFirstInitial
    ''' </summary>
    ''' <param name="firstName">Input string; first name</param>
    ''' <returns>The first name, or the first initial of the first name, depending on bUseFirstInitial</returns>
    Private Function FormatFirstName(ByVal firstName As String) As String
        If String.IsNullOrEmpty(firstName) Then Return ""
        If bUseFirstInitial Then
            ' Keeps only the first character. An empty name stays empty.
            Return firstName.Substring(0, 1)
        End If
        Return firstName
    End Function

    ''' <summary>
    ''' Formats time values so that empty leading hours and minutes are removed
    ''' Handles formats: 00:00:00.000 -> 00.000, 00:00:55.677 -> 55.677, 00:05:19.102 -> 5:19.102
    ''' </summary>
    ''' <param name="timeValue">Input time string</param>
    ''' <returns>Formatted time string</returns>
    Private Function FormatTimeValue(ByVal timeValue As String) As String
        If String.IsNullOrEmpty(timeValue) Then Return ""

        ' Clean the input first
        Dim cleanTime As String = SafeTrim(timeValue)
        If String.IsNullOrEmpty(cleanTime) Then Return ""

        Try
            ' Handle specific format cases
            If cleanTime = "00:00:00.000" Then
                Return "00.000"
            End If

            ' Split time components if contains colons
            If cleanTime.Contains(":") Then
                ' More than three colon parts, or a value such as "-", falls through and is
                ' returned unchanged.
                Dim parts() As String = cleanTime.Split(":"c)

                ' Format: HH:MM:SS.mmm
                If parts.Length = 3 Then
                    Dim hours As String = parts(0)
                    Dim minutes As String = parts(1)
                    Dim seconds As String = parts(2)

                    ' Remove hours if empty or "00"
                    Dim trimmedHours As String = TrimLeadingZeros(hours)
                    ' Examples: "00:05:19.102" gives "5:19.102". "01:02:03.4" gives "1:02:03.4",
                    ' since minutes keep their zero once hours remain. "00:00:07.5" gives "7.500".
                    If String.IsNullOrEmpty(trimmedHours) OrElse trimmedHours = "0" Then
                        ' Remove hours, process minutes and seconds
                        Dim trimmedMinutes As String = TrimLeadingZeros(minutes)

                        If String.IsNullOrEmpty(trimmedMinutes) OrElse trimmedMinutes = "0" Then
                            ' No minutes, just seconds
                            Return FormatSecondsOnly(seconds)
                        Else
                            ' Minutes and seconds, no hours
                            Return trimmedMinutes & ":" & seconds
                        End If
                    Else
                        ' Keep hours, minutes and seconds
                        Return trimmedHours & ":" & minutes & ":" & seconds
                    End If

                    ' Format: MM:SS.mmm
                ElseIf parts.Length = 2 Then
                    Dim minutes As String = parts(0)
                    Dim seconds As String = parts(1)

                    Dim trimmedMinutes As String = TrimLeadingZeros(minutes)
                    ' Examples: "01:15.555" gives "1:15.555". "00:07" gives "7.000". Seconds after
                    ' a minutes part are left as sent.
                    If String.IsNullOrEmpty(trimmedMinutes) OrElse trimmedMinutes = "0" Then
                        ' Just seconds
                        Return FormatSecondsOnly(seconds)
                    Else
                        ' Minutes and seconds
                        Return trimmedMinutes & ":" & seconds
                    End If
                End If
            End If

            ' If no colons, assume it's just seconds
            Return cleanTime
        Catch ex As Exception
            LogError("FormatTimeValue", ex)
            Return cleanTime
        End Try
    End Function

    ''' <summary>
    ''' Formats a seconds-only value to include thousandths if time is expected on the screen.
    ''' Used as a helper function for FormatTimeValue, it handles the seconds portion of the string
    ''' </summary>
    ''' <param name="secondsAndMs">Input could be "55.677", "19", etc</param>
    ''' <returns>String with thousandths format. Output examples: "55.677", "19.000"</returns>
    Private Function FormatSecondsOnly(ByVal secondsAndMs As String) As String
        ' An empty value becomes "00.000", matching the all-zero case in FormatTimeValue.
        If String.IsNullOrEmpty(secondsAndMs) Then Return "00.000"

        Try
            ' Check if it has milliseconds
            If secondsAndMs.Contains(".") Then
                Dim parts() As String = secondsAndMs.Split("."c)
                ' A value with more than one "." matches neither branch and is returned unchanged.
                If parts.Length = 2 Then
                    Dim seconds As String = TrimLeadingZeros(parts(0))
                    Dim milliseconds As String = parts(1)

                    ' Ensure seconds is not empty after trimming
                    If String.IsNullOrEmpty(seconds) Then seconds = "0"

                    ' Ensure milliseconds has exactly 3 digits
                    milliseconds = milliseconds.PadRight(3, "0"c)
                    ' Extra digits are cut, not rounded: "55.6779" gives "55.677". Short ones are
                    ' padded: "5.1" gives "5.100".
                    If milliseconds.Length > 3 Then
                        milliseconds = milliseconds.Substring(0, 3)
                    End If

                    Return seconds & "." & milliseconds
                End If
            Else
                ' No milliseconds, add .000
                Dim seconds As String = TrimLeadingZeros(secondsAndMs)
                If String.IsNullOrEmpty(seconds) Then seconds = "0"
                Return seconds & ".000"
            End If

            Return secondsAndMs
        Catch ex As Exception
            LogError("FormatSecondsOnly", ex)
            Return secondsAndMs
        End Try
    End Function
#End Region

#Region "Serial Communication"
    ''' <summary>
    ''' Collects one packet from "$" to CR and hands it to ValidatePacket
    ''' </summary>
    Public Sub PassByte(ByVal bPass As Byte)
        Try
            Select Case bPass
                Case STX
                    ' Start of packet
                    rs = ReadState.StartFound
                    ' ReDim without Preserve zeroes the buffer, so a CR or bytes left over from an
                    ' earlier, longer packet can never be found by ValidatePacket. A "$" that
                    ' arrives mid-packet discards what was collected so far and starts over.
                    ReDim myBytes(512)
                    myBytes(0) = bPass
                    rs = ReadState.InPacket
                    iNextBytePos = 1

                Case ETX
                    ' End of packet
                    If iNextBytePos < 512 Then
                        myBytes(iNextBytePos) = bPass
                        rs = ReadState.EndReached
                        ValidatePacket(myBytes)
                    End If

                Case Else
                    ' Regular data byte
                    If rs = ReadState.InPacket AndAlso iNextBytePos < 512 Then
                        myBytes(iNextBytePos) = bPass
                        iNextBytePos += 1
                    End If
            End Select

        Catch ex As Exception
            LogError("PassByte", ex)
        End Try
    End Sub

    Private Sub ValidatePacket(ByVal b() As Byte)
        Try
            Dim i As Integer = Array.FindLastIndex(b, AddressOf ETXFound)
            ' i is the index of the CR. A value of 0 or 1 means nothing follows the "$", so there
            ' is nothing to parse.
            If i <= 1 Then Return

            Dim packet(i) As Byte
            ' The copy runs up to and including the CR, so the last parameter ends with a CR.
            ' GetCleanString and SafeTrim remove it through Trim.
            Array.Copy(b, 0, packet, 0, i + 1)

            If packet IsNot Nothing AndAlso packet.Length > 0 Then
                ParsePacket(packet)
            End If
        Catch ex As Exception
            LogError("ValidatePacket", ex)
        End Try
    End Sub

    Private Function ETXFound(ByVal b As Byte) As Boolean
        Return b = ETX
    End Function
#End Region

#Region "Packet Parsing"
    Private Sub ParsePacket(ByVal b() As Byte)
        Try
            If b Is Nothing OrElse b.Length = 0 Then Return

            ' ASCII decoding turns any byte above 127 into "?".
            Dim s As String = System.Text.Encoding.ASCII.GetString(b)
            If String.IsNullOrEmpty(s) Then Return

            ' Commas inside double quotes stay in their field.
            Dim packetFields() As String = System.Text.RegularExpressions.Regex.Split(s, "(?<=^(?:[^""]*""[^""]*"")*[^""]*),")
            ' At least one comma is required. A packet carrying only a command, such as "$I"
            ' followed by CR, ends here.
            If packetFields Is Nothing OrElse packetFields.Length < 2 Then Return

            ' Get command with caching for common commands
            Dim sCMD As String = GetCachedString(SafeTrim(packetFields(0)).ToUpper())
            If String.IsNullOrEmpty(sCMD) Then Return

            ' Extract parameters
            Dim parameters(packetFields.Length - 2) As String
            Array.Copy(packetFields, 1, parameters, 0, packetFields.Length - 1)

            ' Process command
            ProcessCommand(sCMD, parameters)

        Catch ex As Exception
            LogError("ParsePacket", ex)
        End Try
    End Sub

    Private Sub ProcessCommand(ByVal sCMD As String, ByVal parameters() As String)
        ' Unknown commands have no effect and flag no update.
        Select Case sCMD
            Case "$A" ' Vehicle Registration Information
                Command_A(parameters)
            Case "$B" ' Run ID and Run Description
                Command_B(parameters)
            Case "$C" ' Class Number
                Command_C(parameters)
            Case "$E" ' Event Information
                Command_E(parameters)
            Case "$F" ' Heartbeat
                Command_F(parameters)
            Case "$G" ' Race Position
                Command_G(parameters)
            Case "$H" ' Practice Position
                Command_H(parameters)
            Case "$I" ' Clear All Positions
                Command_I(parameters)
            Case "$J" ' Last Pass
                Command_J(parameters)
        End Select
    End Sub
#End Region

#Region "Command Handlers"
    ''' <summary>
    ''' Needs seven parameters, and sMSG(2) is skipped. IsValidDriver requires both registration and
    ''' vehicle number. New names reach the top-ten fields only at the next $G or $H rebuild or the
    ''' next block move.
    ''' </summary>
    Private Sub Command_A(ByVal sMSG() As String)
        ' // Vehicle Registration Information
        ' // (ETX)$A,[vehicleregistrationnumber],[vehiclenumber],"LOA",[firstname],[lastname],[nationality],[class]
        ' // Example: $A,NO-REG,999,"LOA",[firstname],[lastname],USA,A(ETX)
        If Not ValidateMessageLength(sMSG, 7) Then Return

        Try
            Dim driver As New clsDriver()
            With driver
                .VehicleRegistrationNumber = GetCleanString(sMSG(0), "")
                .VehicleNumber = GetCleanString(sMSG(1), "")
                ' Note: sMSG(2) is "LOA" actually
                .DriverFirstName = GetCleanString(sMSG(3), "")
                .DriverLastName = GetCleanString(sMSG(4), "")
                .DriverNationality = GetCleanString(sMSG(5), "")
                .ClassNumber = GetCleanString(sMSG(6), "")
            End With

            ' Only update if we have valid VRN
            If IsValidDriver(driver) Then
                AddOrUpdateDriver(driver, "$A")
            End If

        Catch ex As Exception
            LogError("Command_A", ex)
        End Try
    End Sub

    Private Sub Command_F(ByVal sMSG() As String)
        ' // Heartbeat - Command_F and Event Generator
        ' // (ETX)$F,[LapsToGo],[Timer],[Time of Day],[Race Time],[Race Flags]
        ' // Example: $F,0,1,9:16pm,1:41:30.778,5(ETX)

        If Not ValidateMessageLength(sMSG, 5) Then Return

        Try
            ' Create array of cleaned values for comparison
            Dim newValues(4) As String
            ' TrimLeadingZeros makes "01" and "1" compare equal and turns an empty value into "0".
            ' For example, "003" gives "3".
            newValues(0) = TrimLeadingZeros(GetCleanString(sMSG(0), ""))
            newValues(1) = GetCleanString(sMSG(1), "")
            newValues(2) = GetCleanString(sMSG(2), "")
            newValues(3) = GetCleanString(sMSG(3), "")
            newValues(4) = GetCleanString(sMSG(4), "")

            ' Compare with current values to avoid unnecessary processing
            Dim hasChanges As Boolean = False
            For i As Integer = 0 To 4
                ' The comparison ignores case, so a change of case alone is not a change.
                ' Data_Fields starts as "#", so the first heartbeat always counts as a change.
                If Not String.Equals(newValues(i), Data_Fields(i), StringComparison.OrdinalIgnoreCase) Then
                    hasChanges = True
                    Exit For
                End If
            Next

            ' ProcessHeartbeatEvents compares the old Data_Fields values with newValues, so it
            ' must run before the Array.Copy below. If the copy ran first, every transition would
            ' look like no change and no flag or one-lap-to-go event would fire.
            If hasChanges Then
                ' Process heartbeat events first
                ProcessHeartbeatEvents(newValues)

                ' Update the data field values in Data_Fields
                Array.Copy(newValues, 0, Data_Fields, 0, 5)

                ' Mark for update
                TriggerDataUpdate()
            End If

        Catch ex As Exception
            LogError("Command_F", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Position must be numeric and the registration number non-empty, or the packet is ignored.
    ''' Missing laps or time become "-", which FormatTimeValue passes through unchanged.
    ''' </summary>
    Private Sub Command_G(ByVal sMSG() As String)
        ' // Race Position
        ' // (ETX)$G,[position],[vehicleregnumber],[numberofLaps],[totaltime](ETX)
        ' // Example: $G,13,NO REG,63,+1:56:18.776(ETX)

        If Not ValidateMessageLength(sMSG, 4) Then Return

        Try
            Dim position As String = GetCleanString(sMSG(0), "")
            Dim regNum As String = GetCleanString(sMSG(1), "")
            If String.IsNullOrEmpty(regNum) OrElse Not IsNumeric(position) Then Return

            ' Create/update driver info
            Dim driver As New clsDriver()
            With driver
                .VehicleRegistrationNumber = regNum
                .iCurrentRacePosition = CInt(position)
                .Race_NumberOfLaps = GetCleanString(sMSG(2), "-")
                ' Only zeros are trimmed, so "+1:56:18.776" keeps its "+1" hours and stays as is.
                ' "00:05:19.102" becomes "5:19.102".
                .Race_TotalTime = FormatTimeValue(GetCleanString(sMSG(3), "-"))
            End With

            ' Update collections
            AddOrUpdateDriver(driver, "$G")
            ' UpdateRaceField finds the driver by registration number, so AddOrUpdateDriver must
            ' run first. For a driver seen for the first time, that call stores this very object.
            ' racePositions therefore holds the stored record, and names from a later $A show up
            ' in the standings.
            UpdateRaceField(position, regNum)

            ' Update last vehicle pass info
            UpdateLastVehiclePass_G(driver)

        Catch ex As Exception
            LogError("Command_G", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same rules as $G: numeric position, non-empty registration number, and "-" for missing best
    ''' lap or time.
    ''' </summary>
    Private Sub Command_H(ByVal sMSG() As String)
        ' // Practice Position
        ' // $H, Position, VehicleRegNum, BestLap, BestTime
        ' // Example: $H, 13, 3, 32, 1:15.555

        If Not ValidateMessageLength(sMSG, 4) Then Return

        Try
            Dim position As String = GetCleanString(sMSG(0), "")
            Dim regNum As String = GetCleanString(sMSG(1), "")
            If String.IsNullOrEmpty(regNum) OrElse Not IsNumeric(position) Then Return

            ' Create/update driver info
            Dim driver As New clsDriver()
            With driver
                .VehicleRegistrationNumber = regNum
                .iCurrentPracticePosition = CInt(position)
                .Practice_BestLap = GetCleanString(sMSG(2), "-")
                .Practice_BestLapTime = FormatTimeValue(GetCleanString(sMSG(3), "-"))
            End With

            ' Update collections
            AddOrUpdateDriver(driver, "$H")
            UpdatePracticeField(position, regNum)

            ' Update last vehicle pass info
            UpdateLastVehiclePass_H(driver)

        Catch ex As Exception
            LogError("Command_H", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the stored lap time changes. No Data_Fields entry is written and no update is flagged.
    ''' The value appears at the next top-ten rebuild from $G or the next block move.
    ''' </summary>
    Private Sub Command_J(ByVal sMSG() As String)
        ' // Single Pass
        ' // $J, RegNum, LapTime
        ' // Example: $J, NO REG, 1:15.555

        If Not ValidateMessageLength(sMSG, 3) Then Return

        Try
            Dim regNum As String = GetCleanString(sMSG(0), "")
            Dim lapTime As String = FormatTimeValue(GetCleanString(sMSG(1), "-"))
            If String.IsNullOrEmpty(regNum) Then Return

            ' Create/update driver info
            Dim driver As New clsDriver()
            With driver
                .VehicleRegistrationNumber = regNum
                .Pass_LastLapTime = lapTime
            End With

            ' Update collections
            AddOrUpdateDriver(driver, "$J")

        Catch ex As Exception
            LogError("Command_J", ex)
        End Try
    End Sub

    Private Sub Command_B(ByVal sMSG() As String)
        ' // Run ID and Description
        ' // $B,[runid],[rundescription]
        ' // Example: $B,B1,PRACTICE #1
        If Not ValidateMessageLength(sMSG, 2) Then Return

        ' sMSG(0) is RunID, sMSG(1) is RunDescription
        ' Run ID
        Data_Fields(5) = GetCleanString(sMSG(0), "")
        ' Run Description
        Data_Fields(6) = GetCleanString(sMSG(1), "")

        TriggerDataUpdate()
    End Sub

    Private Sub Command_C(ByVal sMSG() As String)
        ' // Class Number
        ' // $C,CLASSNUMBER, Description
        ' // Example: $C,12,Class "A"
        If Not ValidateMessageLength(sMSG, 2) Then Return

        ' Class Number is sMSG(0), Class Description is sMSG(1)
        ' Class Description
        Data_Fields(9) = GetCleanString(sMSG(1), "")

        TriggerDataUpdate()
    End Sub

    Private Sub Command_E(ByVal sMSG() As String)
        ' Track Name and Track Length
        ' $E,TRACKNAME,"[trackname]"
        ' $E,TRACKLENGTH,1.25
        If Not ValidateMessageLength(sMSG, 2) Then Return

        ' Compared after upper-casing. An unknown sub-command changes no field but still flags an
        ' update.
        Dim SubCommand As String = GetCleanString(sMSG(0), "").ToUpper()
        Select Case SubCommand
            Case "TRACKNAME"
                Data_Fields(7) = GetCleanString(sMSG(1), "")
            Case "TRACKLENGTH"
                Data_Fields(8) = GetCleanString(sMSG(1), "")
        End Select
        ' Mark for update
        TriggerDataUpdate()
    End Sub

    Private Sub Command_I(ByVal sMSG() As String)
        PurgeAllData()
    End Sub
#End Region

#Region "Driver Management"
    ''' <summary>
    ''' Drivers are keyed by trimmed, upper-cased registration number, so "no reg" and "NO REG " are
    ''' the same driver. The first object stored for a key stays the stored object, and later
    ''' packets copy their values into it.
    ''' </summary>
    Private Sub AddOrUpdateDriver(ByVal driver As clsDriver, ByVal sCMD As String)
        If String.IsNullOrEmpty(driver.VehicleRegistrationNumber) Then Return

        Dim regNum As String = GetNormalizedKey(driver.VehicleRegistrationNumber)

        ' Update or add driver by registration number
        SyncLock dataLock
            If driversByRegNum.ContainsKey(regNum) Then
                ' Update existing driver
                UpdateDriverData(driversByRegNum(regNum), driver, sCMD)
            Else
                ' Add new driver
                driversByRegNum(regNum) = driver
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Each command copies only the fields it carries, so a $J does not wipe race data and a $G
    ''' does not wipe names. Any other command string changes nothing.
    ''' </summary>
    Private Sub UpdateDriverData(ByVal existing As clsDriver, ByVal newData As clsDriver, ByVal sCMD As String)
        Select Case sCMD
            Case "$A"
                With existing
                    .VehicleNumber = newData.VehicleNumber
                    .DriverFirstName = newData.DriverFirstName
                    .DriverLastName = newData.DriverLastName
                    .DriverNationality = newData.DriverNationality
                    .DriverAdditional = newData.DriverAdditional
                    .ClassNumber = newData.ClassNumber
                End With
            Case "$H"
                existing.Practice_BestLap = newData.Practice_BestLap
                existing.Practice_BestLapTime = newData.Practice_BestLapTime
                existing.iCurrentPracticePosition = newData.iCurrentPracticePosition
            Case "$G"
                existing.Race_NumberOfLaps = newData.Race_NumberOfLaps
                existing.Race_TotalTime = newData.Race_TotalTime
                existing.iCurrentRacePosition = newData.iCurrentRacePosition
            Case "$J"
                existing.Pass_LastLapTime = newData.Pass_LastLapTime
        End Select
    End Sub

    ''' <summary>
    ''' Returns the shared stored object itself. Callers read its properties after the lock is
    ''' released.
    ''' </summary>
    Private Function GetDriverInfo(ByVal regNum As String) As clsDriver
        ' // Given a Registration Number, return the clsDriver Object associated with it
        If String.IsNullOrEmpty(regNum) Then Return Nothing

        Dim normalizedKey As String = GetNormalizedKey(regNum)

        SyncLock dataLock
            If driversByRegNum.ContainsKey(normalizedKey) Then
                Return driversByRegNum(normalizedKey)
            End If
        End SyncLock

        Return Nothing
    End Function
#End Region

#Region "Position Updates"
    Private Sub UpdateRaceField(ByVal position As String, ByVal regNum As String)
        Dim racePos As Integer
        If Not Integer.TryParse(position, racePos) Then Return

        Dim driver As clsDriver = GetDriverInfo(regNum)
        If driver Is Nothing Then Return

        SyncLock dataLock
            ' Slots are overwritten but never vacated here. Only PurgeAllData empties
            ' racePositions.
            racePositions(racePos) = driver
        End SyncLock

        ' Update Top 10 Race Fields
        UpdateTop10RaceFields()
        TriggerDataUpdate()
    End Sub

    Private Sub UpdatePracticeField(ByVal position As String, ByVal regNum As String)
        Dim practicePos As Integer
        If Not Integer.TryParse(position, practicePos) Then Return

        Dim driver As clsDriver = GetDriverInfo(regNum)
        If driver Is Nothing Then Return

        SyncLock dataLock
            ' Slots are overwritten but never vacated here. Only PurgeAllData empties
            ' practicePositions.
            practicePositions(practicePos) = driver
        End SyncLock

        ' Update Top 10 Practice Fields
        UpdateTop10PracticeFields()
        TriggerDataUpdate()
    End Sub

    ''' <summary>
    ''' Layout for i from 0 to 9, positions 1 to 10: 100+i position, 110+i vehicle number, 120+i
    ''' registration, 130+i first name, 140+i last name, 150+i laps, 160+i total time, 171+i last
    ''' lap. Index 170 is the rotating last-lap column from BuildRaceColumns, which is why
    ''' last lap times start at 171.
    ''' </summary>
    Private Sub UpdateTop10RaceFields()
        SyncLock dataLock
            ' Update the Top 10 Race Fields
            For i As Integer = 0 To 9
                Dim driver As clsDriver = Nothing
                ' An empty position gets "*", the marker the header comments reserve for
                ' unavailable data.
                If racePositions.ContainsKey(i + 1) Then
                    driver = racePositions(i + 1)

                    ' populate!
                    Data_Fields(100 + i) = CStr(i + 1) ' POS
                    Data_Fields(110 + i) = SafeString(driver.VehicleNumber)
                    Data_Fields(120 + i) = SafeString(driver.VehicleRegistrationNumber)
                    Data_Fields(130 + i) = FormatFirstName(SafeString(driver.DriverFirstName))
                    Data_Fields(140 + i) = SafeString(driver.DriverLastName)
                    Data_Fields(150 + i) = SafeString(driver.Race_NumberOfLaps)
                    ' FormatTimeValue returns its own output unchanged ("5:19.102" stays
                    ' "5:19.102"), so reformatting an already formatted stored time is harmless.
                    Data_Fields(160 + i) = FormatTimeValue(SafeString(driver.Race_TotalTime))
                    Data_Fields(171 + i) = FormatTimeValue(SafeString(driver.Pass_LastLapTime))
                Else
                    ' CLEAR!
                    Data_Fields(100 + i) = "*"
                    Data_Fields(110 + i) = "*"
                    Data_Fields(120 + i) = "*"
                    Data_Fields(130 + i) = "*"
                    Data_Fields(140 + i) = "*"
                    Data_Fields(150 + i) = "*"
                    Data_Fields(160 + i) = "*"
                    Data_Fields(171 + i) = "*"
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Layout for i from 0 to 9: 30+i position, 40+i vehicle number, 50+i registration, 60+i first
    ''' name, 70+i last name, 80+i best lap, 90+i best time. There is no last-lap column for
    ''' practice.
    ''' </summary>
    Private Sub UpdateTop10PracticeFields()
        SyncLock dataLock
            ' Update the Top 10 Practice Fields
            For i As Integer = 0 To 9
                Dim driver As clsDriver = Nothing
                If practicePositions.ContainsKey(i + 1) Then
                    driver = practicePositions(i + 1)

                    ' populate!
                    Data_Fields(30 + i) = CStr(i + 1) ' POS
                    Data_Fields(40 + i) = SafeString(driver.VehicleNumber)
                    Data_Fields(50 + i) = SafeString(driver.VehicleRegistrationNumber)
                    Data_Fields(60 + i) = FormatFirstName(SafeString(driver.DriverFirstName))
                    Data_Fields(70 + i) = SafeString(driver.DriverLastName)
                    Data_Fields(80 + i) = SafeString(driver.Practice_BestLap)
                    Data_Fields(90 + i) = FormatTimeValue(SafeString(driver.Practice_BestLapTime))
                Else
                    ' CLEAR!
                    Data_Fields(30 + i) = "*"
                    Data_Fields(40 + i) = "*"
                    Data_Fields(50 + i) = "*"
                    Data_Fields(60 + i) = "*"
                    Data_Fields(70 + i) = "*"
                    Data_Fields(80 + i) = "*"
                    Data_Fields(90 + i) = "*"
                End If
            Next
        End SyncLock
    End Sub
#End Region

#Region "Block Moving"
    Private WithEvents tmrBlockMove As New Timers.Timer()
    Private Const iBlockMoveInterval As Integer = 5000
    ''' <summary>
    ''' System.Timers raises Elapsed on a thread-pool thread. Stopping first and restarting in
    ''' Finally keeps builds from overlapping if one takes longer than 5000 ms. The timer is still
    ''' restarted after an exception.
    ''' </summary>
    Private Sub tmrBlockMove_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles tmrBlockMove.Elapsed
        tmrBlockMove.Stop()
        Try
            SyncLock dataLock
                BuildPracticeColumns()
                BuildRaceColumns()
            End SyncLock
        Catch ex As Exception
            LogError("tmrBlockMove_Elapsed", ex)
        Finally
            tmrBlockMove.Start()
        End Try
    End Sub

    ' Configuration for field block size and rows
    Dim iNumStaticFieldRows As Integer = 10
    Dim iNumOfAdditionalFieldBlockSize As Integer = 1 ' the number of "Additional Fields" that will be shuffled around after the Static Label "Local" rows

    Dim iNextLine_PRACTICE As Integer = 1  'holds the additional field line number that will appear after the "Label" Name is appended
    Dim iNextLine_RACE As Integer = 1  'holds the additional field line number that will appear after the "Static" statistics line

    ''' <summary>
    ''' Builds ten multi-line columns in Data_Fields 10 to 19, one line per row. Rows 1 to 10 are
    ''' always present, with "-" for empty slots, so every column keeps the same row count and the
    ''' rows line up. Runs under dataLock, taken by the caller.
    ''' </summary>
    Private Sub BuildPracticeColumns()
        ' Pre-allocate StringBuilders for better performance
        Dim builders(9) As System.Text.StringBuilder
        For i As Integer = 0 To 9
            builders(i) = New System.Text.StringBuilder()
        Next

        ' Build the static blocks for Practice position Positions 
        ' This is the standard Top 10
        For i As Integer = 1 To iNumStaticFieldRows
            Dim driver As clsDriver = Nothing
            If practicePositions.ContainsKey(i) Then
                driver = practicePositions(i)
            End If

            ' either way, we add a block - there is either valid
            ' driver information, or it's a "-"
            If driver IsNot Nothing Then
                builders(0).AppendLine(i.ToString())
                builders(1).AppendLine(SafeString(driver.VehicleNumber))
                builders(2).AppendLine(FormatFirstName(SafeString(driver.DriverFirstName)))
                builders(3).AppendLine(SafeString(driver.DriverLastName))
                builders(4).AppendLine(SafeString(driver.DriverNationality))
                builders(5).AppendLine(SafeString(driver.ClassNumber))
                builders(6).AppendLine(SafeString(driver.DriverAdditional))
                builders(7).AppendLine(SafeString(driver.VehicleRegistrationNumber))
                builders(8).AppendLine(SafeString(driver.Practice_BestLap))
                builders(9).AppendLine(FormatTimeValue(SafeString(driver.Practice_BestLapTime)))
            Else
                ' Add placeholder line for missing driver data
                For j As Integer = 0 To 9
                    builders(j).AppendLine("-")
                Next
            End If
        Next

        ' Then block add the Shuffler Field(s)
        If practicePositions.Count > iNumStaticFieldRows Then
            ' Find the largest Field Position currently in the practicePositions Field
            Dim maxFieldPosition As Integer = 0
            For Each pos In practicePositions
                If pos.Key > maxFieldPosition Then
                    maxFieldPosition = pos.Key
                End If
            Next

            ' Add the driver information to the columns
            For shuffleCount As Integer = 0 To iNumOfAdditionalFieldBlockSize - 1
                ' Rotation example: with positions up to 14, iNextLine_PRACTICE steps 1, 2, 3, 4.
                ' The extra row shows 11, 12, 13, 14 on successive ticks, then wraps back to 11. A
                ' missing position in that range adds no row for that tick, but the counter still
                ' advances.
                Dim FieldPosition As Integer = iNumStaticFieldRows + iNextLine_PRACTICE + shuffleCount
                If FieldPosition <= maxFieldPosition Then
                    Dim driver As clsDriver = Nothing
                    If practicePositions.ContainsKey(FieldPosition) Then
                        driver = practicePositions(FieldPosition)
                        builders(0).AppendLine(FieldPosition.ToString())
                        builders(1).AppendLine(SafeString(driver.VehicleNumber))
                        builders(2).AppendLine(FormatFirstName(SafeString(driver.DriverFirstName)))
                        builders(3).AppendLine(SafeString(driver.DriverLastName))
                        builders(4).AppendLine(SafeString(driver.DriverNationality))
                        builders(5).AppendLine(SafeString(driver.ClassNumber))
                        builders(6).AppendLine(SafeString(driver.DriverAdditional))
                        builders(7).AppendLine(SafeString(driver.VehicleRegistrationNumber))
                        builders(8).AppendLine(SafeString(driver.Practice_BestLap))
                        builders(9).AppendLine(FormatTimeValue(SafeString(driver.Practice_BestLapTime)))
                    End If
                End If
            Next

            ' Increase the shuffler field's position so that when the next Event fires
            ' we will populate from the next position down in the "Track Position"
            iNextLine_PRACTICE += 1
            ' The wrap limit is recomputed every tick from the current highest position, so the
            ' counter follows a growing or shrinking field.
            If iNextLine_PRACTICE > (maxFieldPosition - iNumStaticFieldRows) Then
                iNextLine_PRACTICE = 1
            End If
        End If

        ' Update the Data_Fields with trimmed content
        Data_Fields(10) = TrimTrailingNewlines(builders(0).ToString())
        Data_Fields(11) = TrimTrailingNewlines(builders(1).ToString())
        Data_Fields(12) = TrimTrailingNewlines(builders(2).ToString())
        Data_Fields(13) = TrimTrailingNewlines(builders(3).ToString())
        Data_Fields(14) = TrimTrailingNewlines(builders(4).ToString())
        Data_Fields(15) = TrimTrailingNewlines(builders(5).ToString())
        Data_Fields(16) = TrimTrailingNewlines(builders(6).ToString())
        Data_Fields(17) = TrimTrailingNewlines(builders(7).ToString())
        Data_Fields(18) = TrimTrailingNewlines(builders(8).ToString())
        Data_Fields(19) = TrimTrailingNewlines(builders(9).ToString())

        TriggerDataUpdate()
    End Sub

    ''' <summary>
    ''' Same scheme as the practice columns, but with eleven columns: Data_Fields 20 to 29, plus 170
    ''' for the last lap time.
    ''' </summary>
    Private Sub BuildRaceColumns()
        ' Pre-allocate StringBuilders for all Race columns
        Dim builders(10) As System.Text.StringBuilder
        For i As Integer = 0 To 10
            builders(i) = New System.Text.StringBuilder()
        Next

        ' Build the static blocks for Race position Positions 
        ' This is the standard Top 10
        For i As Integer = 1 To iNumStaticFieldRows
            Dim driver As clsDriver = Nothing
            If racePositions.ContainsKey(i) Then
                driver = racePositions(i)
            End If

            ' either way, we add a block - there is either valid
            ' driver information, or it's a "-"
            If driver IsNot Nothing Then
                builders(0).AppendLine(i.ToString())
                builders(1).AppendLine(SafeString(driver.VehicleNumber))
                builders(2).AppendLine(FormatFirstName(SafeString(driver.DriverFirstName)))
                builders(3).AppendLine(SafeString(driver.DriverLastName))
                builders(4).AppendLine(SafeString(driver.DriverNationality))
                builders(5).AppendLine(SafeString(driver.ClassNumber))
                builders(6).AppendLine(SafeString(driver.DriverAdditional))
                builders(7).AppendLine(SafeString(driver.VehicleRegistrationNumber))
                builders(8).AppendLine(SafeString(driver.Race_NumberOfLaps))
                builders(9).AppendLine(FormatTimeValue(SafeString(driver.Race_TotalTime)))
                builders(10).AppendLine(FormatTimeValue(SafeString(driver.Pass_LastLapTime)))
            Else
                ' Add placeholder line for missing driver data
                For j As Integer = 0 To 10
                    builders(j).AppendLine("-")
                Next
            End If
        Next

        ' Then block add the Shuffler Field(s)
        If racePositions.Count > iNumStaticFieldRows Then
            ' Find the largest Field Position currently in the racePositions Field
            Dim maxFieldPosition As Integer = 0
            For Each pos In racePositions
                If pos.Key > maxFieldPosition Then
                    maxFieldPosition = pos.Key
                End If
            Next

            ' Add the driver information to the columns
            For shuffleCount As Integer = 0 To iNumOfAdditionalFieldBlockSize - 1
                ' The rotation works as in BuildPracticeColumns. With positions up to 14,
                ' the extra row cycles through 11 to 14.
                Dim FieldPosition As Integer = iNumStaticFieldRows + iNextLine_RACE + shuffleCount
                If FieldPosition <= maxFieldPosition Then
                    Dim driver As clsDriver = Nothing
                    If racePositions.ContainsKey(FieldPosition) Then
                        driver = racePositions(FieldPosition)
                        builders(0).AppendLine(FieldPosition.ToString())
                        builders(1).AppendLine(SafeString(driver.VehicleNumber))
                        builders(2).AppendLine(FormatFirstName(SafeString(driver.DriverFirstName)))
                        builders(3).AppendLine(SafeString(driver.DriverLastName))
                        builders(4).AppendLine(SafeString(driver.DriverNationality))
                        builders(5).AppendLine(SafeString(driver.ClassNumber))
                        builders(6).AppendLine(SafeString(driver.DriverAdditional))
                        builders(7).AppendLine(SafeString(driver.VehicleRegistrationNumber))
                        builders(8).AppendLine(SafeString(driver.Race_NumberOfLaps))
                        builders(9).AppendLine(FormatTimeValue(SafeString(driver.Race_TotalTime)))
                        builders(10).AppendLine(FormatTimeValue(SafeString(driver.Pass_LastLapTime)))
                    End If
                End If
            Next

            ' Increase the shuffler field's position so that when the next Event fires
            ' we will populate from the next position down in the "Track Position"
            iNextLine_RACE += 1
            If iNextLine_RACE > (maxFieldPosition - iNumStaticFieldRows) Then
                iNextLine_RACE = 1
            End If
        End If

        ' Update the Data_Fields with trimmed content
        Data_Fields(20) = TrimTrailingNewlines(builders(0).ToString())
        Data_Fields(21) = TrimTrailingNewlines(builders(1).ToString())
        Data_Fields(22) = TrimTrailingNewlines(builders(2).ToString())
        Data_Fields(23) = TrimTrailingNewlines(builders(3).ToString())
        Data_Fields(24) = TrimTrailingNewlines(builders(4).ToString())
        Data_Fields(25) = TrimTrailingNewlines(builders(5).ToString())
        Data_Fields(26) = TrimTrailingNewlines(builders(6).ToString())
        Data_Fields(27) = TrimTrailingNewlines(builders(7).ToString())
        Data_Fields(28) = TrimTrailingNewlines(builders(8).ToString())
        Data_Fields(29) = TrimTrailingNewlines(builders(9).ToString())

        ' Singular "Last Pass Time" Field
        Data_Fields(170) = TrimTrailingNewlines(builders(10).ToString())

        TriggerDataUpdate()
    End Sub
#End Region

#Region "Utility Functions"
    Private Function ValidateMessageLength(ByVal sMSG() As String, ByVal minLength As Integer) As Boolean
        ' Extra trailing parameters are accepted. Only Nothing or too few parameters are rejected.
        Return sMSG IsNot Nothing AndAlso sMSG.Length >= minLength
    End Function

    Private Function GetCleanString(ByVal input As String, Optional ByVal defaultValue As String = "") As String
        ' Clean and validate string
        If String.IsNullOrEmpty(input) Then Return defaultValue

        ' Removes every double quote, not only surrounding ones. A quoted LOA becomes LOA, and
        ' Class "A" becomes Class A. An empty result returns defaultValue.
        Dim cleaned As String = SafeTrim(input).Replace(Chr(34), "")
        cleaned = SafeTrim(cleaned)

        Return If(String.IsNullOrEmpty(cleaned), defaultValue, cleaned)
    End Function

    ''' <summary>
    ''' Returns one shared instance per distinct command text. The cache grows with each new text
    ''' and is emptied only by PurgeAllData.
    ''' </summary>
    Private Function GetCachedString(ByVal input As String) As String
        ' String caching for common values
        If String.IsNullOrEmpty(input) Then Return String.Empty

        SyncLock dataLock
            If stringCache.ContainsKey(input) Then
                Return stringCache(input)
            End If

            ' Add to cache
            stringCache(input) = input
            Return input
        End SyncLock
    End Function

    Private Function GetNormalizedKey(ByVal regNum As String) As String
        Return If(String.IsNullOrEmpty(regNum), String.Empty, SafeTrim(regNum).ToUpper())
    End Function

    Private Function IsValidDriver(ByVal driver As clsDriver) As Boolean
        ' Only $A goes through this check. $G, $H and $J create records without a vehicle number.
        Return driver IsNot Nothing AndAlso Not String.IsNullOrEmpty(driver.VehicleRegistrationNumber) AndAlso Not String.IsNullOrEmpty(driver.VehicleNumber)
    End Function

    Private Function SafeString(ByVal input As String) As String
        Return If(String.IsNullOrEmpty(input), "", input)
    End Function

    Private Function SafeTrim(ByVal input As String) As String
        Return If(String.IsNullOrEmpty(input), "", input.Trim())
    End Function

    Private Function TrimLeadingZeros(ByVal input As String) As String
        ' Never returns empty. Both "" and "000" give "0", which is why callers test for "0".
        If String.IsNullOrEmpty(input) Then Return "0"
        Dim trimmedResult As String = input.TrimStart("0"c)
        Return If(String.IsNullOrEmpty(trimmedResult), "0", trimmedResult)
    End Function

    ''' <summary>
    ''' Removes every trailing CR and LF, not just the last pair. The final row break from
    ''' AppendLine goes, and empty values in the last rows of a column go with it.
    ''' </summary>
    Private Function TrimTrailingNewlines(input As String) As String
        Return If(String.IsNullOrEmpty(input), "", input.TrimEnd(vbCrLf.ToCharArray()))
    End Function

    Private Sub TriggerDataUpdate()
        pendingDataChanges = True
    End Sub
#End Region

#Region "Heartbeat Event Processing"
    ''' <summary>
    ''' Raises events only on transitions. The old values come from Data_Fields(0) and (4), which
    ''' the caller overwrites afterwards. Repeated heartbeats with the same values raise nothing.
    ''' </summary>
    Private Sub ProcessHeartbeatEvents(ByVal newValues() As String)
        ' ////////////////////////////////////////////////////////////////
        ' // Perform Heartbeat Event Processing
        ' // RaiseEvents that tell the Scoreboard to make a change based on
        ' // Events Found on the Race Console
        ' ////////////////////////////////////////////////////////////////

        ' ********************************************************
        ' // Make an Event if there is one laptogo on the Console
        ' // event name "AMB_RMon_OneLapToGo"
        ' ********************************************************
        If Data_Fields(0) <> newValues(0) AndAlso newValues(0) = "1" Then
            ' // Its 1 Lap-to-go
            RaiseEvent DataEvent("AMB_RMon_OneLapToGo")
        End If

        ' ********************************************************
        ' // Make Events for different Flag Status
        ' ********************************************************
        If Data_Fields(4) <> newValues(4) Then
            ' Make an event for each of the types of Flag that the Race Monitor
            ' could send to the scoreboard, by putting an appropriate
            ' event name into the Event's argument.
            ' Possible values:
            ' AMB_RMon_OneLapToGo
            ' AMB_RMon_NoFlag
            ' AMB_RMon_GreenFlag
            ' AMB_RMon_YellowFlag
            ' AMB_RMon_RedFlag
            ' AMB_RMon_FinishFlag

            Dim flagStatus As String = SafeTrim(newValues(4)).ToUpper()

            ' Matched after trimming and upper-casing, so "Green" works. An empty or any other
            ' value raises AMB_RMon_NoFlag.
            Select Case flagStatus
                Case "GREEN"
                    RaiseEvent DataEvent("AMB_RMon_GreenFlag")
                Case "YELLOW"
                    RaiseEvent DataEvent("AMB_RMon_YellowFlag")
                Case "RED"
                    RaiseEvent DataEvent("AMB_RMon_RedFlag")
                Case "FINISH"
                    RaiseEvent DataEvent("AMB_RMon_FinishFlag")
                Case Else
                    RaiseEvent DataEvent("AMB_RMon_NoFlag")
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Fields 181 to 183 take this race packet's values, 184 to 186 are the practice counterpart,
    ''' and 187 to 189 are shared by both.
    ''' </summary>
    Private Sub UpdateLastVehiclePass_G(driver As clsDriver)
        ' Race Position specific fields
        Data_Fields(181) = driver.iCurrentRacePosition.ToString()
        Data_Fields(182) = SafeString(driver.Race_NumberOfLaps)
        Data_Fields(183) = FormatTimeValue(SafeString(driver.Race_TotalTime))

        ' Common driver info
        UpdateLastVehicleCommonFields(driver)
    End Sub

    Private Sub UpdateLastVehiclePass_H(driver As clsDriver)
        ' Practice Position specific fields
        Data_Fields(184) = driver.iCurrentPracticePosition.ToString()
        Data_Fields(185) = SafeString(driver.Practice_BestLap)
        Data_Fields(186) = FormatTimeValue(SafeString(driver.Practice_BestLapTime))

        ' Common driver info
        UpdateLastVehicleCommonFields(driver)
    End Sub

    ''' <summary>
    ''' $G and $H carry no names, so the names and vehicle number come from the stored record filled
    ''' by an earlier $A. Until then they are empty.
    ''' </summary>
    Private Sub UpdateLastVehicleCommonFields(driver As clsDriver)
        ' Get common driver info for Last Vehicle fields
        Dim fullDriver As clsDriver = GetDriverInfo(driver.VehicleRegistrationNumber)
        If fullDriver IsNot Nothing Then
            Data_Fields(187) = FormatFirstName(SafeString(fullDriver.DriverFirstName))
            Data_Fields(188) = SafeString(fullDriver.DriverLastName)
            Data_Fields(189) = SafeString(fullDriver.VehicleNumber)
        End If
    End Sub

    ''' <summary>
    ''' Raises DataReady directly, not through the update flag, so the cleared board goes out at
    ''' once. Fields become "", not "*" or "#".
    ''' </summary>
    Private Sub PurgeAllData()
        ' // Clears out ALL racer information, clears the leaderboard and datafields of data.
        SyncLock dataLock
            driversByRegNum.Clear()
            racePositions.Clear()
            practicePositions.Clear()
            lRaceField.Clear()
            lPracticeField.Clear()
            stringCache.Clear()

            ' Clear Data_Fields
            For i As Integer = 0 To Data_Fields.Length - 1
                Data_Fields(i) = ""
            Next
        End SyncLock

        RaiseEvent DataReady(Data_Fields)
    End Sub

#End Region

#Region "Error Handling"
    Private Sub LogError(ByVal method As String, ByVal ex As Exception)
        ' This is where you would log errors if this was a shipping product for other people to use.
    End Sub
#End Region
End Class

Public Class ConsoleTests

    <Fact>
    Public Sub Framing_SkipsBytesBeforeStart_RestartsOnDollar_IgnoresPacketWithoutComma()
        Dim board As New clsConsole()
        ' With no leading $, these bytes are skipped, so field 5 keeps its starting value "#".
        Send(board, "B,X9,Noise")
        Assert.Equal("#", board.Data_Fields(5))

        ' The second $ starts a new packet and drops the partial first one, so only B1 and Heat 1
        ' land.
        Send(board, "$B,X9,Lost$B,B1,Heat 1")
        Assert.Equal("B1", board.Data_Fields(5))
        Assert.Equal("Heat 1", board.Data_Fields(6))

        ' A packet with no comma is ignored and leaves the fields as they were.
        Send(board, "$B")
        Assert.Equal("B1", board.Data_Fields(5))
        Assert.Equal("Heat 1", board.Data_Fields(6))
    End Sub

    <Fact>
    Public Sub RaceStandings_FillTopTenAndLastVehicle_AndSkipDriverWithoutVehicleNumber()
        Dim board As New clsConsole()
        ' The position 2 result arrives first, yet each result lands in the slot for its own
        ' position.
        Send(board,
             "$A,R1,7,""LOA"",JOHN,SMITH,USA,A",
             "$A,R2,,""LOA"",ANN,LEE,USA,A",
             "$G,2,R2,11,00:05:30.000",
             "$G,1,R1,12,00:05:19.102")

        Dim f = board.Data_Fields
        ' Position 1's row: "J" because first initials are on by default, and "00:05:19.102"
        ' shortened to "5:19.102".
        Assert.Equal({"1", "7", "R1", "J", "SMITH", "12", "5:19.102"},
                     {f(100), f(110), f(120), f(130), f(140), f(150), f(160)})
        ' R2 has no vehicle number, so its name fields stay empty.
        Assert.Equal({"2", "", "R2", "", "", "11", "5:30.000"},
                     {f(101), f(111), f(121), f(131), f(141), f(151), f(161)})
        ' The first position slot that has no result shows "*".
        Assert.Equal("*", f(102))
        ' Fields 181 to 189 describe the vehicle in the last result received, which was R1.
        Assert.Equal({"1", "12", "5:19.102", "J", "SMITH", "7"},
                     {f(181), f(182), f(183), f(187), f(188), f(189)})
    End Sub

    <Fact>
    Public Sub PracticeStandings_FillTopTenAndLastVehicle()
        Dim board As New clsConsole()
        Send(board, "$A,R1,7,""LOA"",JOHN,SMITH,USA,A", "$H,1,R1,5,01:15.555")

        Dim f = board.Data_Fields
        ' Practice standings use the block from field 30 to field 90 instead of the block from 100
        ' to 160.
        Assert.Equal({"1", "7", "R1", "J", "SMITH", "5", "1:15.555"},
                     {f(30), f(40), f(50), f(60), f(70), f(80), f(90)})
        Assert.Equal("*", f(31))
        ' Practice puts the last vehicle's position, laps and time in fields 184 to 186, and
        ' shares fields 187 to 189 with the race.
        Assert.Equal({"1", "5", "1:15.555", "J", "SMITH", "7"},
                     {f(184), f(185), f(186), f(187), f(188), f(189)})
    End Sub

    <Fact>
    Public Sub Passing_LapTimeShowsAfterDriversNextRacePosition()
        Dim board As New clsConsole()
        Send(board, "$G,1,R1,1,00:01:00.000", "$G,2,R2,1,00:01:01.000", "$J,R2,00:01:02.345,00:02:03.346")
        ' A passing alone sets no field; its lap time shows only after the driver's next race
        ' position.
        Assert.Equal("", board.Data_Fields(172))

        Send(board, "$G,2,R2,2,00:02:03.346")
        ' R2 is in position 2, so its lap time lands in field 172, while field 171 stays empty.
        Assert.Equal("1:02.345", board.Data_Fields(172))
        Assert.Equal("", board.Data_Fields(171))
    End Sub

    <Fact>
    Public Sub RunClassAndTrack_SetTheirFields()
        Dim board As New clsConsole()
        ' "$B,B9" carries no description and is ignored; the $E key OTHER sets no field.
        Send(board, "$B,B1,Heat 1", "$B,B9", "$C,12,Class ""A""",
             "$E,TRACKNAME,""Road Course""", "$E,TRACKLENGTH,1.25", "$E,OTHER,Nothing")

        Dim f = board.Data_Fields
        ' Quotes are removed from the class and track values.
        Assert.Equal({"B1", "Heat 1", "Road Course", "1.25", "Class A"}, {f(5), f(6), f(7), f(8), f(9)})
    End Sub

    <Fact>
    Public Sub Heartbeat_SetsFields_AndRaisesEventsOnlyOnChange()
        Dim board As New clsConsole()
        Dim events As New List(Of String)
        AddHandler board.DataEvent, Sub(name) events.Add(name)

        Send(board, "$F,003,""00:12:45"",""13:34:23"",""00:09:47"",""Green """)
        Dim f = board.Data_Fields
        ' "003" loses its leading zeros and the trailing space of "Green " is trimmed.
        Assert.Equal({"3", "00:12:45", "13:34:23", "00:09:47", "Green"}, {f(0), f(1), f(2), f(3), f(4)})

        Send(board, "$F,003,""00:12:45"",""13:34:23"",""00:09:47"",""Green """,
             "$F,002,""00:12:45"",""13:34:23"",""00:09:47"",""Yellow""",
             "$F,002,""00:12:45"",""13:34:23"",""00:09:47"",""Red""",
             "$F,001,""00:12:45"",""13:34:23"",""00:09:47"",""Red""",
             "$F,000,""00:12:45"",""13:34:23"",""00:09:47"",""Finish""",
             "$F,000,""00:12:45"",""13:34:23"",""00:09:47"",""""")
        ' The repeated Green heartbeat raises no event. Laps to go dropping to 1 raises OneLapToGo
        ' although the flag stays Red, and an empty flag raises NoFlag.
        Assert.Equal({"AMB_RMon_GreenFlag", "AMB_RMon_YellowFlag", "AMB_RMon_RedFlag",
                      "AMB_RMon_OneLapToGo", "AMB_RMon_FinishFlag", "AMB_RMon_NoFlag"}, events)
    End Sub

    <Fact>
    Public Sub Clear_EmptiesEveryFieldAndRaisesDataReadyAtOnce()
        Dim board As New clsConsole()
        Send(board, "$A,R1,7,""LOA"",JOHN,SMITH,USA,A", "$G,1,R1,12,00:05:19.102")
        Dim testThread = Environment.CurrentManagedThreadId
        Dim raisedHere = False
        ' Records whether DataReady ran on the thread that sent the packet.
        AddHandler board.DataReady, Sub(fields) raisedHere = raisedHere Or Environment.CurrentManagedThreadId = testThread

        Send(board, "$I,""16:36:08.000"",""15 Dec 26""")
        Assert.True(raisedHere)
        ' Fields that start as "#" are emptied as well.
        Assert.All(board.Data_Fields, Sub(value) Assert.Equal("", value))

        ' The driver is gone: a new position carries no name.
        Send(board, "$G,1,R1,1,00:01:00.000")
        Assert.Equal("", board.Data_Fields(140))
    End Sub

    <Fact>
    Public Sub Update_DataReadyComesFromTheTimer()
        Dim board As New clsConsole()
        Dim ready As New Threading.ManualResetEventSlim()
        Dim raisedOnThread = -1
        AddHandler board.DataReady, Sub(fields)
                                        raisedOnThread = Environment.CurrentManagedThreadId
                                        ready.Set()
                                    End Sub

        Send(board, "$B,B1,Heat 1")
        ' The timer raises the event later, so the test waits up to five seconds for it.
        Assert.True(ready.Wait(5000))
        Assert.NotEqual(Environment.CurrentManagedThreadId, raisedOnThread)
    End Sub

    <Fact>
    Public Sub RotatingColumns_ShowTopTenAndCycleTheExtraRaceRow()
        Dim board As New clsConsole()
        Dim ticks As New Concurrent.BlockingCollection(Of String())
        ' Field 170 stays "#" until the first block move.
        AddHandler board.DataReady, Sub(fields)
                                        ' The clone keeps each tick's values as they were when it
                                        ' was raised.
                                        If fields(170) <> "#" Then ticks.Add(CType(fields.Clone(), String()))
                                    End Sub
        For i = 1 To 12
            ' Driver i has vehicle number i + 20, last name NAMEi, race position i and a lap time
            ' of 1:(i + 10).
            Send(board, $"$A,R{i},{i + 20},""LOA"",DRIVER,NAME{i},USA,A",
                 $"$J,R{i},00:01:{i + 10}.000,00:05:{i + 10}.000", $"$G,{i},R{i},5,00:05:{i + 10}.000")
        Next
        Send(board, "$H,1,R1,3,01:15.555", "$H,2,R2,3,01:16.555")

        Dim first As String() = Nothing, second As String() = Nothing
        Assert.True(ticks.TryTake(first, 8000))
        Assert.True(ticks.TryTake(second, 8000))

        Dim topTen = Enumerable.Range(1, 10).Select(Function(i) i.ToString())
        ' Field 20 shows positions 1 to 10, plus an eleventh row that moves from 11 on one block
        ' move to 12 on the next.
        Assert.Equal(topTen.Append("11"), Rows(first(20)))
        Assert.Equal(topTen.Append("12"), Rows(second(20)))
        ' Row 11 on the first tick is position 11, whose vehicle number is 11 + 20 = 31.
        Assert.Equal("31", Rows(first(21))(10))
        Assert.Equal("NAME11", Rows(first(23))(10))
        Assert.Equal("1:21.000", Rows(first(170))(10))
        Assert.Equal("1:22.000", Rows(second(170))(10))
        ' Only two practice results exist, so the other eight rows show "-".
        Assert.Equal({"1", "2", "-", "-", "-", "-", "-", "-", "-", "-"}, Rows(first(10)))
        Assert.Equal("1:16.555", Rows(first(19))(1))
    End Sub

    <Fact>
    Public Sub FirstNames_AreWholeWhenInitialsAreOff()
        Dim board As New clsConsole() With {.bUseFirstInitial = False}
        Send(board, "$A,R1,7,""LOA"",JOHN,SMITH,USA,A", "$G,1,R1,12,00:05:19.102")
        ' With initials off, the whole first name fills both the standings field and the
        ' last-vehicle field.
        Assert.Equal("JOHN", board.Data_Fields(130))
        Assert.Equal("JOHN", board.Data_Fields(187))
    End Sub

    <Fact>
    Public Sub TimeFormatting_DropsEmptyHoursAndMinutes()
        Dim board As New clsConsole()
        Send(board, "$G,1,R1,3,00:00:00.000", "$G,2,R2,3,+1:56:18.776",
             "$H,1,R1,3,00:00:07.5", "$H,2,R2,3,01:15.555")
        Dim f = board.Data_Fields
        ' Zero hours and minutes are dropped, a leading "+" value is kept as it is, and "07.5"
        ' becomes "7.500".
        Assert.Equal({"00.000", "+1:56:18.776", "7.500", "1:15.555"}, {f(160), f(161), f(90), f(91)})
    End Sub

    <Fact>
    Public Sub RegistrationNumbers_IgnoreCaseAndSpaces()
        Dim board As New clsConsole()
        ' The two registration numbers differ only in letter case and a trailing space, yet they
        ' still match.
        Send(board, "$A,no reg,9,""LOA"",ANN,LEE,USA,A", "$G,1,NO REG ,4,00:01:00.000")
        Assert.Equal("9", board.Data_Fields(110))
        Assert.Equal("LEE", board.Data_Fields(140))
    End Sub
End Class

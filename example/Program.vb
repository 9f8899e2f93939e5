''' <summary>
''' Does the scoreboard program's part: creates clsConsole, hands it every byte of a timing feed,
''' and prints the events and the fields that change.
''' </summary>
Module Program
    Private board As clsConsole
    Private previous() As String

    Sub Main(args As String())
        If args.Length = 0 Then
            Console.WriteLine("usage: dotnet run --project example -- <timing feed file or serial device>")
            Environment.Exit(1)
        End If

        board = New clsConsole()
        previous = CType(board.Data_Fields.Clone(), String())
        Console.WriteLine(board.ConsoleDescription)
        AddHandler board.DataEvent, Sub(name) Console.WriteLine("EVENT " & name)
        AddHandler board.DataReady, AddressOf ShowChanges

        Using input = IO.File.OpenRead(args(0))
            Dim b = input.ReadByte()
            Do While b >= 0
                board.PassByte(CByte(b))
                b = input.ReadByte()
            Loop
        End Using

        ' Long enough for one block move and the update after it.
        Threading.Thread.Sleep(6000)
    End Sub

    Private Sub ShowChanges(fields() As String)
        SyncLock board
            For i = 0 To fields.Length - 1
                If fields(i) <> previous(i) Then
                    Console.WriteLine(board.AvailableDataFields(i) & " = " & fields(i).Replace(vbCr, "").Replace(vbLf, " | "))
                    previous(i) = fields(i)
                End If
            Next
        End SyncLock
    End Sub
End Module

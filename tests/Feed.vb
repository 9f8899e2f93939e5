''' <summary>
''' Does the scoreboard program's part: hands every byte of each packet to PassByte, and ends
''' each packet with a carriage return.
''' </summary>
Friend Module Feed
    Friend Sub Send(board As clsConsole, ParamArray packets() As String)
        For Each packet In packets
            For Each b In System.Text.Encoding.ASCII.GetBytes(packet & vbCr)
                board.PassByte(b)
            Next
        Next
    End Sub

    ''' <summary>The rows of a multi-line column value.</summary>
    Friend Function Rows(value As String) As String()
        Return value.Replace(vbCr, "").Split(ControlChars.Lf)
    End Function
End Module

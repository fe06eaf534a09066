' The logger stand-in (see README): plays the data logger on its end of a virtual serial cable.
' Usage: Logger.exe <port> <record file>. Its memory holds the record file's lines, one record a
' line. It answers each frame ">" + payload + XOR checksum as two hex digits + "<" at once:
' "01?" status ("01*" idle, "01B" while an erase runs, "01!" instead when the memory was already
' empty), "01E" erase (no reply), "01R" next record ("01!" after the last), "01#" last reply again.
Module Logger

    Dim Records As New List(Of String)
    Dim NextRecord As Integer
    Dim EraseEnds As Date
    Dim NothingErased As Boolean
    Dim LastReply As String = ""

    Sub Main(args As String())
        For Each line As String In File.ReadAllLines(args(1))
            If line.Length > 0 Then Records.Add(line)
        Next
        Dim port As New SerialPort(args(0), 115200, Parity.None, 8, StopBits.One)
        port.Open()
        Dim frame As String = Nothing
        Do
            Dim ch As Char = ChrW(port.ReadChar())
            If ch = ">"c Then
                frame = ""
            ElseIf frame Is Nothing Then
                Continue Do
            ElseIf ch = "<"c Then
                Dim reply As String = Answer(frame)
                If reply IsNot Nothing Then
                    LastReply = reply
                    port.Write(">" & reply & Checksum(reply) & "<")
                End If
                frame = Nothing
            Else
                frame &= ch
            End If
        Loop
    End Sub

    Function Checksum(payload As String) As String
        Dim crc As Integer = 0
        For Each c As Char In payload
            crc = crc Xor AscW(c)
        Next
        Return crc.ToString("X2")
    End Function

    ' The reply to one frame's text between ">" and "<", or Nothing where the logger keeps silent.
    Function Answer(frame As String) As String
        If frame.Length < 5 OrElse Checksum(frame.Substring(0, frame.Length - 2)) <> frame.Substring(frame.Length - 2) Then
            Return Nothing
        End If
        Select Case frame.Substring(0, frame.Length - 2)
            Case "01?"
                If Date.Now < EraseEnds Then Return If(NothingErased, "01!", "01B")
                Return "01*"
            Case "01E"
                NothingErased = Records.Count = 0
                EraseEnds = Date.Now.AddSeconds(3)
                Records.Clear()
                NextRecord = 0
                Return Nothing
            Case "01R"
                If NextRecord < Records.Count Then
                    NextRecord += 1
                    Return "01R" & Records(NextRecord - 1)
                End If
                NextRecord = 0
                Return "01!"
            Case "01#"
                Return LastReply
        End Select
        Return Nothing
    End Function

End Module

' A Windows form that talks to a data logger over a serial port at 115200 baud, 8 data bits, no
' parity, one stop bit. It uses a frame of the form ">payload CC<", where CC is the two-digit
' uppercase hex XOR of every payload character; ">01?3E<" checks out because 0x30 Xor 0x31 Xor
' 0x3F = 0x3E. After Connect opens the port, Timer1 polls the logger once a second and enables
' Receive and Erase only while valid replies arrive. Receive stops that polling, pulls records one
' by one into "Field" files, and then restarts it. Erase sends its command and starts the Timer2
' progress bar, and the later polling replies finish the erase through the shared erase flags.
Imports System.IO
Imports System.IO.Ports
Imports Microsoft.VisualBasic.FileIO

Public Class frmMain

    ''' <summary>
    ''' Filled from GetPortNames in the Load handler and only read there.
    ''' </summary>
    Private myPort As Array
    Dim FileName As String
    Dim CodeZeile As String
    Dim FileLaenge As Integer
    Dim Ok As String
    Dim Command As String
    Dim ReceiveFolder As String

    ''' <summary>
    ''' Set to 1 by Timer1_Tick once a checksum-valid reply has arrived in the current tick, and 0
    ''' otherwise.
    ''' </summary>
    Dim nZ1_Connect As Integer
    ''' <summary>
    ''' Counts consecutive Timer1 ticks without a valid reply and is reset to 0 by any success.
    ''' </summary>
    Dim nTrys As Integer
    ''' <summary>
    ''' Counts loop passes that found the input buffer empty, so it limits spinning rather than
    ''' measuring time.
    ''' </summary>
    Dim nRxTimeoutCnt As Integer

    ''' <summary>
    ''' Set to 1 by the Erase button. Timer1_Tick clears it again when the logger reports "*" after
    ''' "B", or reports "!".
    ''' </summary>
    Dim nEraseFlag As Integer
    ''' <summary>
    ''' Set when a "B" reply arrives while an erase is requested, so that only a later "*" reply
    ''' counts as erase completion.
    ''' </summary>
    Dim nEraseBusyFlag As Integer

    Dim mBreak
    ''' <summary>
    ''' Ends the Timer1 receive loop once a frame has passed its checksum.
    ''' </summary>
    Dim MsgBreak = 0

    Dim ch
    Dim RxString As String
    Dim CRCString As String
    Dim NutzString As String
    Dim AktGPSString As String = ""
    Dim WriteFileString As String
    Dim CalcCRCString As String

    ''' <summary>
    ''' Parser state for Timer1: 0 means waiting for "&gt;" and 1 means collecting characters. It is
    ''' a form field, so its value carries over from one tick to the next.
    ''' </summary>
    Dim nState
    Dim nCharCount
    Dim CRC As Integer
    Dim opendone As Integer


    Private Sub frmMain_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        Dim mi As Integer
        Try
            ' With no ports the array is empty, UBound returns -1 and the loop is skipped. The
            ' Items(0) read below then throws, and the handler shows the message instead.
            myPort = IO.Ports.SerialPort.GetPortNames()
            For mi = 0 To UBound(myPort)
                cmbPort.Items.Add(myPort(mi))

            Next
            btnReceive.Enabled = False
            btnErase.Enabled = False
            cmbPort.Text = cmbPort.Items(0)


        Catch mex As Exception
            MsgBox("No ComPort available: " + vbCrLf + mex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnConnect_Click(sender As System.Object, e As System.EventArgs) Handles btnConnect.Click
        ' A non-zero length converts to True, so any text in the box counts as a selected port.
        If cmbPort.Text.Length Then
            SerialPort1.PortName = cmbPort.Text
            SerialPort1.BaudRate = 115200
            SerialPort1.Parity = Parity.None
            SerialPort1.StopBits = StopBits.One
            SerialPort1.DataBits = 8

            ' Set before Open and cleared again if Open throws. Timer1_Tick does nothing unless
            ' the value is 1.
            opendone = 1
            Try
                SerialPort1.Open()
            Catch ex As Exception
                MsgBox("No Open ComPort available: " + vbCrLf + ex.Message, MsgBoxStyle.OkOnly)
                opendone = 0
            End Try

            If (opendone = 1) Then

                ' ReadChar is only called after BytesToRead shows data. The read waits this long
                ' for each reply.
                SerialPort1.ReadTimeout = 500
                btnConnect.Enabled = False
                btnReceive.Enabled = False
                btnErase.Enabled = False
                Timer1.Interval = 1000
                Timer1.Enabled = True

                Timer2.Interval = 500
                ' 70000 / 500 gives 140 steps. At one step per Timer2 tick, the bar fills in about
                ' 70 seconds.
                ProgressBar1.Maximum = 70000 / Timer2.Interval
                ' Both erase flags start cleared for each new connection.
                nEraseBusyFlag = 0
                nEraseFlag = 0

            End If
        Else
            MsgBox("No ComPort available !", MsgBoxStyle.Critical)
        End If

    End Sub

    Private Sub Timer2_Tick(Sender As Object, e As System.EventArgs) Handles Timer2.Tick
        ' The bar stops at Maximum instead of throwing, so Timer2 can run past the expected erase
        ' time.
        If ProgressBar1.Value < ProgressBar1.Maximum Then ProgressBar1.Value = ProgressBar1.Value + 1
    End Sub

    Private Sub Timer1_Tick(Sender As Object, e As System.EventArgs) Handles Timer1.Tick

        If opendone = 1 Then

            Try
                ' Drops bytes left from earlier exchanges so the parser only sees the reply to
                ' this poll.
                SerialPort1.DiscardInBuffer()
                RxString = ""
                SerialPort1.Write(">01?3E<")
            Catch ex As Exception
                ' The port is gone, so the buttons return to the connect state.
                Timer1.Enabled = False
                btnReceive.Enabled = False
                btnErase.Enabled = False
                btnConnect.Enabled = True
                MsgBox("Kein Tx möglich: " + vbCrLf + ex.Message, MsgBoxStyle.Critical)
                SerialPort1.Close()
                opendone = 0
                Exit Sub
            End Try
            'Receive first Message
            nZ1_Connect = 0
            ' Each tick starts with no connection, no timeout count and no finished frame.
            nRxTimeoutCnt = 0
            MsgBreak = 0
            ' The loop ends after one checksum-valid frame, or after 20000 passes that found no
            ' byte waiting. While an erase is requested, any valid frame ends it.
            While (MsgBreak = 0) And (nRxTimeoutCnt < 20000)
                If (SerialPort1.BytesToRead > 0) Then
                    ch = SerialPort1.ReadChar()

                    Select Case nState
                        Case 0
                            If (ch = Asc(">")) Then
                                nState = 1
                                nCharCount = 0
                                CRC = 0
                                RxString = ""
                            End If

                        Case 1
                            ' Polling replies may hold at most six characters between ">" and "<".
                            ' Once six have been collected, the next character drops the frame and
                            ' the parser waits for a new ">".
                            If (nCharCount > 5) Then
                                nState = 0
                            ElseIf (ch = Asc("<")) Then
                                nState = 0
                                ' The last two collected characters are the received checksum, and
                                ' everything before them is the payload. For "01*xx", the payload
                                ' is "01*" and the checksum is "xx".
                                CRCString = Mid(RxString, nCharCount - 1, 2)
                                NutzString = Mid(RxString, 1, nCharCount - 2)
                                For Each c As Char In NutzString.ToCharArray()
                                    CRC = CRC Xor Convert.ToInt32(c)
                                Next
                                ' "X2" gives two uppercase hex digits, and the comparison is
                                ' binary, so a checksum sent in lowercase counts as a mismatch.
                                CalcCRCString = Format(CRC, "X2")
                                If StrComp(CalcCRCString, CRCString, vbBinaryCompare) = 0 Then

                                    If nEraseFlag Then
                                        MsgBreak = 1
                                    End If

                                    ' The third payload character is the reply code. "*" completes
                                    ' a pending erase only if a "B" reply has already marked it
                                    ' busy.
                                    If StrComp(Mid(NutzString, 3, 1), "*", vbBinaryCompare) = 0 Then
                                        MsgBreak = 1
                                        nZ1_Connect = 1
                                        If (nEraseBusyFlag = 1) Then
                                            nEraseBusyFlag = 0
                                            Timer2.Enabled = False
                                            nEraseFlag = 0
                                            ' The bar is filled before the message and emptied
                                            ' after it is closed.
                                            ProgressBar1.Value = ProgressBar1.Maximum
                                            MsgBox("Logger Erase Complete", MsgBoxStyle.Information)
                                            ProgressBar1.Value = 0
                                        End If
                                    ElseIf StrComp(Mid(NutzString, 3, 1), "B", vbBinaryCompare) = 0 Then
                                        ' During an erase request, "B" starts the progress bar and
                                        ' marks the erase busy, which arms the "*" branch above.
                                        nZ1_Connect = 1
                                        MsgBreak = 1
                                        If nEraseFlag = 1 Then
                                            Timer2.Enabled = True
                                            nEraseBusyFlag = 1
                                        End If
                                        ' BOOT Mode and anything else., means PClogger alive
                                    ElseIf StrComp(Mid(NutzString, 3, 1), "!", vbBinaryCompare) = 0 Then
                                        MsgBreak = 1
                                        nZ1_Connect = 1
                                        ' "!" stops and empties the bar and clears the erase
                                        ' request without a completion message.
                                        If nEraseFlag = 1 Then
                                            Timer2.Enabled = False
                                            ProgressBar1.Value = 0
                                            nEraseFlag = 0
                                        End If
                                    Else
                                        MsgBreak = 1
                                        nZ1_Connect = 1
                                    End If
                                Else
                                    ' A checksum mismatch only resets the parser. The loop keeps
                                    ' reading until a valid frame or the pass limit.
                                    nState = 0
                                End If
                            Else
                                RxString = RxString & Chr(ch)
                                nCharCount = nCharCount + 1

                            End If
                    End Select
                Else
                    nRxTimeoutCnt = nRxTimeoutCnt + 1
                End If
            End While
            ' A tick without a valid frame counts as a failed try. A success re-enables both
            ' action buttons.
            If nZ1_Connect = 0 Then
                nTrys = nTrys + 1
                ' After six ticks in a row without a valid reply the buttons return to the connect state.
                ' Timer1 is off while the modal message is open, because WinForms timers still
                ' tick under MsgBox.
                If (nTrys > 5) Then
                    Timer1.Enabled = False
                    btnReceive.Enabled = False
                    btnErase.Enabled = False
                    btnConnect.Enabled = True
                    MsgBox("Connect DEEPMAX Z2 to PC !", MsgBoxStyle.OkOnly)
                    nTrys = 0
                    Timer1.Enabled = True
                End If
            Else
                nTrys = 0
                btnReceive.Enabled = True
                btnErase.Enabled = True
            End If

        End If

    End Sub


    Private Sub cmbPort_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbPort.SelectedIndexChanged
        ' The port name can change only while the port is closed.
        If SerialPort1.IsOpen = False Then
            SerialPort1.PortName = cmbPort.Text
        Else
            MsgBox("Valid only if port is Closed", MsgBoxStyle.Critical)
        End If
    End Sub

    Private Sub btnReceive_Click(sender As System.Object, e As System.EventArgs) Handles btnReceive.Click

        ' readDone ends the whole transfer. loopFlag 1 sends the record request, 2 sends the "#"
        ' request after a bad frame, and 0 means waiting for a reply.
        Dim readDone As Integer = 0
        Dim loopFlag As Integer = 0
        Dim AtRecordString As String = ""
        Dim LogFilePrefix = "Field"

        Dim Seriennummer As Integer
        ' Starts at 100, which a two-digit file number can never equal, so the first data record
        ' always opens a file.
        Dim Datei As Integer = 100

        Dim uebertragen As Boolean = True
        Dim DateiA As String = ""
        Dim ch
        Dim CRC As Integer
        Dim nState
        Dim nCharCount
        Dim CRCString As String
        Dim NutzString As String
        Dim CalcCRCString As String
        Dim WriteString As String
        Dim objWriter As StreamWriter
        Dim message As String
        Dim RxDeadline As Date

        Dim RecordType As String
        ' The folder dialog opens on the desktop by default.
        FolderBrowserDialog1.SelectedPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory)
        Dim newDatei As String
        Dim newSeriennummer As String

        If (FolderBrowserDialog1.ShowDialog() = DialogResult.OK) Then

            ' check if Logfile with LogFilePrefix exists in the selected directory
            For Each foundFile As String In My.Computer.FileSystem.GetFiles(FolderBrowserDialog1.SelectedPath, FileIO.SearchOption.SearchTopLevelOnly)
                ' Any file whose name contains "Field" blocks the transfer unless the user agrees
                ' to delete. The deletion only matches names of the form "Field???.*", and the
                ' transfer still goes ahead after it.
                If My.Computer.FileSystem.GetFileInfo(foundFile).Name.Contains(LogFilePrefix) = True Then
                    uebertragen = False
                End If
            Next
            If uebertragen = False Then
                If (MsgBox("Delete existing Logfiles in the selected Directory ?", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok) Then
                    For Each foundFile As String In My.Computer.FileSystem.GetFiles(FolderBrowserDialog1.SelectedPath, FileIO.SearchOption.SearchTopLevelOnly, "Field???.*")
                        My.Computer.FileSystem.DeleteFile(foundFile)
                    Next
                    uebertragen = True
                End If
            End If


            ' Start Logfile transfer if no confirmation was made
            If uebertragen = True Then


                ' Polling is stopped so Timer1 cannot write its query into the middle of the
                ' record exchange.
                Timer1.Enabled = False

                ' Serial Transmission

                loopFlag = 1
                ' Numbers the lines within the current output file.
                Dim datacounter As Integer = 0
                While (readDone = 0)

                    message = ""

                    If loopFlag = 1 Then
                        ' ">01R53<" checks out because 0x01 Xor 0x52 = 0x53. ">01#22<" checks out
                        ' because 0x01 Xor 0x23 = 0x22.
                        Command = ">01R53<"
                    ElseIf loopFlag = 2 Then
                        Command = ">01#22<"
                    End If

                    SerialPort1.Write(Command)
                    ' Each command gets its own deadline of ReadTimeout milliseconds (500) for the
                    ' complete reply.
                    RxDeadline = Now.AddMilliseconds(SerialPort1.ReadTimeout)

                    ' Resetting loopFlag to 0 holds the inner loop until a reply, a bad frame or
                    ' the deadline.
                    nState = 0
                    loopFlag = 0
                    ' This loop blocks the UI thread. It only leaves once a frame ends with "<",
                    ' grows too long or no reply comes in time.
                    While (loopFlag = 0)
                        If (SerialPort1.BytesToRead > 0) Then
                            ch = SerialPort1.ReadChar()
                            Select Case nState
                                Case 0
                                    If (ch = Asc(">")) Then
                                        nState = 1
                                        nCharCount = 0
                                        CRC = 0
                                    End If

                                Case 1
                                    ' Record frames may hold up to 70 characters. A longer frame
                                    ' is dropped, and the "#" command is sent next.
                                    If (nCharCount > 69) Then
                                        nState = 0
                                        loopFlag = 2
                                    ElseIf (ch = Asc("<")) Then
                                        nState = 0

                                        CRCString = Mid(message, nCharCount - 1, 2)
                                        NutzString = Mid(message, 1, nCharCount - 2)
                                        For Each c As Char In NutzString.ToCharArray()
                                            CRC = CRC Xor Convert.ToInt32(c)
                                        Next

                                        CalcCRCString = Format(CRC, "X2")
                                        If StrComp(CalcCRCString, CRCString, vbBinaryCompare) = 0 Then
                                            ' An "R" reply carries a record after its first three
                                            ' characters. Stripping those and the checksum keeps
                                            ' nCharCount minus 5 characters: a 20-character frame
                                            ' gives characters 4 to 18.
                                            If StrComp(Mid(NutzString, 3, 1), "R", vbBinaryCompare) = 0 Then
                                                ' $<>in RX Buffer !

                                                NutzString = Mid(message, 4, nCharCount - 5)
                                                RecordType = Mid(NutzString, 1, 1)
                                                ' In a "$" record, character 3 is the kind,
                                                ' characters 5 to 6 are one number, characters 8 to
                                                ' 9 are another, and the data starts at character
                                                ' 11.
                                                If StrComp(RecordType, "$", vbBinaryCompare) = 0 Then


                                                    RecordType = Mid(NutzString, 3, 1)
                                                    If StrComp(RecordType, "1", vbBinaryCompare) = 0 Then

                                                        ' A change in either number closes the current file
                                                        ' and opens a new one.
                                                        If (Datei <> CInt(Mid(NutzString, 8, 2))) Or (Seriennummer <> CInt(Mid(NutzString, 5, 2))) Then

                                                            If (DateiA.Length > 0) Then
                                                                objWriter.Close()
                                                            End If

                                                            Seriennummer = CInt(Mid(NutzString, 5, 2))
                                                            ' Both numbers are raised by one and padded to three
                                                            ' digits. Values 05 and 07 give the file name
                                                            ' "Field006.008".
                                                            newSeriennummer = Format(Seriennummer + 1, "D3")
                                                            Datei = CInt(Mid(NutzString, 8, 2))
                                                            newDatei = Format(Datei + 1, "D3")

                                                            If (Seriennummer = 2) And (Datei = 2) Then
                                                                Seriennummer = 2

                                                            End If

                                                            ' Backslash is used as the separator, which fits
                                                            ' Windows paths only.
                                                            DateiA = FolderBrowserDialog1.SelectedPath + "\" + LogFilePrefix + newSeriennummer + "." + newDatei

                                                            ReceiveFileTextBox.Text = LogFilePrefix + newSeriennummer + "." + newDatei
                                                            ReceiveFileTextBox.Update()

                                                            ' new File for writing
                                                            objWriter = My.Computer.FileSystem.OpenTextFileWriter(DateiA, True)
                                                            ' Line numbering restarts in each new file. The file
                                                            ' is opened in append mode, so existing content is
                                                            ' kept.
                                                            datacounter = 0

                                                        End If

                                                        'Create record for File
                                                        WriteString = Format(Datei, "D2") + " " + Format(datacounter, "D2") + " " + Mid(NutzString, 11, NutzString.Length - 10)

                                                        ' A record with file number 7 and data "ABC",
                                                        ' written as the line with index 3, gives "07 03
                                                        ' ABC". The latest "@" text, if any, is added after
                                                        ' a space.
                                                        If AtRecordString.Length > 0 Then
                                                            'jede Datenzeile kommt hier erst mal wieder zurück in die Bearbeitung, PC hebt trotzdem alle Rohdaten auf
                                                            WriteString = WriteString + " " + AtRecordString
                                                        End If

                                                        ' file recording at local PC
                                                        objWriter.WriteLine(WriteString)
                                                        datacounter = datacounter + 1

                                                    ElseIf (StrComp(RecordType, "2", vbBinaryCompare) = 0) And DateiA.Length > 0 Then
                                                        ' A kind "2" record closes and deletes the open
                                                        ' file. Datei is lowered by one, so a later kind "1"
                                                        ' record with the same numbers opens that file
                                                        ' again.
                                                        objWriter.Close()

                                                        ' delete empty Datei
                                                        My.Computer.FileSystem.DeleteFile(DateiA)
                                                        DateiA = ""
                                                        Datei = Datei - 1

                                                    End If

                                                ElseIf StrComp(RecordType, "@", vbBinaryCompare) = 0 Then
                                                    ' The "@" text is kept in AtRecordString and added to
                                                    ' every later data line until another "@" record
                                                    ' replaces it.
                                                    AtRecordString = Mid(NutzString, 5, NutzString.Length - 4)
                                                End If

                                                ' After any "R" reply, the next record is requested.
                                                loopFlag = 1

                                            ElseIf StrComp(Mid(NutzString, 3, 1), "!", vbBinaryCompare) = 0 Then
                                                ' Polling resumes before the completion message, and
                                                ' the outer loop then ends.
                                                Timer1.Enabled = True
                                                MsgBox("Logger Read Complete", MsgBoxStyle.Information)
                                                readDone = 1
                                                loopFlag = 1
                                            ElseIf StrComp(Mid(NutzString, 3, 1), "#", vbBinaryCompare) = 0 Then
                                                ' #Boot is repeated
                                                loopFlag = 1
                                            Else
                                                ' Unknown reply codes and checksum mismatches both
                                                ' lead to the "#" command being sent instead of the
                                                ' next record request.
                                                loopFlag = 2
                                            End If
                                        Else
                                            loopFlag = 2
                                        End If

                                    Else
                                        message = message + Chr(ch)
                                        nCharCount = nCharCount + 1
                                    End If
                            End Select
                        ElseIf Now > RxDeadline Then
                            ' A missing reply ends the whole transfer, not just this request.
                            MsgBox("Logger Read Timeout", MsgBoxStyle.Critical)
                            readDone = 1
                            loopFlag = 1
                        End If
                    End While

                End While

                ' The file is open only while DateiA holds a path, and it is closed here whichever
                ' way the loop ended.
                If DateiA.Length > 0 Then
                    objWriter.Close()
                End If

                ' This also runs after "!", where Timer1 was already re-enabled, so polling is
                ' back on in every case.
                Timer1.Enabled = True


            End If
        End If

    End Sub

    Private Sub btnErase_Click(sender As Object, e As EventArgs) Handles btnErase.Click

        ' ">01E44<" checks out because 0x01 Xor 0x45 = 0x44. No reply is read here: the following
        ' Timer1 polls handle the erase progress through nEraseFlag.
        Command = ">01E44<"
        SerialPort1.Write(Command)
        Timer2.Enabled = True
        nEraseFlag = 1

    End Sub


End Class

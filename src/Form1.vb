Imports System.IO
Imports System.IO.Path

Public Class Form1

    Private Sub ToolTip1_Popup(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PopupEventArgs) Handles ToolTip1.Popup

    End Sub

    Private Sub OpenFileDialog1_FileOk(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs)

    End Sub

    'close conversion program button
    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        End
    End Sub

    Private Sub TextBox1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox1.TextChanged

    End Sub
    
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub cmdNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        TextBox1.Text = "Howdy"

    End Sub

    Private Sub OpenFileDialog1_FileOk_1(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles OpenFileDialog1.FileOk

    End Sub

    'load file to convert between formats
    Private Sub cmdOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOpen.Click

        Dim s3m As Byte()   'array for s3m file to read, variable sized
        Dim scrm As String = ""
        Dim header As Byte()    'header to write, 16 Bytes
        Dim fileTrailer As Byte()
        Dim noiPtr, npaPtr As Long
        Dim spoint As Long
        Dim firstSong As Integer
        Dim numOrders As Integer
        Dim noInstruments As Integer
        Dim patternPtr As Long
        Dim noPatterns As Integer
        Dim order As Byte
        Dim patternStart As Integer = 1
        Dim prev_speed As Integer = 60
        Dim instrArray() As Integer
        Dim instrptr As Integer
        Dim instruments(,) As Integer

        firstSong = 2
        header = New Byte(15) {}
        instrArray = New Integer(3) {}
        fileTrailer = New Byte(1) {}
        fileTrailer(0) = 2
        fileTrailer(1) = 2
        OpenFileDialog1.FileName = ""
        OpenFileDialog1.ShowDialog()

        'open s3m and logic
        If OpenFileDialog1.FileName <> "" Then
            s3m = My.Computer.FileSystem.ReadAllBytes(OpenFileDialog1.FileName)


            'Copy the 16 byte string array (title)
            For spoint = 0 To 15
                header(spoint) = s3m(spoint)
            Next

            'Read label and verify s3m file
            For spoint = 44 To 47
                scrm += Chr(s3m(spoint))
            Next
            ' The label sits at bytes 44 to 47.
            If scrm <> "SCRM" Then
                MessageBox.Show("Not An SCRM File", "Conversion Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                Exit Sub
            End If

            '16 bytes should be copied now

            'Read/Write order count from s3m and parse
            numOrders = s3m(32) + (s3m(33) * 256)   'clear variable and begin
            TextBox1.Text += vbCrLf & "Orders" & "  " & Format(numOrders, "")

            'Read/Write instruments from s3m and parse
            noInstruments = s3m(34) + (s3m(35) * 256)
            TextBox1.Text += vbCrLf & "Instruments" & "  " & Format(noInstruments, "")
            ' ParsePattern clamps the instrument index to 7 and stores it in three bits, so more
            ' than eight cannot be encoded.
            If noInstruments > 8 Then
                MessageBox.Show("Too Many Instruments", "Conversion Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                Exit Sub
            End If

            'Read/Write Patterns to s3m and parse
            noPatterns = s3m(36) + (s3m(37) * 256)
            TextBox1.Text += vbCrLf & "Patterns" & "  " & Format(noPatterns, "")


            'write speed
            TextBox1.Text += vbCrLf & "Speed" & "  " & Format(s3m(49), "")

            'write tempo
            TextBox1.Text += vbCrLf & "Tempo" & "  " & Format(s3m(50), "")

            'parse instruments with pointers
            noiPtr = 96 + numOrders
            npaPtr = 96 + numOrders + (noInstruments * 2)

            'Step through instruments until there are no more
            ReDim instruments(noInstruments, 4)
            For spoint = 0 To noInstruments - 1
                ' Stored pointers count 16-byte units, and multiplying gives a byte offset.
                instrptr = (s3m(noiPtr + spoint * 2) + (s3m(noiPtr + 1 + spoint * 2) * 256)) * 16
                instruments(spoint, 1) = s3m(instrptr + 16) + (s3m(instrptr + 17) * 256)
                instruments(spoint, 2) = s3m(instrptr + 20) + (s3m(instrptr + 21) * 256)
                ' A zero flags byte makes the loop start equal the length.
                If (s3m(instrptr + 31) = 0) Then
                    instruments(spoint, 2) = instruments(spoint, 1)
                End If
                instruments(spoint, 3) = 2    'loop and type (type 1 = pcm), type 2 = empty instrument.
            Next

            ' The output has 16 title bytes, then 16 bytes of header words, then 8 bytes per
            ' instrument, so sample data starts at 32 + 8n. Example: four instruments put the
            ' first sample at 64.
            instruments(0, 0) = 32 + (4 * noInstruments * 2)
            'Read/Write sample to s3m (before KU or SR)
            For spoint = 1 To noInstruments - 1
                ' Samples are stored two per byte, so each takes half its length. Example: 1000
                ' samples at 64 put the next instrument at 564.
                instruments(spoint, 0) = instruments(spoint - 1, 0) + (instruments(spoint - 1, 1) >> 1)
            Next
            patternStart = instruments(spoint - 1, 0) + instruments(spoint - 1, 1)
            ' Only the file name is kept, so the output lands in the current working directory.
            SaveFileDialog1.FileName = GetFileNameWithoutExtension(OpenFileDialog1.FileName) + ".hmus"
            ' This overwrites any existing output. Every later write appends, so the call order
            ' below fixes the layout.
            My.Computer.FileSystem.WriteAllBytes(SaveFileDialog1.FileName, header, False)
            SaveInt(patternStart)    'change 96
            SaveInt(firstSong)     'hmus first song
            SaveInt(0)    'no loop
            SaveInt(0)

            If (s3m(49) > 48) Then
                s3m(49) = 48
            End If
            ' Example: speed 6 at tempo 125 gives 6 * 1250 / 125 = 60.
            prev_speed = CInt(s3m(49) * 1250 / s3m(50))
            SaveInt(prev_speed)
            SaveInt(0)
            SaveInt(0)
            SaveInt(0)

            For spoint = 0 To noInstruments - 1
                instrArray(0) = instruments(spoint, 0)
                instrArray(1) = instruments(spoint, 1)
                instrArray(2) = instruments(spoint, 2)
                instrArray(3) = instruments(spoint, 3)
                SaveInstruments(noInstruments, instrArray)
            Next

            'write all the samples
            For spoint = 0 To noInstruments - 1

                instrptr = (s3m(noiPtr + spoint * 2) + (s3m(noiPtr + 1 + spoint * 2) * 256)) * 16
                ' The sample data offset comes from bytes 14 and 15 of the instrument header, also
                ' in 16-byte units.
                instrptr = (s3m(instrptr + 14) + (s3m(instrptr + 15) * 256)) * 16
                SaveSample(instruments(spoint, 1), instrptr, s3m)
            Next

            ' This must run after all samples are written. Bytes 16 and 17 get the current file
            ' length (the start of pattern data), replacing the word written from patternStart.
            StorePatternStart()

            'Read orders and patterns from s3m (nixing 255/ADS/254) and write to .hmus with pointers
            Dim orderStarts(numOrders) As Long
            Dim hmusFileInfo As FileInfo

            hmusFileInfo = My.Computer.FileSystem.GetFileInfo(SaveFileDialog1.FileName)

            orderStarts(0) = hmusFileInfo.Length
            For spoint = 0 To numOrders - 1
                hmusFileInfo = My.Computer.FileSystem.GetFileInfo(SaveFileDialog1.FileName)
                ' Each order's offset is the output length before its pattern is appended. &HFF
                ' and &HFE entries get an offset but write nothing.
                orderStarts(spoint) = hmusFileInfo.Length
                order = s3m(96 + spoint)
                If (order <> &HFF And order <> &HFE) Then
                    patternPtr = npaPtr + (order * 2)
                    patternPtr = (s3m(patternPtr) + (s3m(patternPtr + 1) * 256)) * 16
                    ParsePattern(patternPtr, s3m, orderStarts)
                End If
            Next

            ' Two bytes of 2 end the file after the last pattern.
            My.Computer.FileSystem.WriteAllBytes(SaveFileDialog1.FileName, fileTrailer, True)

            MessageBox.Show("Conversion Complete", "STATUS", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End
        End If
    End Sub

    Private Sub StorePatternStart()
        Dim hmusBytes As Byte()
        Dim hmusFileInfo As FileInfo

        hmusFileInfo = My.Computer.FileSystem.GetFileInfo(SaveFileDialog1.FileName)
        Dim length As Long = hmusFileInfo.Length
        hmusBytes = My.Computer.FileSystem.ReadAllBytes(SaveFileDialog1.FileName)
        hmusBytes(16) = length And &HFF
        hmusBytes(17) = (length And &HFF00) >> 8
        My.Computer.FileSystem.WriteAllBytes(SaveFileDialog1.FileName, hmusBytes, False)
    End Sub
    'parse patterns

    Private Sub ParsePattern(ByVal ptr As Long, ByRef data As Byte(), ByRef orderStarts As Long())
        Dim packed As Byte    'the decoded byte read is here
        Dim channel As Byte      'channel of the packed byte
        Dim hmusFile(10240) As Byte
        Dim lastInstrument As Byte() = New Byte(3) {}
        Dim numberOfBytes As Integer
        Dim w As Integer = 0
        Dim current_volume() As Byte
        Dim next_order As Integer = 0
        Dim tempValue As Byte
        ' The loop treats this count as including the two length bytes themselves.
        numberOfBytes = (data(ptr) + (data(ptr + 1) * 256))  'total number of bytes in the pattern
        current_volume = New Byte(3) {}
        lastInstrument(0) = &HFF
        lastInstrument(1) = &HFF
        lastInstrument(2) = &HFF
        lastInstrument(3) = &HFF
        current_volume(0) = 0
        current_volume(1) = 0
        current_volume(2) = 0
        current_volume(3) = 0

        ' ptr is moved forward inside the loop to skip each field's bytes. The end bound was fixed
        ' when the loop began, so these jumps do not shift it.
        For ptr = ptr + 2 To ptr + numberOfBytes - 1  'remember vb loop ends are inclusive
            packed = data(ptr)
            ' Only the low two bits are kept, so channels 4 and up share the four slots of
            ' lastInstrument and current_volume.
            channel = packed And 3

            'go to next
            If packed = 0 Then
                hmusFile(w) = 0
                w += 1
            End If

            'note on
            If (packed And &H20) Then
                ' The instrument byte follows the note byte. It is read first so any instrument
                ' change is emitted before the note.
                ptr += 2
                tempValue = data(ptr)
                If (tempValue <> 0) Then
                    ' Instrument numbers in the file start at 1. A value of 0 keeps the channel's
                    ' instrument, and values above 8 clamp to 7.
                    tempValue -= 1
                End If
                If tempValue > 7 Then
                    tempValue = 7
                End If
                ' lastInstrument holds the last instrument per channel. It starts at &HFF, above any
                ' clamped value, so the first instrument on each channel is always emitted.
                ' Example: instrument 4 in the file on channel 1 becomes 3, giving &H60 + &H10 + 1
                ' = &H71.
                If (data(ptr) <> 0 And lastInstrument(channel) <> tempValue) Then
                    lastInstrument(channel) = tempValue
                    hmusFile(w) = (tempValue << 5) + &H10 + channel
                    w += 1
                End If
                ptr -= 1
                ' &HFE in the note byte re-emits the channel's current instrument code instead of
                ' a note.
                If data(ptr) = &HFE Then
                    hmusFile(w) = ((lastInstrument(channel) << 5) + &H10 + channel)
                    w += 1
                    ptr += 1
                Else
                    ' Notes below &H30 get a prefix byte 3 and are raised by &H20 before
                    ' conversion.
                    tempValue = data(ptr)
                    If tempValue < 48 Then          'These are for VN2 instruments
                        hmusFile(w) = &H3           'Extra byte for instrument selection
                        w += 1
                        tempValue += &H20
                    End If
                    hmusFile(w) = ConvertNote(tempValue) + channel
                    w += 1
                    ptr += 1
                End If
            End If

                'volume
                If (packed And 64) Then
                    ptr += 1
                    tempValue = data(ptr)
                    ' Nothing is written while the channel's volume is unchanged. Slots start at
                    ' 0, so a leading volume of 0 is never written.
                    If (tempValue <> current_volume(channel)) Then
                        current_volume(channel) = tempValue
                        If (tempValue > 0) Then
                            tempValue -= 1
                            ' Volume 1 to 64 becomes a nibble in the high four bits. Example: 64
                            ' gives 63 >> 2 = 15, written as &HF0 + 8 + channel. Volume 0 stays 0.
                            tempValue = (tempValue >> 2) << 4
                        End If
                        hmusFile(w) = tempValue + 8 + channel
                        w += 1
                    End If
                End If

                'pattern end/jump
                If (packed And &H80) Then
                    ptr += 1
                    If data(ptr) = 3 Then     'sb jxx equivalent
                        Exit For
                    End If
                    If data(ptr) = 2 Then     'sh jxx equivalent
                        ptr += 1
                        ' orderStarts holds the file offset where each order's data began. Orders
                        ' not reached yet are still 0, and a 0 result leaves the header untouched
                        ' below.
                        next_order = orderStarts(data(ptr))
                        hmusFile(w) = 1
                        w += 1
                        Exit For
                    End If
                    If data(ptr) = 8 Then              'A4 = ABx or A0, must be translated
                        hmusFile(w) = 3     'one extra byte besides 3
                        w += 1
                        ' Only the high bit of the info byte picks the code, and the info byte
                        ' itself is not written.
                        If data(ptr + 1) > &H7F Then
                            hmusFile(w) = 24 + channel
                        Else
                            hmusFile(w) = 40 + channel
                        End If
                        w += 1
                    End If
                    If (data(ptr) = &H12) Then              'B4 = DDx or D0
                        hmusFile(w) = 3      'one extra byte besides 3
                        w += 1
                        hmusFile(w) = 56 + channel
                        w += 1
                    End If
                    If (data(ptr) = 5 Or data(ptr) = 6) Then      'E4 = ExA (portamentos)
                        hmusFile(w) = 3      'one extra byte besides 3
                        w += 1
                        ' The top two bits of the info byte are kept alongside the channel.
                        hmusFile(w) = (data(ptr + 1) And &HC0) Or channel Or 72
                        w += 1
                    End If
                    ptr += 1

            End If

        Next

            ' An empty pattern leaves w at 0, which resizes to an empty array and appends nothing.
            ReDim Preserve hmusFile(w - 1)

            My.Computer.FileSystem.WriteAllBytes(SaveFileDialog1.FileName, hmusFile, True)

            ' The jump target replaces bytes 18 and 19 of the header, which held the first-song
            ' word. With several jumps the last nonzero one wins.
            If (next_order <> 0) Then
                Dim hmusBytes As Byte()
                hmusBytes = My.Computer.FileSystem.ReadAllBytes(SaveFileDialog1.FileName)
                hmusBytes(18) = next_order And &HFF
                hmusBytes(19) = next_order >> 8
                My.Computer.FileSystem.WriteAllBytes(SaveFileDialog1.FileName, hmusBytes, False)
            End If

    End Sub
    Private Function ConvertNote(ByVal note As Integer) As Integer
        ' The note is raised one octave. Anything still below &H40 is pushed up to that octave
        ' keeping its semitone, and anything above &H6B is clamped.
        note += &H10
        If note < &H10 Then   'frequency < C-0 so push to C-1
            note += &H40
        End If
        If note < &H20 Then  'frequency < C-1 so push to C-2
            note += &H30
        End If
        If note < &H30 Then  'frequency < C-2 so push to C-3
            note += &H20
        End If
        If note < &H40 Then  'frequency < C-3 so push to C-4
            note += &H10
        End If
        If note > &H6B Then  'frequency must be > B-8 so change to B-8 if it is
            note = &H6B
        End If
        ' Notes &H68 to &H6B map to fixed codes instead of the formula.
        If note > &H67 Then
            If note = &H68 Then
                Return &H20
            End If
            If note = &H69 Then
                Return &H60
            End If
            If note = &H6A Then
                Return &HA0
            End If
            If note = &H6B Then
                Return &HE0
            End If
        Else
            ' Results stay at or below 252 (&H67 gives 31 * 8 + 4), so adding channel 0 to 3 still
            ' fits a byte.
            note -= &H40
            ' Octave in the high nibble and semitone in the low nibble become a semitone count.
            ' Example: &H52 gives 1 * 12 + 2 = 14, then 14 << 3 Or 4 = &H74.
            note = (note >> 4) * 12 + (note And &HF)
            note = (note << 3) Or 4
            Return note
        End If
    End Function
    'save int to disk (hmus file)
    Private Sub SaveInt(ByVal x As Integer)
        Dim hmusBytes As Byte()
        hmusBytes = New Byte(1) {}
        ' Values above &HFFFF are written as &HFFFF. Words are little-endian.
        If x > &HFFFF Then 'allow for max sample size
            x = &HFFFF
        End If
        hmusBytes(0) = x Mod &H100
        hmusBytes(1) = x \ &H100
        My.Computer.FileSystem.WriteAllBytes(SaveFileDialog1.FileName, hmusBytes, True)
    End Sub

    Private Sub SaveSample(ByVal length As Integer, ByVal start As Long, ByRef s3m As Byte())
        Dim hmusBytes As Byte()
        Dim qq, w As Integer
        ' An odd length drops the last sample, and a length of 0 writes nothing.
        hmusBytes = New Byte((length >> 1) - 1) {}
        w = 0
        For qq = 0 To ((length >> 1) - 1) Step 1
            ' Dividing by &H11 maps 0..255 onto 0..15. The first sample goes in the low nibble and
            ' the second in the high. Example: &H80 and &HFF give 7 and 15, stored as &HF7.
            hmusBytes(qq) = s3m(start + w) \ &H11
            w += 1
            hmusBytes(qq) = hmusBytes(qq) Or (s3m(start + w) \ &H11) << 4
            w += 1
        Next
        My.Computer.FileSystem.WriteAllBytes(SaveFileDialog1.FileName, hmusBytes, True)
    End Sub
    Private Sub SaveInstruments(ByVal instruments As Integer, ByVal instrArray() As Integer)
        Dim hmusBytes As Byte()
        Dim tt, ss As Integer
        hmusBytes = New Byte(7) {}
        ss = 0
        For tt = 0 To 3 Step 1
            ' Values above 65536 are written as 0. Each entry is four little-endian words: offset,
            ' length, loop start and type.
            If instrArray(tt) > 65536 Then
                instrArray(tt) = 0
            End If
            hmusBytes(ss) = instrArray(tt) Mod 256
            ss += 1
            hmusBytes(ss) = instrArray(tt) \ 256
            ss += 1
        Next
        My.Computer.FileSystem.WriteAllBytes(SaveFileDialog1.FileName, hmusBytes, True)
    End Sub

    'save converted file button
    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        SaveFileDialog1.FileName = "eraseme.txt"
        SaveFileDialog1.ShowDialog()
    End Sub

    'print button
    Private Sub cmdPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        PrintDialog1.ShowDialog()
    End Sub

    'import button
    Private Sub cmdImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        TextBox1.Text = Clipboard.GetText()
    End Sub

    'notepad button
    Private Sub cmdNotepad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim taskId As Integer = Shell("notepad.exe", AppWinStyle.NormalFocus)
    End Sub

    'options button
    Private Sub cmdOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub SaveFileDialog1_FileOk(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles SaveFileDialog1.FileOk

    End Sub
End Class

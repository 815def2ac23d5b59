' Writes the small Scream Tracker 3 modules that the tests convert.
Friend Module S3mFile

    ' Header (title, counts, label, speed 6, tempo 125), orders, pointer tables, then each
    ' instrument header with its samples and each pattern, every part at a 16-byte boundary.
    ' The first instrument loops from 2; the others have a zero flags byte.
    Friend Function Make(label As String, orders As Byte(), samples As Byte()(), patterns As Byte()()) As Byte()
        Dim data As New List(Of Byte)(Text.Encoding.ASCII.GetBytes("TestSong"))
        data.AddRange(New Byte(87) {})
        data(32) = orders.Length
        data(34) = samples.Length
        data(36) = patterns.Length
        For i = 0 To 3
            data(44 + i) = AscW(label(i))
        Next
        data(49) = 6
        data(50) = 125
        data.AddRange(orders)
        Dim tables = data.Count
        data.AddRange(New Byte(2 * (samples.Length + patterns.Length) - 1) {})
        For i = 0 To samples.Length - 1
            Dim head = Align(data, tables + 2 * i)
            data.AddRange(New Byte(79) {})
            data(head + 16) = samples(i).Length
            data(head + 20) = 2
            data(head + 31) = If(i = 0, 1, 0)
            Align(data, head + 14)
            data.AddRange(samples(i))
        Next
        For j = 0 To patterns.Length - 1
            Align(data, tables + 2 * samples.Length + 2 * j)
            data.AddRange(BitConverter.GetBytes(CShort(patterns(j).Length + 2)))
            data.AddRange(patterns(j))
        Next
        Return data.ToArray()
    End Function

    ' Pads to 16 bytes and stores the pointer (in 16-byte units) to what comes next at at.
    Private Function Align(data As List(Of Byte), at As Integer) As Integer
        While data.Count Mod 16 <> 0
            data.Add(0)
        End While
        data(at) = (data.Count \ 16) And &HFF
        data(at + 1) = data.Count \ 4096
        Return data.Count
    End Function

    Friend Function Hex(bytes As String) As Byte()
        Return bytes.Split(" "c).Select(Function(b) Convert.ToByte(b, 16)).ToArray()
    End Function
End Module

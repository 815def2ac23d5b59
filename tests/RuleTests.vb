' Calls Form1's private conversion steps on a Form1 whose SaveFileDialog1 names a temp file.
Public Class RuleTests

    Private ReadOnly form As New HMUS_Converter.Form1()
    Private ReadOnly output As String = Path.GetTempFileName()

    Public Sub New()
        File.Delete(output)
        GetType(HMUS_Converter.Form1).GetProperty("SaveFileDialog1", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form).FileName = output
    End Sub

    Private Function [Call](name As String, ParamArray arguments As Object()) As Object
        Return GetType(HMUS_Converter.Form1).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, arguments)
    End Function

    ' Converts one pattern, given without its two length bytes, and returns what it wrote.
    Private Function Parse(pattern As String) As Byte()
        Dim data = Hex(pattern)
        data = BitConverter.GetBytes(CShort(data.Length + 2)).Concat(data).ToArray()
        [Call]("ParsePattern", 0L, data, New Long(0) {})
        Return File.ReadAllBytes(output)
    End Function

    <Fact>
    Public Sub ConvertNotePushesLowNotesUpAndFixesTheTopCodes()
        Assert.Equal(&H2C, [Call]("ConvertNote", &H5))
        Assert.Equal(&H20, [Call]("ConvertNote", &H58))
        Assert.Equal(&HE0, [Call]("ConvertNote", &H7F))
    End Sub

    <Fact>
    Public Sub ParsePatternWritesOnlyChangedInstrumentsAndVolumes()
        ' Instrument 1 and volume 33 (nibble 8), both again, then instrument 2 with volume 0,
        ' &HFE re-emitting the instrument, instrument 0 keeping it, and a break that drops the rest.
        Assert.Equal(Hex("10 64 88 00 64 00 30 64 08 00 30 00 03 6C 00"),
                     Parse("60 40 01 21 00 60 40 01 21 00 60 40 02 00 00 20 FE 02 00 20 21 00 00 80 03 00 00 21 40 01"))
    End Sub

    <Fact>
    Public Sub ParsePatternReadsEachTranslatedEffectAsTwoBytes()
        ' Command 8 with an info byte of &H12, then &H12 and 5, each followed by a row end.
        Assert.Equal(Hex("03 28 00 03 39 00 03 CA 00"), Parse("80 08 12 00 81 12 00 00 82 05 C5 00"))
    End Sub

    <Fact>
    Public Sub APatternOrderedTwiceConvertsTheSameBothTimes()
        Dim data = Hex("06 00 20 21 01 00")
        [Call]("ParsePattern", 0L, data, New Long(0) {})
        [Call]("ParsePattern", 0L, data, New Long(0) {})
        Assert.Equal(Hex("10 03 6C 00 10 03 6C 00"), File.ReadAllBytes(output))
    End Sub

    <Fact>
    Public Sub SavedWordsAndSamplesKeepTheirLimits()
        [Call]("SaveInt", &H12345)
        [Call]("SaveInstruments", 1, New Integer() {70000, 300, 1, 2})
        [Call]("SaveSample", 3, 1L, Hex("00 80 FF 22"))
        Assert.Equal(Hex("FF FF 00 00 2C 01 01 00 02 00 F7"), File.ReadAllBytes(output))
    End Sub
End Class

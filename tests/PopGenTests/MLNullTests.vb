''' <summary>
''' 004 ML-Null: the GenotypesInSamples_WithNulls calls each menu handler makes. Locus Lhom has 8
''' 1/1, 8 2/2 and 4 1/2 (a clear shortage of heterozygotes); Lhw has 5 1/1, 10 1/2 and 5 2/2
''' (Hardy-Weinberg proportions).
''' </summary>
Public Class MLNullTests

    Private Shared Function ReadNullsFile() As GenotypesInSamples_WithNulls
        Dim Homozygotes() As String = {"0101", "0101", "0101", "0101", "0101", "0101", "0101", "0101",
                                       "0202", "0202", "0202", "0202", "0202", "0202", "0202", "0202",
                                       "0102", "0102", "0102", "0102"}
        Dim Lines As New List(Of String) From {"Nulls test", "Lhom", "Lhw", "POP"}
        For i = 0 To 19
            Dim InHW As String = If(i < 5, "0101", If(i < 15, "0102", "0202"))
            Lines.Add("i" & CStr(i + 1) & ", " & Homozygotes(i) & " " & InHW)
        Next
        Dim Data As New GenotypesInSamples_WithNulls
        Assert.True(Data.ReadGENEPOPFile(WriteTempFile(Lines.ToArray)))
        Return Data
    End Function

    <Fact>
    Public Sub SampleSizes_CountsTheIndividuals()
        Assert.Equal("i1" & vbTab & "20   " & vbTab & "20   " & vbTab & "20", Lines(ReadNullsFile().SampleSizesToString)(2))
    End Sub

    <Fact>
    Public Sub ListOfAlleles_GivesEachLocusItsAlleles()
        Dim Shown() As String = Lines(ReadNullsFile().AlleleListToString)
        Assert.Equal("Lhom " & vbTab & "(2)" & vbTab & "1  2", Shown(1))
        Assert.Equal("Lhw  " & vbTab & "(2)" & vbTab & "1  2", Shown(2))
    End Sub

    <Fact>
    Public Sub AlleleFrequenciesObserved_AreHalfEach()
        Dim Shown() As String = Lines(ReadNullsFile().AlleleFrequenciesToString("0.00"))
        Assert.Equal("i1  " & vbTab & "0.50" & vbTab & "0.50", Shown(2))
    End Sub

    <Fact>
    Public Sub HardyWeinbergTest_GivesTheHomozygoteExcessTheSmallerPValue()
        Rnd(-1)
        Randomize(7)
        Dim Row As String = Lines(ReadNullsFile().HWTestResultsToString(1000)).First(Function(Line) Line.StartsWith("i1"))
        Dim PValues() As String = Row.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Assert.True(CDbl(PValues(1)) < 0.01, Row)
        Assert.True(CDbl(PValues(2)) > 0.05, Row)
    End Sub

    ''' <summary>
    ''' With a null at frequency x and the others at (1 - x) / 2, the likelihood of Lhom is
    ''' 24 ln(1 - x) + 16 ln(1 + 3x) + const, highest at x = 0.2; that of Lhw is highest at x = 0.
    ''' </summary>
    <Fact>
    Public Sub EstimateWithNullPresent_FindsTheNullWhereHeterozygotesAreShort()
        Rnd(-1)
        Randomize(8)
        Dim Data As GenotypesInSamples_WithNulls = ReadNullsFile()
        Data.NullPresent = New Boolean() {True, True}
        Data.EstimateNullAlleleFrequencies_EM()
        Assert.Equal(0.2, Data.NullFrequency(0, 0), 3)
        Assert.InRange(Data.NullFrequency(0, 1), 0, 0.01)
        Dim Shown() As String = Lines(Data.AlleleFrequenciesToStringWithNulls)
        Assert.Equal("i1      0.000  0.200  0.400  0.400", Shown(2))
    End Sub

End Class

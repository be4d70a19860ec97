''' <summary>
''' Writes the small data files the tests read, and reads back the text the programs show.
''' </summary>
Module TestFiles

    Public Function WriteTempFile(ByVal ParamArray Lines() As String) As String
        Dim Path As String = System.IO.Path.GetTempFileName()
        File.WriteAllText(Path, String.Join(vbCrLf, Lines) & If(Lines.Length > 0, vbCrLf, ""))
        Return Path
    End Function

    ''' <summary>
    ''' Two populations (named a1 and b1 after their first individuals), two loci, one missing
    ''' genotype (a3 at L2). Worked by hand: L1 frequencies a1 {0.5, 0.5, 0}, b1 {0.25, 0, 0.75};
    ''' L2 a1 {0.25, 0.75}, b1 {1, 0}.
    ''' </summary>
    Public Function WriteTwoPopFile() As String
        Return WriteTempFile("Test data", "L1, L2",
                             "POP", "a1, 0101 0102", "a2, 0102 0202", "a3, 0202 0000",
                             "POP", "b1, 0303 0101", "b2, 0103 0101")
    End Function

    Public Function ReadTwoPopFile() As CGenotypesInSamples
        Dim Data As New CGenotypesInSamples
        Assert.True(Data.ReadGENEPOPFile(WriteTwoPopFile()))
        Return Data
    End Function

    ''' <summary>
    ''' The non-blank lines of Text, without trailing blanks, whatever the line ends.
    ''' </summary>
    Public Function Lines(ByVal Text As String) As String()
        Return Text.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None).
            Select(Function(Line) Line.TrimEnd()).Where(Function(Line) Line <> "").ToArray()
    End Function

    ''' <summary>
    ''' Runs Action while a timer answers every message box it shows with OK.
    ''' </summary>
    Public Function WithMessageBoxesAnswered(Of T)(ByVal Action As Func(Of T)) As T
        Using Answerer As New System.Windows.Forms.Timer With {.Interval = 100}
            AddHandler Answerer.Tick,
                Sub()
                    For Each Box As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToArray()
                        If Box.Modal Then Box.DialogResult = System.Windows.Forms.DialogResult.OK
                    Next
                End Sub
            Answerer.Start()
            Return Action()
        End Using
    End Function

End Module

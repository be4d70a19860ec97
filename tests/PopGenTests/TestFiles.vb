''' <summary>
''' Writes the small data files the tests read.
''' </summary>
Module TestFiles

    Public Function WriteTempFile(ByVal ParamArray Lines() As String) As String
        Dim Path As String = System.IO.Path.GetTempFileName()
        File.WriteAllText(Path, String.Join(vbCrLf, Lines) & vbCrLf)
        Return Path
    End Function

    ''' <summary>
    ''' Two populations, two loci, one missing genotype (a3 at L2).
    ''' </summary>
    Public Function WriteTwoPopFile() As String
        Return WriteTempFile("Test data", "L1, L2",
                             "POP", "a1, 0101 0102", "a2, 0102 0202", "a3, 0202 0000",
                             "POP", "b1, 0303 0101", "b2, 0103 0101")
    End Function

End Module

''' <summary>
''' Loci and alleles shared by the GENEPOP reader and the coalescent simulator. mAlleleIDs is
''' indexed (locus, allele index).
''' </summary>
Public Class CGenotypeData
    Protected mID As String
    Protected mNLoci As Integer
    Protected mLocusIDs() As String
    Protected mNAlleles() As Integer
    ''' <summary>
    ''' Sized (NLoci, MaxNAlleles), so at a locus with fewer alleles the slots from NAlleles(locus)
    ''' up stay Nothing, and loops should stop at NAlleles(locus).
    ''' </summary>
    Protected mAlleleIDs(,) As String
    ''' <summary>
    ''' The largest entry of mNAlleles; CGenotypesCoalescent sets it in FinishData before sizing
    ''' mAlleleIDs and its count and frequency arrays by it.
    ''' </summary>
    Protected mMaxNAlleles As Integer

    Public ReadOnly Property ID() As String
        Get
            Return mID
        End Get
    End Property
    Public ReadOnly Property NLoci() As Integer
        Get
            Return mNLoci
        End Get
    End Property
    Public ReadOnly Property LocusIDs() As String()
        Get
            Return mLocusIDs
        End Get
    End Property
    Public ReadOnly Property NAlleles() As Integer()
        Get
            Return mNAlleles
        End Get
    End Property
    Public ReadOnly Property AlleleIDs() As String(,)
        Get
            Return mAlleleIDs
        End Get
    End Property
    Public ReadOnly Property MaxNAlleles() As Integer
        Get
            Return mMaxNAlleles
        End Get
    End Property
End Class

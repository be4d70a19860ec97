''' <summary>
''' Simulates diploid genotypes for a number of individuals at several loci. Each of an individual's
''' two alleles at a locus is drawn from equal weights over a requested number of alleles. Alleles
''' are then renumbered per locus in order of first appearance, so only alleles that were actually
''' drawn get indices. SimulateGenotypes fills all state, and the read-only properties return those
''' same arrays directly, so they are only populated after that call.
''' </summary>
Public Class CSimulatedGenotypesBrokenStick

    Private mNLoci As Integer
    Private mNInds As Integer
    Private mLocusIDs() As String
    Private mIndIDs() As String
    Private mNAlleles() As Integer
    Private mAlleleIDs(,) As String
    Private mAlleleFrequencies(,) As Double
    Private mAlleleCounts(,) As Integer
    ''' <summary>
    ''' Indexed as (individual, locus, copy), where copy is 0 or 1; after simulation it holds the
    ''' renumbered allele indices.
    ''' </summary>
    Private mGenotypes(,,) As Integer
    ''' <summary>
    ''' Largest per-locus count of observed alleles; it sets the second dimension of the count and
    ''' frequency tables.
    ''' </summary>
    Private mMaxNAlleles As Integer
    Private mSampleSizes() As Integer

    Public Sub New()

    End Sub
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
    Public ReadOnly Property Genotypes() As Integer(,,)
        Get
            Return mGenotypes
        End Get
    End Property
    Public ReadOnly Property AlleleCounts() As Integer(,)
        Get
            Return mAlleleCounts
        End Get
    End Property
    Public ReadOnly Property SampleSizes() As Integer()
        Get
            Return mSampleSizes
        End Get
    End Property
    Public ReadOnly Property AlleleFrequencies() As Double(,)
        Get
            Return mAlleleFrequencies
        End Get
    End Property
    Public ReadOnly Property IndIDs() As String()
        Get
            Return mIndIDs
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
    Public ReadOnly Property NAlleles() As Integer()
        Get
            Return mNAlleles
        End Get
    End Property
    Public Function SimulateGenotypes(ByVal mmNLoci As Integer, ByVal mmNInds As Integer, ByVal mmNAlleles As Integer)

        mNLoci = mmNLoci
        mNInds = mmNInds
        ' Reset because it is kept as a running maximum over loci.
        mMaxNAlleles = 0

        Dim i, j, locus, rand_allele1, rand_allele2 As Integer
        Dim has_allele() As Boolean
        Dim map() As Integer
        Dim alpha() As Double

        ReDim alpha(mmNAlleles - 1)

        ReDim mGenotypes(mNInds - 1, mNLoci - 1, 1)
        ReDim mNAlleles(mNLoci - 1)
        ReDim mIndIDs(mNInds - 1)
        ReDim mLocusIDs(mNLoci - 1)

        For i = 0 To mNInds - 1
            mIndIDs(i) = "Ind" & CStr(i + 1)
        Next
        For locus = 0 To mNLoci - 1
            mLocusIDs(locus) = "Locus" & CStr(locus + 1)
        Next
        For i = 0 To mmNAlleles - 1
            ' Equal weights, so 4 requested alleles gives 0.25 each.
            alpha(i) = 1 / mmNAlleles
        Next
        For locus = 0 To mNLoci - 1
            For i = 0 To mNInds - 1
                mGenotypes(i, locus, 0) = RandomNumbers.RandomNumberDistribution(alpha)
                mGenotypes(i, locus, 1) = RandomNumbers.RandomNumberDistribution(alpha)
            Next
            ' Re-created for each locus so renumbering restarts at 0; ReDim leaves every entry at
            ' 0 or False.
            ReDim map(mmNAlleles - 1)
            ReDim has_allele(mmNAlleles - 1)

            ' Raw draws are mapped in order of first appearance. If the first individual draws raw
            ' alleles 3 and 1, they become 0 and 1, and any later raw 3 also maps to 0. Raw
            ' alleles never drawn get no index, so mNAlleles(locus) can be smaller than the
            ' requested count.
            For i = 0 To mNInds - 1
                rand_allele1 = mGenotypes(i, locus, 0)
                rand_allele2 = mGenotypes(i, locus, 1)
                If has_allele(rand_allele1) = False Then
                    has_allele(rand_allele1) = True
                    mNAlleles(locus) += 1
                    map(rand_allele1) = mNAlleles(locus) - 1
                End If
                If has_allele(rand_allele2) = False Then
                    has_allele(rand_allele2) = True
                    mNAlleles(locus) += 1
                    map(rand_allele2) = mNAlleles(locus) - 1
                End If
                mGenotypes(i, locus, 0) = map(rand_allele1)
                mGenotypes(i, locus, 1) = map(rand_allele2)
            Next
            ' Updated after each locus so the tables below fit the locus with the most observed
            ' alleles.
            If mNAlleles(locus) > mMaxNAlleles Then mMaxNAlleles = mNAlleles(locus)
        Next
        ' Rows for loci with fewer alleles keep zero entries past their own allele count.
        ReDim mAlleleCounts(mNLoci - 1, mMaxNAlleles - 1)
        ReDim mAlleleFrequencies(mNLoci - 1, mMaxNAlleles - 1)
        For locus = 0 To mNLoci - 1
            For i = 0 To mNInds - 1
                rand_allele1 = mGenotypes(i, locus, 0)
                rand_allele2 = mGenotypes(i, locus, 1)
                mAlleleCounts(locus, rand_allele1) += 1
                mAlleleCounts(locus, rand_allele2) += 1
            Next
        Next
        For locus = 0 To mNLoci - 1
            For j = 0 To mNAlleles(locus) - 1
                ' The divisor is twice the number of individuals because each carries two copies.
                ' For example, 3 copies among 10 individuals gives 0.15, and the frequencies at a
                ' locus sum to 1.
                mAlleleFrequencies(locus, j) = mAlleleCounts(locus, j) / (2 * mNInds)
            Next
        Next
    End Function
End Class
